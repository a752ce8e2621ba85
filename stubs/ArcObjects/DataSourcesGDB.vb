' Stand-in for ESRI.ArcGIS.DataSourcesGDB: declares the types and members that TilesOnLine uses.
' The in-memory workspace is real: its tables keep their rows in a list and evaluate the where clauses TilesOnLine writes.
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class InMemoryWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesFile.DeclaredWorkspaceFactory
        Public Overrides Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName
            Return New InMemoryWorkspaceName(Name)
        End Function
    End Class

    Public Class InMemoryWorkspaceFactoryClass
        Inherits InMemoryWorkspaceFactory
    End Class

    Public Class ScratchWorkspaceFactory
        Implements IScratchWorkspaceFactory2
        Public Function CreateNewScratchWorkspace() As IWorkspace Implements IScratchWorkspaceFactory2.CreateNewScratchWorkspace
            ' Throws in this stub, while ArcObjects' scratch workspace factory creates and returns
            ' a new scratch workspace.
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ScratchWorkspaceFactoryClass
        Inherits ScratchWorkspaceFactory
    End Class

    Public Class AccessWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesFile.DeclaredWorkspaceFactory
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

    Public Class SdeWorkspaceFactory
        Inherits ESRI.ArcGIS.DataSourcesFile.DeclaredWorkspaceFactory
    End Class

    Public Class SdeWorkspaceFactoryClass
        Inherits SdeWorkspaceFactory
    End Class

    ' What InMemoryWorkspaceFactory.Create returns; Open gives its workspace, named Name & ":{GUID}".
    Friend Class InMemoryWorkspaceName
        Implements IWorkspaceName, IName
        Private ReadOnly m_Name As String
        Private m_Workspace As InMemoryWorkspace
        Public Sub New(Name As String)
            m_Name = Name
        End Sub
        Public Function Open() As Object Implements IName.Open
            If m_Workspace Is Nothing Then m_Workspace = New InMemoryWorkspace(m_Name & ":{" & Guid.NewGuid().ToString().ToUpper() & "}")
            Return m_Workspace
        End Function
    End Class

    Friend Class InMemoryWorkspace
        Implements IWorkspace, IFeatureWorkspace
        Private ReadOnly m_PathName As String
        Public Sub New(PathName As String)
            m_PathName = PathName
        End Sub
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_PathName
            End Get
        End Property
        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                ' Throws in this stub, whereas an ArcObjects workspace reports its workspace type.
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function CreateTable(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Return New InMemoryTable(Name, Fields, Me)
        End Function
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            ' Only tables can be made here: feature classes throw, though ArcObjects' in-memory
            ' workspace can create them.
            Throw New NotImplementedException()
        End Function
        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Throw New NotImplementedException()
        End Function
        Public Function OpenFeatureDataset(Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Throw New NotImplementedException()
        End Function
    End Class

    ' A table of an in-memory workspace: its rows in insert order.
    Friend Class InMemoryTable
        Implements ITable, IDataset
        Private ReadOnly m_Name As String
        Private ReadOnly m_Fields As IFields
        Private ReadOnly m_Workspace As IWorkspace
        Private ReadOnly m_Rows As New List(Of InMemoryRow)
        Private m_NextOID As Integer = 1

        Public Sub New(Name As String, Fields As IFields, Workspace As IWorkspace)
            m_Name = Name
            m_Fields = Fields
            m_Workspace = Workspace
        End Sub
        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return m_Fields
            End Get
        End Property
        Public Function FindField(Name As String) As Integer Implements ITable.FindField
            Return m_Fields.FindField(Name)
        End Function
        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return New InMemoryRow(m_Fields)
        End Function
        ''' <summary>
        ''' A buffered cursor here adds its rows only at Flush, so rows still pending when the
        ''' cursor is dropped are lost; ArcObjects also writes pending rows when the insert cursor
        ''' is released.
        ''' </summary>
        Public Function Insert(useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return New InMemoryCursor(Me, Nothing, useBuffering)
        End Function
        ''' <summary>
        ''' Recycling is ignored: each NextRow gives the stored row object itself, whereas an
        ''' ArcObjects recycling cursor reuses one row object for every fetch.
        ''' </summary>
        Public Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
            Return New InMemoryCursor(Me, Matching(QueryFilter), False)
        End Function
        Public Function RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Matching(QueryFilter).Count
        End Function
        Public Sub DeleteSearchedRows(QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each r As InMemoryRow In Matching(QueryFilter)
                m_Rows.Remove(r)
            Next
        End Sub
        Public Sub AddIndex(Index As IIndex) Implements ITable.AddIndex
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return m_Name
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_Workspace
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                ' Throws here, while ArcObjects datasets return their category.
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Delete() Implements IDataset.Delete
            ' Throws here, while ArcObjects deletes the dataset.
            Throw New NotImplementedException()
        End Sub

        ' Copies the buffer's values into a new row; an OID field gets the next object id, which is returned.
        Friend Function AddRow(buffer As IRowBuffer) As Object
            Dim row As New InMemoryRow(m_Fields)
            Dim oid As Object = Nothing
            For i As Integer = 0 To m_Fields.FieldCount - 1
                If m_Fields.Field(i).Type = esriFieldType.esriFieldTypeOID Then
                    oid = m_NextOID
                    m_NextOID += 1
                    row.Value(i) = oid
                Else
                    row.Value(i) = buffer.Value(i)
                End If
            Next
            m_Rows.Add(row)
            Return oid
        End Function

        ' The rows the filter's where clause selects (all of them for no filter or an empty clause).
        ' The clause is one comparison or several joined by OR: a field, bare or in double quotes,
        ' one of = <> < > <= >=, then a number or a '...' string ('' for a quote).
        Private Function Matching(QueryFilter As IQueryFilter) As List(Of InMemoryRow)
            Dim where As String = ""
            If QueryFilter IsNot Nothing AndAlso QueryFilter.WhereClause IsNot Nothing Then where = QueryFilter.WhereClause.Trim()
            If where = "" Then Return New List(Of InMemoryRow)(m_Rows)

            Dim rx As New Regex("\G\s*(?:""(?<f>\w+)""|(?<f>\w+))\s*(?<op><=|>=|<>|=|<|>)\s*(?:'(?<s>(?:[^']|'')*)'|(?<n>-?\d+(?:\.\d+)?))\s*(?<or>OR\b)?", RegexOptions.IgnoreCase)
            Dim terms As New List(Of Match)
            Dim pos As Integer = 0
            Do
                Dim m As Match = rx.Match(where, pos)
                If Not m.Success Then Throw New NotSupportedException("In-memory table " & m_Name & ": unsupported where clause: " & where)
                If m_Fields.FindField(m.Groups("f").Value) < 0 Then Throw New ArgumentException("In-memory table " & m_Name & ": no field " & m.Groups("f").Value & " in where clause: " & where)
                terms.Add(m)
                pos = m.Index + m.Length
                If Not m.Groups("or").Success Then Exit Do
            Loop
            If pos <> where.Length Then Throw New NotSupportedException("In-memory table " & m_Name & ": unsupported where clause: " & where)

            Dim result As New List(Of InMemoryRow)
            For Each r As InMemoryRow In m_Rows
                If terms.Exists(Function(m) Compare(r, m)) Then result.Add(r)
            Next
            Return result
        End Function

        Private Function Compare(r As InMemoryRow, m As Match) As Boolean
            Dim v As Object = r.Value(m_Fields.FindField(m.Groups("f").Value))
            If v Is Nothing Then Return False
            Dim c As Integer
            If m.Groups("s").Success Then
                c = String.CompareOrdinal(CStr(v), m.Groups("s").Value.Replace("''", "'"))
            Else
                c = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture).CompareTo(Double.Parse(m.Groups("n").Value, Globalization.CultureInfo.InvariantCulture))
            End If
            Select Case m.Groups("op").Value
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function
    End Class

    ' A row of an in-memory table, or a row buffer for one.
    Friend Class InMemoryRow
        Implements IRow
        Private ReadOnly m_Fields As IFields
        Private ReadOnly m_Values() As Object
        Public Sub New(Fields As IFields)
            m_Fields = Fields
            ReDim m_Values(Fields.FieldCount - 1)
        End Sub
        Public Property Value(Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Return m_Values(Index)
            End Get
            Set(value As Object)
                m_Values(Index) = value
            End Set
        End Property
        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return m_Fields
            End Get
        End Property
    End Class

    ' A search cursor over the rows found, or an insert cursor; a buffered insert cursor adds its rows at Flush.
    Friend Class InMemoryCursor
        Implements ICursor
        Private ReadOnly m_Table As InMemoryTable
        Private ReadOnly m_Rows As List(Of InMemoryRow)
        Private ReadOnly m_Buffering As Boolean
        Private ReadOnly m_Pending As New List(Of IRowBuffer)
        Private m_Next As Integer
        Public Sub New(Table As InMemoryTable, Rows As List(Of InMemoryRow), Buffering As Boolean)
            m_Table = Table
            m_Rows = Rows
            m_Buffering = Buffering
        End Sub
        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_Next >= m_Rows.Count Then Return Nothing
            m_Next += 1
            Return m_Rows(m_Next - 1)
        End Function
        Public Function InsertRow(buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            If Not m_Buffering Then Return m_Table.AddRow(buffer)
            Dim copy As New InMemoryRow(buffer.Fields)
            For i As Integer = 0 To buffer.Fields.FieldCount - 1
                copy.Value(i) = buffer.Value(i)
            Next
            m_Pending.Add(copy)
            Return Nothing
        End Function
        Public Sub Flush() Implements ICursor.Flush
            For Each b As IRowBuffer In m_Pending
                m_Table.AddRow(b)
            Next
            m_Pending.Clear()
        End Sub
    End Class

End Namespace
