' Keeps an in-memory table of map tiles for one zoom level over a user envelope, and fetches tiles
' that are not yet on disk from web servers. Init stores the map context, builds the tiles'
' spatial reference and the per-level resolution and scale arrays, then turns the envelope,
' clipped to the metadata bounding box, into a tile rectangle and fills the table. UpdateTable
' gets rows and an upload list from basTables and runs the asynchronous downloader while pumping
' UI events. It then writes a world file and a table row for each tile that arrived, and passes
' the rectangle to basTables.DeleteFromRCTable. The Downloader event handlers report progress on
' the application status bar.
Imports System.IO
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports TilesOnLine.Bn.Classes


Public Class clsTilesTable
    Implements IDisposable
    ''' <summary>
    ''' Set by the first Dispose call, so any later call does nothing.
    ''' </summary>
    Protected disposed As Boolean


#Region "Private variables"
    ''' <summary>
    ''' Module name passed to GeneralError in every error report from this class.
    ''' </summary>
    Private Const c_sModuleFileName As String = "clsTilesTable.cls"

    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pAV As IActiveView
    Private bRCInUse As Boolean
    ''' <summary>
    ''' Only the New(Form) constructor sets this. UpdateTable reads its chkSelected checkbox and its
    ''' eTilesSource value.
    ''' </summary>
    Private frmParent As frmTilesOnLine

    Private pT As ITable
    Private pRasterCatalogLy As IRasterCatalogLayer
    Private pCatalogTable As IRasterCatalogTable

    Private TilesMeta2 As clsMapMetaData
    Private pUserEnvelope As IEnvelope
    Private iZoom As Short
    Private iFixedZoom As Short
    Private bIsFixedZoom As Boolean
    ''' <summary>
    ''' Indexed by zoom level and filled in Init for zMin through zMax+1. Resolution and
    ''' UpdateRectXY read aRes(iZoom), so a zoom outside the array bounds raises an error.
    ''' </summary>
    Private aRes() As Double
    ''' <summary>
    ''' Indexed by zoom level and filled in Init for zMin through zMax. Entries below zMin stay 0.
    ''' </summary>
    Private aScales() As Double
    Private bHasBBox As Boolean
    ''' <summary>
    ''' Tile rectangle for the current zoom. All four members at zero means no tiles, and
    ''' UpdateTable then empties the table.
    ''' </summary>
    Private pRectXY As tagRECT 'in tiles
    Private SetCancel As Boolean

    ''' <summary>
    ''' Declared WithEvents so the handlers at the end of the class can update the status bar.
    ''' StartDownloader clears its Files list on every run.
    ''' </summary>
    Private WithEvents Downloader As New FileDownloader(False)
    Private pWebProxy As System.Net.IWebProxy
    ''' <summary>
    ''' Checked after each download and for each element in ResumeAfterDownloader. While it is True,
    ''' no rows are added and no rows are deleted.
    ''' </summary>
    Private bWasStopped As Object = False
    Private sMsg As String

#End Region

#Region "Implement IDisposable"
    ''' <summary>
    ''' Runs the shared release path and stops the finalizer from repeating it.
    ''' </summary>
    Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets a failure on one release go on to the next. The disposed flag is
    ''' set even when disposing is False.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Add code here to release the unmanaged resource.
                ' Release the managed resources you added in
                ' this derived class here.
                On Error Resume Next
                pT = Nothing
                pRasterCatalogLy = Nothing
                pCatalogTable = Nothing

                m_pAV = Nothing
                m_pMap = Nothing
                m_pMxDoc = Nothing
                Downloader.Dispose()
            End If
        End If
        Me.disposed = True
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Sets iZoom as well as the fixed level, so Resolution, ZoomScale and the next UpdateRectXY
    ''' use the new level at once. The Zoom argument is stored even when Value is False.
    ''' </summary>
    Public WriteOnly Property FixZoom(ByVal Zoom As Short) As Boolean
        Set(ByVal Value As Boolean)
            bIsFixedZoom = Value
            iFixedZoom = Zoom
            iZoom = Zoom
        End Set
    End Property
    Public ReadOnly Property TilesMeta() As clsMapMetaData
        Get
            Return TilesMeta2
        End Get
    End Property
    Public ReadOnly Property Table() As ITable
        Get
            Return pT
        End Get
    End Property
    ''' <summary>
    ''' Has no error handler, unlike Zoom and ZoomScale, so an iZoom outside aRes raises an error to
    ''' the caller.
    ''' </summary>
    Public ReadOnly Property Resolution() As Double
        Get
            Return aRes(iZoom)
        End Get
    End Property
    Public ReadOnly Property Zoom() As Short
        Get
            '__________________________________________________________
            'PURPOSE: return iZoom
            'PARAMETERS:
            'NOTES:
            '__________________________________________________________
            On Error GoTo ErrorHandler

            Zoom = iZoom

            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "Zoom", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property
    Public ReadOnly Property ZoomScale() As Double
        Get
            '__________________________________________________________
            'PURPOSE: return scale of iZoom
            'PARAMETERS:
            'NOTES:
            '__________________________________________________________
            On Error GoTo ErrorHandler

            ' Before Init, or with iZoom above zMax, the index fails, GeneralError reports it and
            ' 0 is returned. A level below zMin returns 0.0 because those entries are never
            ' filled.
            ZoomScale = aScales(iZoom)

            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "ZoomScale", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property

    Public ReadOnly Property ZoomByLevel(ByVal i As Short) As Double
        Get
            '__________________________________________________________
            'PURPOSE: return scale of zoom level i
            'PARAMETERS:
            'NOTES:
            '__________________________________________________________
            On Error GoTo ErrorHandler

            ' Same rule as ZoomScale, but for any level i. For example, i = zMax + 1 is outside
            ' aScales, so the error is reported and 0 is returned.
            ZoomByLevel = aScales(i)


            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "ZoomByLevel", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property

    ''' <summary>
    ''' Looks through the map's raster catalog layers for one whose catalog table matches the name
    ''' sT and whose workspace path matches sWS. Returns the first valid match.
    ''' </summary>
    Public Function FindExistRCLayer(ByRef sWS As String, ByRef sT As String) As IRasterCatalogLayer
        '__________________________________________________________
        'PURPOSE: Find exist IRasterCatalogLayer corresponding sWS & sT
        'PARAMETERS: (ByRef sWS As String, ByRef sT As String)
        'RETURNS:   Nothing or existIRasterCatalogLayer
        'NOTES:
        '__________________________________________________________
        On Error GoTo ErrorHandler

        Dim pDS As IDataset
        Dim pEnumLayer As IEnumLayer
        Dim pLayer As ILayer
        Dim pUID As New UID

        FindExistRCLayer = Nothing

        ' With an empty map the result stays Nothing.
        If m_pMap.LayerCount = 0 Then Exit Function
        ' The class ID limits the enumeration to one layer type. Passing True includes layers
        ' nested inside group layers.
        pUID.Value = "{6CA416B1-E160-11D2-9F4E-00C04F6BC78E}"
        pEnumLayer = m_pMap.Layers(pUID, True)
        pEnumLayer.Reset()
        pLayer = pEnumLayer.Next
        Do Until pLayer Is Nothing
            If pLayer.Valid And TypeOf pLayer Is IRasterCatalogLayer Then
                ' These fields are overwritten for every valid layer checked, so after a miss they
                ' hold the last catalog layer seen.
                pRasterCatalogLy = pLayer
                pCatalogTable = pRasterCatalogLy.CatalogTable
                pDS = pCatalogTable.Table
                ' Both sides are upper-cased before comparing. For example, sWS "ws5" matches a
                ' workspace path "WS5:{anything}", because Like treats the braces literally and *
                ' as any text.
                If UCase(pDS.Name) = UCase(sT) And UCase(pDS.Workspace.PathName) Like UCase(sWS) + ":{*}" Then
                    FindExistRCLayer = pRasterCatalogLy
                    Exit Function
                End If
            End If
            pLayer = pEnumLayer.Next
        Loop

        Exit Function
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "FindExistRCLayer", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' Init replaces this with the document's FocusMap, so a value set before Init does not last. A
    ''' value set after Init changes the map used by FindExistRCLayer and by the selection gathering
    ''' in UpdateTable.
    ''' </summary>
    Public WriteOnly Property Map() As IMap
        Set(ByVal pMap As IMap)
            m_pMap = pMap
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Table names come from the metadata ID; ID 5 gives workspace "WS5" and table "T_Mosaic5". The
    ''' rectangle is recomputed with the bounding box applied before the table is filled.
    ''' </summary>
    Private Sub CreateTilesTable()
        '__________________________________________________________
        'PURPOSE: Create TilesTable
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        '__________________________________________________________
        On Error GoTo ErrorHandler

        pT = CreateInMemoryTable("WS" & TilesMeta2.ID, "T_Mosaic" & TilesMeta2.ID)
        UpdateRectXY(pUserEnvelope, True)
        UpdateTable(pT)

        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "CreateTilesTable", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' The order matters. The fields and the spatial reference must exist before aRes and aScales
    ''' are built, and UpdateRectXY needs both of those. CreateTilesTable comes last because
    ''' UpdateTable downloads and writes files using all of them.
    ''' </summary>
    Public Sub Init(ByRef inTilesMeta As clsMapMetaData, ByVal iZoomLevel As Integer, _
                    ByVal pEnv As IEnvelope, ByRef pApp As IApplication)
        '__________________________________________________________
        'PURPOSE: Init global var, calculate TilesMeta2.pSR & aRes()
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        '__________________________________________________________
        On Error GoTo ErrorHandler

        TilesMeta2 = inTilesMeta
        m_pApp = pApp
        m_pMxDoc = pApp.Document
        m_pMap = m_pMxDoc.FocusMap
        m_pAV = m_pMap
        pUserEnvelope = pEnv
        iZoom = CShort(iZoomLevel)

        Dim i As Short

        ' With a positive SRNum, SRType must be "proj" or "geo", in any case. Any other value only
        ' shows a message box, and pSR keeps whatever it held before.
        If TilesMeta2.SRNum > 0 Then        'From tpk descriptor file
            If LCase(TilesMeta2.SRType) = "proj" Then
                TilesMeta2.pSR = SetProjectedCoordSystem(TilesMeta2.SRNum)
            ElseIf LCase(TilesMeta2.SRType) = "geo" Then
                TilesMeta2.pSR = SetGeographicCoordSystem(TilesMeta2.SRNum)
            Else
                sMsg = "Не указана система координат тайлов"
                MsgBox(sMsg)
            End If
        Else
            ' When SRNum is zero or negative, the tile type decides the reference. SCANEX and
            ' YANDEX still pass that non-positive SRNum, and all unlisted types get the fixed code
            ' 102100.
            Select Case TilesMeta2.TilesType
                Case "GOOGLE", "VIRTUALEARTH", "YAHOO"
                    TilesMeta2.pSR = basGoogle.CreateDefaultSR("")
                Case "SCANEX", "YANDEX"
                    TilesMeta2.pSR = basTiles.SetProjectedCoordSystem(TilesMeta2.SRNum)
                Case Else
                    TilesMeta2.pSR = basTiles.SetProjectedCoordSystem(102100)
            End Select
        End If

        ' aRes gets one more slot than aScales so ResN can be stored for zMax+1. For zMin 1 and
        ' zMax 17, aRes spans 0..18 and aScales spans 0..17, and index 0 stays 0 in both.
        ReDim aRes(TilesMeta2.zMax + 1)
        ReDim aScales(TilesMeta2.zMax)
        For i = TilesMeta2.zMin To TilesMeta2.zMax + 1
            aRes(i) = basTiles.ResN(i)
        Next
        For i = TilesMeta2.zMin To TilesMeta2.zMax
            aScales(i) = basTiles.mapScale(0, i, 6)
        Next
        ' Only stored here. UpdateRectXY parses the bounding box strings again on its own.
        bHasBBox = HasBBox()
        ' The rectangle is computed here and again inside CreateTilesTable. The second result is
        ' the one UpdateTable uses.
        UpdateRectXY(pUserEnvelope, True)
        CreateTilesTable()

        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "Init", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Returns True only when all four bounds parse, none is exactly 0, and max exceeds min on both
    ''' axes. Xmin "10" with Xmax "10" gives width 0, so the result is False, and a parse error also
    ''' gives False.
    ''' </summary>
    Private Function HasBBox() As Boolean
        '__________________________________________________________
        'PURPOSE: Test BBox for Tiles: MaxMin, Decimal separator, Initializing
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        'MODIFIED:
        '   Bug Fix 19/05/2010
        '__________________________________________________________
        Dim sDecSymb As String
        Dim sWrongSymb As String
        ' The other separator is replaced by the current culture's separator. On a "."
        ' system, "37,5" becomes "37.5".
        sDecSymb = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        sWrongSymb = IIf(sDecSymb = ".", ",", ".")

        Dim xmax As Double
        Dim ymax As Double
        Dim xmin As Double
        Dim ymin As Double
        Try
            With TilesMeta2
                xmin = Convert.ToDouble(Replace(.Xmin, sWrongSymb, sDecSymb))
                ymin = Convert.ToDouble(Replace(.Ymin, sWrongSymb, sDecSymb))
                xmax = Convert.ToDouble(Replace(.Xmax, sWrongSymb, sDecSymb))
                ymax = Convert.ToDouble(Replace(.Ymax, sWrongSymb, sDecSymb))
            End With
            ' Because of the non-zero test, a box with a bound lying exactly on 0 is rejected.
            If xmin <> 0 And xmax <> 0 And ymin <> 0 And ymax <> 0 _
                            And (xmax - xmin > 0) And (ymax - ymin > 0) Then

                HasBBox = True
            End If
        Catch ex As Exception
            HasBBox = False
        End Try
    End Function

    Private Sub Class_Terminate_Renamed()
        '__________________________________________________________
        'PURPOSE: Clear environment
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        '   Called during termination of the instance of this class.
        '__________________________________________________________
        On Error GoTo ErrorHandler

        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "Class_Terminate", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Intersects a clone so that the caller's envelope, usually pUserEnvelope, is not shrunk by
    ''' Intersect. The clipped copy is then converted to tile columns and rows.
    ''' </summary>
    Private Sub UpdateRectXY(ByRef pEnv As IEnvelope, ByVal bUseBBox As Boolean)
        '__________________________________________________________
        'PURPOSE:   Update Rect in Tile coordinate from pEnv
        'PARAMETERS:
        'RETURNS:
        'NOTES: Envelope in layers SR
        '       Env2XY return Rect in TilesSR
        '__________________________________________________________

        Dim pEnvBBox As IEnvelope
        Dim pEnvIntersect As IEnvelope
        Dim pClone As IClone
        Dim bInvalidBBoxTiles As Boolean
        Dim sDecSymb As String
        Dim sWrongSymb As String


        pEnvBBox = New Envelope
        pClone = pEnv
        bInvalidBBoxTiles = False
        pEnvIntersect = pClone.Clone

        ' A bounding box with both width and height zero, such as all four bounds "0", leaves the
        ' envelope unclipped. A parse error also leaves it unclipped.
        If bUseBBox Then
            Try
                With pEnvBBox
                    .SpatialReference = TilesMeta2.pSR
                    sDecSymb = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                    sWrongSymb = IIf(sDecSymb = ".", ",", ".")
                    .XMin = Convert.ToDouble(Replace(TilesMeta2.Xmin, sWrongSymb, sDecSymb))
                    .XMax = Convert.ToDouble(Replace(TilesMeta2.Xmax, sWrongSymb, sDecSymb))
                    .YMin = Convert.ToDouble(Replace(TilesMeta2.Ymin, sWrongSymb, sDecSymb))
                    .YMax = Convert.ToDouble(Replace(TilesMeta2.Ymax, sWrongSymb, sDecSymb))
                End With
                If Not (pEnvBBox.Height = 0 And pEnvBBox.Width = 0) Then
                    pEnvIntersect.Intersect(pEnvBBox) 'pUserEnvelope in Layers SR
                End If
            Catch ex As Exception
                bInvalidBBoxTiles = True
            End Try
        End If

        ' An envelope wholly outside the bounding box gives an empty intersection. The zero
        ' rectangle then makes UpdateTable delete every row.
        If pEnvIntersect.IsEmpty Then
            pRectXY.top = 0
            pRectXY.bottom = 0
            pRectXY.right = 0
            pRectXY.left = 0
        Else
            Try
                ' SCANEX, YANDEX and unlisted types go to basTiles with iZoom. GOOGLE,
                ' VIRTUALEARTH and YAHOO pass iZoom+1 but the resolution aRes(iZoom); at iZoom 10
                ' they get level 11 with aRes(10).
                If UCase(TilesMeta2.TilesType) = "SCANEX" Then
                    basTiles.Env2XY(pEnvIntersect, iZoom, aRes(iZoom), TilesMeta2.pSR, pRectXY)
                ElseIf UCase(TilesMeta2.TilesType) = "GOOGLE" Then
                    basGoogle.Env2XY(pEnvIntersect, CShort(iZoom + 1), aRes(iZoom), TilesMeta2.pSR, pRectXY)
                ElseIf UCase(TilesMeta2.TilesType) = "VIRTUALEARTH" Then
                    basGoogle.Env2XY(pEnvIntersect, CShort(iZoom + 1), aRes(iZoom), TilesMeta2.pSR, pRectXY)
                ElseIf UCase(TilesMeta2.TilesType) = "YAHOO" Then
                    basYahoo.Env2XY(pEnvIntersect, CShort(iZoom + 1), aRes(iZoom), TilesMeta2.pSR, pRectXY)
                ElseIf UCase(TilesMeta2.TilesType) = "YANDEX" Then
                    basTiles.Env2XY(pEnvIntersect, iZoom, aRes(iZoom), TilesMeta2.pSR, pRectXY)
                Else
                    basTiles.Env2XY(pEnvIntersect, iZoom, aRes(iZoom), TilesMeta2.pSR, pRectXY)
                End If
            Catch ex As Exception
                '29/04/2010 Bug Fix
                GeneralError(c_sModuleFileName, "UpdateRectXY", ex, ex.StackTrace)
            End Try
        End If
        pEnvBBox = Nothing
        pEnvIntersect = Nothing

    End Sub

    ''' <summary>
    ''' Builds the tile table for the current rectangle and zoom. It collects tiles that are
    ''' missing, downloads them when the source allows it, adds rows for the files that arrived and
    ''' then prunes the table.
    ''' </summary>
    Private Sub UpdateTable(ByRef pT As ITable)
        '__________________________________________________________
        'PURPOSE:   Update pT by pRectXY in layer coords with current Zoom,
        '           Create UploadList from not exists but needed Tiles
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        'MODIFIED:
        '   Bug Fix 26/04/2010
        '   Bug Fix 30/04/2010
        '__________________________________________________________
        On Error GoTo ErrorHandler

        Dim Res As Double
        Dim UploadList As New ArrayList

        ' This same resolution is used for the table rows, the tile rectangles and the world
        ' files.
        Res = aRes(iZoom)

        ' The zero rectangle comes from UpdateRectXY. A QueryFilter with no WhereClause matches
        ' every row, so the table is emptied.
        If pRectXY.bottom = 0 And pRectXY.top = 0 And pRectXY.left = 0 And pRectXY.right = 0 Then
            'It is not exists.
            Dim pQF As IQueryFilter
            'Delete All records in table
            pQF = New QueryFilter
            pT.DeleteSearchedRows(pQF)
        Else
            Dim pGeomColl As IGeometryCollection
            Dim pFeat As IFeature, pEnumFeat As IEnumFeature
            Dim pEnumElem As IEnumElement
            Dim pElem As IElement
            Dim pGraphContSel As IGraphicsContainerSelect
            pGeomColl = New GeometryBag

            'Update table if it is needed. Append not exists rows, delete needless Rows
            'Put in UploadList records with needless files in Directory
            Dim iCount As Integer
            ' When the checkbox is set, the geometries of the selected features and of the
            ' selected graphic elements go into the bag, each keeping its own spatial reference.
            ' Otherwise the bag passed on stays empty.
            If frmParent.chkSelected.Checked Then
                pEnumFeat = m_pMap.FeatureSelection
                pEnumFeat.Reset()
                pFeat = pEnumFeat.Next
                Do Until pFeat Is Nothing
                    pGeomColl.AddGeometry(pFeat.ShapeCopy)
                    ' ShapeCopy is added, and the spatial reference is copied from the feature's
                    ' own shape onto the new last item of the bag.
                    pGeomColl.Geometry(pGeomColl.GeometryCount - 1).SpatialReference = pFeat.Shape.SpatialReference
                    pFeat = pEnumFeat.Next
                Loop

                pGraphContSel = CType(m_pMap, IGraphicsContainerSelect)
                If pGraphContSel.ElementSelectionCount > 0 Then
                    pEnumElem = pGraphContSel.SelectedElements
                    pEnumElem.Reset()
                    pElem = pEnumElem.Next
                    Do Until pElem Is Nothing
                        pGeomColl.AddGeometry(pElem.Geometry)
                        pGeomColl.Geometry(pGeomColl.GeometryCount - 1).SpatialReference = pElem.Geometry.SpatialReference
                        pElem = pEnumElem.Next
                    Loop
                End If
                'pGeomColl - fullfilled by not NULL shapes
            End If
            ' Fills UploadList with UploadElement items (file name, tile X and Y) for tiles that
            ' are needed but absent, and sets iCount.
            basTables.AddToRCTable(pT _
                        , iZoom, Res, pRectXY.left, pRectXY.right, pRectXY.bottom, pRectXY.top, TilesMeta2 _
                        , UploadList, iCount, frmParent.eTilesSource, pGeomColl)
            'Table pT with Raster items (Img & Wrd)
            '!!! Start Asynchronuos downloader if it is needed !!!

            If UploadList.Count > 0 And _
                    (frmParent.eTilesSource = frmTilesOnLine.TilesSource.CashAndInternet _
                    Or frmParent.eTilesSource = frmTilesOnLine.TilesSource.Internet) Then
                ' Downloading happens only when the list is non-empty and the source is Internet
                ' or CashAndInternet. With any other source, missing tiles stay missing and no
                ' upload rows are added.
                SetCancel = False
                StartDownloader(UploadList, Res, iZoom)
                'if we need return in module's level - do not stop thread
                Do While Downloader.IsBusy
                    ' This busy wait pumps Windows messages so the Downloader events can update
                    ' the status bar and the UI keeps responding. ResumeAfterDownloader must not
                    ' run until the downloader is idle, because it reads the downloaded files.
                    System.Windows.Forms.Application.DoEvents()
                Loop

                ResumeAfterDownloader(UploadList, Res, iZoom)
            End If

            ' When stopped, the rows for the old rectangle are left in place.
            If bWasStopped Then Exit Sub


            ' The argument order differs by type. SCANEX and YAHOO (whose rows count up) pass
            ' bottom before top, while GOOGLE and VIRTUALEARTH pass top before bottom. YANDEX first
            ' converts the rectangle to its own X and Y. Other types delete nothing here.
            If TilesMeta2.TilesType = "SCANEX" Then
                basTables.DeleteFromRCTable(pT, pRectXY.left, pRectXY.right, pRectXY.bottom, pRectXY.top)
            ElseIf TilesMeta2.TilesType = "YANDEX" Then
                basTables.DeleteFromRCTable(pT, basYandex.GetYandexXFromScanex(pRectXY.left, iZoom), _
                                                 basYandex.GetYandexXFromScanex(pRectXY.right, iZoom), _
                                                 basYandex.GetYandexYFromScanex(pRectXY.top, iZoom), _
                                                 basYandex.GetYandexYFromScanex(pRectXY.bottom, iZoom))
            ElseIf TilesMeta2.TilesType = "GOOGLE" Then
                basTables.DeleteFromRCTable(pT, pRectXY.left, pRectXY.right, pRectXY.top, pRectXY.bottom)
            ElseIf TilesMeta2.TilesType = "YAHOO" Then
                basTables.DeleteFromRCTable(pT, pRectXY.left, pRectXY.right, pRectXY.bottom, pRectXY.top)
            ElseIf TilesMeta2.TilesType = "VIRTUALEARTH" Then
                basTables.DeleteFromRCTable(pT, pRectXY.left, pRectXY.right, pRectXY.top, pRectXY.bottom)
            End If
        End If
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "UpdateTable", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Configures the shared Downloader, works out each tile's map rectangle and URL, creates the
    ''' target folders, queues every file and starts the download. The rectangle is stored on each
    ''' element for ResumeAfterDownloader.
    ''' </summary>
    Private Sub StartDownloader(ByRef UploadList As ArrayList, ByRef Res As Double, ByRef iZoom As Short)
        '__________________________________________________________
        'PURPOSE: Correct SR in Uploadlist. Add FileInfo into FileDownloader.Files List. 
        'Start downloading.
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        'MODIFIED:
        '   Bug Fix 17/05/2010
        '   Bug Fix 02/06/2010
        '__________________________________________________________
        On Error GoTo ErrorHandler

        Dim sURL As String
        Dim sFileName As String
        Dim iBound As Integer
        Dim i As Integer

        Dim URLBase() As String
        Dim URLBaseCount As Short
        Dim Params(,) As String
        Dim ParamsCount As Short
        Dim iCurrURL As Short

        Dim Tile As clsMyType.TLRB
        Dim sPar As String

        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        Dim sTitle As String

        With Downloader
            'global vars
            .Files.Clear()
            ' The system proxy is used with the current user's default credentials.
            .LocalDirectory = ""
            .SupportsProgress = False

            .IsUseProxy = True
            pWebProxy = Net.WebRequest.GetSystemWebProxy
            pWebProxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            .SetProxy(pWebProxy)
        End With

        If Not frmParent Is Nothing Then
        End If

        URLBase = TilesMeta2.URLBase
        URLBaseCount = TilesMeta2.URLBaseCount
        Params = TilesMeta2.Params
        ParamsCount = TilesMeta2.ParamsCount

        'Ready!

        pStatusBar = m_pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        pStepProg.Position = 0
        ' The bar runs from 0 to Count-1 in steps of 1 and gains one step per element in the loop
        ' below.
        pStatusBar.ShowProgressBar("Prepare " & TilesMeta2.Name, 0, UploadList.Count - 1, 1, True)


        For iBound = 0 To UploadList.Count - 1
            pStatusBar.StepProgressBar()
            ' Each tile's map rectangle is computed with the converter that matches its type.
            ' Other types use the SCANEX one, as in UpdateRectXY.
            pStatusBar.Message(0) = "Calculate " & TilesMeta2.Name & " " & CType(UploadList.Item(iBound), UploadElement).FileName
            If TilesMeta2.TilesType = "SCANEX" Or TilesMeta2.TilesType = "YANDEX" Then
                basTiles.XY2TLRB(CType(UploadList.Item(iBound), UploadElement).X, CType(UploadList.Item(iBound), UploadElement).Y, iZoom, Res, Tile)
            ElseIf TilesMeta2.TilesType = "GOOGLE" Or TilesMeta2.TilesType = "VIRTUALEARTH" Then
                basGoogle.XY2TLRB(CType(UploadList.Item(iBound), UploadElement).X, CType(UploadList.Item(iBound), UploadElement).Y, CShort(iZoom + 1), Res, Tile)
            ElseIf TilesMeta2.TilesType = "YAHOO" Then
                basYahoo.XY2TLRB(CType(UploadList.Item(iBound), UploadElement).X, CType(UploadList.Item(iBound), UploadElement).Y, CShort(iZoom + 1), Res, Tile)
            Else
                basTiles.XY2TLRB(CType(UploadList.Item(iBound), UploadElement).X, CType(UploadList.Item(iBound), UploadElement).Y, iZoom, Res, Tile)
            End If

            'Build sURL & sFileName
            sFileName = CType(UploadList.Item(iBound), UploadElement).FileName

            ' Each Params column i holds a key name in row 0, text to append in row 1, and a
            ' literal value in row 2 for other keys. With keys X "&x=" and Z "&z=", X 3 and iZoom
            ' 7 give "&x=3&z=7".
            sPar = ""
            For i = 0 To ParamsCount - 1
                Select Case UCase(Params(0, i))
                    Case "X"
                        If TilesMeta2.TilesType = "YANDEX" Then
                            sPar = sPar & Params(1, i) & _
                                    CStr(GetYandexXFromScanex(CType(UploadList.Item(iBound), UploadElement).X, _
                                                         iZoom))

                        ElseIf TilesMeta2.TilesType = "VIRTUALEARTH" Then
                            ' For VIRTUALEARTH the X key carries the quadkey built from X, Y and
                            ' iZoom, while the Y key below still gets plain Y.
                            sPar = sPar & Params(1, i) & _
                                    basVE.getVETileQuadKey(CType(UploadList.Item(iBound), UploadElement).X, _
                                                         CType(UploadList.Item(iBound), UploadElement).Y, _
                                                         iZoom)

                        Else
                            sPar = sPar & Params(1, i) & CStr(CType(UploadList.Item(iBound), UploadElement).X)
                        End If
                    Case "Y"
                        If TilesMeta2.TilesType = "YANDEX" Then ' Yandex
                            sPar = sPar & Params(1, i) & _
                                    CStr(GetYandexYFromScanex(CType(UploadList.Item(iBound), UploadElement).Y, _
                                                         iZoom))
                        Else
                            sPar = sPar & Params(1, i) & CStr(CType(UploadList.Item(iBound), UploadElement).Y)
                        End If
                    Case "Z"
                        ' Z always sends iZoom, even for the types whose rectangle used iZoom+1.
                        sPar = sPar & Params(1, i) & CStr(iZoom)
                    Case "GALILEO" 'getServerNum for Google Maps
                        Dim sServer As String
                        ' The length of the prefix of "Galileo" is (3X+Y) mod 8, taken as an
                        ' absolute value. X 2 and Y 1 give 7, the whole word. X 1 and Y 5 give 0,
                        ' an empty string.
                        sServer = Mid("Galileo", 1, Math.Abs((CType(UploadList.Item(iBound), UploadElement).X * 3 + _
                                            CType(UploadList.Item(iBound), UploadElement).Y) Mod 8))
                        sPar = sPar & Params(1, i) & sServer
                    Case Else
                        sPar = sPar & Params(1, i) & Params(2, i)
                End Select
            Next
            ' iCurrURL starts at 0, so the first tile uses the first URL base.
            sURL = URLBase(iCurrURL) & sPar

            sTitle = CType(UploadList.Item(iBound), UploadElement).FileName
            ' sFileName is reused here for the tile's folder. The folder is created before queuing
            ' so the downloader can write the file.
            sFileName = System.IO.Path.GetDirectoryName(sTitle)
            If Not Directory.Exists(sFileName) Then
                Directory.CreateDirectory(sFileName)
            End If
            ' From here to the end of the method, errors are skipped instead of reported. A failed
            ' Add, or an error in Start, therefore does not reach GeneralError.
            On Error Resume Next
            Downloader.Files.Add(New FileDownloader.FileInfo(sURL, sTitle))

            ' The URL bases are used round-robin; with URLBaseCount 3 the tiles use bases 0, 1, 2,
            ' 0, 1 and so on.
            iCurrURL = IIf(iCurrURL + 1 > URLBaseCount - 1, 0, iCurrURL + 1)
            CType(UploadList.Item(iBound), UploadElement).Rect = Tile
        Next

        pStatusBar.Message(0) = "Downloader start "
        ' Start returns at once. UpdateTable waits on IsBusy before calling ResumeAfterDownloader.
        Downloader.Start()

        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "StartDownloader", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Public, so the download started inside UpdateTable can be stopped while that method waits
    ''' and pumps events.
    ''' </summary>
    Public Sub StopDownloader()
        '__________________________________________________________
        'PURPOSE: Stop Downloader.
        'PARAMETERS:
        'RETURNS:
        'NOTES:
        '__________________________________________________________
        Downloader.Stop()
    End Sub

    ''' <summary>
    ''' Checks each expected tile file, writes its world file and spatial reference, and adds a row
    ''' to pT with the rectangle that StartDownloader stored on the element.
    ''' </summary>
    Private Sub ResumeAfterDownloader(ByRef UploadList As ArrayList, ByRef Res As Double, ByRef iZoom As Short)
        '__________________________________________________________
        'PURPOSE: Update Table on items that were added by Downloader.
        'PARAMETERS:Collection of Uploading tiles
        'RETURNS:
        'NOTES:
        '__________________________________________________________
        Dim iBound As Integer
        Dim sFileName As String
        Dim iEInvalid As Integer
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor


        Dim iImgType As clsImgType.eImageType
        Dim fileinf As FileInfo

        Dim sWorldFileName As String
        Dim sWorldFileExt As String
        Dim SR As ISpatialReference
        Dim x As Integer
        Dim y As Integer

        pStatusBar = m_pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        pStepProg.Position = 0
        ' The bar shown by StartDownloader is hidden before the files are checked.
        pStatusBar.HideProgressBar()

        iEInvalid = 0
        sFileName = ""
        sWorldFileExt = basTables.GetWorldFileExt(TilesMeta2.FileExt)
        SR = TilesMeta2.pSR

        On Error GoTo ErrorHandler
        For iBound = 0 To UploadList.Count - 1
            If bWasStopped Then Exit Sub
            sFileName = CType(UploadList.Item(iBound), UploadElement).FileName
            On Error Resume Next
            fileinf = New System.IO.FileInfo(sFileName)
            ' An empty file, or one whose image type is not recognised, is deleted, so it gets no
            ' world file and no row.
            If System.IO.File.Exists(sFileName) AndAlso fileinf.Length = 0 Then
                System.IO.File.Delete(sFileName)
            Else
                If System.IO.File.Exists(sFileName) Then
                    iImgType = basTables.CheckImageType(sFileName)
                    If iImgType = clsImgType.eImageType.itUNKNOWN Then
                        System.IO.File.Delete(sFileName)
                    End If
                End If
            End If
            ' iEInvalid counts the elements checked without error, and the normal handler is
            ' restored. After an error the element is skipped and Resume Next stays in effect.
            If Err.Number = 0 Then
                iEInvalid = iEInvalid + 1
                On Error GoTo ErrorHandler
            Else
                Continue For
            End If
            ' iImgType is read only here, and the file can exist at this point only if
            ' CheckImageType ran on it in this same pass.
            If System.IO.File.Exists(sFileName) Then
                ' A VIRTUALEARTH tile expected as png but received as JPEG gets a "jgw" world
                ' file, so the extension matches the actual content; every other tile gets the one of
                ' its extension.
                If UCase(TilesMeta2.TilesType) = "VIRTUALEARTH" And TilesMeta2.FileExt = "png" And iImgType = clsImgType.eImageType.itJPEG Then
                    sWorldFileExt = "jgw"
                Else
                    sWorldFileExt = basTables.GetWorldFileExt(TilesMeta2.FileExt)
                End If
                ' Swaps the tile extension for the world file extension. With FileExt "png",
                ' "a\12.png" becomes "a\12." followed by sWorldFileExt.
                sWorldFileName = Mid(sFileName, 1, Len(sFileName) - Len(TilesMeta2.FileExt)) & sWorldFileExt
                ' The world file gives pixel size Res and the centre of the top-left pixel. With
                ' Res 10, L 1000 and top 5000, the centre is (1005, 4995).
                WriteWorldFile(sWorldFileName, Res, CType(UploadList.Item(iBound), UploadElement).Rect.L + (Res / 2), CType(UploadList.Item(iBound), UploadElement).Rect.top - (Res / 2))
                SetRasterSpatRef(sFileName, SR, TilesMeta2.SRAuxName)
                ' YANDEX rows store X and Y converted from the SCANEX numbering; other types store
                ' the element's X and Y unchanged. Both use the L, bottom, R and top of the stored
                ' rectangle.
                If UCase(TilesMeta2.TilesType) = "YANDEX" Then
                    x = GetYandexXFromScanex(CType(UploadList.Item(iBound), UploadElement).X, iZoom)
                    y = GetYandexYFromScanex(CType(UploadList.Item(iBound), UploadElement).Y, iZoom)
                    PopulateTable(pT, CType(UploadList.Item(iBound), UploadElement).FileName, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.L, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.bottom, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.R, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.top, _
                                            x, y, iZoom)
                Else
                    PopulateTable(pT, CType(UploadList.Item(iBound), UploadElement).FileName, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.L, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.bottom, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.R, _
                                            CType(UploadList.Item(iBound), UploadElement).Rect.top, _
                                            CType(UploadList.Item(iBound), UploadElement).X, CType(UploadList.Item(iBound), UploadElement).Y, _
                                            iZoom)
                End If
            End If
        Next

        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "ResumeAfterDownloader", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Private Sub Downloader_FileDownloadStarted(ByVal sender As Object, ByVal e As EventArgs) _
    Handles Downloader.FileDownloadStarted

        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        'press values into StatusBar

        pStatusBar = m_pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        ' Moves the bar to the index of the file now starting.
        pStepProg.Position = Downloader.CurrentFileNum
        pStatusBar.Message(0) = "Loading " & TilesMeta2.Name & "( ) " & Downloader.CurrentFile.Name

    End Sub

    Private Sub downloader_StateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.StateChanged

    End Sub
    Private Sub downloader_ProgressChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.ProgressChanged
        ' A status bar failure while the download is running is ignored.
        On Error Resume Next
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        'press values into StatusBar
        'on exception - go on

        pStatusBar = m_pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        ' The speed is formatted by FormatSizeBinary with 2 decimals and followed by "/s".
        pStatusBar.Message(0) = "Loading " & TilesMeta2.Name & " " & Downloader.CurrentFile.Name & _
                                "  " & String.Format("{0}/s", FileDownloader.FormatSizeBinary(Downloader.DownloadSpeed, 2))

    End Sub

    Private Sub downloader_FileDownloadFailed(ByVal sender As Object, ByVal e As Exception) Handles Downloader.FileDownloadFailed
    End Sub

    Private Sub downloader_Completed(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.Completed
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        'press values into StatusBar

        pStatusBar = m_pApp.StatusBar
        ' Shows the completion message and hides the bar after the last file.
        pStatusBar.Message(0) = "Completed " & TilesMeta2.Name
        pStepProg = pStatusBar.ProgressBar
        pStepProg.Hide()

    End Sub

    Private Sub downloader_CancelRequested(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.CancelRequested

    End Sub
    Private Sub downloader_Canceled(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.Canceled

    End Sub

    Private Sub Downloader_Stopped(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.Stopped

    End Sub

#End Region


    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Only this overload sets frmParent, which UpdateTable needs. Assigning a Form to the
    ''' frmTilesOnLine field converts it at run time, so any other form type raises an
    ''' InvalidCastException.
    ''' </summary>
    Public Sub New(ByVal fromForm As Form)
        MyBase.New()

        frmParent = fromForm
    End Sub

    ''' <summary>
    ''' Sets only the map, which is enough for FindExistRCLayer. Init later replaces it with the
    ''' document's FocusMap.
    ''' </summary>
    Public Sub New(ByRef pMap As IMap)
        MyBase.New()

        m_pMap = pMap
    End Sub
End Class
'End of clsTilesTable.cls file
