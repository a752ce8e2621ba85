' Stand-in for ESRI.ArcGIS.Geodatabase: declares the types and members that TilesOnLine uses.
' Fields keep what is set on them; the in-memory tables behind these interfaces are in DataSourcesGDB.vb.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>
    ''' Members take the values 0 to 4 in this order, not ArcObjects' numbers (there
    ''' esriFieldTypeInteger is 1 and esriFieldTypeString 4), so only the names carry over.
    ''' </summary>
    Public Enum esriFieldType
        esriFieldTypeInteger
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeOID
        esriFieldTypeGeometry
    End Enum

    Public Enum esriFeatureType
        esriFTSimple
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace
        esriLocalDatabaseWorkspace
        esriRemoteDatabaseWorkspace
    End Enum

    Public Enum rstPixelType
        PT_UCHAR
        PT_SHORT
        PT_LONG
        PT_FLOAT
    End Enum

    Public Enum rstResamplingTypes
        RSP_NearestNeighbor
        RSP_BilinearInterpolation
    End Enum

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IWorkspaceFactory
        Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName
        Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
        Function IsWorkspace(fileName As String) As Boolean
    End Interface

    Public Interface IWorkspaceFactory2
        Inherits IWorkspaceFactory
    End Interface

    Public Interface IScratchWorkspaceFactory2
        Function CreateNewScratchWorkspace() As IWorkspace
    End Interface

    Public Interface IFeatureWorkspace
        Function CreateTable(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, ConfigKeyword As String) As ITable
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
        Function OpenFeatureClass(Name As String) As IFeatureClass
        Function OpenFeatureDataset(Name As String) As IFeatureDataset
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Category As String
        ReadOnly Property Workspace As IWorkspace
        Sub Delete()
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IGeoDatasetSchemaEdit
        ReadOnly Property CanAlterSpatialReference As Boolean
        Sub AlterSpatialReference(spatialReference As ISpatialReference)
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function FindField(Name As String) As Integer
        Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor
        Function Insert(useBuffering As Boolean) As ICursor
        Function CreateRowBuffer() As IRowBuffer
        Function RowCount(QueryFilter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(QueryFilter As IQueryFilter)
        Sub AddIndex(Index As IIndex)
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Function InsertRow(buffer As IRowBuffer) As Object
        Sub Flush()
    End Interface

    Public Interface IRowBuffer
        Property Value(Index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
        Property OutputSpatialReference(FieldName As String) As ISpatialReference
    End Interface

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
        ''' <summary>
        ''' Both getter and setter throw NotImplementedException in this stub, whereas ArcObjects
        ''' keeps the spatial reference that the geometries of that field are returned in.
        ''' </summary>
        Public Property OutputSpatialReference(FieldName As String) As ISpatialReference Implements IQueryFilter.OutputSpatialReference
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As ISpatialReference)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property Required As Boolean
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name As String
        Shadows Property AliasName As String
        Shadows Property Type As esriFieldType
        Shadows Property Length As Integer
        Shadows Property IsNullable As Boolean
        Shadows Property Required As Boolean
        Shadows Property Precision As Integer
        Shadows Property Scale As Integer
        Shadows Property GeometryDef As IGeometryDef
    End Interface

    Public Class Field
        Implements IField, IFieldEdit
        Public Property Name As String Implements IField.Name, IFieldEdit.Name
        Public Property AliasName As String Implements IField.AliasName, IFieldEdit.AliasName
        Public Property Type As esriFieldType Implements IField.Type, IFieldEdit.Type
        Public Property Length As Integer Implements IField.Length, IFieldEdit.Length
        Public Property IsNullable As Boolean Implements IField.IsNullable, IFieldEdit.IsNullable
        Public Property Required As Boolean Implements IField.Required, IFieldEdit.Required
        Public Property Precision As Integer Implements IField.Precision, IFieldEdit.Precision
        Public Property Scale As Integer Implements IField.Scale, IFieldEdit.Scale
        Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(Index As Integer) As IField
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Shadows Property FieldCount As Integer
        Shadows Property Field(Index As Integer) As IField
        Sub AddField(Field As IField)
    End Interface

    Public Class Fields
        Implements IFields, IFieldsEdit
        Private ReadOnly m_Fields As New List(Of IField)
        Public Property FieldCount As Integer Implements IFields.FieldCount, IFieldsEdit.FieldCount
            Get
                Return m_Fields.Count
            End Get
            Set(value As Integer)
                ' Setting FieldCount throws here; in ArcObjects it sizes the list so that fields
                ' can then be set by index, so build a field list here only with AddField.
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Field(Index As Integer) As IField Implements IFields.Field, IFieldsEdit.Field
            Get
                Return m_Fields(Index)
            End Get
            Set(value As IField)
                ' Putting a field at an index throws here, unlike ArcObjects' IFieldsEdit.Field
                ' setter.
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
            m_Fields.Add(Field)
        End Sub
        ' Names are matched ignoring case, as a geodatabase does; -1 when there is no such field.
        Public Function FindField(Name As String) As Integer Implements IFields.FindField
            Return m_Fields.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property HasM As Boolean
        ReadOnly Property HasZ As Boolean
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property GridCount As Integer
        ReadOnly Property GridSize(Index As Integer) As Double
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        Shadows Property GeometryType As esriGeometryType
        Shadows Property HasM As Boolean
        Shadows Property HasZ As Boolean
        Shadows Property SpatialReference As ISpatialReference
        Shadows Property GridCount As Integer
        Shadows Property GridSize(Index As Integer) As Double
    End Interface

    ''' <summary>
    ''' Implements only IGeometryDef, so a cast to IGeometryDefEdit fails here, while the ArcObjects
    ''' GeometryDef class takes it; set the public properties directly instead.
    ''' </summary>
    Public Class GeometryDef
        Implements IGeometryDef
        Public Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
        Public Property HasM As Boolean Implements IGeometryDef.HasM
        Public Property HasZ As Boolean Implements IGeometryDef.HasZ
        Public Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
        Public Property GridCount As Integer Implements IGeometryDef.GridCount
        Public ReadOnly Property GridSize(Index As Integer) As Double Implements IGeometryDef.GridSize
            Get
                ' GridSize throws for every index here instead of returning a grid size.
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Interface IIndex
        ReadOnly Property Name As String
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IIndexEdit
        Inherits IIndex
        Shadows Property Name As String
        Shadows Property Fields As IFields
    End Interface

    ''' <summary>
    ''' Implements only IIndex, so a cast to IIndexEdit fails, unlike the ArcObjects Index class.
    ''' </summary>
    Public Class Index
        Implements IIndex
        Public Property Name As String Implements IIndex.Name
        Public Property Fields As IFields Implements IIndex.Fields
    End Class

    Public Interface IFeatureClass
        ReadOnly Property Fields As IFields
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property OIDFieldName As String
        Sub AddField(Field As IField)
        Sub DeleteField(Field As IField)
        Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        Function FeatureCount(QueryFilter As IQueryFilter) As Integer
        Function CreateFeature() As IFeature
    End Interface

    Public Interface IFeature
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
        Sub Store()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IEnumFeature
        Function [Next]() As IFeature
        Sub Reset()
    End Interface

    Public Interface IFeatureDataset
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IFeatureClassContainer
        ReadOnly Property ClassByName(Name As String) As IFeatureClass
    End Interface

    Public Interface IDataStatistics
        WriteOnly Property Cursor As ICursor
        Property Field As String
        Property SimpleStats As Boolean
        ReadOnly Property Statistics As IStatisticsResults
    End Interface

    Public Class DataStatistics
        Implements IDataStatistics
        Public Property Cursor As ICursor Implements IDataStatistics.Cursor
        Public Property Field As String Implements IDataStatistics.Field
        Public Property SimpleStats As Boolean Implements IDataStatistics.SimpleStats
        ''' <summary>
        ''' Nothing computes statistics: Statistics returns only what was set on it, Nothing by
        ''' default, whereas ArcObjects computes them from Cursor and Field.
        ''' </summary>
        Public Property Statistics As IStatisticsResults Implements IDataStatistics.Statistics
    End Class

    Public Interface IDatabaseCompact
        Function CanCompact() As Boolean
        Sub Compact()
    End Interface

    Public Interface ITin
    End Interface

    Public Interface ITinWorkspace
        Function IsTin(Name As String) As Boolean
        Function OpenTin(Name As String) As ITin
    End Interface

    Public Interface IRaster
        Property ResampleMethod As rstResamplingTypes
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName As String
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface IRasterDataset2
        Inherits IRasterDataset
    End Interface

    Public Interface IRasterDatasetName
    End Interface

    Public Interface IRasterWorkspace2
        Function OpenRasterDataset(Name As String) As IRasterDataset
        Function CreateRasterDataset(Name As String, Format As String, Origin As IPoint, ColumnCount As Integer, RowCount As Integer, cellsizeX As Double, cellsizeY As Double, NumBands As Integer, PixelType As rstPixelType, SpatialReference As ISpatialReference, Permanent As Boolean) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspaceEx
        Function OpenRasterDataset(Name As String) As IRasterDataset
    End Interface

    Public Interface ISaveAs
        Function CanSaveAs(Format As String) As Boolean
        Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset
    End Interface

    Public Interface IPnt
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IPixelBlock
        Property SafeArray(Plane As Integer) As Object
    End Interface

End Namespace
