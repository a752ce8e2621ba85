' Stand-in for ESRI.ArcGIS.Catalog: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxObject
        ReadOnly Property FullName As String
        ReadOnly Property InternalObjectName As IName
    End Interface

    Public Interface IGxObjectFilter
    End Interface

    Public Class GxFilterRasterDatasets
        Implements IGxObjectFilter
    End Class

    Public Interface IGxCatalog
        Function GetObjectFromFullName(Name As String, ByRef numFound As Integer) As Object
    End Interface

    Public Class GxCatalog
        Implements IGxCatalog
        Public Function GetObjectFromFullName(Name As String, ByRef numFound As Integer) As Object Implements IGxCatalog.GetObjectFromFullName
            Throw New NotImplementedException()
        End Function
    End Class

    Public Interface IGxDatabase
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IGxRemoteDatabaseFolder
        ReadOnly Property Path As String
    End Interface

End Namespace
