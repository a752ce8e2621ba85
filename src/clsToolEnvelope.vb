Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The tool that frmTilesOnLine makes current to get the mosaic's envelope: the rectangle dragged
''' on the map, from mouse down to mouse up, in map coordinates.
''' </summary>
<ComVisible(True), Guid("0b98e09b-0852-4b48-b52c-4de4f85ff8f4"), ProgId("TilesOnLine.clsToolEnvelope")> _
Public Class clsToolEnvelope
    Implements ICommand, ITool

    ''' <summary>
    ''' Raised once for each finished drag, with the envelope passed as an IGeometry.
    ''' </summary>
    Public Event EnvelopeIsDone(ByVal sender As Object, ByVal e As EventArgs, ByRef pGeom As IGeometry)

    Private m_pApp As IApplication
    ''' <summary>
    ''' Map point of the last mouse down. It is Nothing when no drag is under way, so a mouse up
    ''' without a preceding down does nothing.
    ''' </summary>
    Private m_pStart As IPoint

    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        m_pApp = hook
    End Sub

    Public Sub OnClick() Implements ICommand.OnClick
    End Sub

    Public ReadOnly Property Caption() As String Implements ICommand.Caption
        Get
            Return "Envelope"
        End Get
    End Property

    ''' <summary>
    ''' Turns screen pixel coordinates into map coordinates through the active view's display
    ''' transformation, so the envelope is in map units.
    ''' </summary>
    Private Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
        Dim pMxDoc As IMxDocument = m_pApp.Document
        Return pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(x, y)
    End Function

    Public Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseDown
        m_pStart = ToMapPoint(x, y)
    End Sub

    Public Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseMove
    End Sub

    Public Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseUp
        If m_pStart Is Nothing Then Exit Sub
        Dim pEnd As IPoint = ToMapPoint(x, y)
        Dim pEnv As IEnvelope = New Envelope
        ' Min and Max order the corners, so a drag in any direction gives a valid envelope:
        ' dragging from (10,50) to (2,20) gives XMin 2, YMin 20, XMax 10, YMax 50.
        pEnv.PutCoords(Math.Min(m_pStart.X, pEnd.X), Math.Min(m_pStart.Y, pEnd.Y), Math.Max(m_pStart.X, pEnd.X), Math.Max(m_pStart.Y, pEnd.Y))
        ' The envelope takes the spatial reference of the start point as it came from the display
        ' transformation.
        pEnv.SpatialReference = m_pStart.SpatialReference
        ' Cleared before the event, so the next envelope needs a new mouse down.
        m_pStart = Nothing
        Dim pGeom As IGeometry = pEnv
        RaiseEvent EnvelopeIsDone(Me, EventArgs.Empty, pGeom)
    End Sub

End Class
