' Stand-in for ESRI.ArcGIS.SystemUI: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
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

Namespace ESRI.ArcGIS.SystemUI

    Public Interface IOperation
        Sub [Do]()
    End Interface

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
