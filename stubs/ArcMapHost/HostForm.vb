' Stand-in for ArcMap, the host program: its part and no more. A window with a toolbar holding the
' plug-in's command button and a rectangle tool, a map area, the map's layers and a status line. It
' creates the application with an empty map sized to the map area, loads TilesOnLine.dll, creates its
' command by ProgId and calls OnCreate; the button calls OnClick; mouse events in the map area go to
' the current tool. The layer list's context menu removes a layer from the map, as ArcMap's table of
' contents does. It draws no map.
Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Public Class HostForm
    Inherits Form

    Private Const CommandProgId As String = "TilesOnLine.clsTilesOnLineCommand"
    Private ReadOnly m_toolbar As New ToolStrip
    Private ReadOnly m_mapArea As New Panel
    Private ReadOnly m_layers As New ListBox With {.Dock = DockStyle.Right, .Width = 180}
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
        Controls.AddRange(New Control() {m_mapArea, m_layers, m_toolbar, m_status})
        CreateControl()

        m_app = New MxApplication(m_mapArea.ClientSize.Width, m_mapArea.ClientSize.Height)
        m_layers.ContextMenuStrip = New ContextMenuStrip
        m_layers.ContextMenuStrip.Items.Add("Remove", Nothing, Sub() If m_layers.SelectedIndex >= 0 Then Map.DeleteLayer(Map.Layer(m_layers.SelectedIndex)))
        AddHandler m_layers.MouseDown, Sub(s, e) m_layers.SelectedIndex = m_layers.IndexFromPoint(e.Location)
        Dim plugin As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TilesOnLine.dll"))
        Dim cmdType As Type = plugin.GetTypes().First(Function(t) t.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False).Cast(Of Runtime.InteropServices.ProgIdAttribute)().Any(Function(a) a.Value = CommandProgId))
        Dim cmd As ICommand = Activator.CreateInstance(cmdType)
        cmd.OnCreate(m_app)
        m_toolbar.Items.Add(cmd.Caption, Nothing, Sub() cmd.OnClick())
        m_toolbar.Items.Add("Rectangle", Nothing, Sub() m_app.CurrentTool = New CommandItem(New RectangleTool(Map)))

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

    Private ReadOnly Property Map As Map
        Get
            Return CType(m_app.Document, IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>The status line, and the map's layers by name in map order.</summary>
    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        m_statusText.Text = m_app.StatusBar.Message(0)
        Dim names() As String = Enumerable.Range(0, Map.LayerCount).Select(Function(i) Map.Layer(i).Name).ToArray()
        If names.SequenceEqual(m_layers.Items.Cast(Of String)()) Then Exit Sub
        m_layers.Items.Clear()
        m_layers.Items.AddRange(names)
    End Sub

    ''' <summary>ArcMap's new rectangle tool: the rectangle dragged in the map becomes a selected graphic.</summary>
    Private Class RectangleTool
        Implements ICommand, ITool
        Private ReadOnly m_map As Map
        Private m_pStart As IPoint

        Public Sub New(map As Map)
            m_map = map
        End Sub

        Public ReadOnly Property Caption As String = "Rectangle" Implements ICommand.Caption

        Public Sub OnCreate(hook As Object) Implements ICommand.OnCreate
        End Sub

        Public Sub OnClick() Implements ICommand.OnClick
        End Sub

        Public Sub OnMouseDown(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseDown
            m_pStart = m_map.ScreenDisplay.DisplayTransformation.ToMapPoint(x, y)
        End Sub

        Public Sub OnMouseMove(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseMove
        End Sub

        ''' <summary>The graphic's geometry is a polygon, the rectangle's corners in turn.</summary>
        Public Sub OnMouseUp(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseUp
            If m_pStart Is Nothing Then Exit Sub
            Dim pEnd As IPoint = m_map.ScreenDisplay.DisplayTransformation.ToMapPoint(x, y)
            Dim pPolygon As New Polygon With {.SpatialReference = m_map.SpatialReference}
            For Each corner In {m_pStart, New Point With {.X = m_pStart.X, .Y = pEnd.Y}, pEnd, New Point With {.X = pEnd.X, .Y = m_pStart.Y}}
                pPolygon.AddPoint(corner)
            Next
            m_pStart = Nothing
            m_map.AddElement(New RectangleElement With {.Geometry = pPolygon})
        End Sub
    End Class

End Class
