' Keeps a raster catalog layer in the ArcMap focus map filled with web map tiles for the current
' view, downloading missing tiles on demand. Init builds the spatial reference and the per-level
' resolution and scale tables, picks the current level, turns the view extent into a rectangle of
' tile indices, and creates or reuses the catalog layer. Each change of visible bounds then
' recomputes the level and rectangle, deletes rows of the old level, and runs UpdateTable.
' UpdateTable has AddToRCTable list the missing tiles, StartDownloader queue their URLs, and
' ResumeAfterDownloader check the files, write world files and add table rows. Init must run
' first, because every other member reads the arrays, map references and pRectXY that it fills.
Imports System.IO
Imports System
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports TilesOnLine.clsImgConverter
Imports TilesOnLine.clsImgType
Imports TilesOnLine.Bn.Classes
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel

Public Class clsRCTileLayer
    Implements IDisposable
    ''' <summary>
    ''' Guards Dispose(Boolean) so the release branch runs at most once; the flag is set even when
    ''' disposing is False.
    ''' </summary>
    Protected disposed As Boolean

    ''' <summary>
    ''' Values are distinct powers of two, so they can be combined and tested as bit flags.
    ''' </summary>
    Public Enum TType
        ttGoogle = 1
        ttScanex = 2
        ttVirtualEeath = 4
        ttYandex = 8
        ttYahoo = 16
    End Enum
    ''' <summary>
    ''' Module name passed to GeneralError in every error report from this class.
    ''' </summary>
    Private Const c_sModuleFileName As String = "clsRCTileLayer.cls"

    ''' <summary>
    ''' Public switch: while True, the visible-bounds handler returns at once, so a caller can
    ''' change the extent without reloading tiles.
    ''' </summary>
    Public bSkipMyTransformEvent As Boolean
    ''' <summary>
    ''' Assigning a DisplayTransformation here subscribes VisibleBoundsUpdated, and setting Nothing
    ''' unsubscribes it; StartListening, StopListening and Dispose rely on this.
    ''' </summary>
    Private WithEvents MyTransformEvents As DisplayTransformation
    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pMap As IMap
    Private m_pAV As IActiveView
    Private bRCInUse As Boolean
    ''' <summary>
    ''' Read for proxy settings, tile source, the stop button and ZoomNotInFocus. Only the
    ''' constructor that takes a Form assigns it.
    ''' </summary>
    Private frmParent As frmTilesOnLine
    Private WithEvents m_pMapEvents As Map

    Private pT As ITable
    Private pRasterCatalogLy As IRasterCatalogLayer
    Private pCatalogTable As IRasterCatalogTable
    Private TilesMeta2 As clsMapMetaData
    ''' <summary>
    ''' Current level, used as the index into aRes and aScales and written to the TileZ field of new
    ''' rows.
    ''' </summary>
    Private iZoom As Short
    ''' <summary>
    ''' Level forced by FixZoom; GetZoom uses it in place of the map scale while bIsFixedZoom is
    ''' True.
    ''' </summary>
    Private iFixedZoom As Short
    Private bIsFixedZoom As Boolean
    ''' <summary>
    ''' Indexed by level. Init fills aRes from zMin to zMax + 1 and aScales from zMin to zMax; lower
    ''' slots stay 0.
    ''' </summary>
    Private aRes() As Double
    Private aScales() As Double
    ''' <summary>
    ''' Cached result of HasBBox, taken once in Init.
    ''' </summary>
    Private bHasBBox As Boolean

    ''' <summary>
    ''' Tile index rectangle that covers the view at iZoom. It is all zeros when the view does not
    ''' meet the bounding box, and UpdateTable treats that as "show nothing".
    ''' </summary>
    Private pRectXY As tagRECT
    Private SetCancel As Boolean
    ''' <summary>
    ''' One downloader serves every request. Its file list is cleared for each batch, so a new batch
    ''' waits until CanStart is True.
    ''' </summary>
    Private WithEvents Downloader As FileDownloader = New FileDownloader(False)
    Private pWebProxy As System.Net.IWebProxy
    ''' <summary>
    ''' True after the bounds handler stopped a running download; UpdateTable and
    ''' ResumeAfterDownloader then leave without touching the table.
    ''' </summary>
    Private bWasStopped As Object = False
    Private sMsg As String

    ''' <summary>
    ''' Releases references by clearing the fields and disposing the downloader. On Error Resume
    ''' Next lets the later steps run even if an earlier one raises, and clearing MyTransformEvents
    ''' also detaches the bounds handler.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                On Error Resume Next
                Me.MyTransformEvents = Nothing
                Me.pT = Nothing
                Me.pRasterCatalogLy = Nothing
                Me.pCatalogTable = Nothing
                Me.m_pMapEvents = Nothing
                Me.m_pAV = Nothing
                Me.m_pMap = Nothing
                Me.m_pMxDoc = Nothing
                Me.Downloader.Dispose()
            End If
        End If
        Me.disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Default indexed property, used as obj(level) = True. Both True and False copy the level into
    ''' iZoom, but only True makes GetZoom ignore the map scale.
    ''' </summary>
    Default Public WriteOnly Property FixZoom(ByVal Zoom As Short) As Boolean
        Set(ByVal Value As Boolean)
            bIsFixedZoom = Value
            iFixedZoom = Zoom
            iZoom = Zoom
        End Set
    End Property
    Public ReadOnly Property RCLayer() As IRasterCatalogLayer
        Get
            On Error GoTo ErrorHandler
            RCLayer = pRasterCatalogLy
            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "RCLayer", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property
    Public ReadOnly Property Zoom() As Short
        Get
            On Error GoTo ErrorHandler
            Zoom = iZoom
            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "Zoom", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property
    ''' <summary>
    ''' Scale of the current level. If iZoom is outside the array, the error goes to GeneralError
    ''' and the property returns 0.
    ''' </summary>
    Public ReadOnly Property ZoomScale() As Double
        Get
            On Error GoTo ErrorHandler
            ZoomScale = aScales(iZoom)
            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "ZoomScale", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property
    ''' <summary>
    ''' Scale of any level. Levels below zMin return 0 because those slots are never filled, and
    ''' levels above zMax raise, report, and return 0.
    ''' </summary>
    Public ReadOnly Property ZoomByLevel(ByVal i As Short) As Double
        Get
            On Error GoTo ErrorHandler
            ZoomByLevel = aScales(i)
            Exit Property
ErrorHandler:
            Call GeneralError(c_sModuleFileName, "ZoomByLevel", Err.GetException, Err.GetException.StackTrace)
        End Get
    End Property
    ''' <summary>
    ''' Finds a catalog layer already in the map for this table and workspace, matching names
    ''' without regard to case. The workspace path must be sWS followed by ":{" and "}". For
    ''' example, sWS "WS5" builds the pattern "WS5:{*}", which matches "ws5:{ABC}". Returns Nothing
    ''' when the map has no layers or nothing matches.
    ''' </summary>
    Public Function FindExistRCLayer(ByRef sWS As String, ByRef sT As String) As IRasterCatalogLayer
        On Error GoTo ErrorHandler
        Dim pDS As IDataset
        Dim pUID As IUID = New UID
        Dim pEnumLayer As IEnumLayer
        Dim pLayer As ILayer
        Dim pRasterCatalogLy As IRasterCatalogLayer
        Dim pCatalogTable As IRasterCatalogTable

        FindExistRCLayer = Nothing
        If m_pMap.LayerCount = 0 Then Exit Function

        pUID.Value = "{6CA416B1-E160-11D2-9F4E-00C04F6BC78E}"
        ' The UID narrows the enumeration to one layer interface, and True makes it recurse into
        ' group layers.
        pEnumLayer = m_pMap.Layers(pUID, True)
        pEnumLayer.Reset()
        pLayer = pEnumLayer.Next
        Do Until pLayer Is Nothing
            ' Invalid layers are skipped, so a broken catalog layer is never returned.
            If pLayer.Valid And TypeOf pLayer Is IRasterCatalogLayer Then
                pRasterCatalogLy = pLayer
                pCatalogTable = pRasterCatalogLy.CatalogTable
                pDS = pCatalogTable.Table
                If UCase(pDS.Name) = UCase(sT) And UCase(pDS.Workspace.PathName) Like UCase(sWS) & ":{*}" Then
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
    Public WriteOnly Property Map() As IMap
        Set(ByVal Value As IMap)
            m_pMap = Value
        End Set
    End Property
    ''' <summary>
    ''' Reuses or builds the catalog layer. The workspace and table are named "WS" and "T" plus the
    ''' map ID, so a second Init for the same ID finds the earlier layer instead of adding a
    ''' duplicate.
    ''' </summary>
    Private Sub CreateRCLayer()
        Dim bNewRCLayer As Boolean

        On Error GoTo ErrorHandler
        With Me
            Dim pEnvQuery As IEnvelope
            Dim pEnvGEN As IEnvelopeGEN
            Dim pEnumLayer As clsEnumLayer
            Dim RCLayer As IRasterCatalogLayer

            RCLayer = .FindExistRCLayer("WS" & TilesMeta2.ID, "T" & TilesMeta2.ID)
            If RCLayer Is Nothing Then
                bNewRCLayer = True
                .pT = CreateInMemoryTable("WS" & TilesMeta2.ID, "T" & TilesMeta2.ID)
                ' The view extent, projected into the tile reference, becomes the footprint of the
                ' single seed row written below.
                pEnvQuery = m_pAV.Extent.Envelope
                pEnvQuery.Project(TilesMeta2.pSR)

                Dim sDummyRasterName As String
                ' The seed raster sits in a temp subfolder, named after the tile reference and
                ' extension. A file already there is reused and not rebuilt.
                sDummyRasterName = Path.Combine(Path.GetTempPath, "TilesOnLineTemp") & "\" & TilesMeta2.pSR.Name & "." & TilesMeta2.FileExt
                If Not File.Exists(sDummyRasterName) Then
                    Dim pDummyRasterDataset As IRasterDataset
                    pDummyRasterDataset = .CreateDummyRaster(TilesMeta2.FileExt, _
                                               TilesMeta2.SRNum, TilesMeta2.SRType, TilesMeta2.pSR, sDummyRasterName)
                    ' On success, the dataset's own complete name is stored. If creation returns
                    ' Nothing, the planned path is still written to the seed row.
                    If pDummyRasterDataset IsNot Nothing Then sDummyRasterName = pDummyRasterDataset.CompleteName
                End If
                ' The seed row has tile X 0, Y 0 and level -1, so no real tile can match it.
                PopulateTable(.pT, sDummyRasterName, pEnvQuery.XMin, pEnvQuery.YMin, pEnvQuery.XMax, pEnvQuery.YMax, 0, 0, -1)
                ' The layer is created while the table holds the seed row. Afterwards the empty
                ' QueryFilter, with no where clause, deletes every row, so the layer starts with
                ' no tiles.
                .pRasterCatalogLy = basTables.CreateRCLayer(.pT, TilesMeta2.SRNum, TilesMeta2.pSR)
                .pRasterCatalogLy.Name = TilesMeta2.Name.ToString
                Dim pQyFilter As IQueryFilter
                pQyFilter = New QueryFilter
                .pT.DeleteSearchedRows(pQyFilter)
                Dim pRasterCatalogDisplayProps As IRasterCatalogDisplayProps
                pRasterCatalogDisplayProps = .pRasterCatalogLy
                pRasterCatalogDisplayProps.DrawRastersOnly = True
                ' JPEG tiles are resampled bilinearly; PNG and every other format use nearest
                ' neighbour.
                Select Case TilesMeta2.FileExt
                    Case "jpg"
                        pRasterCatalogDisplayProps.ResamplingType = rstResamplingTypes.RSP_BilinearInterpolation
                    Case "png"
                        pRasterCatalogDisplayProps.ResamplingType = rstResamplingTypes.RSP_NearestNeighbor
                    Case Else
                        pRasterCatalogDisplayProps.ResamplingType = rstResamplingTypes.RSP_NearestNeighbor
                End Select
            Else
                .pT = RCLayer.CatalogTable.Table
                .pRasterCatalogLy = RCLayer
            End If

            ' The rectangle is rebuilt here because this method also runs for a reused layer,
            ' whose table must match the current view.
            .UpdateRectXY(.m_pAV.Extent.Envelope, True)
            pEnvGEN = m_pAV.Extent
            ' Tiles load only when the map is zoomed in at least to the zMin scale or the map has
            ' a bounding box. For example, with a zMin scale of 500000 and a map scale of 1000000
            ' and no box, only the catalog refreshes.
            If (m_pMap.MapScale <= .aScales(TilesMeta2.zMin)) Or Me.HasBBox Then
                .UpdateTable(.pT)
            Else
                .UpdateRCTable(.pT)
            End If
            pEnumLayer = New clsEnumLayer
            If bNewRCLayer Then
                pEnumLayer.add(.pRasterCatalogLy)
                m_pMap.AddLayers(pEnumLayer, True)

                ' If the table ended up empty, the extent read before AddLayers is assigned back
                ' to the view.
                If .pT.RowCount(Nothing) = 0 Then m_pAV.Extent = pEnvGEN
            End If
        End With
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "CreateRCLayer", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' Call order matters here. The spatial reference and level tables must exist before GetZoom,
    ''' GetZoom before UpdateRectXY, the rectangle before CreateRCLayer, and the bounds subscription
    ''' comes last.
    ''' </summary>
    Public Sub Init(ByRef inTilesMeta As clsMapMetaData, ByRef pApp As IApplication)
        On Error GoTo ErrorHandler
        Me.TilesMeta2 = inTilesMeta
        m_pApp = pApp
        Me.m_pMxDoc = pApp.Document
        Me.m_pMap = Me.m_pMxDoc.FocusMap
        Me.m_pAV = m_pMap
        Me.m_pMapEvents = Me.m_pMap
        ' A positive SRNum is read as a projected or geographic code according to SRType. Any
        ' other SRType only shows a message and leaves pSR unset.
        If Me.TilesMeta2.SRNum > 0 Then
            If Me.TilesMeta2.SRType.ToLower = "proj" Then
                Me.TilesMeta2.pSR = SetProjectedCoordSystem(Me.TilesMeta2.SRNum)
            ElseIf Me.TilesMeta2.SRType.ToLower = "geo" Then
                Me.TilesMeta2.pSR = SetGeographicCoordSystem(Me.TilesMeta2.SRNum)
            Else
                sMsg = "Не указана система координат тайлов"
                MsgBox(sMsg)
            End If

        Else
            ' Without a code, the tile type picks the reference; unlisted types fall back to
            ' projected code 102100.
            Select Case Me.TilesMeta2.TilesType
                Case ("GOOGLE"), ("VIRTUALEARTH"), ("YAHOO")
                    Me.TilesMeta2.pSR = basGoogle.CreateDefaultSR("")
                Case ("SCANEX"), ("YANDEX")
                    Me.TilesMeta2.pSR = SetProjectedCoordSystem(Me.TilesMeta2.SRNum)
                Case Else
                    Me.TilesMeta2.pSR = SetProjectedCoordSystem(102100)
            End Select
        End If
        ' aRes needs one slot past zMax because the loop below fills level zMax + 1 too.
        ReDim Me.aRes(Me.TilesMeta2.zMax + 1)
        ReDim Me.aScales(Me.TilesMeta2.zMax)
        Dim i As Short
        For i = Me.TilesMeta2.zMin To Me.TilesMeta2.zMax + 1
            Me.aRes(i) = ResN(i)
        Next i

        For i = Me.TilesMeta2.zMin To Me.TilesMeta2.zMax
            Me.aScales(i) = mapScale(0, i, 6)
        Next i
        ' The box test runs once, so later edits to the TilesMeta2 bounds only take effect after
        ' another Init.
        bHasBBox = Me.HasBBox
        ' Starting at 1 gives GetZoom a previous value to compare against; after GetZoom, the
        ' rectangle is computed for the level it chose.
        iZoom = 1
        GetZoom()
        UpdateRectXY(Me.m_pAV.Extent.Envelope, True)
        Call CreateRCLayer()

        ' Subscribing only after the layer exists means extent changes made while the layer is
        ' created do not fire the handler.
        Me.MyTransformEvents = m_pAV.ScreenDisplay.DisplayTransformation
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "Init", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' True only when all four bounds parse, none is exactly 0, and max exceeds min on both axes.
    ''' For example, "10", "20", "30", "40" passes; any parse error returns False.
    ''' </summary>
    Private Function HasBBox() As Boolean

        Dim ldXmin As Double, ldYmin As Double
        Dim ldXmax As Double, ldYmax As Double
        Dim slkDecimalSeparator As String
        Dim slkDecimalSeparator2 As String
        ' The other separator is swapped for the current culture's one, so "30.5" and "30,5" are
        ' both read.
        slkDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        slkDecimalSeparator2 = IIf(slkDecimalSeparator = ".", ",", ".")
        Try
            With Me.TilesMeta2
                ldXmin = Convert.ToDouble(Replace(.Xmin, slkDecimalSeparator2, slkDecimalSeparator))
                ldYmin = Convert.ToDouble(Replace(.Ymin, slkDecimalSeparator2, slkDecimalSeparator))
                ldXmax = Convert.ToDouble(Replace(.Xmax, slkDecimalSeparator2, slkDecimalSeparator))
                ldYmax = Convert.ToDouble(Replace(.Ymax, slkDecimalSeparator2, slkDecimalSeparator))
            End With
            ' A coordinate of exactly 0 on any side also yields False.
            If ldXmin <> 0 And ldXmax <> 0 And ldYmin <> 0 And ldYmax <> 0 _
            And ldXmax - ldXmin > 0 And ldYmax - ldYmin > 0 Then HasBBox = True
        Catch ex As Exception
            HasBBox = False
        End Try

    End Function
    ''' <summary>
    ''' Snaps the map to the scale of the current level and redraws only the geography phase.
    ''' </summary>
    Private Sub CmdMapScaleToZoom_Click()
        On Error GoTo ErrorHandler
        With Me
            .m_pMap.MapScale = .aScales(.iZoom)
            Me.m_pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
        End With
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "CmdMapScaleToZoom_Click", Err.GetException, Err.GetException.StackTrace)
    End Sub
    Private Sub Class_Terminate_Renamed()
        On Error GoTo ErrorHandler
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "Class_Terminate", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' Runs after every pan or zoom of the display and keeps the table in step with the new view.
    ''' </summary>
    Private Sub MyTransformEvents_VisibleBoundsUpdated(ByVal sender As IDisplayTransformation, ByVal sizeChanged As Boolean) Handles MyTransformEvents.VisibleBoundsUpdated
        On Error GoTo ErrorHandler
        With Me
            ' The form check runs before everything else, so no work is done while the form
            ' reports the zoom as out of focus.
            If frmParent.ZoomNotInFocus Then Exit Sub
            Debug.Print("MyTransformEvents_VisibleBoundsUpdated zoom=" & iZoom)
            If bSkipMyTransformEvent Then Exit Sub

            Dim pOldZoom As Short
            Dim bNewZoom As Boolean

            ' The old level is kept so its rows can be removed by their TileZ value once the level
            ' changes.
            pOldZoom = .iZoom
            ' For a hidden layer nothing is recomputed, so pRectXY and iZoom keep their last
            ' values.
            If Me.pRasterCatalogLy.Visible Then
                ' GetZoom returns True only when it changed iZoom; the rectangle is then rebuilt
                ' at the new level.
                bNewZoom = .GetZoom
                UpdateRectXY(.m_pAV.Extent.Envelope, True)
                If bNewZoom Then
                    Dim qyFilter As IQueryFilter
                    qyFilter = New QueryFilter
                    ' For an old level of 5 this builds "TileZ=5", removing only that level's
                    ' tiles.
                    qyFilter.WhereClause = "TileZ=" & pOldZoom
                    .pT.DeleteSearchedRows(qyFilter)
                    bNewZoom = False
                End If

                ' A running download is stopped and bWasStopped set, so the outer UpdateTable and
                ' ResumeAfterDownloader leave early instead of adding rows for the old extent. The
                ' wait loop then blocks until the downloader can take a new list. The flag is clear
                ' while the update for the new extent runs, then put back for the outer one.
                If m_pMap.MapScale <= Me.aScales(Me.TilesMeta2.zMin) Or Me.bHasBBox Then
                    bWasStopped = False
                    If Downloader.CanStop Then
                        Downloader.Stop()
                        bWasStopped = True
                    End If
                    Do While Not Downloader.CanStart
                        Application.DoEvents()
                    Loop
                    Dim bStopped As Boolean = bWasStopped
                    bWasStopped = False
                    .UpdateTable(.pT)
                    bWasStopped = bStopped
                End If
            End If
        End With
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "MyTransformEvents_VisibleBoundsUpdated", Err.GetException, Err.GetException.StackTrace)
    End Sub
    Private Sub StopListening()
        Me.MyTransformEvents = Nothing
    End Sub
    Private Sub StartListening()
        Me.MyTransformEvents = m_pAV.ScreenDisplay.DisplayTransformation
    End Sub

    ''' <summary>
    ''' Picks the level for the current map scale and returns True only when iZoom changed. A fixed
    ''' level always returns True. It assumes aScales falls as the level rises, and each level
    ''' covers scales at or below its own value and above the next.
    ''' </summary>
    Private Function GetZoom(Optional ByVal iDigits As Integer = 6) As Boolean
        Dim iNewZoom As Integer

        On Error GoTo ErrorHandler
        If bIsFixedZoom = True Then
            Me.iZoom = Me.iFixedZoom
            Return True
        End If
        Dim ldScaleTiles As Double
        Dim ldMapScale As Double
        Dim i As Integer
        ' The fit scale is the scale at which the whole bounding box fills the view, capped at the
        ' zMin scale.
        ldScaleTiles = FitScale()
        ldMapScale = Math.Round(Me.m_pMap.MapScale, iDigits)

        ' Finds the level whose band holds the fit scale. If no band holds it, iNewZoom keeps its
        ' initial 0.
        For i = Me.TilesMeta2.zMin To Me.TilesMeta2.zMax - 1
            If Me.aScales(i) <> 0 And ldScaleTiles <= Me.aScales(i) And ldScaleTiles > Me.aScales(i + 1) Then
                iNewZoom = i
                Exit For
            End If
        Next i

        ' When the view is zoomed out past the fit scale, the level is pinned to the fit level
        ' rather than following the map scale.
        If ldMapScale >= ldScaleTiles Then
            If Me.iZoom <> iNewZoom Then
                Me.iZoom = iNewZoom
                Return True
            End If
            Exit Function
        End If

        ' Scales at or below the zMax scale use zMax. Otherwise the band search applies: with
        ' level scales 500000 and 250000, a map scale of 300000 gives the first level.
        If ldMapScale <= Me.aScales(Me.TilesMeta2.zMax) Then
            If Me.iZoom <> Me.TilesMeta2.zMax Then
                Me.iZoom = Me.TilesMeta2.zMax
                Return True
            End If
        Else
            For i = Me.TilesMeta2.zMin To Me.TilesMeta2.zMax - 1
                If ldMapScale <= Me.aScales(i) And ldMapScale > Me.aScales(i + 1) Then
                    If Me.iZoom <> i Then
                        Me.iZoom = i
                        Return True
                    End If
                End If

            Next i
        End If

        Exit Function
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "GetZoom", Err.GetException, Err.GetException.StackTrace)
    End Function
    ''' <summary>
    ''' Turns an envelope into the tile index rectangle at iZoom. The envelope is cloned before
    ''' projecting, so the caller's extent is not changed, and then clipped to the bounding box when
    ''' asked.
    ''' </summary>
    Private Sub UpdateRectXY(ByRef pEnv As IEnvelope, ByVal bUseBBox As Boolean)

        Dim pEnvQuery As IEnvelope
        Dim pClone As IClone
        Dim pEnvBBox As IEnvelope
        Dim bBBoxError As Boolean

        pEnvQuery = New Envelope
        pClone = pEnv
        bBBoxError = False
        pEnvBBox = pClone.Clone

        pEnvBBox.Project(Me.TilesMeta2.pSR)
        If bUseBBox Then
            Try
                With pEnvQuery
                    .SpatialReference = Me.TilesMeta2.pSR
                    Dim slkDecimalSeparator2 As String
                    Dim slkDecimalSeparator As String
                    slkDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                    slkDecimalSeparator2 = IIf(slkDecimalSeparator = ".", ",", ".")
                    .XMin = Convert.ToDouble(Replace(Me.TilesMeta2.Xmin, slkDecimalSeparator2, slkDecimalSeparator))
                    .XMax = Convert.ToDouble(Replace(Me.TilesMeta2.Xmax, slkDecimalSeparator2, slkDecimalSeparator))
                    .YMin = Convert.ToDouble(Replace(Me.TilesMeta2.Ymin, slkDecimalSeparator2, slkDecimalSeparator))
                    .YMax = Convert.ToDouble(Replace(Me.TilesMeta2.Ymax, slkDecimalSeparator2, slkDecimalSeparator))
                End With
                ' The view is clipped only when the box has size. All-zero bounds leave it
                ' unclipped, and a parse error skips the clip.
                If Not (pEnvQuery.Height = 0 And pEnvQuery.Width = 0) Then pEnvBBox.Intersect(pEnvQuery)
            Catch
                bBBoxError = True
            End Try
        End If
        ' A view that does not meet the box leaves an empty envelope, and the all-zero rectangle
        ' tells UpdateTable to clear the table.
        If pEnvBBox.IsEmpty Then
            pRectXY.Top = 0
            pRectXY.Bottom = 0
            pRectXY.Right = 0
            pRectXY.Left = 0
        Else
            Try
                If UCase(Me.TilesMeta2.TilesType) = "SCANEX" Then
                    ' Each tile type has its own conversion. The "GOOGLE", "YAHOO" and
                    ' "VIRTUALEARTH" helpers get the level plus one, while the others get iZoom
                    ' itself.
                    basTiles.Env2XY(pEnvBBox, Me.iZoom, Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                ElseIf UCase(Me.TilesMeta2.TilesType) = "GOOGLE" Then
                    basGoogle.Env2XY(pEnvBBox, (iZoom + 1), Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                ElseIf UCase(Me.TilesMeta2.TilesType) = "YAHOO" Then
                    basYahoo.Env2XY(pEnvBBox, (iZoom + 1), Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                ElseIf UCase(Me.TilesMeta2.TilesType) = "VIRTUALEARTH" Then
                    basGoogle.Env2XY(pEnvBBox, (iZoom + 1), Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                ElseIf UCase(Me.TilesMeta2.TilesType) = "YANDEX" Then
                    basTiles.Env2XY(pEnvBBox, Me.iZoom, Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                Else
                    basTiles.Env2XY(pEnvBBox, Me.iZoom, Me.aRes(iZoom), Me.TilesMeta2.pSR, pRectXY)
                End If
            Catch ex As Exception
                Call GeneralError(c_sModuleFileName, "UpdateRectXY", ex, ex.StackTrace)
            End Try
        End If
        pEnvQuery = Nothing
        pEnvBBox = Nothing
    End Sub
    ''' <summary>
    ''' Brings the table in line with pRectXY: it adds rows for tiles in view, downloading them if
    ''' needed, removes rows outside the rectangle, and refreshes the catalog.
    ''' </summary>
    Private Sub UpdateTable(ByRef pT As ITable)
        Dim rowCount As Integer

        On Error GoTo ErrorHandler
        Debug.Print("UpdateTable zoom=" & Me.iZoom)
        Dim UploadList As ArrayList = New ArrayList()

        Dim dRes As Double
        dRes = Me.aRes(Me.iZoom)
        ' An all-zero rectangle means nothing is visible, so the empty filter deletes every row.
        If pRectXY.Bottom = 0 And pRectXY.Top = 0 And pRectXY.Left = 0 And pRectXY.Right = 0 Then
            Dim qyFilter As IQueryFilter
            qyFilter = New QueryFilter
            pT.DeleteSearchedRows(qyFilter)
        Else

            ' AddToRCTable receives the rectangle and the tile source; the elements it puts in
            ' UploadList are the tiles downloaded next.
            AddToRCTable(pT, Me.iZoom, dRes, pRectXY.Left, pRectXY.Right, pRectXY.Bottom, pRectXY.Top, _
                        TilesMeta2, UploadList, rowCount, frmParent.eTilesSource, Nothing)

            ' Downloads run only for sources that include the Internet. The DoEvents loop keeps
            ' ArcMap responsive, and it also lets the bounds handler run and set bWasStopped.
            If UploadList.Count > 0 And (frmParent.eTilesSource = frmTilesOnLine.TilesSource.CashAndInternet _
            Or frmParent.eTilesSource = frmTilesOnLine.TilesSource.Internet) Then
                SetCancel = False
                StartDownloader(UploadList, dRes, Me.iZoom)
                Do While Me.Downloader.IsBusy
                    Application.DoEvents()
                Loop
                ResumeAfterDownloader(UploadList, dRes, Me.iZoom)
            End If
            ' After an interrupted download, deletion and refresh are left to the newer
            ' UpdateTable call made by the handler.
            If bWasStopped Then Exit Sub

            ' Rows outside the rectangle are removed. The order of the Top and Bottom arguments
            ' differs by tile type, and "YANDEX" converts its indices first. Other tile types skip
            ' this step.
            If Me.TilesMeta2.TilesType = "SCANEX" Then
                DeleteFromRCTable(pT, _
                pRectXY.Left, pRectXY.Right, pRectXY.Bottom, pRectXY.Top)
            ElseIf Me.TilesMeta2.TilesType = "YANDEX" Then
                DeleteFromRCTable(pT, _
                GetYandexXFromScanex(pRectXY.Left, Me.iZoom), GetYandexXFromScanex(pRectXY.Right, Me.iZoom), _
                GetYandexYFromScanex(pRectXY.Top, Me.iZoom), GetYandexYFromScanex(pRectXY.Bottom, Me.iZoom))
            ElseIf Me.TilesMeta2.TilesType = "GOOGLE" Then
                DeleteFromRCTable(pT, _
                pRectXY.Left, pRectXY.Right, pRectXY.Top, pRectXY.Bottom)
            ElseIf Me.TilesMeta2.TilesType = "VIRTUALEARTH" Then
                DeleteFromRCTable(pT, _
                pRectXY.Left, pRectXY.Right, pRectXY.Top, pRectXY.Bottom)
            ElseIf Me.TilesMeta2.TilesType = "YAHOO" Then
                DeleteFromRCTable(pT, _
                pRectXY.Left, pRectXY.Right, pRectXY.Bottom, pRectXY.Top)
            End If

        End If
        ' Refreshing the catalog table makes the layer draw the rows just added or removed.
        UpdateRCTable(pT)
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "UpdateRectXY", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' Refreshes the catalog table so the layer reflects row changes. It does nothing before a
    ''' layer exists.
    ''' </summary>
    Private Sub UpdateRCTable(ByRef pT As ITable)
        On Error GoTo ErrorHandler
        If pRasterCatalogLy IsNot Nothing Then

            Dim pCatalogTable As IRasterCatalogTable
            pCatalogTable = pRasterCatalogLy.CatalogTable
            pCatalogTable.Update()

        End If
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "UpdateRCTable", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' Builds a 256 by 256 in-memory raster, with three bands for "jpg" and one otherwise, and
    ''' exports it to FullFileName. It returns the exported dataset, or Nothing when the raster or
    ''' export fails.
    ''' </summary>
    Public Function CreateDummyRaster(ByRef sFormat As String, ByRef pcsType As Integer, ByRef sSRType As String, _
                                    ByRef pTileSR As ISpatialReference, ByVal FullFileName As String) As IRasterDataset
        Dim ExportRasterDataset As IRasterDataset
        Dim pTSR As ISpatialReference
        Dim pDummyRaster As IRaster

        On Error GoTo ErrorHandler
        ' pcsType 0 keeps the given reference. Otherwise sSRType must be "proj" or "geo", in any
        ' case.
        If pcsType = 0 Then
            pTSR = pTileSR
        Else
            ' An SRType other than the two handled here shows a message, and pTSR stays Nothing
            ' for the raster below.
            If LCase(sSRType) = "proj" Then
                pTSR = SetProjectedCoordSystem(pcsType)
            ElseIf LCase(sSRType) = "geo" Then
                pTSR = SetGeographicCoordSystem(pcsType)
            Else
                sMsg = "Не определена проекция для временного растра"
                MsgBox(sMsg, MsgBoxStyle.Critical, "CreateDummyRaster")

            End If

        End If
        Dim iDummyBandCount As Integer
        Select Case sFormat
            Case "jpg"
                iDummyBandCount = 3
            Case "png"
                iDummyBandCount = 1
            Case Else
                iDummyBandCount = 1
        End Select
        pDummyRaster = CreateInMemoryRaster(pTSR, iDummyBandCount)

        ExportRasterDataset = Nothing

        If pDummyRaster IsNot Nothing Then

            ExportRasterDataset = ExportRaster(pDummyRaster, _
                                                Path.GetDirectoryName(FullFileName), _
                                                Path.GetFileNameWithoutExtension(FullFileName), _
                                                sFormat, _
                                                False)
        End If

        CreateDummyRaster = ExportRasterDataset

        ExportRasterDataset = Nothing
        pDummyRaster = Nothing
        pTSR = Nothing
        Exit Function
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "CreateDummyRaster", Err.GetException, Err.GetException.StackTrace)
    End Function
    ''' <summary>
    ''' Saves pRaster to sDir under sName and format sFormat, returning the new dataset. An empty
    ''' sDir becomes the temp path, and because sDir is ByRef the caller sees that change. A missing
    ''' folder is created.
    ''' </summary>
    Public Function ExportRaster(ByRef pRaster As IRaster, ByRef sDir As String, ByRef sName As String, ByRef sFormat As String, Optional ByRef bOverwrite As Boolean = False) As IRasterDataset

        Dim pRasterBandCollection As IRasterBandCollection
        Dim pExportRasterDataset As IRasterDataset
        Dim pExportWS As IRasterWorkspace2
        Dim sTempDataDir As String
        Dim sRasterName As String

        On Error GoTo ErrorHandler
        sTempDataDir = ""
        If sDir = "" Then
            sTempDataDir = Path.GetTempPath
            If Len(sTempDataDir) = 0 Then Err.Raise(vbObjectError + 520, "ExportRaster", "не определена системная переменная TMP или TEMP")
            sDir = sTempDataDir
        End If
        If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)

        pExportWS = OpenRasterWorkspace(sDir, False)
        If pExportWS Is Nothing Then Err.Raise(vbObjectError + 522, "ExportRaster", "не удалось открыть рабочую область " & sDir)
        pRasterBandCollection = pRaster

        sRasterName = Path.Combine(sDir, sName & "." & sFormat)
        ' An existing file is deleted first. If it survives the delete, the existing dataset is
        ' opened and returned instead of overwritten.
        If File.Exists(sRasterName) Then
            On Error Resume Next
            Err.Clear()
            File.Delete(sRasterName)
            On Error GoTo ErrorHandler
            If Err.Number = 0 And Not File.Exists(sRasterName) Then
                pExportRasterDataset = pRasterBandCollection.SaveAs(sName & "." & sFormat, pExportWS, sFormat)
                ExportRaster = pExportRasterDataset
            Else
                ExportRaster = pExportWS.OpenRasterDataset(sName & "." & sFormat)
            End If
        Else
            pExportRasterDataset = pRasterBandCollection.SaveAs(sName & "." & sFormat, pExportWS, sFormat)
            ExportRaster = pExportRasterDataset
        End If

CleanUp:
        pExportRasterDataset = Nothing
        pExportWS = Nothing
        Exit Function
' After reporting, execution jumps to CleanUp, which releases references and exits.
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "ExportRaster", Err.GetException, Err.GetException.StackTrace)
        GoTo CleanUp
    End Function
    ''' <summary>
    ''' Creates a raster in the MEM format through the temp-folder workspace: origin 0,0, cell size
    ''' 1, unsigned 8-bit pixels and the given band count.
    ''' </summary>
    Public Function CreateInMemoryRaster(ByRef pSR As ISpatialReference, Optional ByRef numBands As Integer = 1, Optional ByRef Width As Integer = 256, Optional ByRef Height As Integer = 256) As IRaster
        Dim pMemDataset As IRasterDataset
        Dim ppath As String
        Dim pMemRaster As IRaster
        Dim pPnt As IPoint
        Dim pRasterWS As IRasterWorkspace2

        On Error GoTo ErrorHandler
        ppath = ""
        ppath = Path.GetTempPath
        If Len(ppath) = 0 Then Err.Raise(vbObjectError + 520, "CreateInMemoryRaster", "не определена системная временная директория")

        pRasterWS = OpenRasterWorkspace(ppath, False)
        If pRasterWS Is Nothing Then Err.Raise(vbObjectError + 521, "CreateInMemoryRaster", "не удалось открыть рабочую область " & ppath)

        pPnt = New Point
        pPnt.PutCoords(0, 0)
        pMemDataset = pRasterWS.CreateRasterDataset("", "MEM", pPnt, Width, Height, 1, 1, numBands, rstPixelType.PT_UCHAR, pSR, True)
        pMemRaster = pMemDataset.CreateDefaultRaster

        CreateInMemoryRaster = pMemRaster

CleanUp:
        pMemRaster = Nothing
        pMemDataset = Nothing
        pRasterWS = Nothing
        Exit Function
ErrorHandler:
        If Err.Number = -2147220984 Then 'Main Dir or workspace is absent
            MsgBox(Err.Description, MsgBoxStyle.Critical, Err.Source)
        Else
            Call GeneralError(c_sModuleFileName, "CreateInMemoryRaster", Err.GetException, Err.GetException.StackTrace)
        End If
        GoTo CleanUp
    End Function

#Region "Downloading"
    ''' <summary>
    ''' Queues one download per element of UploadList and starts the downloader without waiting. It
    ''' also stores each element's ground rectangle on the element for ResumeAfterDownloader.
    ''' </summary>
    Private Sub StartDownloader(ByRef UploadList As ArrayList, ByRef Res As Double, ByRef iZoom As Short)
        Dim sFullFileName As String
        Dim ix As Short
        Dim TLRB As clsMyType.TLRB
        Dim i As Integer, j As Integer
        Dim arr(,) As String
        Dim ks As Short
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar
        Dim sRequestString, sFileName, sDir As String
        Dim sBaseUrl() As String
        Dim icBaseUrl As Short

        On Error GoTo ErrorHandler
        With Downloader
            .Files.Clear()
            .LocalDirectory = ""
            .SupportsProgress = False

            .IsUseProxy = True
            ' A checked proxy box uses the form's host, port and credentials; otherwise the system
            ' proxy is used with the default credentials.
            If frmParent.chkProxy.Checked Then
                .SetProxy(frmParent.txtProxyHost.Text, CInt(frmParent.txtPort.Text), frmParent.txtLogin.Text, frmParent.txtPassword.Text, frmParent.txtDomain.Text)
            Else
                pWebProxy = System.Net.WebRequest.GetSystemWebProxy()
                pWebProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                .SetProxy(pWebProxy)
            End If
        End With

        '-----Define parameters for this download------------------
        sBaseUrl = TilesMeta2.URLBase
        icBaseUrl = TilesMeta2.URLBaseCount
        arr = TilesMeta2.Params
        ks = TilesMeta2.ParamsCount
        pStatusBar = Me.m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Position = 0
        pStatusBar.ShowProgressBar("Prepare " & TilesMeta2.Name, 0, UploadList.Count - 1, 1, True)

        For i = 0 To UploadList.Count - 1
            pStatusBar.StepProgressBar()
            pStatusBar.Message(0) = "Calculate " & Me.TilesMeta2.Name & " " & CType(UploadList.Item(i), UploadElement).FileName

            ' The ground rectangle helper follows the tile type, and the "GOOGLE", "VIRTUALEARTH"
            ' and "YAHOO" branches pass level plus one.
            If TilesMeta2.TilesType = "SCANEX" Or TilesMeta2.TilesType = "YANDEX" Then
                basTiles.XY2TLRB(CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, _
                iZoom, Res, TLRB)

            ElseIf TilesMeta2.TilesType = "GOOGLE" Or TilesMeta2.TilesType = "VIRTUALEARTH" Then
                basGoogle.XY2TLRB(CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, _
                iZoom + 1, Res, TLRB)

            ElseIf TilesMeta2.TilesType = "YAHOO" Then
                basYahoo.XY2TLRB(CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, _
                iZoom + 1, Res, TLRB)
            Else
                basTiles.XY2TLRB(CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, _
                iZoom, Res, TLRB)
            End If

            sRequestString = ""
            ' Params is read in columns: arr(0, j) is the key, arr(1, j) the literal text written
            ' before the value, and arr(2, j) the fixed value for keys not handled here. For
            ' example, rows X "&x=", Y "&y=", Z "&z=" with X 3, Y 5 and level 4 give
            ' "&x=3&y=5&z=4".
            For j = 0 To ks - 1
                Select Case UCase(arr(0, j))
                    Case ("X")
                        If TilesMeta2.TilesType = "YANDEX" Then
                            sRequestString = sRequestString & arr(1, j) & _
                            GetYandexXFromScanex(CType(UploadList.Item(i), UploadElement).X, iZoom)
                        ElseIf TilesMeta2.TilesType = "VIRTUALEARTH" Then
                            sRequestString = sRequestString & arr(1, j) & _
                                            getVETileQuadKey(CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, iZoom)

                        Else
                            sRequestString = sRequestString & arr(1, j) & _
                            CType(UploadList.Item(i), UploadElement).X
                        End If
                    Case ("Y")
                        If TilesMeta2.TilesType = "YANDEX" Then
                            sRequestString = sRequestString & arr(1, j) & _
                            GetYandexYFromScanex(CType(UploadList.Item(i), UploadElement).Y, iZoom)
                        Else
                            sRequestString = sRequestString & arr(1, j) & _
                            CType(UploadList.Item(i), UploadElement).Y
                        End If
                    Case ("Z")
                        If TilesMeta2.TilesType = "YAHOO" Then
                            sRequestString = sRequestString & arr(1, j) & iZoom + 1
                        Else
                            sRequestString = sRequestString & arr(1, j) & iZoom
                        End If
                    Case ("GALILEO")
                        ' The length of the "Galileo" prefix is (3X + Y) mod 8. For example, X 1
                        ' and Y 2 give 5 and "Galil", and a length of 0 gives an empty string.
                        sRequestString = sRequestString & arr(1, j) & Mid("Galileo", 1, Math.Abs((CType(UploadList.Item(i), UploadElement).X * 3 + CType(UploadList.Item(i), UploadElement).Y) Mod 8))
                    Case Else
                        sRequestString = sRequestString & arr(1, j) & arr(2, j)

                End Select
            Next j

            ' For map IDs that contain this marker, the whole base URL is upper-cased and its host
            ' gets a digit X mod 4 + 4 * (Y mod 4); for example, X 5 and Y 6 give 9.
            If InStr(Me.TilesMeta2.ID.ToUpper, "WIKIMAPIA") > 0 Then
                Dim constBaseUrl As String
                constBaseUrl = sBaseUrl(ix)
                constBaseUrl = Replace(constBaseUrl.ToUpper, ("Http://i.").ToUpper, "Http://i" & Trim(CStr(CType(UploadList.Item(i), UploadElement).X Mod 4 + (CType(UploadList.Item(i), UploadElement).Y Mod 4) * 4)) & ".")
                sFullFileName = constBaseUrl & sRequestString
            Else
                sFullFileName = sBaseUrl(ix) & sRequestString
            End If

            sFileName = CType(UploadList.Item(i), UploadElement).FileName
            sDir = Path.GetDirectoryName(sFileName)
            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            ' An error while adding one entry skips that entry only, so the rest of the batch is
            ' still queued.
            On Error Resume Next
            Downloader.Files.Add(New FileDownloader.FileInfo(sFullFileName, sFileName))
            On Error GoTo ErrorHandler
            ' Base URLs are used in turn: with three bases, the tiles go to 0, 1, 2, 0 and so on.
            ix = IIf(ix + 1 > icBaseUrl - 1, 0, ix + 1)
            CType(UploadList.Item(i), UploadElement).Rect = TLRB
        Next i
        pStatusBar.Message(0) = "Downloader start "
        frmParent.cmdDownloaderStop.Visible = True
        Downloader.Start()
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "StartDownloader", Err.GetException, Err.GetException.StackTrace)
    End Sub
    ''' <summary>
    ''' Public entry for stopping the current batch from outside this class.
    ''' </summary>
    Public Sub StopDownloader()
        Me.Downloader.Stop()
    End Sub
    ''' <summary>
    ''' Runs after a batch finishes. It discards empty or unrecognised files, writes a world file
    ''' and spatial reference for each valid tile, and adds the tile's row to the table. It leaves
    ''' as soon as bWasStopped is True.
    ''' </summary>
    Private Sub ResumeAfterDownloader(ByRef UploadList As ArrayList, ByRef Res As Double, _
                                        ByRef iZoom As Short)
        Dim sName, sWorldFileExt As String
        Dim iFileSizeErrors, i As Integer
        Dim pFileInfo As System.IO.FileInfo
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar
        Dim iImageType As eImageType
        Dim iYaX, iYaY As Integer
        Dim pSR As ISpatialReference
        pStatusBar = Me.m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Position = 0
        pStatusBar.HideProgressBar()

        iFileSizeErrors = 0
        sName = ""

        With Me.TilesMeta2
            sWorldFileExt = GetWorldFileExt(.FileExt)
            pSR = .pSR
        End With
        On Error GoTo ErrorHandler
        For i = 0 To UploadList.Count - 1

            If bWasStopped Then Exit Sub
            sName = CType(UploadList.Item(i), UploadElement).FileName
            ' Any I/O error while checking or deleting a file is counted, and that element is
            ' skipped.
            On Error Resume Next
            pFileInfo = New System.IO.FileInfo(sName)
            If File.Exists(sName) AndAlso pFileInfo.Length = 0 Then
                File.Delete(sName)
            ElseIf File.Exists(sName) Then
                iImageType = basTables.CheckImageType(sName)
                If iImageType = eImageType.itUNKNOWN Then
                    File.Delete(sName)
                End If
            End If
            If Err.Number <> 0 Then
                iFileSizeErrors = iFileSizeErrors + 1
                On Error GoTo ErrorHandler
                Continue For
            End If
            On Error GoTo ErrorHandler
            If File.Exists(sName) Then

                ' A PNG-configured Virtual Earth tile that holds JPEG data gets a "jgw" world
                ' file; every other tile gets the one of its extension.
                If UCase(Me.TilesMeta2.TilesType) = "VIRTUALEARTH" And Me.TilesMeta2.FileExt = "png" _
                And iImageType = eImageType.itJPEG Then sWorldFileExt = "jgw" Else sWorldFileExt = GetWorldFileExt(Me.TilesMeta2.FileExt)
                ' The world file name drops the tile extension's letters, keeps the dot and
                ' appends the world extension. It holds the pixel size and the centre of the
                ' top-left pixel: for L 1000, top 2000 and Res 10, that is 1005 and 1995.
                WriteWorldFile(Mid(sName, 1, Len(sName) - Len(Me.TilesMeta2.FileExt)) & sWorldFileExt, _
                Res, _
                CType(UploadList.Item(i), UploadElement).Rect.L + Res / 2, _
                CType(UploadList.Item(i), UploadElement).Rect.top - Res / 2)
                SetRasterSpatRef(sName, pSR, Me.TilesMeta2.SRAuxName)
                ' Rows store the ground rectangle with tile indices and level; "YANDEX" rows store
                ' converted indices.
                If UCase(Me.TilesMeta2.TilesType) = "YANDEX" Then
                    iYaX = GetYandexXFromScanex(CType(UploadList.Item(i), UploadElement).X, iZoom)
                    iYaY = GetYandexYFromScanex(CType(UploadList.Item(i), UploadElement).Y, iZoom)
                    PopulateTable(Me.pT, CType(UploadList.Item(i), UploadElement).FileName, _
                    CType(UploadList.Item(i), UploadElement).Rect.L, CType(UploadList.Item(i), UploadElement).Rect.bottom, _
                    CType(UploadList.Item(i), UploadElement).Rect.R, CType(UploadList.Item(i), UploadElement).Rect.top, _
                    iYaX, iYaY, iZoom)
                Else
                    PopulateTable(Me.pT, CType(UploadList.Item(i), UploadElement).FileName, _
                    CType(UploadList.Item(i), UploadElement).Rect.L, CType(UploadList.Item(i), UploadElement).Rect.bottom, _
                    CType(UploadList.Item(i), UploadElement).Rect.R, CType(UploadList.Item(i), UploadElement).Rect.top, _
                    CType(UploadList.Item(i), UploadElement).X, CType(UploadList.Item(i), UploadElement).Y, iZoom)
                End If

            End If
        Next i
        ' The stop button is hidden only when the loop ran to the end without being stopped.
        frmParent.cmdDownloaderStop.Visible = False
        Exit Sub
ErrorHandler:
        Call GeneralError(c_sModuleFileName, "ResumeAfterDownloader", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Moves the progress bar to the index of the file now starting and names it in the status bar.
    ''' </summary>
    Private Sub Downloader_FileDownloadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.FileDownloadStarted
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar
        pStatusBar = Me.m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Position = Downloader.CurrentFileNum
        pStatusBar.Message(0) = "Loading " & Me.TilesMeta2.Name & "( ) " & Downloader.CurrentFile.Name
    End Sub
    Private Sub downloader_StateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.StateChanged

    End Sub
    ''' <summary>
    ''' Shows the file name and current speed; On Error Resume Next keeps failures in the status
    ''' text from reaching the downloader.
    ''' </summary>
    Private Sub downloader_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.ProgressChanged
        On Error Resume Next
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar
        pStatusBar = Me.m_pApp.StatusBar
        pStepProgressor = pStatusBar.ProgressBar
        pStatusBar.Message(0) = "Loading " & Me.TilesMeta2.Name & " " & Downloader.CurrentFile.Name & String.Format("  {0}/s", FileDownloader.FormatSizeBinary(Downloader.DownloadSpeed, 2))

    End Sub
    Private Sub downloader_FileDownloadFailed(ByVal sender As Object, ByVal e As System.Exception) Handles Downloader.FileDownloadFailed

    End Sub
    ''' <summary>
    ''' Reports completion and hides the progress bar; the table itself is updated by
    ''' ResumeAfterDownloader.
    ''' </summary>
    Private Sub downloader_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.Completed
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar

        pStatusBar = Me.m_pApp.StatusBar
        pStatusBar.Message(0) = "Completed " & Me.TilesMeta2.Name
        pStepProgressor = pStatusBar.ProgressBar
        pStepProgressor.Hide()

    End Sub
    Private Sub downloader_CancelRequested(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.CancelRequested
    End Sub
    Private Sub downloader_Canceled(ByVal sender As Object, ByVal e As System.EventArgs) Handles Downloader.Canceled
    End Sub
    Private Sub Downloader_Stopped(ByVal sender As Object, ByVal e As EventArgs) Handles Downloader.Stopped
    End Sub

#End Region

    ''' <summary>
    ''' Centres the view on the map's start point X,Y or, if missing, on the middle of the bounding
    ''' box; for Xmin 10 and Xmax 30 the centre X is 20. The point is projected from the tile
    ''' reference to the map reference.
    ''' </summary>
    Public Sub ZoomToLayer(Optional ByVal bZoomToStart As Boolean = False)

        Dim pTileCenter As IPoint
        Dim pEnvelopeGEN As IEnvelopeGEN
        Dim slkDecimalSeparator2 As String
        Dim slkDecimalSeparator As String
        Dim bInitialExtentReady As Boolean

        pTileCenter = New Point
        pEnvelopeGEN = Me.m_pAV.Extent

        slkDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        slkDecimalSeparator2 = IIf(slkDecimalSeparator = ".", ",", ".")
        bInitialExtentReady = False
        Dim iDefaultScale As Integer
        iDefaultScale = CInt(Me.aScales(TilesMeta2.zMin))
        If Len(Trim(Me.TilesMeta2.X)) <> 0 And Len(Trim(Me.TilesMeta2.Y)) <> 0 Then
            pTileCenter.X = CDbl(Replace(Me.TilesMeta2.X, slkDecimalSeparator2, slkDecimalSeparator))
            pTileCenter.Y = CDbl(Replace(Me.TilesMeta2.Y, slkDecimalSeparator2, slkDecimalSeparator))
            bInitialExtentReady = True
        ElseIf Len(Trim(Me.TilesMeta2.Xmin)) <> 0 And Len(Trim(Me.TilesMeta2.Ymin)) <> 0 _
        And Len(Trim(Me.TilesMeta2.Xmax)) <> 0 And Len(Trim(Me.TilesMeta2.Ymax)) <> 0 Then

            pTileCenter.X = CDbl(Replace(Me.TilesMeta2.Xmin, slkDecimalSeparator2, slkDecimalSeparator)) + (CDbl(Replace(Me.TilesMeta2.Xmax, slkDecimalSeparator2, slkDecimalSeparator)) - CDbl(Replace(Me.TilesMeta2.Xmin, slkDecimalSeparator2, slkDecimalSeparator))) / 2
            pTileCenter.Y = CDbl(Replace(Me.TilesMeta2.Ymin, slkDecimalSeparator2, slkDecimalSeparator)) + (CDbl(Replace(Me.TilesMeta2.Ymax, slkDecimalSeparator2, slkDecimalSeparator)) - CDbl(Replace(Me.TilesMeta2.Ymin, slkDecimalSeparator2, slkDecimalSeparator))) / 2
            bInitialExtentReady = True
        End If

        ' The point stays empty when neither set of coordinates is present, and then only a
        ' message is shown.
        If Not pTileCenter.IsEmpty Then
            With Me
                Try
                    pTileCenter.SpatialReference = Me.TilesMeta2.pSR
                    pTileCenter.Project(.m_pMap.SpatialReference)
                    pEnvelopeGEN.CenterAt(pTileCenter)
                    Me.m_pAV.Extent = pEnvelopeGEN
                    ' TilesMeta2.Z is the start level, whose scale is applied.
                    If bZoomToStart And Me.TilesMeta2.Z > 0 Then iDefaultScale = CInt(Me.aScales(Me.TilesMeta2.Z))
                    ' The zMin scale, rounded to an integer, applies unless bZoomToStart is True
                    ' and a start level is set.
                    .m_pMap.MapScale = iDefaultScale
                Catch ex As Exception
                    sMsg = "Ошибка в операции показать всю карту"
                    MsgBox(sMsg & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "операция показать всю карту")
                End Try
            End With
        Else
            sMsg = "В описании карты нет параметров (X,Y) или (Xmin,Ymin,Xmax,Ymax)" & vbNewLine & _
                   "операция показать всю карту невозможна"
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "операция показать всю карту")
        End If

    End Sub
    ''' <summary>
    ''' Centres on the bounding box and scales the current extent to the level that fits the box.
    ''' Without a box it shows a message unless bSilent is True.
    ''' </summary>
    Public Sub ZoomTolayer2(Optional ByRef bSilent As Boolean = False)
        Dim ldFitScale As Double
        Dim ldMapWidth As Double
        Dim ldMapHeight As Double
        Dim iNewZoom As Integer
        Dim pEnv As IEnvelope
        Dim pPt As IPoint
        Dim slkDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim slkDecimalSeparator2 As String = IIf(slkDecimalSeparator = ".", ",", ".")
        If bHasBBox Then
            Try
                ldFitScale = FitScale()
                pPt = New Point
                pPt.SpatialReference = Me.TilesMeta2.pSR
                With Me.TilesMeta2
                    pPt.PutCoords(CDbl(Replace(.Xmin, slkDecimalSeparator2, slkDecimalSeparator)) + (CDbl(Replace(.Xmax, slkDecimalSeparator2, slkDecimalSeparator)) - CDbl(Replace(.Xmin, slkDecimalSeparator2, slkDecimalSeparator))) / 2, _
                                  CDbl(Replace(.Ymin, slkDecimalSeparator2, slkDecimalSeparator)) + (CDbl(Replace(.Ymax, slkDecimalSeparator2, slkDecimalSeparator)) - CDbl(Replace(.Ymin, slkDecimalSeparator2, slkDecimalSeparator))) / 2)
                End With
                pPt.Project(Me.m_pMap.SpatialReference)

                pEnv = Me.m_pAV.Extent
                iNewZoom = Me.TilesMeta2.zMin

                For i As Integer = Me.TilesMeta2.zMin To Me.TilesMeta2.zMax - 1
                    If Me.aScales(i) <> 0 And ldFitScale <= Me.aScales(i) And ldFitScale > Me.aScales(i + 1) Then
                        iNewZoom = i
                        Exit For
                    End If
                Next i

                ' Expanding each side by (ratio - 1) * size / 2 multiplies the extent by the
                ' ratio. For example, with a map scale of 100000, a target of 200000 and a width
                ' of 10 km, each side grows by 5 km, the width becomes 20 km and the scale
                ' doubles.
                ldMapWidth = ((aScales(iNewZoom) / m_pMap.MapScale) - 1) * pEnv.Width / 2
                ldMapHeight = ((aScales(iNewZoom) / m_pMap.MapScale) - 1) * pEnv.Height / 2
                pEnv.Expand(ldMapWidth, ldMapHeight, False)
                pEnv.CenterAt(pPt)
                Me.m_pAV.Extent = pEnv
            Catch ex As Exception
                Call GeneralError(c_sModuleFileName, "ZoomTolayer2", Err.GetException, Err.GetException.StackTrace)
            End Try

        Else
            If Not bSilent Then
                sMsg = "Не определены экстенты карты в ini-файле"
                MsgBox(sMsg, MsgBoxStyle.OkOnly)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns MapScale * max(box width / view width, box height / view height), capped at the zMin
    ''' scale. For example, a box twice as wide as the view at 1:50000 gives 100000. With no box, or
    ''' on any error, it returns the zMin scale.
    ''' </summary>
    Private Function FitScale(Optional ByVal iDigits As Integer = 6) As Double
        Dim ldFitScale As Double
        Dim ldInitScale As Double

        ldFitScale = Double.MaxValue
        ldInitScale = Me.aScales(Me.TilesMeta2.zMin)
        Dim slkDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim slkDecimalSeparator2 As String = IIf(slkDecimalSeparator = ".", ",", ".")
        Try
            If Me.bHasBBox Then
                ' These Long variables hold the widths and heights rounded to whole map units
                ' before the ratios are taken.
                Dim ldX, ldY As Long
                Dim ldScale As Double
                Dim ldXcurr, ldYcurr As Long
                Dim pEnvelope As IEnvelope
                pEnvelope = New Envelope
                pEnvelope.SpatialReference = Me.TilesMeta2.pSR
                pEnvelope.PutCoords(CDbl(Replace(Me.TilesMeta2.Xmin, slkDecimalSeparator2, slkDecimalSeparator)), CDbl(Replace(Me.TilesMeta2.Ymin, slkDecimalSeparator2, slkDecimalSeparator)), _
                                    CDbl(Replace(Me.TilesMeta2.Xmax, slkDecimalSeparator2, slkDecimalSeparator)), CDbl(Replace(Me.TilesMeta2.Ymax, slkDecimalSeparator2, slkDecimalSeparator)))
                pEnvelope.Project(m_pMap.SpatialReference)

                ldXcurr = pEnvelope.Width
                ldYcurr = pEnvelope.Height

                ldX = Me.m_pAV.ScreenDisplay.DisplayTransformation.VisibleBounds.Width
                ldY = Me.m_pAV.ScreenDisplay.DisplayTransformation.VisibleBounds.Height

                ldScale = Math.Max(ldXcurr / ldX, ldYcurr / ldY)
                ldFitScale = Math.Round(Me.m_pMap.MapScale * ldScale, iDigits)
            End If

        Catch ex As Exception

        End Try

        FitScale = Math.Min(ldFitScale, ldInitScale)

    End Function
    ''' <summary>
    ''' Centres on the start point X,Y and applies the scale of start level Z. It needs both
    ''' coordinates, a positive Z and a current level above 0; otherwise it only shows a message.
    ''' </summary>
    Public Sub ZoomToStart()
        Dim pTileCenter As IPoint
        Dim pEnvelopeGEN As IEnvelopeGEN
        Dim slkDecimalSeparator2 As String
        Dim slkDecimalSeparator As String
        Dim iStartZoom As Integer

        pTileCenter = New Point
        pEnvelopeGEN = Me.m_pAV.Extent

        slkDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        slkDecimalSeparator2 = IIf(slkDecimalSeparator = ".", ",", ".")
        If Len(Trim(Me.TilesMeta2.X)) <> 0 And Len(Trim(Me.TilesMeta2.Y)) <> 0 And Me.TilesMeta2.Z > 0 Then
            pTileCenter.X = CDbl(Replace(Me.TilesMeta2.X, slkDecimalSeparator2, slkDecimalSeparator))
            pTileCenter.Y = CDbl(Replace(Me.TilesMeta2.Y, slkDecimalSeparator2, slkDecimalSeparator))
            iStartZoom = Me.TilesMeta2.Z
        End If

        If Not pTileCenter.IsEmpty And Me.Zoom > 0 Then
            With Me
                Try
                    pTileCenter.SpatialReference = Me.TilesMeta2.pSR
                    pTileCenter.Project(.m_pMap.SpatialReference)
                    pEnvelopeGEN.CenterAt(pTileCenter)
                    Me.m_pAV.Extent = pEnvelopeGEN
                    .m_pMap.MapScale = Me.aScales(iStartZoom)
                Catch ex As Exception
                    sMsg = "Ошибка в операции показать начальное положение карты"
                    MsgBox(sMsg & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, _
                    "операция показать  начальное положение карты")
                End Try
            End With
        Else
            sMsg = "В описании карты нет стартовых параметров (X,Y,Z)" & vbNewLine & _
                   "операция показать показать начальное положение карты невозможна"
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "операция показать начальное положение карты")
        End If

    End Sub
    Sub New()
    End Sub
    ''' <summary>
    ''' The only constructor that sets the parent form, which UpdateTable, StartDownloader and the
    ''' bounds handler read.
    ''' </summary>
    Sub New(ByVal fromForm As Form)
        frmParent = fromForm
    End Sub
    ''' <summary>
    ''' Sets only the map; Init replaces it with the focus map of the application.
    ''' </summary>
    Sub New(ByRef pMap As IMap)
        MyBase.New()
        m_pMap = pMap
    End Sub

End Class
