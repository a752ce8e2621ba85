' Stand-in for ESRI.ArcGIS.SystemUI: declares the types and members that TilesOnLine uses.

Namespace ESRI.ArcGIS.SystemUI

    Public Interface IOperation
        Sub [Do]()
    End Interface

    ''' <summary>
    ''' Fewer members than ArcObjects' ICommand, which also has Enabled.
    ''' </summary>
    Public Interface ICommand
        ReadOnly Property Caption As String
        Sub OnCreate(hook As Object)
        Sub OnClick()
    End Interface

    Public Interface ITool
        Sub OnMouseDown(button As Integer, shift As Integer, x As Integer, y As Integer)
        Sub OnMouseMove(button As Integer, shift As Integer, x As Integer, y As Integer)
        Sub OnMouseUp(button As Integer, shift As Integer, x As Integer, y As Integer)
    End Interface

End Namespace
