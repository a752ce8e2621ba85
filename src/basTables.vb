' Builds attribute tables that index tile images by file path, extent and tile numbers, wraps such
' a table as a raster catalog layer, and fills it from tiles already on disk. AddToRCTable walks a
' tile range and computes each tile's rectangle with the provider's XY2TLRB routine. It can skip
' tiles that miss a clip geometry. For each tile file found it writes world-file and aux.xml
' sidecars and adds a row through PopulateTable; each missing tile goes into an upload list
' instead. PopulateTable looks up the field names CreateInMemoryTable defines, TileZ among them.
' Most routines send errors to GeneralError and then return Nothing or their default value.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI

Module basTables

    ''' <summary>
    ''' Passed to GeneralError so that error reports name this module.
    ''' </summary>
    Private Const c_sModuleFileName As String = "basTables.bas"

    ''' <summary>
    ''' The factory's Create returns a name object, not a workspace; Open turns it into the
    ''' workspace. On any exception the error is reported and Nothing is returned, so callers must
    ''' test the result.
    ''' </summary>
    Public Function CreateInMemoryWorkspace(ByVal sName As String) As IWorkspace

        Try
            Dim wsName As ESRI.ArcGIS.esriSystem.IName
            Dim wsFactory As IWorkspaceFactory
            wsFactory = New InMemoryWorkspaceFactoryClass
            wsName = wsFactory.Create("", sName, Nothing, 0)

            CreateInMemoryWorkspace = wsName.Open
        Catch ex As Exception
            CreateInMemoryWorkspace = Nothing
            Call GeneralError(c_sModuleFileName, "CreateInMemoryWorkspace", ex, ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Each call asks the factory for a new scratch workspace rather than reusing one; returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function CreateScratchWorkspace() As IWorkspace
        Try
            Dim pScratchWSFact As IScratchWorkspaceFactory2
            pScratchWSFact = New ScratchWorkspaceFactoryClass
            CreateScratchWorkspace = pScratchWSFact.CreateNewScratchWorkspace
        Catch ex As Exception
            CreateScratchWorkspace = Nothing
            Call GeneralError(c_sModuleFileName, "CreateScratchWorkspace", ex, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Returns an unsaved field definition for a Fields collection. The arguments are ByRef but
    ''' never changed. On error the result is left as Nothing.
    ''' </summary>
    Public Function MakeField(ByRef sName As String, ByRef lType As esriFieldType, Optional ByRef lLen As Integer = 0, _
                Optional ByRef pGeomDef As IGeometryDef = Nothing) As IField
        On Error GoTo ErrHnd

        'create the field
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit

        pField = New Field
        ' pField and pFieldEdit are two interfaces on the same COM object, so the edits below show
        ' up in the returned pField.
        pFieldEdit = pField

        With pFieldEdit
            .Name = sName
            .Type = lType
            ' Only geometry fields need a definition; Test2 passes one for its Shape field.
            If Not pGeomDef Is Nothing Then
                .GeometryDef = pGeomDef
            End If
            ' Length is set only when positive: MakeField("Image", String, 255) gets 255, while
            ' the ObjectID call keeps the type's default.
            If lLen > 0 Then .Length = lLen
        End With

        MakeField = pField       'return the field
        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "MakeField", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' If the workspace could not be created, pInMemoryTableWS is Nothing and CreateTable raises,
    ''' so the error handler runs and the function returns Nothing.
    ''' </summary>
    Public Function CreateInMemoryTable(Optional ByRef sWSname As String = "WSTemp", Optional ByRef sTableName As String = "TblTemp") As ITable
        On Error GoTo ErrHnd

        Dim pInMemoryTableWS As IFeatureWorkspace
        Dim pFieldsEdit As IFieldsEdit
        Dim pfield As IField
        Dim pObjClassID As ESRI.ArcGIS.esriSystem.UID

        'Create the in memory workspace
        pInMemoryTableWS = CreateInMemoryWorkspace(sWSname)

        ' Fields are added in this order, which becomes the table's column order.
        pFieldsEdit = New Fields

        With pFieldsEdit
            'make the ID Field
            .AddField(MakeField("ObjectID", esriFieldType.esriFieldTypeOID))
            'make Image-path Field
            .AddField(MakeField("Image", esriFieldType.esriFieldTypeString, 255))
            .AddField(MakeField("Xmin", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("Ymin", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("Xmax", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("YMax", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("TileX", esriFieldType.esriFieldTypeInteger, 18))
            .AddField(MakeField("TileY", esriFieldType.esriFieldTypeInteger, 18))
            ' TileZ holds the zoom level, which PopulateTable receives as a Short.
            .AddField(MakeField("TileZ", esriFieldType.esriFieldTypeInteger, 2))
        End With

        pObjClassID = New ESRI.ArcGIS.esriSystem.UID
        ' Class ID for the table's rows, used as is; CreateInScratchTable passes the same value.
        pObjClassID.Value = "{7A566981-C114-11D2-8A28-006097AFF44E}"

        ' No class extension and an empty configuration keyword are passed.
        CreateInMemoryTable = _
            pInMemoryTableWS.CreateTable(sTableName, _
                                    CType(pFieldsEdit, IFields), _
                                    pObjClassID, _
                                    Nothing, "")
        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "CreateInMemoryTable", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' Adds at most one row per distinct image path, so AddToRCTable can run again over overlapping
    ''' ranges without creating duplicates. None of the ByRef arguments are changed.
    ''' </summary>
    Public Sub PopulateTable(ByRef pInMemoryTable As ITable, _
                            ByRef sImagePath As String, _
                            ByRef dXmin As Double, _
                            ByRef dYmin As Double, _
                            ByRef dXmax As Double, _
                            ByRef dYmax As Double, _
                            ByRef lTileX As Integer, _
                            ByRef lTileY As Integer, _
                            ByRef lTileZ As Short)
        On Error GoTo ErrHnd

        Dim pInsertCursor As ICursor
        Dim pRowBuff As IRowBuffer

        Dim pQueryFilter As IQueryFilter
        pQueryFilter = New QueryFilter
        ' The field name is put in double quotes and each single quote in the path is doubled. For
        ' example, O'x.png gives "Image"='O''x.png'.
        pQueryFilter.WhereClause = "" & Chr(34) & "Image" & Chr(34) & "=" & "'" & Replace(sImagePath, "'", "''") & "'"

        Dim pCursor As ICursor
        pCursor = pInMemoryTable.Search(pQueryFilter, False)
        Dim pRow As IRow
        ' Only the first match matters: any existing row for this path ends the call without
        ' inserting.
        pRow = pCursor.NextRow
        If Not (pRow Is Nothing) Then 'if image where not path is exist 
            Exit Sub
        End If
        ' The insert cursor is buffered; the Flush below writes the row so the duplicate search on
        ' the next call can see it.
        pInsertCursor = pInMemoryTable.Insert(True)
        pRowBuff = pInMemoryTable.CreateRowBuffer
        ' Field indexes are looked up by name on every call.
        pRowBuff.Value(pInMemoryTable.FindField("Image")) = sImagePath
        pRowBuff.Value(pInMemoryTable.FindField("Xmin")) = dXmin
        pRowBuff.Value(pInMemoryTable.FindField("Ymin")) = dYmin
        pRowBuff.Value(pInMemoryTable.FindField("Xmax")) = dXmax
        pRowBuff.Value(pInMemoryTable.FindField("Ymax")) = dYmax
        ' For Yandex tiles AddToRCTable passes the converted Yandex X and Y here, not the loop
        ' indices.
        pRowBuff.Value(pInMemoryTable.FindField("TileX")) = lTileX
        pRowBuff.Value(pInMemoryTable.FindField("TileY")) = lTileY
        pRowBuff.Value(pInMemoryTable.FindField("TileZ")) = lTileZ
        pInsertCursor.InsertRow(pRowBuff)
        pInsertCursor.Flush()

        Exit Sub
ErrHnd:
        Call GeneralError(c_sModuleFileName, "PopulateTable", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Same schema as CreateInMemoryTable but without TileZ. The table is named "myTable" in a new
    ''' scratch workspace. The return type is undeclared, so the result is an Object; it is Nothing
    ''' on error.
    ''' </summary>
    Public Function CreateInScratchTable()
        On Error GoTo ErrHnd

        Dim pMyTableWS As IFeatureWorkspace
        Dim pFieldsEdit As IFieldsEdit
        Dim pfield As IField
        Dim pObjClassID As ESRI.ArcGIS.esriSystem.UID

        'Create the scratch workspace
        pMyTableWS = CreateScratchWorkspace()

        pFieldsEdit = New Fields

        With pFieldsEdit
            'make the ID Field
            .AddField(MakeField("ObjectID", esriFieldType.esriFieldTypeOID))
            'make Image-path Field
            .AddField(MakeField("Image", esriFieldType.esriFieldTypeString, 255))
            .AddField(MakeField("Xmin", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("Ymin", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("Xmax", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("YMax", esriFieldType.esriFieldTypeDouble, 18))
            .AddField(MakeField("TileX", esriFieldType.esriFieldTypeInteger, 18))
            .AddField(MakeField("TileY", esriFieldType.esriFieldTypeInteger, 18))
        End With

        pObjClassID = New ESRI.ArcGIS.esriSystem.UID
        pObjClassID.Value = "{7A566981-C114-11D2-8A28-006097AFF44E}"

        CreateInScratchTable = _
            pMyTableWS.CreateTable("myTable", _
                                    CType(pFieldsEdit, IFields), _
                                    pObjClassID, _
                                    Nothing, "")
        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "CreateInScratchTable", Err.GetException, Err.GetException.StackTrace)

    End Function

    ''' <summary>
    ''' A positive pcsType replaces pSR with the system from SetProjectedCoordSystem. Because pSR is
    ''' ByRef, the caller's variable changes too. Otherwise pSR is used as passed. The spatial
    ''' reference is set before Create.
    ''' </summary>
    Public Function CreateRCLayer(ByRef pT As ITable, ByRef pcsType As Integer, ByRef pSR As ISpatialReference) As IRasterCatalogLayer
        On Error GoTo ErrHnd

        Dim pRCTable As IRasterCatalogTable
        pRCTable = New RasterCatalogTableClass
        pRCTable.Table = pT
        pRCTable.Update()
        Dim pRCLayer As IRasterCatalogLayer
        pRCLayer = New RasterCatalogLayer
        If pcsType > 0 Then pSR = SetProjectedCoordSystem(pcsType)
        pRCLayer.SpatialReference = pSR
        pRCLayer.Create(pRCTable)

        CreateRCLayer = pRCLayer
        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "CreateRCLayer", Err.GetException, Err.GetException.StackTrace)

    End Function

    ''' <summary>
    ''' Visits every tile column i from xmin to xmax and every row j from ymin to ymax. Each
    ''' existing tile file gets sidecars and a table row. Each missing tile is appended to
    ''' UploadList.
    ''' </summary>
    Public Sub AddToRCTable(ByRef pT As ITable, ByRef iZoom As Short, ByRef Res As Double, ByRef xmin As Integer, ByRef xmax As Integer, ByRef ymin As Integer, ByRef ymax As Integer, ByRef TilesMeta2 As clsMapMetaData, ByRef UploadList As ArrayList, ByRef cnt4Upload As Integer, Optional ByVal eSource As frmTilesOnLine.TilesSource = frmTilesOnLine.TilesSource.CashAndInternet, Optional ByRef pGeometryColl As ESRI.ArcGIS.Geometry.IGeometryCollection = Nothing)
        On Error GoTo ErrHnd

        Dim sDirZ, sFile, sFileName, sExt, sFullFileName As String
        Dim lTileType As Integer
        Dim ImageType As clsImgType.eImageType
        Dim TileRect As New clsMyType.TLRB
        Dim YandexX, YandexY As Integer
        Dim skip As Boolean = False
        Dim iLast As Integer = -1

        ' Tiles are expected at DirOut\zoom\x\zoom_x_y.ext, and DirOut must end with a backslash.
        ' Example: DirOut "C:\T\", zoom 5, i 10, j 3, ext png gives C:\T\5\10\5_10_3.png.
        sDirZ = TilesMeta2.DirOut & iZoom & "\"
        sExt = "." & TilesMeta2.FileExt

        Dim iStep = 1
        ' TilesType is compared with upper-cased literals, so it must be stored in upper case.
        ' With Step -1 the inner loop counts down, so ymin must be at least ymax: ymin 7 and ymax
        ' 4 visit 7, 6, 5, 4.
        If TilesMeta2.TilesType = "Google".ToUpper Or TilesMeta2.TilesType = "VirtualEarth".ToUpper Then iStep = -1


        For i As Integer = xmin To xmax
            For j As Integer = ymin To ymax Step iStep
                ' Picks the routine that fills TileRect from the tile numbers. The Google,
                ' VirtualEarth and Yahoo routines get iZoom + 1; Scanex, Yandex and unknown types
                ' use basTiles with iZoom.
                If TilesMeta2.TilesType = "Scanex".ToUpper Then
                    basTiles.XY2TLRB(i, j, iZoom, Res, TileRect)
                ElseIf TilesMeta2.TilesType = "Google".ToUpper Then
                    basGoogle.XY2TLRB(i, j, CShort(iZoom + 1), Res, TileRect)
                ElseIf TilesMeta2.TilesType = "VirtualEarth".ToUpper Then
                    basGoogle.XY2TLRB(i, j, CShort(iZoom + 1), Res, TileRect)
                ElseIf TilesMeta2.TilesType = "Yandex".ToUpper Then
                    basTiles.XY2TLRB(i, j, iZoom, Res, TileRect)
                ElseIf TilesMeta2.TilesType = "YAHOO".ToUpper Then
                    basYahoo.XY2TLRB(i, j, CShort(iZoom + 1), Res, TileRect)
                Else
                    basTiles.XY2TLRB(i, j, iZoom, Res, TileRect)
                End If
                ' Clipping applies only to a non-empty collection. skip is declared outside the
                ' loops, so without clipping it stays False for every tile.
                If Not (pGeometryColl Is Nothing) Then
                    If pGeometryColl.GeometryCount > 0 Then
                        Dim tileGeom As ESRI.ArcGIS.Geometry.IGeometry = CreateGeom(TileRect)
                        tileGeom.SpatialReference = TilesMeta2.pSR
                        ' IntersectGeometry returns False on no hit or on error, so such tiles are
                        ' neither indexed nor queued.
                        skip = Not IntersectGeometry(tileGeom, pGeometryColl, TilesMeta2.pSR)
                    End If
                End If
                If Not skip Then
                    sFile = CStr(i) & "\" & CStr(iZoom) & "_" & CStr(i) & "_" & CStr(j)
                    ' Yandex files are named and placed by the converted Yandex X and Y, not by i
                    ' and j.
                    If TilesMeta2.TilesType = "Yandex".ToUpper Then
                        YandexX = GetYandexXFromScanex(i, iZoom)
                        YandexY = GetYandexYFromScanex(j, iZoom)
                        sFile = CStr(YandexX) & "\" & CStr(iZoom) & "_" & CStr(YandexX) & "_" & CStr(YandexY)
                    End If
                    sFullFileName = sDirZ & sFile & sExt
                    Dim myFile As FileInfo = New FileInfo(sFullFileName)

                    ' An empty file is deleted so that the File.Exists test below fails and the
                    ' tile goes to the upload list. Resume Next keeps a delete failure from ending
                    ' the whole walk.
                    If myFile.Exists AndAlso myFile.Length = 0 Then
                        On Error Resume Next
                        File.Delete(sFullFileName)
                        On Error GoTo ErrHnd
                    ElseIf myFile.Exists And eSource = frmTilesOnLine.TilesSource.Internet Then
                        On Error Resume Next
                        File.Copy(sFullFileName, Path.Combine(Path.GetDirectoryName(sFullFileName), Replace(Path.GetFileName(sFullFileName), ".", "_copy.")))
                        File.Delete(sFullFileName)
                        On Error GoTo ErrHnd
                    End If


                    ' Only files that survived the deletions above get sidecars and a row.
                    If File.Exists(sFullFileName) Then
                        ' For png the world file is 5_10_3.pgw; see GetWorldFileExt.
                        Dim sWldName As String = sDirZ & sFile & "." & GetWorldFileExt(TilesMeta2.FileExt)
                        If Not File.Exists(sWldName) Then
                            Dim sWldExt As String = GetWorldFileExt(TilesMeta2.FileExt)
                            ImageType = CheckImageType(sFullFileName)
                            ' VirtualEarth tiles saved as png whose content is JPEG get a .jgw
                            ' world file instead.
                            If UCase(TilesMeta2.TilesType) = "VIRTUALEARTH" And UCase(TilesMeta2.FileExt) = "PNG" And ImageType = clsImgType.eImageType.itJPEG Then
                                sWldExt = "jgw"
                            End If
                            ' The world file origin is the centre of the top-left pixel. For
                            ' L=100, top=500 and Res=2 it is (101, 499).
                            Call WriteWorldFile(sDirZ & sFile & "." & sWldExt, Res, TileRect.L + Res / 2, TileRect.top - Res / 2)
                        End If
                        Dim sAuxName As String = ".aux.xml"
                        Dim sAuxFileName = sFullFileName & sAuxName
                        ' The check is on the full name plus .aux.xml, such as 5_10_3.png.aux.xml.
                        If Not File.Exists(sAuxFileName) Then
                            Call SetRasterSpatRef(sFullFileName, TilesMeta2.pSR, TilesMeta2.SRAuxName)
                        End If
                        If TilesMeta2.TilesType = "Yandex".ToUpper Then
                            ' Stores Xmin=L, Ymin=bottom, Xmax=R, Ymax=top.
                            Call PopulateTable(pT, sFullFileName, TileRect.L, TileRect.bottom, TileRect.R, TileRect.top, YandexX, YandexY, iZoom)
                        Else
                            Call PopulateTable(pT, sFullFileName, TileRect.L, TileRect.bottom, TileRect.R, TileRect.top, i, j, iZoom)
                        End If
                    Else
                        ' Missing tiles are queued with the loop's i and j, even for Yandex.
                        UploadList.Add(New UploadElement(sFullFileName, i, j, TileRect))
                    End If
                End If
            Next j
        Next i

        Exit Sub
ErrHnd:
        Call GeneralError(c_sModuleFileName, "AddToRCTable", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Removes rows whose TileX or TileY lies outside the inclusive range. With xmin 10 and xmax
    ''' 12, rows with TileX 9 or 13 go. If ymin is greater than ymax, every TileY passes one of the
    ''' two tests and every row is deleted.
    ''' </summary>
    Public Sub DeleteFromRCTable(ByRef pT As ITable, _
                          ByRef xmin As Integer, _
                          ByRef xmax As Integer, _
                          ByRef ymin As Integer, _
                          ByRef ymax As Integer)
        On Error GoTo ErrHnd
        Dim pQFilter As IQueryFilter = New QueryFilterClass

        ' Find tiles rows outside the tiles range
        Dim sWhere As String = Chr(34) & "TileX" & Chr(34) & "<" & xmin
        sWhere += " OR " & Chr(34) & "TileX" & Chr(34) & ">" & xmax
        sWhere += " OR " & Chr(34) & "TileY" & Chr(34) & ">" & ymax
        sWhere += " OR " & Chr(34) & "TileY" & Chr(34) & "<" & ymin

        pQFilter.WhereClause = sWhere
        pT.DeleteSearchedRows(pQFilter)
        Exit Sub
ErrHnd:
        Call GeneralError(c_sModuleFileName, "DeleteFromRCTable", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Public Sub UploadToRCTable(ByRef pT As ITable)

    End Sub


    ''' <summary>
    ''' Takes the first and last of the extension's final three letters and adds "w", keeping any
    ''' longer prefix: png gives pgw, tif gives tfw, jpeg gives j + pgw = jpgw.
    ''' </summary>
    Public Function GetWorldFileExt(ByRef sRasterExt As String) As String
        On Error GoTo ErrHnd

        Dim sNew As String
        sNew = Left(Right(sRasterExt, 3), 1) & Right(sRasterExt, 1) & "w"
        If Len(sRasterExt) > 3 Then
            GetWorldFileExt = Left(sRasterExt, Len(sRasterExt) - 3) & sNew
        Else
            GetWorldFileExt = sNew
        End If

        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "GetWorldFileExt", Err.GetException, Err.GetException.StackTrace)

    End Function

    ''' <summary>
    ''' Writes the six world-file lines: pixel width, two zero rotation terms, negative pixel
    ''' height, then the X and Y of the top-left pixel centre. An existing file is never
    ''' overwritten.
    ''' </summary>
    Public Sub WriteWorldFile(ByRef FullFileName As String, _
                        ByRef Res As Double, _
                        ByRef X As Double, _
                        ByRef Y As Double)
        On Error GoTo ErrHnd

        Dim WorldFileString As String

        If File.Exists(FullFileName) Then
            Exit Sub
        End If

        Dim WFFile As Integer
        WFFile = FreeFile()
        FileOpen(WFFile, FullFileName, OpenMode.Output)

        ' CStr follows the current culture, so a comma decimal separator is changed to a dot. For
        ' example, 0,5 becomes 0.5.
        WorldFileString = Replace(CStr(Res), ",", ".") & vbCrLf & "0" & vbCrLf & "0" & vbCrLf & Replace(CStr(-1 * Res), ",", ".") & vbCrLf & Replace(CStr(X), ",", ".") & vbCrLf & Replace(CStr(Y), ",", ".")
        PrintLine(WFFile, WorldFileString)
        FileClose(WFFile)
        Exit Sub
ErrHnd:
        Call GeneralError(c_sModuleFileName, "WriteWorldFile", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' When EmbeddedAuxName is set, the embedded resource is copied to FullFileName.aux.xml and
    ''' pSpatRef is ignored. Otherwise the file's folder is opened as a raster workspace and the
    ''' dataset's spatial reference is altered. Failures are shown in message boxes, not sent to
    ''' GeneralError.
    ''' </summary>
    Public Sub SetRasterSpatRef(ByRef FullFileName As String, ByRef pSpatRef As ISpatialReference, ByRef EmbeddedAuxName As String)

        If EmbeddedAuxName <> "" Then
            'make file from the embedded file
            If Not CopyEmbeddedFile(EmbeddedAuxName, FullFileName + ".aux.xml") Then MsgBox("Can not write " & FullFileName & ".aux.xml")
            Exit Sub
        End If

        If pSpatRef Is Nothing Then
            MsgBox("Spatial Reference not defined!")
            Exit Sub
        End If
        Dim sDir, sFile As String
        Dim pRWS As IRasterWorkspace
        Dim pRasDS As IRasterDataset2
        Dim pRDSEdit As IGeoDatasetSchemaEdit
        sDir = Path.GetDirectoryName(FullFileName)
        sFile = Path.GetFileName(FullFileName)

        pRWS = OpenRasterWorkspace(sDir & "\")

        If pRWS Is Nothing Then
            MsgBox("Can not open raster workspase!" & vbCrLf & "Folder: " & sDir)
            Exit Sub
        End If


        Dim ExtAux As String
        Dim sAux As String
        ExtAux = ".aux.xml"
        ' The name is cut at the first dot, so 5_10_3.png removes 5_10_3.aux.xml, a different file
        ' from the 5_10_3.png.aux.xml that AddToRCTable checks.
        sAux = Split(sFile, ".")(0) & ExtAux
        If File.Exists(Path.Combine(sDir, sAux)) Then File.Delete(Path.Combine(sDir, sAux))

        'try to open the raster dataset!
        Dim ParFileInfo As FileInfo
        If File.Exists(FullFileName) Then
            Try
                ParFileInfo = New FileInfo(FullFileName)
                ' An empty file is deleted instead of being opened as a raster.
                If ParFileInfo.Length = 0 Then
                    File.Delete(FullFileName)
                Else
                    pRasDS = pRWS.OpenRasterDataset(sFile)
                    pRDSEdit = pRasDS 'Dataset
                    With pRDSEdit
                        ' Datasets that cannot have their spatial reference altered are left
                        ' unchanged, and no message is shown.
                        If .CanAlterSpatialReference = True Then
                            .AlterSpatialReference(pSpatRef)
                        End If
                    End With
                End If
            Catch ex As Exception
                MsgBox("Err open raster file " & sFile + vbCrLf + ex.Message)
            Finally
                ' The COM references are released whether or not opening succeeded.
                pRDSEdit = Nothing
                pRasDS = Nothing
                pRWS = Nothing
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns False on any failure, including a missing resource. GetManifestResourceStream then
    ''' returns Nothing and the StreamReader constructor throws, before the new file is created. The
    ''' resource name is &lt;assembly name&gt;.&lt;EmbeddedFile&gt;.
    ''' </summary>
    Public Function CopyEmbeddedFile(ByVal EmbeddedFile As String, ByVal NewFile As String) As Boolean
        Try
            Dim MyAssembly As Assembly
            MyAssembly = System.Reflection.Assembly.GetExecutingAssembly

            Dim fsStream As FileStream
            Dim FileInStream As StreamReader
            Dim AssemblyName As String = MyAssembly.GetName.Name
            Dim sr As Stream

            'Load the file to a stream
            sr = MyAssembly.GetManifestResourceStream(AssemblyName + "." + EmbeddedFile)

            FileInStream = New StreamReader(sr)
            'Create a filestream to write out the file
            fsStream = New FileStream(NewFile, FileMode.OpenOrCreate)


            Dim sWriter As New StreamWriter(fsStream)

            'write the contents of the resource file to disk
            sWriter.Write(FileInStream.ReadToEnd())
            ' Closing the writer also closes fsStream.
            sWriter.Close()
            FileInStream.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns 0 for a missing file and also after an error, since Result starts at 0.
    ''' </summary>
    Public Function GetFileSize(ByRef filePath As String) As Long
        On Error GoTo ErrHnd
        Dim myFile As FileInfo = New FileInfo(filePath)
        Dim Result As Long = 0
        If myFile.Exists Then
            Result = myFile.Length
        End If

        GetFileSize = Result
        Exit Function
ErrHnd:
        Call GeneralError(c_sModuleFileName, "GetFileSize", Err.GetException, Err.GetException.StackTrace)
        GetFileSize = Result
    End Function

    ''' <summary>
    ''' Opens a folder as a raster workspace and returns Nothing on failure. bSilent suppresses the
    ''' error report, not the failure itself.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByRef sDir As String, Optional ByVal bSilent As Boolean = False) As IRasterWorkspace3
        Dim pRWS As IRasterWorkspace3 = Nothing
        Dim pWSF2 As IWorkspaceFactory2
        Try
            pWSF2 = New RasterWorkspaceFactoryClass
            pRWS = pWSF2.OpenFromFile(sDir, 0)
        Catch ex As Exception
            If Not bSilent Then Call GeneralError(c_sModuleFileName, "OpenRasterWorkSpace", ex, ex.StackTrace)
        Finally
            pWSF2 = Nothing
        End Try
        OpenRasterWorkspace = pRWS
    End Function

    ''' <summary>
    ''' Any exception while reading the header gives itUNKNOWN instead of an error.
    ''' </summary>
    Public Function CheckImageType(ByRef sFullFileName As String) As clsImgType.eImageType
        Dim oImgTypeChecker As clsImgType = New clsImgType
        Try
            oImgTypeChecker.ReadImageInfo2(sFullFileName)
            CheckImageType = oImgTypeChecker.ImageType
        Catch ex As Exception
            CheckImageType = clsImgType.eImageType.itUNKNOWN

        End Try
    End Function

    ''' <summary>
    ''' Builds a closed five-point ring: bottom-left, top-left, top-right, bottom-right, then
    ''' bottom-left again. The normal path returns before the handler label, which returns Nothing
    ''' on error.
    ''' </summary>
    Private Function CreateGeom(ByVal TileRect As clsMyType.TLRB) As ESRI.ArcGIS.Geometry.IGeometry
        On Error GoTo ErrHnd
        Dim GeoColl As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polygon
        Dim TilePnts(4) As ESRI.ArcGIS.Geometry.IPoint
        Dim i As Integer

        For i = 0 To 4
            TilePnts(i) = New ESRI.ArcGIS.Geometry.Point
        Next i

        TilePnts(0).PutCoords(TileRect.L, TileRect.bottom)
        TilePnts(1).PutCoords(TileRect.L, TileRect.top)
        TilePnts(2).PutCoords(TileRect.R, TileRect.top)
        TilePnts(3).PutCoords(TileRect.R, TileRect.bottom)
        TilePnts(4).PutCoords(TileRect.L, TileRect.bottom)

        For i = 0 To 4
            GeoColl.AddPoint(TilePnts(i))
        Next i

        Return GeoColl
ErrHnd:

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True at the first geometry in the collection that overlaps the tile. It returns
    ''' False when none do, on any error, and for geometry types other than point, polyline or
    ''' polygon. For those types the result stays an empty GeometryBag.
    ''' </summary>
    Private Function IntersectGeometry(ByVal pTileGeom As ESRI.ArcGIS.Geometry.IGeometry, ByVal pGeometryColl As ESRI.ArcGIS.Geometry.IGeometryCollection, ByVal pTilesSR As ESRI.ArcGIS.Geometry.ISpatialReference) As Boolean
        On Error GoTo ErrHnd

        Dim i As Long
        Dim pG As ESRI.ArcGIS.Geometry.IGeometry
        Dim pT As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim pGResultColl As ESRI.ArcGIS.Geometry.IGeometryCollection = Nothing

        For i = 0 To pGeometryColl.GeometryCount - 1
            pG = pGeometryColl.Geometry(i)
            ' Project and Simplify change the caller's geometries in place, so the collection
            ' stays in the tiles' spatial reference afterwards.
            pG.Project(pTilesSR)
            pT = pG
            pT.IsKnownSimple = False
            pT.Simplify()
            pGResultColl = New ESRI.ArcGIS.Geometry.GeometryBag()
            Select Case pG.GeometryType
                Case esriGeometryType.esriGeometryPoint
                    ' The intersection dimension matches the input geometry's own dimension, so
                    ' points and lines yield point and line results.
                    pGResultColl = pT.Intersect(pTileGeom, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry0Dimension)
                Case esriGeometryType.esriGeometryPolyline
                    pGResultColl = pT.Intersect(pTileGeom, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                Case esriGeometryType.esriGeometryPolygon
                    pGResultColl = pT.Intersect(pTileGeom, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension)
            End Select

            If pGResultColl.GeometryCount > 0 Then
                Return True
            End If
        Next i
ErrHnd:
    End Function

    ''' <summary>
    ''' An unknown field name ends the call quietly without adding an index.
    ''' </summary>
    Public Sub AddMyIndex(ByRef pTable As ITable, ByRef strFieldName As String)
        ' to add a non-unique index to the table 
        On Error GoTo ErrHndRet

        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields = New ESRI.ArcGIS.Geodatabase.Fields
        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit = pFields
        ' FieldCount must be 1 before Field(0) can be assigned.
        pFieldsEdit.FieldCount = 1

        Dim i As Integer = pTable.FindField(strFieldName)
        If i = -1 Then Exit Sub

        Dim pField As ESRI.ArcGIS.Geodatabase.IField = pTable.Fields.Field(i)
        pFieldsEdit.Field(0) = pField

        Dim pIndex As ESRI.ArcGIS.Geodatabase.IIndex = New ESRI.ArcGIS.Geodatabase.Index
        Dim pIndexEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit = pIndex

        With pIndexEdit
            .Fields = pFields
            ' Every index this routine creates is named IDX_1.
            .Name = "IDX_1"
        End With

        pTable.AddIndex(pIndex)

        Exit Sub

ErrHndRet:
        Call GeneralError(c_sModuleFileName, "AddMyIndex", Err.GetException, Err.GetException.StackTrace)
    End Sub


    ''' <summary>
    ''' Creates an in-memory workspace holding a polyline feature class named mylines2 in the 4269
    ''' geographic system. Its errors go to GeneralError.
    ''' </summary>
    Public Sub Test2()
        On Error GoTo ErrHnd

        Dim pFeatureWS As IFeatureWorkspace
        pFeatureWS = CreateInMemoryWorkspace("MyWorkspace4")

        Dim pFeatureClass As IFeatureClass
        Dim pFlds As IFields
        Dim pFldsEdit As IFieldsEdit

        '// Create a predefined NAD83 geographic coordinate system.
        Dim pSpatRefFactory As ISpatialReferenceFactory2
        Dim pGeogCoordSys As IGeographicCoordinateSystem
        pSpatRefFactory = New SpatialReferenceEnvironment
        pGeogCoordSys = pSpatRefFactory.CreateGeographicCoordinateSystem(4269)

        '// Create a domain which covers the whole world for X and Y
        With pGeogCoordSys
            ' The range of -200 to 200 covers longitudes of ±180 and latitudes of ±90.
            .SetDomain(-200, 200, -200, 200)
        End With

        '// Populate the geometry definition with the spatial reference and geometry type.
        Dim pGeomDef As IGeometryDef
        Dim pGeomDefEdit As IGeometryDefEdit
        pGeomDef = New GeometryDef
        pGeomDefEdit = pGeomDef

        With pGeomDefEdit
            .SpatialReference = pGeogCoordSys
            .GeometryType = esriGeometryType.esriGeometryPolyline
            .GridCount = 1
            .GridSize(0) = 1000
        End With

        '// Add the shape field to the fields collection 
        '// which will be used to create the feature class.
        pFlds = New Fields
        pFldsEdit = pFlds

        With pFldsEdit
            .AddField(MakeField("ObjectID", esriFieldType.esriFieldTypeOID))
            .AddField(MakeField("Shape", esriFieldType.esriFieldTypeGeometry, 0, pGeomDef))
        End With

        '// Use IFeatureWorkspace to create a feature class using the fields collection.
        Dim clsID As ESRI.ArcGIS.esriSystem.UID
        With pFeatureWS
            clsID = New ESRI.ArcGIS.esriSystem.UID
            ' The class ID is given as a ProgID string, not as a GUID.
            clsID.Value = "esriGeodatabase.Feature"

            pFeatureClass = .CreateFeatureClass("mylines2", _
            CType(pFldsEdit, IFields), _
            clsID, _
            Nothing, _
            esriFeatureType.esriFTSimple, _
            "Shape", _
            "")

        End With
        Exit Sub
ErrHnd:
        Call GeneralError(c_sModuleFileName, "Test2", Err.GetException, Err.GetException.StackTrace)

    End Sub

End Module
