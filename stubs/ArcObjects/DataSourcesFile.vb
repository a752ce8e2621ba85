' Stand-in for ESRI.ArcGIS.DataSourcesFile: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>The workspace factories that no job opens: declared, each member throws (the in-memory one creates).</summary>
    Public MustInherit Class DeclaredWorkspaceFactory
        Implements IWorkspaceFactory
        Public Overridable Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function
        ''' <summary>
        ''' Every member throws in this stub, unlike the real shapefile, coverage and TIN workspace
        ''' factories, which open and create workspaces of their kinds.
        ''' </summary>
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ShapefileWorkspaceFactory
        Inherits DeclaredWorkspaceFactory
    End Class

    Public Class ArcInfoWorkspaceFactory
        Inherits DeclaredWorkspaceFactory
    End Class

    Public Class TinWorkspaceFactory
        Inherits DeclaredWorkspaceFactory
    End Class

End Namespace
