' Stand-in for ESRI.ArcGIS.Catalog: declares the types and members that TilesOnLine uses.
' A folder chosen in the save dialog (CatalogUI's GxDialog) is a GxFolder whose name opens the folder's raster workspace.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxObject
        ReadOnly Property FullName As String
        ReadOnly Property InternalObjectName As IName
    End Interface

    ' The folder that GxDialog.FinalLocation gives: FullName is its path, its name opens it as a raster workspace.
    Friend Class GxFolder
        Implements IGxObject, IName
        Private ReadOnly m_Path As String
        Public Sub New(Path As String)
            m_Path = Path
        End Sub
        Public ReadOnly Property FullName As String Implements IGxObject.FullName
            Get
                Return m_Path
            End Get
        End Property
        Public ReadOnly Property InternalObjectName As IName Implements IGxObject.InternalObjectName
            Get
                Return Me
            End Get
        End Property
        Public Function Open() As Object Implements IName.Open
            Return New RasterWorkspaceFactory().OpenFromFile(m_Path, 0)
        End Function
    End Class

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
