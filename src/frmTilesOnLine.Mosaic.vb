' Implements the mosaic side of the tile-layer form. The user draws an area with an envelope tool
' and picks an output raster. cmdMosaic_Click then fills a tile table for the first checked layer
' at the chosen level and either stops there or builds a raster from the saved tile files. The
' form fields pUserEnvelope, pTilesTable, s_OutRaster, s_OutPath, s_Format and m_pOutWs carry
' state between these handlers, so the envelope and output name must be set before mosaicking.
' PopulateRasterArr opens the tile files and ConvertToRGB2 turns PNG tiles into RGB rasters; the
' result is then saved as a new mosaic or loaded into an existing dataset.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports System.IO

Partial Friend Class frmTilesOnLine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stops the downloader of every listed layer, checked or not; On Error Resume Next lets the
    ''' loop go on past any entry whose call fails, such as an empty slot in aRCTileLayer.
    ''' </summary>
    Private Sub cmdStopDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error Resume Next
        Dim n As Integer
        For n = 0 To Me.lstLayers.Items.Count - 1
            aRCTileLayer(n).StopDownloader()
        Next n
    End Sub

    ''' <summary>
    ''' Sets the form flag bFinishedDisplay when the display reports it has finished drawing;
    ''' nothing in this file sets it back to False.
    ''' </summary>
    Private Sub pDisplayEvents_DisplayFinished(ByVal Display As ESRI.ArcGIS.Display.IDisplay)
        bFinishedDisplay = True
    End Sub

    ''' <summary>
    ''' A right-click selects the item under the pointer, so later actions on the selection act on
    ''' the clicked layer.
    ''' </summary>
    Private Sub lstLayers_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstLayers.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim n As Integer = Me.lstLayers.IndexFromPoint(e.X, e.Y)
            ' IndexFromPoint returns -1 when the pointer is not over an item, and then the
            ' selection is left alone.
            If n >= 0 Then Me.lstLayers.SetSelected(n, True)
        End If
    End Sub

    ''' <summary>
    ''' Arms the envelope tool in three steps: it finds a toolbar by UID, looks the tool up on that
    ''' toolbar, adding it if absent, and makes it the current ArcMap tool. Each step shows its own
    ''' message box and stops on failure.
    ''' </summary>
    Private Sub cmdGetEnvelope_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetEnvelope.Click
        Dim pMxDoc As IMxDocument
        Dim pCmdBars As ICommandBars
        Dim pFocusMap As IMap
        Dim pCmdUIDEnv As ESRI.ArcGIS.esriSystem.UID
        Dim pCmdBar As ICommandBar

        pMxDoc = pApp.Document
        pFocusMap = pMxDoc.FocusMap
        pCmdBars = pApp.Document.CommandBars

        'find tooolbar
        pCmdUIDEnv = New UID
        Try
            pCmdUIDEnv.Value = "{81b61ee2-67d0-4391-b5ea-a065753f6112}" ' Editor_toolbar
        Catch ee As Exception
            VB.MsgBox("cmdGetEnvelope_Click: error set tollbar UID")
            Exit Sub
        End Try

        Try
            pCmdBar = pCmdBars.Find(pCmdUIDEnv)
        Catch ee As Exception
            VB.MsgBox("cmdGetEnvelope_Click: error find  tollbar")
            Exit Sub
        End Try
        If pCmdBar Is Nothing Then
            VB.MsgBox("cmdGetEnvelope_Click: error tollbar not found")
            Exit Sub
        End If

        'find tool

        Try
            pCmdUIDEnv = New UID
            pCmdUIDEnv.Value = "{0b98e09b-0852-4b48-b52c-4de4f85ff8f4}"
        Catch ee As Exception
            VB.MsgBox("cmdGetEnvelope_Click: error set EnvelopeTool UID")
            Exit Sub
        End Try

        Try
            ' Find with False searches only this toolbar's items; when the tool is not on it, Add
            ' puts it there so the item exists before it is made current.
            pCommandItem = pCmdBar.Find(pCmdUIDEnv, False)
            If pCommandItem Is Nothing Then
                pCommandItem = pCmdBar.Add(pCmdUIDEnv)
            End If

        Catch ee As Exception
            VB.MsgBox("cmdGetEnvelope_Click: error find EnvelopeTool")
            Exit Sub
        End Try


        Try
            ' Keeping the command in ToolEnvelope wires its EnvelopeIsDone event to
            ' EnvelopeTool_EnvelopeIsDone below.
            ToolEnvelope = pCommandItem.Command '0b98e09b-0852-4b48-b52c-4de4f85ff8f4
            pApp.CurrentTool = pCommandItem

        Catch ee As Exception
            VB.MsgBox("cmdGetEnvelope_Click: error set EnvelopeTool")
        End Try

    End Sub

    ''' <summary>
    ''' Receives the drawn geometry from the envelope tool and stores its envelope as pUserEnvelope,
    ''' which cmdMosaic_Click requires; a Nothing geometry clears it and sets the four coordinate
    ''' boxes to 0.
    ''' </summary>
    Private Sub EnvelopeTool_EnvelopeIsDone(ByVal sender As Object, ByVal e As System.EventArgs, ByRef pGeom As ESRI.ArcGIS.Geometry.IGeometry) Handles ToolEnvelope.EnvelopeIsDone

        If Not pGeom Is Nothing Then
            pUserEnvelope = pGeom.Envelope
            Dim pEnv As IEnvelope = pGeom.Envelope
            Me.txtXmin.Text = pEnv.XMin
            Me.txtXmax.Text = pEnv.XMax
            Me.txtYmin.Text = pEnv.YMin
            Me.txtYmax.Text = pEnv.YMax
            pEnv = Nothing
        Else
            pUserEnvelope = Nothing
            Me.txtXmin.Text = 0
            Me.txtXmax.Text = 0
            Me.txtYmin.Text = 0
            Me.txtYmax.Text = 0
        End If
        ' Turning on the bounding-box option and refreshing only the foreground phase redraws the
        ' frame without redrawing the map layers.
        Me.chkShowBBox.Checked = True
        Me.pAV.PartialRefresh(esriViewDrawPhase.esriViewForeground, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Asks for the output raster with a save dialog limited to raster datasets and fills
    ''' s_OutRaster, s_OutPath, s_Extension and s_Format from the choice; a canceled dialog leaves
    ''' them unchanged.
    ''' </summary>
    Private Sub cmdMosaicFile_Click(sender As Object, e As EventArgs) Handles cmdMosaicFile.Click
        On Error GoTo L0

        Dim pGxDialog As IGxDialog = New GxDialogClass()

        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "Specify an Output Raster Dataset"
        Dim pGxFilter As IGxObjectFilter = New GxFilterRasterDatasets()

        Dim pGxFilterColl As IGxObjectFilterCollection = pGxDialog
        pGxFilterColl.AddFilter(pGxFilter, True)
        Dim pName As IName

        If pGxDialog.DoModalSave(Me.Handle.ToInt32) Then
            Me.s_OutRaster = pGxDialog.Name
            Me.s_OutPath = pGxDialog.FinalLocation.FullName
            Me.txtOutRaster.Text = IO.Path.Combine(Me.s_OutPath, Me.s_OutRaster)
            Me.s_Extension = IO.Path.GetExtension(Me.s_OutRaster)
            ' GetFormatFromExt maps the extension to a format name; an empty result means the
            ' extension is not accepted, so all output fields are cleared and the choice is
            ' discarded.
            Me.s_Format = GetFormatFromExt(Me.s_Extension)
            If Me.s_Format = "" Then ' не обновляем существующий если указано неверное расширение в существующем растре
                Me.s_OutRaster = ""
                Me.s_OutPath = ""
                Me.s_Extension = ""
                Me.txtOutRaster.Text = ""
                pName = Nothing
                pGxFilterColl = Nothing
                pGxFilter = Nothing
                pGxDialog = Nothing
                Exit Sub
            End If
            pName = pGxDialog.FinalLocation.InternalObjectName
            ' Opens the chosen location as the workspace later used by SaveAs; when this succeeds
            ' the format becomes "SDR", replacing the one derived from the extension.
            Me.m_pOutWs = pName.Open


            If Not (Me.m_pOutWs Is Nothing) Then
                Me.s_Format = "SDR"
            End If
        Else
            'вроде это условие лишнее
            If pGxDialog.ReplacingObject Then
            Else
                'это не исключительная ситуация
                'возможно, пользователь просто отказался от указаний выходного датасета
            End If
        End If
        pGxDialog = Nothing
        pGxFilterColl = Nothing
        pGxFilter = Nothing
        pName = Nothing
        ' Activate returns focus to this form after the modal dialog closes.
        Me.Activate()
        Exit Sub
' Any failure in the dialog or the workspace open lands here and is only reported.
L0:
        MsgBox("Failed to select output raster dataset")
    End Sub


    ''' <summary>
    ''' Downloads tiles for the chosen envelope and level and, unless download-only is checked,
    ''' mosaics them into the output raster. Runtime errors go to L1, which reports them and falls
    ''' through to the cleanup at L0; failed checks either exit directly or jump to L0.
    ''' </summary>
    Private Sub cmdMosaic_Click(sender As Object, e As EventArgs) Handles cmdMosaic.Click
        On Error GoTo L1
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim n, i As Integer
        Dim pOutDS As IRasterDataset
        Dim arrRasters() As IRaster    'массив команды PxParams.RasterArray
        Dim arrRDatasets() As IRasterDataset
        Dim pOutMosRaster As MosaicRaster
        Dim pMosRasters As IRasterCollection
        Dim pMosRProps As IRasterProps
        Dim pMosRaster As IRaster
        Dim pSaveAs As ISaveAs
        Dim pRLoader As RasterLoader
        Dim pRasterArray As IArray
        Dim pRL As RasterLayer
        Dim pRR As IRasterRenderer
        Dim preStr As IRasterStretch2
        Dim pRasterRGBRenderer As IRasterRGBRenderer
        If Me.lstLayers.CheckedItems.Count = 0 Then 'ни одного растра для мозаики
            Me.sMsg = "нет ни одного включенного слоя"
            VB.MsgBox(Me.sMsg, MsgBoxStyle.Information)
            Exit Sub
        End If
        If pUserEnvelope Is Nothing Then
            Me.sMsg = "не выбрана рамка для операции"
            VB.MsgBox(Me.sMsg, MsgBoxStyle.Information)
            GoTo L0
        End If
        Dim bWasRangeChanged As Boolean
        ' Only the first checked layer is processed, because the loop ends with Exit For; n keeps
        ' that layer's index and is used later to project the clip envelope.
        For i = 0 To Me.lstLayers.CheckedItems.Count - 1
            n = lstLayers.CheckedIndices(i)
            'создаем таблицу объектов из сохраненных тайлов, захвативших указаный экстент
            pTilesTable = New clsTilesTable(Me)

            ' Clamps the level to the layer's zMin..zMax range; with zMin 3, zMax 17 and a chosen
            ' level of 19, the level becomes 17 and the user must confirm continuing with it.
            If Me.UpDownLevel.Value < aMeta2(n).zMin Then
                UpDownLevel.Value = aMeta2(n).zMin
                bWasRangeChanged = True
            ElseIf Me.UpDownLevel.Value > aMeta2(n).zMax Then
                UpDownLevel.Value = aMeta2(n).zMax
                bWasRangeChanged = True
            End If
            If bWasRangeChanged Then
                sMsg = "для слоя " & Me.lstLayers.Items(n).ToString & " доступны уровни от " & aMeta2(n).zMin & " до " & aMeta2(n).zMax & vbCrLf & _
                "Установлено значение " & Me.UpDownLevel.Value & vbCrLf & _
                "Продолжить с исправленным значением: " & Me.UpDownLevel.Value & " ?"
                If MsgBox(sMsg, MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            Me.cmdMosaicStopDownload.Visible = True
            Me.lblMosaicMsg.Text = "Download rasters"
            ' Init fills pTilesTable with the tiles covering pUserEnvelope at this level, and the
            ' stop button shown around it lets the user halt the download.
            pTilesTable.Init(aMeta2(n), Me.UpDownLevel.Value, pUserEnvelope, pApp)
            Me.lblMosaicMsg.Text = ""
            Me.cmdMosaicStopDownload.Visible = False

            Exit For
        Next


        If pTilesTable Is Nothing Then
            Me.sMsg = "нет ни одного включенного слоя"
            VB.MsgBox(Me.sMsg, MsgBoxStyle.Information)
            Exit Sub
        End If

        ' RowCount with Nothing counts every row; an empty table means no tile was found or
        ' downloaded for the envelope.
        If pTilesTable.Table.RowCount(Nothing) = 0 Then 'ни одного растра для мозаики
            Me.sMsg = "нет растров для мозаики"
            VB.MsgBox(Me.sMsg, MsgBoxStyle.Information)
            GoTo L0
        End If

        ' In download-only mode the work ends once the tiles are fetched.
        If chkJustUpload.Checked Then
            Exit Sub
        End If


        If Len(Me.s_OutRaster) < 1 Then ' нет выходного имени
            Me.sMsg = "Не введено имя нового растра"
            VB.MsgBox(Me.sMsg)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If
        Dim pExistingRD As IRasterDataset
        ' The dataset is opened only to learn whether the output already exists; the combine
        ' option must agree with that, as the two checks below enforce.
        pExistingRD = basMosaicRaster.OpenRasterDataset(Me.s_OutPath, Me.s_OutRaster, True) ' если растр уже есть, то сохраняем его, чтоб добавить к нему новые блоки

        If Me.chkCombine.Checked = False And Not pExistingRD Is Nothing Then
            sMsg = "Растр мозаики существует" & vbCrLf & _
                    " - выберите новый или " & vbCrLf & _
                    " - удалите его самостоятельно или" & vbCrLf & _
                    " - отметьте <объединить с существующим>" & vbCrLf & _
                    "   (при этом растр не должен быть открыт в проекте)"

            MsgBox(sMsg)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If

        If Me.chkCombine.Checked = True And pExistingRD Is Nothing Then
            sMsg = "Растр мозаики НЕ существует или его не удается открыть" & vbCrLf & _
                    " - выберите существующий или " & vbCrLf & _
                    " - снимите отметку <объединить с существующим>" & vbCrLf & _
                    "   (новый растр будет создан)"

            MsgBox(sMsg)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If

        ' In combine mode the existing dataset becomes the target of RasterLoader further down.
        If Me.chkCombine.Checked = True And Not pExistingRD Is Nothing Then
            pOutDS = pExistingRD
        End If

        pExistingRD = Nothing

        'ограничение демо-версии
        Dim limNum As Integer = 50
        ' New-raster path: tiles are appended to an in-memory MosaicRaster, optionally clipped,
        ' and written with SaveAs.
        If Me.chkCombine.Checked = False Then 'создание нового выходного растра

            pOutMosRaster = New MosaicRaster
            pMosRasters = pOutMosRaster
            If PopulateRasterArr(Me.pTilesTable, arrRasters, arrRDatasets) Then ' собираем массив растров для загрузки
                ' Tiles with a PNG extension are replaced by RGB rasters made from their colormaps
                ' before they are mosaicked.
                If Me.pTilesTable.TilesMeta.FileExt.ToUpper = "PNG" Then
                    If Not ConvertToRGB2(arrRasters, arrRDatasets) Then
                        sMsg = "Ошибка конвертации png файлов из colormap в RGB"
                        MsgBox(sMsg)
                        GoTo L0
                    End If
                End If
                For i = 0 To UBound(arrRasters)
                    ' With limNum 50 the loop exits when i reaches 51, so only array entries 0
                    ' through 50 (51 rasters) are used; a limNum of 0 would lift the limit.
                    If limNum > 0 And i > limNum Then
                        Exit For
                    End If
                    If Not arrRasters(i) Is Nothing Then

                        pMosRasters.Append(arrRasters(i))  'аппенд поочередно -- очень долго
                    End If
                Next
            Else
                sMsg = "Ошибка загрузки растов"
                MsgBox(sMsg)
                GoTo L0
            End If


            ' MT_LAST lets the last appended raster win where tiles overlap, and nearest-neighbour
            ' resampling keeps tile pixel values unchanged.
            pOutMosRaster.MosaicOperatorType = rstMosaicOperatorType.MT_LAST
            pMosRaster = pOutMosRaster
            pMosRProps = pOutMosRaster
            pMosRaster.ResampleMethod = rstResamplingTypes.RSP_NearestNeighbor

            If Me.m_pOutWs Is Nothing Then
                Me.m_pOutWs = SetRasterWorkspace(Me.s_OutPath)
            End If


            'пытаемся обрезать растр если есть рамка

            If Me.chkClip.Checked Then

                Dim pRGeomProc As RasterGeometryProc
                pRGeomProc = New RasterGeometryProc
                ' The envelope is projected into the layer's spatial reference and snapped outward
                ' to the tile resolution before clipping, so the clip edges fall on pixel
                ' boundaries.
                pUserEnvelope.Project(Me.aMeta2(n).pSR)
                Call SnapEnvelope(pUserEnvelope, Me.pTilesTable.Resolution)
                pRGeomProc.Clip(pUserEnvelope, pOutMosRaster)
            End If

            pSaveAs = pOutMosRaster
            ' A format that cannot be saved is reported, and no raster is written.
            If Not pSaveAs.CanSaveAs(s_Format) Then
                sMsg = "Формат " & s_Format & " не поддерживается для сохранения мозаики"
                MsgBox(sMsg)
                GoTo L0
            Else
                pOutDS = pSaveAs.SaveAs(Me.s_OutRaster, Me.m_pOutWs, Me.s_Format)
                ' Workspace types that compare below esriRemoteDatabaseWorkspace, meaning
                ' file-system and local-database ones, also get a world file for the saved raster.
                If Me.m_pOutWs.Type < ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    'wfe для растров файловой системы
                    Dim pWFE As ESRI.ArcGIS.DataSourcesRaster.IWorldFileExport = pOutDS
                    pWFE.Write()
                    pWFE = Nothing
                End If
            End If
        Else 'обновление существующего растра

            ' Update path: RasterLoader loads the tile rasters into the existing dataset pOutDS
            ' using the last-raster colormap mode.
            pRLoader = New RasterLoader
            pRasterArray = New Esri.ArcGIS.esriSystem.Array
            If PopulateRasterArr(Me.pTilesTable, arrRasters, arrRDatasets) Then ' собираем массив растров для загрузки
                If Me.pTilesTable.TilesMeta.FileExt.ToUpper = "PNG" Then
                    If Not ConvertToRGB2(arrRasters, arrRDatasets) Then
                        sMsg = "Ошибка конвертации png файлов из colormap в RGB"
                        MsgBox(sMsg)
                        GoTo L0
                    End If
                End If
                For i = 0 To UBound(arrRasters)
                    If limNum > 0 And i > limNum Then
                        Exit For
                    End If
                    pRasterArray.Add(arrRasters(i))
                Next
            Else
                sMsg = "Ошибка загрузки растов"
                MsgBox(sMsg)
                GoTo L0
            End If
            ' Resume Next makes a LoadRasters failure set Err instead of jumping to L1, so it can
            ' be reported with its own message; the L1 handler is restored afterwards.
            On Error Resume Next
            pRLoader.MosaicColormapMode = rstMosaicColormapMode.MM_LAST
            pRLoader.LoadRasters(pOutDS, pRasterArray)
            If Err.Number Then
                sMsg = "Ошибка добавления блоков к существующему растру" & vbCrLf & "проверьте не открыт ли он в проекте"
                MsgBox(sMsg, MsgBoxStyle.Exclamation)
                GoTo L0
            End If

            On Error GoTo L1
        End If


        ' Adds the result to the map as a layer; its renderer is used as an RGB renderer and its
        ' stretch is turned off so tile colours show as stored.
        If Me.chkAddToTOC.Checked Then

            pRL = New RasterLayer
            pMosRaster = pOutDS.CreateDefaultRaster()
            pRL.CreateFromRaster(pMosRaster)
            pRR = pRL.Renderer
            pRasterRGBRenderer = pRR
            preStr = pRasterRGBRenderer
            preStr.StretchType = esriRasterStretchTypesEnum.esriRasterStretch_None

            pMap.AddLayer(pRL)
            pMxDoc.ActiveView.Refresh()
        End If

        Dim sLimText As String = ""
        sLimText = vbCrLf & "лимит для демоверсии - " & limNum & " тайлов"
        Me.sMsg = "мозаика создана" & sLimText
        Me.lblMosaicMsg.Text = Me.lblMosaicMsg.Text & vbCrLf & Me.sMsg

        ' Success also passes through L0 so the cursor is restored and references are released.
        GoTo L0

L1:
        GeneralError(c_sModuleFileName, "cmdMosaic_Click", Err.GetException, Err.GetException.StackTrace)
L0:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        pRL = Nothing
        pMosRaster = Nothing
        pMosRasters = Nothing
        pSaveAs = Nothing
        pOutDS = Nothing
        pMosRProps = Nothing
        pOutMosRaster = Nothing
        pRLoader = Nothing
        pRasterArray = Nothing
        pRR = Nothing
        pRasterRGBRenderer = Nothing
        ' ReDim to a single element drops the references to the tile rasters and datasets.
        ReDim arrRDatasets(0)
        ReDim arrRasters(0)
    End Sub


    ''' <summary>
    ''' Opens each tile file named in the Image field of the tile table and returns parallel arrays
    ''' of rasters and their datasets, growing both by one per opened file so they hold no gaps.
    ''' Missing files and files that fail to open are skipped. Returns True once every row is read;
    ''' any other error reaches L1, is reported, and leaves the result False.
    ''' </summary>
    Private Function PopulateRasterArr(ByRef pTilesTable As clsTilesTable, _
                        ByRef arrRasters() As IRaster, _
                        ByRef arrRDatasets() As IRasterDataset) As Boolean
        On Error GoTo L1
        Dim nRow As Long
        Dim nCount As Long
        Dim pTable As ITable = pTilesTable.Table
        Dim pCur As ICursor = pTable.Search(Nothing, False)
        Dim pRow As IRow
        Dim rasterName As String
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pRDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pRasterWs As IRasterWorkspace
        With Me.MosaicProgressBar
            .Minimum = 0
            ' Maximum is the row count less one because the bar is set to the row index before the
            ' index advances; with 10 rows the bar runs 0 to 9.
            .Maximum = IIf(pTable.RowCount(Nothing) = 0, 0, pTable.RowCount(Nothing) - 1)
            .Value = 0
        End With
        Me.lblMosaicMsg.Text = "Open rasters"
        Me.lblMosaicMsg.Refresh()

        pRow = pCur.NextRow
        While Not pRow Is Nothing
            rasterName = pRow.Value(pRow.Fields.FindField("Image"))
            If System.IO.File.Exists(rasterName) Then
                ' While a tile is being opened, errors jump to L0 and skip that tile instead of
                ' failing the whole call.
                On Error GoTo L0
                pRDataset = basMosaicRaster.OpenRasterDataset(System.IO.Path.GetDirectoryName(rasterName), System.IO.Path.GetFileName(rasterName), True)
                pRaster = pRDataset.CreateDefaultRaster()


                On Error GoTo L1
                ReDim Preserve arrRasters(nCount)
                ReDim Preserve arrRDatasets(nCount)
                arrRasters(nCount) = pRaster
                arrRDatasets(nCount) = pRDataset
                nCount += 1
            End If
L0:
            ' Ends a skipped tile's error, so the next tile that fails is skipped too.
            On Error GoTo -1
            On Error GoTo L1
            Err.Clear()
            Me.MosaicProgressBar.Value = nRow

            Me.MosaicProgressBar.Refresh()
            pRow = pCur.NextRow
            nRow += 1

        End While
        ' The success path also runs the cleanup at L1, but Err.Number is then 0, so nothing is
        ' reported.
        PopulateRasterArr = True
L1:
        Me.MosaicProgressBar.Value = 0
        Me.lblMosaicMsg.Text = ""
        Me.lblMosaicMsg.Refresh()
        pRDataset = Nothing
        pRasterWs = Nothing
        If Err.Number Then GeneralError(c_sModuleFileName, "PopulateRasterArr", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' Replaces each raster with an RGB raster built from the colormap of the dataset at the same
    ''' index, so both arrays must be the same length. A failure reports the error and returns
    ''' False, leaving earlier entries already converted.
    ''' </summary>
    Private Function ConvertToRGB2(ByRef pRaster() As IRaster, ByRef pRDatasets() As IRasterDataset) As Boolean
        On Error GoTo L0
        Dim c
        For c = 0 To UBound(pRDatasets)
            pRaster(c) = CreateRGBFromColormap(pRDatasets(c))
        Next
        ConvertToRGB2 = True
        Exit Function
L0:
        GeneralError(c_sModuleFileName, "ConvertToRGB2", Err.GetException, Err.GetException.StackTrace)
        ConvertToRGB2 = False
    End Function

    ''' <summary>
    ''' Keeps the level within the range of the first checked layer and tells the user when it had
    ''' to change it.
    ''' </summary>
    Private Sub UpDownLevel_ValueChanged(sender As Object, e As EventArgs) Handles UpDownLevel.ValueChanged
        Dim bWasRangeChanged As Boolean
        Dim iMeta As Integer
        Dim n As Integer
        For n = 0 To Me.lstLayers.CheckedItems.Count - 1
            iMeta = Me.lstLayers.CheckedIndices(n)
            If Me.UpDownLevel.Value < aMeta2(iMeta).zMin Then
                ' Setting Value here raises ValueChanged again; that nested call finds the value
                ' in range and changes nothing.
                UpDownLevel.Value = aMeta2(iMeta).zMin
                bWasRangeChanged = True
            ElseIf Me.UpDownLevel.Value > aMeta2(iMeta).zMax Then
                UpDownLevel.Value = aMeta2(iMeta).zMax
                bWasRangeChanged = True
            End If
            Exit For
        Next
        ' When no layer is checked the loop does not run and no message is shown.
        If bWasRangeChanged Then

            sMsg = "для слоя " & Me.lstLayers.Items(iMeta).ToString & " доступны уровни от " & aMeta2(iMeta).zMin & " до " & aMeta2(iMeta).zMax
            MsgBox(sMsg)
        End If
    End Sub

    ''' <summary>
    ''' Stops the download of the current tile table and hides the button; before any table exists
    ''' the click does nothing.
    ''' </summary>
    Private Sub cmdMosaicStopDownload_Click(sender As Object, e As EventArgs) Handles cmdMosaicStopDownload.Click
        If Not pTilesTable Is Nothing Then
            pTilesTable.StopDownloader()
            CType(sender, Button).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Widens the envelope outward to multiples of dRes. With dRes 10, XMin 123 becomes 120 and
    ''' XMax 157 becomes 160; a maximum already on the grid, such as 150, still grows to 160. Int
    ''' rounds down, so negative minimums also move outward: -123 becomes -130. A resolution of 0 or
    ''' less leaves the envelope unchanged.
    ''' </summary>
    Private Sub SnapEnvelope(ByRef pEnv As IEnvelope, ByVal dRes As Double)
        If dRes > 0 Then
            pEnv.XMin = Int(pEnv.XMin / dRes) * dRes
            pEnv.YMin = Int(pEnv.YMin / dRes) * dRes
            pEnv.XMax = (Int(pEnv.XMax / dRes) + 1) * dRes
            pEnv.YMax = (Int(pEnv.YMax / dRes) + 1) * dRes
        End If
    End Sub

    ''' <summary>
    ''' Switches the main button caption between download and mosaic to match the download-only
    ''' branch in cmdMosaic_Click.
    ''' </summary>
    Private Sub chkJustUpload_CheckedChanged(sender As Object, e As EventArgs) Handles chkJustUpload.CheckedChanged
        If chkJustUpload.Checked Then
            Me.sMsg = "Скачать"
            Me.cmdMosaic.Text = Me.sMsg
        Else
            Me.sMsg = "Мозаика"
            Me.cmdMosaic.Text = Me.sMsg
        End If
    End Sub


    ''' <summary>
    ''' Stops the downloaders of checked layers only, skipping entries of aRCTileLayer that are
    ''' Nothing, then hides the button.
    ''' </summary>
    Private Sub cmdDownloaderStop_Click(sender As Object, e As EventArgs) Handles cmdDownloaderStop.Click
        Dim n As Integer
        For n = 0 To Me.lstLayers.CheckedItems.Count - 1
            If Not aRCTileLayer(lstLayers.CheckedIndices(n)) Is Nothing Then
                aRCTileLayer(lstLayers.CheckedIndices(n)).StopDownloader()
            End If
        Next n
        CType(sender, Button).Visible = False
    End Sub
End Class
