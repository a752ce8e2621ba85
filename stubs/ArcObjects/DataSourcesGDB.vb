' Stand-in for ESRI.ArcGIS.DataSourcesGDB: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class InMemoryWorkspaceFactory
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

    Public Class InMemoryWorkspaceFactoryClass
        Inherits InMemoryWorkspaceFactory
    End Class

    Public Class ScratchWorkspaceFactory
        Implements IScratchWorkspaceFactory2
        Public Function CreateNewScratchWorkspace() As IWorkspace Implements IScratchWorkspaceFactory2.CreateNewScratchWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ScratchWorkspaceFactoryClass
        Inherits ScratchWorkspaceFactory
    End Class

    Public Class AccessWorkspaceFactory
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

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

    Public Class SdeWorkspaceFactory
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

    Public Class SdeWorkspaceFactoryClass
        Inherits SdeWorkspaceFactory
    End Class

End Namespace
