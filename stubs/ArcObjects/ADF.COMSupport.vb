' Stand-in for ESRI.ArcGIS.ADF.COMSupport: declares the types and members that TilesOnLine uses.

Namespace ESRI.ArcGIS.ADF.COMSupport

    Public Class OLE
        Public Shared Function GetIFontDispFromFont(font As System.Drawing.Font) As stdole.IFontDisp
            Return New FontDisp(font)
        End Function
    End Class

    ' An OLE font that keeps the System.Drawing.Font it was made from and reads its values from it.
    Friend Class FontDisp
        Implements stdole.IFontDisp
        Friend ReadOnly Font As System.Drawing.Font
        Friend Sub New(f As System.Drawing.Font)
            Font = f
        End Sub
        Public Property Name As String Implements stdole.IFontDisp.Name
            Get
                Return Font.Name
            End Get
            Set(value As String)
                ' Assigning this or any other property of the font throws in this stub, unlike the
                ' OLE font that the library's GetIFontDispFromFont returns, whose properties can
                ' be set.
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Size As Decimal Implements stdole.IFontDisp.Size
            Get
                Return CDec(Font.SizeInPoints)
            End Get
            Set(value As Decimal)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Bold As Boolean Implements stdole.IFontDisp.Bold
            Get
                Return Font.Bold
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Italic As Boolean Implements stdole.IFontDisp.Italic
            Get
                Return Font.Italic
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Underline As Boolean Implements stdole.IFontDisp.Underline
            Get
                Return Font.Underline
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Strikethrough As Boolean Implements stdole.IFontDisp.Strikethrough
            Get
                Return Font.Strikeout
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Weight As Short Implements stdole.IFontDisp.Weight
            Get
                Return If(Font.Bold, 700S, 400S)
            End Get
            Set(value As Short)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Charset As Short Implements stdole.IFontDisp.Charset
            Get
                Return Font.GdiCharSet
            End Get
            Set(value As Short)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class

End Namespace
