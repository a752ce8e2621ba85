' Loads the tile-service settings from an XML file and manages the online tile layers behind the
' form's checked list inside ArcMap. Each map node in the settings becomes one metadata entry. A
' layer is built lazily the first time its list item is checked, using the metadata at the same
' index, and is stored in aRCTileLayer at that index. The slot is cleared again when the form
' closes or when ArcMap deletes the layer. Zoom levels are indices into aScales, which the search
' code treats as falling from the largest scale to the smallest, and the slider holds each level
' negated. After every view redraw, a caption and an optional bounding box are painted straight
' onto the screen display.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports System.Reflection
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Xml
Partial Friend Class frmTilesOnLine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resolves CashDir and StartUpDir from the Startup section, then turns each maps/map node into
    ''' a clsMapMetaData, growing aMetaReturn by one slot per node. Problems with folders only raise
    ''' message boxes and loading goes on. Any runtime error jumps to ERR_PROC and returns Nothing,
    ''' and aMetaReturn may then be left partly filled.
    ''' </summary>
    Private Function loadINI3(ByVal sIniPath As String, ByRef aMetaReturn() As clsMapMetaData) As Xml.XmlDocument
        On Error GoTo ERR_PROC

        Dim oDoc As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities named in the file.
        oDoc.XmlResolver = Nothing
        oDoc.Load(sIniPath)

        Dim oMeta As clsMapMetaData
        Dim iC2 As Short
        Dim [oN] As Xml.XmlNode
        Dim oNL As Xml.XmlNodeList
        Dim sS As String
        Dim bCreateCashDirFlag As Boolean

        sS = ""
        ' Starting at -1 makes the first map land at index 0, matching the first list item.
        iC2 = -1

        '---------------------------------------------------------------------------------------------
        If Not oDoc Is Nothing Then
            [oN] = oDoc.SelectSingleNode("//Startup/CashDir")
            If [oN] Is Nothing Then
                CashDir = System.IO.Path.GetTempPath
                sMsg = "В ini-файле отсутствует секция CashDir (директория для скачивания тайлов)" & vbCrLf & "установлена директория по-умолчанию "
                MsgBox(sMsg & CashDir)
            Else
                CashDir = [oN].InnerText
                ' A value without a drive prefix is treated as relative to the temp folder and
                ' created if missing. For example, "tiles" becomes the temp path plus "tiles\",
                ' and an empty value becomes the temp path plus "SOL_Images\". A path such as
                ' "D:\Cache" is kept as it is and is not created here.
                If Mid(CashDir, 2, 2) <> ":\" Then
                    If CashDir = "" Then
                        CashDir = System.IO.Path.Combine(System.IO.Path.GetTempPath, "SOL_Images\")
                    Else
                        CashDir = System.IO.Path.Combine(System.IO.Path.GetTempPath, CashDir) & IIf(Strings.Right(CashDir, 1) = "\", "", "\")
                    End If

                    If Not System.IO.Directory.Exists(CashDir) Then System.IO.Directory.CreateDirectory(CashDir)
                End If
            End If
            ' This only warns; loading carries on with whatever CashDir now holds.
            If CashDir = "" Or Not System.IO.Directory.Exists(CashDir) Then
                sMsg = "Корневая директория для хранения скаченных тайлов не определена в ini-файле или не существует "
                MsgBox(sMsg & vbCrLf & "CashDir = " & CashDir, MsgBoxStyle.Critical, "загрузка ini-файла")
            End If
            ' The trailing backslash lets map folders be built below by plain concatenation.
            If Strings.Right(CashDir, 1) <> "\" Then CashDir = CashDir & "\"

            [oN] = oDoc.SelectSingleNode("//Startup/StartUpDir")
            If [oN] Is Nothing Then
                sMsg = "В ini-файле отсутствует секция StartUpDir"
                MsgBox(sMsg)
            Else
                StartUpDir = [oN].InnerText
            End If

            ' A blank StartUpDir falls back to a StartUp folder beside the assembly, but only when
            ' that folder exists.
            If Len(Trim(StartUpDir)) = 0 And System.IO.Directory.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "StartUp\")) Then
                StartUpDir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "StartUp\")
            End If

            If Len(Trim(StartUpDir)) = 0 Or Not System.IO.Directory.Exists(StartUpDir) Then
            End If

            oNL = oDoc.SelectNodes("//maps/map")

            If Not oNL Is Nothing Then
                For Each [oN] In oNL
                    iC2 = iC2 + 1
                    ReDim Preserve aMetaReturn(iC2)
                    oMeta = New clsMapMetaData
                    ' ID and DirOut are read from the metadata object only after its Map node has
                    ' been assigned.
                    oMeta.Map = [oN]
                    aMetaReturn(iC2) = oMeta

                    With aMetaReturn(iC2)
                        bCreateCashDirFlag = False
                        ' Folder rules for DirOut: a blank value becomes CashDir & ID, so with
                        ' CashDir "C:\Cache\" and ID "osm" it is "C:\Cache\osm\". A value without
                        ' a drive prefix such as "sat" becomes "C:\Cache\sat\". An absolute path
                        ' is kept as it is.
                        If Trim(.DirOut) = "" Then
                            .DirOut = CashDir & .ID & "\"
                            bCreateCashDirFlag = True
                        Else
                            If Mid(.DirOut, 2, 2) <> ":\" Then
                                .DirOut = CashDir & .DirOut & "\"
                                bCreateCashDirFlag = True
                            End If
                        End If

                        If Strings.Right(.DirOut, 1) <> "\" Then .DirOut = .DirOut & "\"

                        ' Only folders derived from CashDir are created, and only when CashDir
                        ' itself exists. A missing absolute DirOut produces just a warning.
                        If Not System.IO.Directory.Exists(.DirOut) Then
                            If bCreateCashDirFlag And System.IO.Directory.Exists(CashDir) Then
                                System.IO.Directory.CreateDirectory(.DirOut)
                            Else
                                sMsg = "Директория для хранения скаченных тайлов карты не определена в ini-файле или не существует " & vbCrLf &
                                    "ID карты - " & .ID & vbCrLf &
                                    "DirOut = " & .DirOut
                                MsgBox(sMsg, MsgBoxStyle.Critical, "загрузка ini-файла")
                            End If
                        End If
                        ' Every map receives the same StartUpDir as its CreateLayerDir.
                        .CreateLayerDir = StartUpDir
                    End With
                Next
            Else
                sMsg = "В ini-файле отсутствуют описания карт (maps/map)"
                MsgBox(sMsg)
            End If
        Else
            sMsg = "Ini файл не загрузился"
            MsgBox(sMsg)
        End If

        '----------------------------------------------------------------------------------------------

        Return oDoc

ERR_PROC:
        Return Nothing

    End Function


    ''' <summary>
    ''' Index must be a valid position in aMeta2, the same index as the list item. The new object is
    ''' assigned as the return value before Init runs, so an Init failure is reported through
    ''' GeneralError and the object is still returned.
    ''' </summary>
    Private Function CreateNewLayer(ByRef Index As Short) As clsRCTileLayer
        On Error GoTo ERR_PROC

        Dim pClass As clsRCTileLayer
        pClass = New clsRCTileLayer(Me)
        CreateNewLayer = pClass

        pClass.Init(aMeta2(Index), pApp)

        Exit Function
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "CreateNewLayer", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' Rounds the current scale to its level's scale. A scale between aScales(3) and aScales(4)
    ''' gives level 3, so the map moves out to aScales(3).
    ''' </summary>
    Private Sub SnapToZoom()
        'сделать зум кратным уровню, на котором находимся
        On Error GoTo ERR_PROC

        If pMap Is Nothing Then
            Exit Sub
        End If
        Dim iZoom As Short
        iZoom = ScaleToZoom(pMap.MapScale)
        pMap.MapScale = ZoomToScale(iZoom)

        ' The slider stores levels negated, so its value is multiplied by -1 both when writing and
        ' when reading.
        SliderZoom.Value = iZoom * -1

        lblZoom.Text = CStr(iZoom)
        pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "SnapToZoom ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    Private Sub frmTilesOnLine_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' The window starts pinned on top, and the menu check is set to match that state.
        mnuPinWindow.Checked = True
        Me.TopMost = True
        Me.Text = "TilesOnLine (demo)"
    End Sub

    ''' <summary>
    ''' For each slot holding a layer, the layer is removed from the map through a
    ''' RemoveLayerOperation, its wrapper is disposed and the slot is cleared. The ArcMap references
    ''' are then released and bFormClosed is set.
    ''' </summary>
    Private Sub frmTilesOnLine_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo ERR_PROC
        Dim i As Short
        If Not aRCTileLayer Is Nothing Then

            For i = LBound(aRCTileLayer) To UBound(aRCTileLayer)
                If Not aRCTileLayer(i) Is Nothing Then
                    If Not aRCTileLayer(i).RCLayer Is Nothing Then
                        Dim pOperation As IOperation
                        Dim pRemoveLayerOp As IRemoveLayerOperation
                        Dim pL As ILayer

                        pRemoveLayerOp = New RemoveLayerOperation
                        pL = aRCTileLayer(i).RCLayer
                        pRemoveLayerOp.Map = pMap
                        pRemoveLayerOp.Layer = pL
                        'Execute the operation.
                        pOperation = pRemoveLayerOp
                        pOperation.Do()
                    End If
                End If
                ' The slot is tested again because ItemDeleted, which clears slots for deleted
                ' catalog layers, can run during the removal above.
                If Not aRCTileLayer(i) Is Nothing Then aRCTileLayer(i).Dispose()
                aRCTileLayer(i) = Nothing
            Next

        End If

        ' Setting the WithEvents fields to Nothing detaches their handlers, so view events no
        ' longer reach this form.
        pAVEvents = Nothing
        DisplayTransformEvents = Nothing
        pAV = Nothing
        pMap = Nothing
        pMxDoc = Nothing
        pApp = Nothing
        bFormClosed = True

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "frmTilesOnLine_FormClosed ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes. The changing item's state is therefore taken
    ''' from NewValue, and the other items' states from GetItemChecked.
    ''' </summary>
    Private Sub lstLayers_ItemCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ItemCheckEventArgs) Handles lstLayers.ItemCheck
        On Error GoTo ERR_PROC

        Dim bChecked As Boolean
        Dim i As Short
        Dim pL As ILayer
        Dim iCursor As IMouseCursor

        iCursor = New MouseCursor

        For i = 0 To lstLayers.Items.Count - 1
            bChecked = IIf(i = eventArgs.Index, eventArgs.NewValue, lstLayers.GetItemChecked(i))
            ' A checked item without a layer gets one now. The list is disabled during creation so
            ' it cannot be re-entered. The new layer is then zoomed to, and the slider and label
            ' are resynced from the resulting map scale.
            If bChecked AndAlso aRCTileLayer(i) Is Nothing Then
                lstLayers.Enabled = False
                iCursor.SetCursor(2)

                Call StopListening()
                aRCTileLayer(i) = CreateNewLayer(i)
                Call StartListening()
                dPrivScale = pMap.MapScale
                aRCTileLayer(i).ZoomTolayer2(True)
                Call SetSliderValue()
                lblZoom.Text = CStr(SliderZoom.Value * -1)
            End If
            ' Every created layer, not only the changed one, has its visibility set to its check
            ' state and is redrawn.
            If Not aRCTileLayer(i) Is Nothing Then
                pL = aRCTileLayer(i).RCLayer
                pL.Visible = bChecked

                If pL.Visible Then pL.Draw(esriDrawPhase.esriDPGeography, pAV.ScreenDisplay, Nothing)
                pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
            End If
        Next i

        ' UpdateContents refreshes ArcMap's table of contents so that the visibility changes
        ' appear there.
        pMxDoc.UpdateContents()
        iCursor.SetCursor(0)
        lstLayers.Enabled = True
        Exit Sub
ERR_PROC:
        ' The error path restores the cursor and the list as well; otherwise the form would stay
        ' locked.
        iCursor.SetCursor(0)
        lstLayers.Enabled = True
        Call GeneralError(c_sModuleFileName, "lstLayers_ItemCheck ", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Public Sub mnuAbout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuAbout.Click
        Dim f As New frmAbout
        f.ShowDialog(Me)

    End Sub

    Public Sub mnuEditIni_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditIni.Click
        On Error GoTo ERR_PROC

        Dim sIniFilePath As String
        Dim ofrmEditIniFileExt2 As frmEditIniFileExt2

        ' The settings file sits beside the assembly and shares its name, for example
        ' TilesOnLine.ini.
        sIniFilePath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName) & ".ini"

        ofrmEditIniFileExt2 = New frmEditIniFileExt2

        ofrmEditIniFileExt2.bLoadFromCode = True
        ofrmEditIniFileExt2.SetIniPath(sIniFilePath)
        ofrmEditIniFileExt2.ShowDialog(Me)

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "mnuEditIni_Click ", Err.GetException, Err.GetException.StackTrace)

    End Sub



    Public Sub mnuHide_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHide.Click

        Me.Visible = False
    End Sub



    Public Sub mnuMercatorSphereEsri_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuMercatorSphereEsri.Click
        ' Replaces the map's spatial reference with the projected system built by
        ' SetProjectedCoordSystem, then redraws the geography.
        pMap.SpatialReference = SetProjectedCoordSystem(53004)
        pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
    End Sub

    Public Sub mnuMercatorSphereWeb_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuMercatorSphereWeb.Click
        Dim pSR As ISpatialReference
        ' CreateDefaultSR can return Nothing, in which case the map is left unchanged and a
        ' message is shown instead.
        pSR = basGoogle.CreateDefaultSR("")
        If Not pSR Is Nothing Then
            pMap.SpatialReference = pSR
            pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
        Else
            sMsg = "Не удается создать данную систему координат"
            MsgBox(sMsg)
        End If
    End Sub


    Public Sub mnuMercatorWGS84_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuMercatorWGS84.Click
        ' Same as the sphere option above, with a different projected system code.
        pMap.SpatialReference = SetProjectedCoordSystem(54004)
        pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)

    End Sub

    Public Sub mnuPinWindow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuPinWindow.Click
        ' Toggling the check and TopMost together keeps the menu state and the window state in
        ' step.
        mnuPinWindow.Checked = Not mnuPinWindow.Checked
        Me.TopMost = mnuPinWindow.Checked

    End Sub

    Private Sub pAVEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles pAVEvents.AfterDraw
        On Error GoTo ERR_PROC

        ' In the foreground phase, the caption is drawn along the diagonal of the visible extent,
        ' from lower-left to upper-right.
        If phase = esriViewDrawPhase.esriViewForeground Then
            Dim pColor As IColor
            Dim pPoly As IPolyline = New Polyline
            pPoly.FromPoint = pAV.Extent.LowerLeft
            pPoly.ToPoint = pAV.Extent.UpperRight
            ' m_dSize is set just before the text symbol is built from MakeNewTextSymbol.
            m_dSize = 80.0#
            Dim pTS As ITextSymbol = MakeNewTextSymbol()
            pColor = New RgbColor
            pColor.RGB = 255
            pTS.Color = pColor

            DrawScreenText(pAV.ScreenDisplay, pPoly, pTS, "Tiles On-line Demo version")

        End If

        ' The user box is outlined only when the checkbox is ticked, the phase is foreground, and
        ' the active view is not the page layout.
        If chkShowBBox.Checked And phase = esriViewDrawPhase.esriViewForeground And Not TypeOf pMxDoc.ActiveView Is IPageLayout Then
            Call RedrawUserEnvelope()
        End If
        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "pAVEvents_AfterDraw ", Err.GetException, Err.GetException.StackTrace)
    End Sub

    ''' <summary>
    ''' Draws directly on the device context, between StartDrawing and FinishDrawing, and restores
    ''' the active cache afterwards. Because pPolyline is ByRef, clearing it at the end also clears
    ''' the caller's variable.
    ''' </summary>
    Private Sub DrawScreenText(ByRef pScreenDisplay As IScreenDisplay2, ByRef pPolyline As IPolyline, ByRef pTextSymbol As ITextSymbol, ByRef sText As String)
        On Error GoTo ERR_PROC

        Dim lOldCache As Short
        lOldCache = pScreenDisplay.ActiveCache
        pScreenDisplay.Validate(True)
        With pScreenDisplay
            .StartDrawing(pScreenDisplay.hDC, -1)
            .SetSymbol(CType(pTextSymbol, ISymbol))
            .DrawText(CType(pPolyline, IGeometry), sText)
            .FinishDrawing()
        End With
        pScreenDisplay.ActiveCache = lOldCache
        pPolyline = Nothing
        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "DrawScreenText ", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Private Sub RedrawUserEnvelope()
        On Error GoTo ERR_PROC

        ' With no user envelope there is nothing to draw.
        If pUserEnvelope Is Nothing Then Exit Sub

        Dim pCurrentSym As ILineSymbol
        Dim pPoly As IPolyline

        pCurrentSym = MakeNewSimpleLineSymbol(RGB(255, 255, 0))
        pCurrentSym.Width = 1
        pPoly = EnvelopeToPolyline(pUserEnvelope)
        ' The envelope's spatial reference is copied so that DrawScreenPolyline can project the
        ' outline into the map's system.
        pPoly.SpatialReference = pUserEnvelope.SpatialReference

        DrawScreenPolyline(pAV.ScreenDisplay, pPoly, pCurrentSym)

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "RedrawUserEnvelope ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Project changes the polyline in place to the map's spatial reference before drawing. A
    ''' polyline without a spatial reference cannot be projected correctly.
    ''' </summary>
    Private Sub DrawScreenPolyline(ByVal pScreenDisplay As IScreenDisplay2, ByVal pPolyline As IPolyline, ByVal pLSymbol As ILineSymbol)
        On Error GoTo ERR_PROC

        Dim lOldCache As Integer
        lOldCache = pScreenDisplay.ActiveCache
        pScreenDisplay.Validate(True)
        pPolyline.Project(pMap.SpatialReference)
        With pScreenDisplay
            .StartDrawing(pScreenDisplay.hDC, -1)
            .SetSymbol(CType(pLSymbol, ISymbol))
            .DrawPolyline(CType(pPolyline, IGeometry))
            .FinishDrawing()
        End With
        pScreenDisplay.ActiveCache = CShort(lOldCache)
        pPolyline = Nothing
        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "DrawScreenPolyline ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Builds a closed outline from five points, with the first corner repeated at the end. It is a
    ''' polyline, not a polygon, so it draws as a line only. The caller must set its spatial
    ''' reference.
    ''' </summary>
    Private Function EnvelopeToPolyline(ByVal pEnv As IEnvelope) As IPolyline
        On Error GoTo ERR_PROC

        Dim pPointColl As IPointCollection

        pPointColl = New Polyline

        pPointColl.AddPoint(pEnv.LowerLeft)
        pPointColl.AddPoint(pEnv.UpperLeft)
        pPointColl.AddPoint(pEnv.UpperRight)
        pPointColl.AddPoint(pEnv.LowerRight)
        pPointColl.AddPoint(pEnv.LowerLeft)

        EnvelopeToPolyline = pPointColl
        Exit Function
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "EnvelopeToPolyline ", Err.GetException, Err.GetException.StackTrace)
    End Function

    Private Sub pAVEvents_ItemDeleted(ByVal Item As Object) Handles pAVEvents.ItemDeleted
        On Error GoTo ERR_PROC

        '---------------------------------------
        Dim pRCL As IRasterCatalogLayer
        ' ItemDeleted fires for every kind of item, so only raster catalog layers are passed on.
        If TypeOf Item Is IRasterCatalogLayer Then
            pRCL = Item
            Call TerminateRCLayer(pRCL)
        End If
        pRCL = Nothing

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "pAVEvents_ItemDeleted ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Finds the slot whose RCLayer is the same object as pRCL, compared by reference with Is. It
    ''' disposes and clears that slot, then unchecks its list item.
    ''' </summary>
    Private Sub TerminateRCLayer(ByRef pRCL As IRasterCatalogLayer)
        Dim pLyr As IRasterCatalogLayer
        On Error GoTo ERR_PROC

        Dim i As Integer

        For i = 0 To UBound(aRCTileLayer)
            If Not aRCTileLayer(i) Is Nothing Then
                pLyr = aRCTileLayer(i).RCLayer
            End If

            If Not pLyr Is Nothing Then
                If pLyr Is pRCL Then
                    aRCTileLayer(i).Dispose()
                    ' The slot is cleared before unchecking, so the ItemCheck raised by
                    ' SetItemChecked finds Nothing and neither creates nor redraws a layer.
                    aRCTileLayer(i) = Nothing

                    lstLayers.SetItemChecked(i, False)

                    Exit For
                End If
            End If
        Next
        pLyr = Nothing
        Exit Sub
