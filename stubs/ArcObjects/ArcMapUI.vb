' Stand-in for ESRI.ArcGIS.ArcMapUI: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        Property FocusMap As IMap
        Property ActiveView As IActiveView
        Sub UpdateContents()
    End Interface

    Public Interface IRemoveLayerOperation
        WriteOnly Property Map As IMap
        WriteOnly Property Layer As ILayer
    End Interface

    Public Class RemoveLayerOperation
        Implements IRemoveLayerOperation
        Public Property Map As IMap Implements IRemoveLayerOperation.Map
        Public Property Layer As ILayer Implements IRemoveLayerOperation.Layer
    End Class

End Namespace
