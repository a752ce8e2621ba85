Imports System.Net

''' <summary>
''' The window as the host opens it: the stand-in application, then the command's OnCreate and
''' OnClick. The tile server runs in-process as the system proxy (as http_proxy does for the host),
''' and the per-user settings go to a folder of the test run's own. The ini beside the DLL is the
''' shipped one, or the test's; the shipped one is put back at the end and the window closed.
''' </summary>
Friend Class Session
    Implements IDisposable

    Public Shared ReadOnly Server As TileServer = StartServer()
    Public Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(clsTilesOnLineCommand).Assembly.Location)
    Public Shared ReadOnly IniPath As String = Path.Combine(Dir, "TilesOnLine.ini")
    Public Shared ReadOnly ShippedIni As String = File.ReadAllText(Path.Combine(Dir, "..", "..", "..", "..", "src", "TilesOnLine.ini"))
    Public ReadOnly App As New MxApplication(800, 600)
    Public ReadOnly Command As New clsTilesOnLineCommand
    Public ReadOnly Dialogs As New Dialogs

    Private Shared Function StartServer() As TileServer
        Dim server As New TileServer
        server.Start(0)
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", server.Port)
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & server.Port)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "TilesOnLine.Tests"))
        Return server
    End Function

    ''' <summary>A data file beside the DLL (the ini's neighbours, the server's data), put back at the end.</summary>
    Public Sub SetFile(name As String, text As String)
        Dim sPath As String = Path.Combine(Dir, name)
        If Not m_files.ContainsKey(sPath) Then m_files(sPath) = File.ReadAllText(sPath)
        File.WriteAllText(sPath, text)
    End Sub

    Private ReadOnly m_files As New Dictionary(Of String, String)

    ''' <summary>ini: the ini's text; Nothing for the shipped one, "" for none at all.</summary>
    Public Sub New(Optional ini As String = Nothing)
        If ini = "" AndAlso ini IsNot Nothing Then
            File.Delete(IniPath)
        Else
            File.WriteAllText(IniPath, If(ini, ShippedIni))
        End If
        Command.OnCreate(App)
    End Sub

    Public ReadOnly Property Map As Map
        Get
            Return CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>The command's click; the server's versions differ from the shipped ini's, which Init reports.</summary>
    Public Function Open(Optional versionsMessage As String = "GoogleMap = m@131") As frmTilesOnLine
        If versionsMessage <> "" Then Dialogs.Expect(versionsMessage)
        Command.OnClick()
        Return Application.OpenForms.OfType(Of frmTilesOnLine)().Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As frmTilesOnLine In Application.OpenForms.OfType(Of frmTilesOnLine)().ToList()
            f.Close()
        Next
        File.WriteAllText(IniPath, ShippedIni)
        For Each kv In m_files
            File.WriteAllText(kv.Key, kv.Value)
        Next
        Dialogs.Dispose()
    End Sub

End Class