ERR_PROC:
        pLyr = Nothing
        Call GeneralError(c_sModuleFileName, "TerminateRCLayer ", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Uses the same scale search as ScaleToZoom but writes the result straight to the slider. The
    ''' starting value is the level matching the slider minimum, which the error path also falls
    ''' back to.
    ''' </summary>
    Private Sub SetSliderValue()
        On Error GoTo ERR_PROC

        Dim i As Short
        Dim iZoom As Short

        iZoom = SliderZoom.Minimum * -1
        If pMap.MapScale >= aScales(LBound(aScales)) Then
            iZoom = LBound(aScales)
        ElseIf pMap.MapScale <= aScales(UBound(aScales)) Then
            iZoom = UBound(aScales)
        Else
            For i = LBound(aScales) To UBound(aScales) - 1

                If pMap.MapScale <= aScales(i) And pMap.MapScale > aScales(i + 1) Then
                    iZoom = i
                    Exit For
                End If
            Next
        End If
        SliderZoom.Value = iZoom * -1

        Exit Sub
ERR_PROC:
        SliderZoom.Value = iZoom * -1
    End Sub

    ''' <summary>
    ''' With aScales = 1000, 500, 250: a scale of 600 lies in (500, 1000] and gives 0. A scale of
    ''' 500 gives 1, because a value equal to a level's scale belongs to that level. A scale of 2000
    ''' gives 0, and 100 gives the last index, 2. On an error the function returns 0.
    ''' </summary>
    Private Function ScaleToZoom(ByRef dScale As Double) As Short
        On Error GoTo ERR_PROC
        Dim i As Short
        If dScale >= aScales(LBound(aScales)) Then
            ScaleToZoom = LBound(aScales)
            Exit Function
        ElseIf dScale <= aScales(UBound(aScales)) Then
            ScaleToZoom = UBound(aScales)
            Exit Function
        Else
            For i = LBound(aScales) To UBound(aScales) - 1

                If dScale <= aScales(i) And dScale > aScales(i + 1) Then
                    ScaleToZoom = i
                    Exit Function
                End If
            Next
        End If

        Exit Function
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "ScaleToZoom ", Err.GetException, Err.GetException.StackTrace)
    End Function

    ''' <summary>
    ''' Levels outside the array are clamped. With a last index of 2, a zoom of 5 gives aScales(2),
    ''' and a negative zoom gives the first scale.
    ''' </summary>
    Private Function ZoomToScale(ByRef Zoom As Short) As Double
        On Error GoTo ERR_PROC

        If Zoom <= LBound(aScales) Then
            ZoomToScale = aScales(LBound(aScales))
        ElseIf Zoom >= UBound(aScales) Then
            ZoomToScale = aScales(UBound(aScales))
        Else
            ZoomToScale = aScales(Zoom)
        End If

        Exit Function
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "ZoomToScale ", Err.GetException, Err.GetException.StackTrace)
    End Function

    Private Sub lstLayers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Once no layer is checked, discrete zoom is switched off.
        If lstLayers.CheckedItems.Count = 0 Then chkDiscreteZoom.CheckState = System.Windows.Forms.CheckState.Unchecked
    End Sub


    ''' <summary>
    ''' Serves both the menu item and the context menu. It acts only when a list item is selected
    ''' and its layer has already been created.
    ''' </summary>
    Private Sub ZoomToLayer(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
              mnuZoomToLayer.Click, ContextMenuLayer.Click
        Dim i As Integer
        i = lstLayers.SelectedIndex

        If i >= 0 AndAlso Not aRCTileLayer(i) Is Nothing Then
            aRCTileLayer(i).ZoomTolayer2(False)
            aRCTileLayer(i).RCLayer.Draw(esriDrawPhase.esriDPGeography, pAV.ScreenDisplay, Nothing)
            pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)

        End If

        ' A click raised by the context menu also closes that menu.
        If TypeOf sender Is ContextMenuStrip Then
            CType(sender, ContextMenuStrip).Visible = False
        End If

    End Sub


    ''' <summary>
    ''' The scale is applied only when the mouse is released; while dragging, Scroll only shows a
    ''' tooltip, so the map is not redrawn at every step.
    ''' </summary>
    Private Sub SliderZoom_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SliderZoom.MouseUp
        On Error GoTo ERR_PROC

        pMap.MapScale = ZoomToScale(SliderZoom.Value * -1)
        lblZoom.Text = CStr(SliderZoom.Value * -1)

        pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)

        Exit Sub
ERR_PROC:
        Call GeneralError(c_sModuleFileName, "TrackBar1_MouseUp ", Err.GetException, Err.GetException.StackTrace)
    End Sub


    ''' <summary>
    ''' Same guard as ZoomToLayer: nothing happens without a selected item that has a created layer.
    ''' </summary>
    Private Sub mnuZoomToStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomToStart.Click, cmnuZoomToStart.Click
        Dim i As Integer
        i = lstLayers.SelectedIndex

        If i >= 0 AndAlso Not aRCTileLayer(i) Is Nothing Then
            aRCTileLayer(i).ZoomToStart()
            aRCTileLayer(i).RCLayer.Draw(esriDrawPhase.esriDPGeography, pAV.ScreenDisplay, Nothing)
            pAV.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)

        End If
        If TypeOf sender Is ContextMenuStrip Then
            CType(sender, ContextMenuStrip).Visible = False
        End If
    End Sub


    Private Sub SliderZoom_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles SliderZoom.Scroll
        ' Shows the level the slider will apply, undoing the negation.
        ToolTip1.Show(CStr(SliderZoom.Value * -1), sender)
    End Sub

End Class
