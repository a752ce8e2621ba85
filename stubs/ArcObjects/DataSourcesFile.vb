' Stand-in for ESRI.ArcGIS.DataSourcesFile: declares the types and members that TilesOnLine uses.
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
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class ShapefileWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ArcInfoWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class TinWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
