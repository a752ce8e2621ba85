Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project\Resources.resx), read through its resource manager.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TilesOnLine.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property select_by_polygon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("select_by_polygon"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
