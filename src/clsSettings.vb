''' <summary>
''' Holds proxy, domain and login values plus a settings version and two save flags as plain
''' properties. It does no loading, saving or validation, and none of its properties depend on one
''' another.
''' </summary>
Public Class clsSettings

    Public Property SettingsVersion() As String
        Get
            Return _settingsVersion
        End Get
        Set(value As String)
            _settingsVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Each backing field follows its property. Unset strings stay Nothing and unset flags stay
    ''' False.
    ''' </summary>
    Dim _settingsVersion As String
    Public Property SaveSettings() As Boolean
        Get
            Return _saveSettings
        End Get
        Set(value As Boolean)
            _saveSettings = value
        End Set
    End Property
    Dim _saveSettings As Boolean
    Public Property ProxyName() As String
        Get
            Return _proxyName
        End Get
        Set(value As String)
            _proxyName = value
        End Set
    End Property
    Dim _proxyName As String
    ''' <summary>
    ''' The port is kept as text and not parsed here, so any string, including "", is accepted.
    ''' </summary>
    Public Property ProxyPort() As String
        Get
            Return _proxyPort
        End Get
        Set(value As String)
            _proxyPort = value
        End Set
    End Property
    Dim _proxyPort As String
    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(value As String)
            _domain = value
        End Set
    End Property
    Dim _domain As String
    Public Property Login() As String
        Get
            Return _login
        End Get
        Set(value As String)
            _login = value
        End Set
    End Property
    Dim _login As String
    ''' <summary>
    ''' Only a flag; nothing in this class consults it when Password is set or read.
    ''' </summary>
    Public Property SavePassword() As Boolean
        Get
            Return _savePassword
        End Get
        Set(value As Boolean)
            _savePassword = value
        End Set
    End Property
    Dim _savePassword As Boolean
    ''' <summary>
    ''' Stores the password as an ordinary String with no transformation.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property
    Dim _password As String
End Class
