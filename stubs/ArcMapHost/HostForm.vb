' Stand-in for ArcMap, the host program: its part and no more. A window with a toolbar holding the
' plug-in's command button, a map area and a status line. It creates the application with an empty
' map sized to the map area, loads TilesOnLine.dll, creates its command by ProgId and calls
' OnCreate; the button calls OnClick; mouse events in the map area go to the current tool. It draws
' no map.
Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Public Class HostForm
    Inherits Form

    Private Const CommandProgId As String = "TilesOnLine.clsTilesOnLineCommand"
    Private ReadOnly m_toolbar As New ToolStrip
    Private ReadOnly m_mapArea As New Panel
    Private ReadOnly m_status As New StatusStrip
    Private ReadOnly m_statusText As New ToolStripStatusLabel
    Private WithEvents m_timer As New Timer With {.Interval = 250}
    Private m_app As MxApplication

    ''' <summary>
    ''' ArcMap is not a .NET program, so a plug-in sees no entry assembly: the host runs in a domain of
    ''' its own made here, and the plug-in finds its ini beside its DLL.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        If AppDomain.CurrentDomain.IsDefaultAppDomain() Then
            AppDomain.CreateDomain("ArcMap", Nothing, AppDomain.CurrentDomain.SetupInformation).DoCallBack(AddressOf Main)
            Exit Sub
        End If
        System.Windows.Forms.Application.Run(New HostForm)
    End Sub

    Public Sub New()
        Text = "ArcMap (stand-in)"
        ClientSize = New Size(900, 640)
        m_mapArea.Dock = DockStyle.Fill
        m_mapArea.BackColor = Color.White
        m_status.Items.Add(m_statusText)
        Controls.AddRange(New Control() {m_mapArea, m_toolbar, m_status})
        CreateControl()

        m_app = New MxApplication(m_mapArea.ClientSize.Width, m_mapArea.ClientSize.Height)
        Dim plugin As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TilesOnLine.dll"))
        Dim cmdType As Type = plugin.GetTypes().First(Function(t) t.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False).Cast(Of Runtime.InteropServices.ProgIdAttribute)().Any(Function(a) a.Value = CommandProgId))
        Dim cmd As ICommand = Activator.CreateInstance(cmdType)
        cmd.OnCreate(m_app)
        m_toolbar.Items.Add(cmd.Caption, Nothing, Sub() cmd.OnClick())

        AddHandler m_mapArea.MouseDown, Sub(s, e) ToTool(e, Sub(t, b, sh) t.OnMouseDown(b, sh, e.X, e.Y))
        AddHandler m_mapArea.MouseMove, Sub(s, e) ToTool(e, Sub(t, b, sh) t.OnMouseMove(b, sh, e.X, e.Y))
        AddHandler m_mapArea.MouseUp, Sub(s, e) ToTool(e, Sub(t, b, sh) t.OnMouseUp(b, sh, e.X, e.Y))
        m_timer.Start()
    End Sub

    ''' <summary>Buttons as ArcObjects numbers them (1 left, 2 right, 4 middle), shift 1, ctrl 2, alt 4.</summary>
    Private Sub ToTool(e As MouseEventArgs, call1 As Action(Of ITool, Integer, Integer))
        If m_app.CurrentTool Is Nothing OrElse Not TypeOf m_app.CurrentTool.Command Is ITool Then Exit Sub
        Dim button As Integer = If(e.Button = MouseButtons.Left, 1, 0) Or If(e.Button = MouseButtons.Right, 2, 0) Or If(e.Button = MouseButtons.Middle, 4, 0)
        Dim mods As Keys = Control.ModifierKeys
        Dim shift As Integer = If(mods.HasFlag(Keys.Shift), 1, 0) Or If(mods.HasFlag(Keys.Control), 2, 0) Or If(mods.HasFlag(Keys.Alt), 4, 0)
        call1(CType(m_app.CurrentTool.Command, ITool), button, shift)
    End Sub

    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        m_statusText.Text = m_app.StatusBar.Message(0)
    End Sub

End Class
