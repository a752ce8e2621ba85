' Stand-in for Scripting: declares the types and members that TilesOnLine uses.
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
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace Scripting

    Public Class FileSystemObject
        Public Function GetParentFolderName(Path As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetFileName(Path As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function FileExists(FileSpec As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function FolderExists(FolderSpec As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub DeleteFile(FileSpec As String, Optional Force As Boolean = False)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
