' Stand-in for ESRI.ArcGIS.Framework: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        Property CurrentTool As ICommandItem
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IStatusBar
        Property Message(pane As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
        Sub ShowProgressBar(Message As String, Min As Integer, Max As Integer, [Step] As Integer, onePanel As Boolean)
        Sub StepProgressBar()
        Sub HideProgressBar()
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(cursorID As Object)
    End Interface

    Public Class MouseCursor
        Implements IMouseCursor
        Public Sub SetCursor(cursorID As Object) Implements IMouseCursor.SetCursor
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface ICommandBars
        Function Find(identifier As Object, Optional noRecurse As Boolean = False, Optional noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandBar
        Function Find(identifier As Object, Optional noRecurse As Boolean = False) As ICommandItem
        Function Add(identifier As Object, Optional index As Object = Nothing) As ICommandItem
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Command As ICommand
    End Interface

End Namespace
