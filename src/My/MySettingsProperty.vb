Namespace My

    ''' <summary>
    ''' Lets code write My.Settings without naming this module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Returns the shared default instance, so every caller reads and writes one settings
        ''' object.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.TilesOnLine.My.MySettings
            Get
                Return Global.TilesOnLine.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
