' Runs the tiled-layer form's map-side logic: it loads the layer list and zoom range from an XML
' ini file beside the assembly, keeps the zoom slider in step with the map scale, and redraws
' visible tile layers whenever the visible bounds change. Init must run first, because it sets
' pMap, pAV, aMeta2, aRCTileLayer and aScales, which the other methods use. The index of each list
' item matches the same index in aMeta2 and aRCTileLayer. StopListening and StartListening bracket
' code that changes the map, so those changes do not fire VisibleBoundsUpdated again. UpdateINI
' rebuilds the ini's maps section from server catalogs listed in a separate file.
Imports System.IO
Imports System.Xml
Partial Friend Class frmTilesOnLine
	Inherits System.Windows.Forms.Form

    'ArcMap Object

    Private Sub chkDiscreteZoom_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDiscreteZoom.CheckStateChanged
        If IsInitializing = True Then Exit Sub
        If chkDiscreteZoom.CheckState = CheckState.Checked Then
            SnapToZoom()
        End If

    End Sub

    ''' <summary>
    ''' Applies the fixed-zoom flag to every loaded layer at the slider's current level. The slider
    ''' holds negated zoom values, so the value is multiplied by -1 to get the level. The caption
    ''' then shows that level, or the prompt text again.
    ''' </summary>
    Private Sub chkFixedZoom_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFixedZoom.CheckStateChanged
        Dim i As Short
        If IsInitializing = True Then Exit Sub
        For i = 0 To (lstLayers.Items.Count - 1)
            If Not aRCTileLayer(i) Is Nothing Then
                aRCTileLayer(i).FixZoom(SliderZoom.Value * -1) = chkFixedZoom.CheckState
            End If
        Next i

        If chkFixedZoom.CheckState = CheckState.Checked Then
            chkFixedZoom.Text = "зафиксирован: " & (SliderZoom.Value * -1)
        Else
            chkFixedZoom.Text = "зафиксировать уровень"
        End If

    End Sub

    Private Sub cmdStopKachalka_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim i As Short
        Dim pRCLayer As ESRI.ArcGIS.Carto.ILayer
        If IsInitializing = True Then Exit Sub
        For i = 0 To (lstLayers.Items.Count - 1)
            If Not aRCTileLayer(i) Is Nothing Then
                pRCLayer = aRCTileLayer(i).RCLayer
                If pRCLayer.Visible = True Then

                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Runs after every change to the visible extent. In discrete mode it snaps the scale to a
    ''' whole zoom level. Otherwise it only syncs the slider. In both cases it then redraws every
    ''' visible tile layer.
    ''' </summary>
    Private Sub DisplayTransformEvents_VisibleBoundsUpdated(ByVal sender As ESRI.ArcGIS.Display.IDisplayTransformation, ByVal sizeChanged As Boolean) Handles DisplayTransformEvents.VisibleBoundsUpdated
        Dim i As Short
        Dim pLayer As ESRI.ArcGIS.Carto.IRasterCatalogLayer
        Dim z, z_2 As Short

        System.Diagnostics.Debug.Print("DispalytransformEvent ")

        On Error GoTo ErrorHandler

        If IsInitializing = True Then Exit Sub
        If chkDiscreteZoom.CheckState = CheckState.Checked Then
            ' Comparing at 6 decimals means a pan with no real scale change does not cause a snap.
            If System.Math.Round(pMap.MapScale, 6) <> System.Math.Round(dPrivScale, 6) Then 'не дай бог скейл не изменился
                z = ScaleToZoom(dPrivScale) 'спрашиваем у нашей функции
                z_2 = ScaleToZoom(System.Math.Round(pMap.MapScale, 6))
                ' Setting MapScale below would raise this event again, so the handler is detached
                ' until the snap is done.
                Call StopListening()
                ' If the scale grows (zoom out) but is still inside the old level, it is forced
                ' one level down. If the scale shrinks it is forced one level up. Example: the old
                ' scale maps to 10 and the new one also maps to 10 after a zoom out, so z becomes
                ' 9. If the new one maps to 8, z stays 8.
                If pMap.MapScale > dPrivScale Then
                    If z_2 = z Then
                        z = z_2 - 1
                    Else
                        z = z_2
                    End If

                Else
                    If pMap.MapScale < dPrivScale Then
                        If z_2 = z Then
                            z = z_2 + 1
                        Else
                            z = z_2
                        End If
                    End If
                End If
                System.Diagnostics.Debug.Print("pMap.MapScale = ZoomToScale(z)") 'почему?
                ' dPrivScale keeps the snapped scale, so ZoomNotInFocus and the next event can
                ' compare against it.
                dPrivScale = ZoomToScale(z)
                pMap.MapScale = dPrivScale
                SliderZoom.Value = ScaleToZoom((pMap.MapScale)) * -1 'не забываем ползунок подвинуть
                Me.lblZoom.Text = SliderZoom.Value * -1
                Call StartListening()
            End If
        Else
            SetSliderValue()
            Me.lblZoom.Text = SliderZoom.Value * -1
            dPrivScale = pMap.MapScale
        End If

        For i = 0 To (lstLayers.Items.Count - 1)
            If Not aRCTileLayer(i) Is Nothing Then
                pLayer = aRCTileLayer(i).RCLayer
                If pLayer.Visible = True Then

                    ' Each visible raster catalog layer is drawn in the geography phase straight
                    ' onto the screen display.
                    pLayer.Draw(ESRI.ArcGIS.esriSystem.esriDrawPhase.esriDPGeography, pAV.ScreenDisplay, Nothing)
                End If
            End If
        Next i

        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "DisplayTransformEvents_VisibleBoundsUpdated", Err.GetException, Err.GetException.StackTrace)


    End Sub

    ''' <summary>
    ''' Returns True only in discrete mode while the map scale, rounded to 6 decimals, differs from
    ''' the last snapped scale.
    ''' </summary>
    Public Function ZoomNotInFocus() As Boolean 'зум не соответствует пропорции scale
        If (chkDiscreteZoom.CheckState = CheckState.Checked And System.Math.Round(pMap.MapScale, 6) <> System.Math.Round(dPrivScale, 6)) Then
            ZoomNotInFocus = True
        Else
            ZoomNotInFocus = False
        End If
    End Function
    Private Sub StartListening()
        On Error GoTo ErrorHandler

        ' DisplayTransformEvents backs a Handles clause, so assigning the display transformation
        ' attaches VisibleBoundsUpdated.
        DisplayTransformEvents = pAV.ScreenDisplay.DisplayTransformation
        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "StartListening", Err.GetException, Err.GetException.StackTrace)
    End Sub
    Private Sub StopListening()
        On Error GoTo ErrorHandler

        ' Assigning Nothing to the WithEvents field detaches the handler.
        DisplayTransformEvents = Nothing
        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "StopListening", Err.GetException, Err.GetException.StackTrace)

    End Sub
    ''' <summary>
    ''' iUpdateIni Keys.Shift merges the server catalogs into the existing layer list. Keys.Alt
    ''' asks first, and on Yes rebuilds the list from empty. Any other value skips the update.
    ''' </summary>
    Public Sub Init(ByRef pA As ESRI.ArcGIS.Framework.IApplication, Optional ByVal iUpdateIni As Integer = 0)
        ' The caller passes iUpdateIni as a Keys value. With Alt and a No answer, the existing
        ' entries are kept, so it merges just as Shift does.
        On Error GoTo ErrorHandler

        bFormClosed = False
        pApp = pA
        pMxDoc = pApp.Document
        pMap = pMxDoc.FocusMap
        pAV = pMap
        pAVEvents = pMap
        Dim sIniPath As String
        Dim sWarn1, sWarn2 As String
        Dim aMetaTable() As clsMapMetaData
        Dim oXMLDoc As System.Xml.XmlDocument
        ' A map with no spatial reference, or one named UNKNOWN, gets projected system 102100. It
        ' also gets the scale that mapScale later gives for zoom level 1 when aScales is filled.
        If pMap.SpatialReference Is Nothing Then
            pMap.SpatialReference = SetProjectedCoordSystem(102100)
            pMap.MapScale = mapScale(0, 1, 6)
            pAV.Refresh()
        End If
        If UCase(pMap.SpatialReference.Name.ToString) = "UNKNOWN" Then
            pMap.SpatialReference = SetProjectedCoordSystem(102100)
            pMap.MapScale = mapScale(0, 1, 6)
            pAV.Refresh()
        End If
        ' Starts the discrete-zoom comparison from the current scale.
        dPrivScale = pMap.MapScale
        sIniPath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName) & ".ini"
        If (File.Exists(sIniPath) = False) Then 'we need to create an empty sIniPath document with the general stucture
            sMsg = "ini-файл не найден, Нет доступных слоев"
            MsgBox(sMsg & vbNewLine & sIniPath)
            ' The returned document is not used. The file only has to exist on disk for loadINI3
            ' below.
            If Not CreateBlankINI(sIniPath) Is Nothing Then
            End If
        End If
        If iUpdateIni = Keys.Shift Or iUpdateIni = Keys.Alt Then
            ' aMetaTable starts empty, so loadINI3 fills it only with the entries already in the
            ' file.
            ReDim aMetaTable(-1)
            oXMLDoc = loadINI3(sIniPath, aMetaTable)
            If Not oXMLDoc Is Nothing Then
                sMsg = "TilesOnLine.ini будет полностью обновлен, будет создан новый набор слоев. Продолжить?"
                If iUpdateIni = Keys.Alt AndAlso MsgBox(sMsg, vbYesNo) = vbYes Then
                    ReDim aMetaTable(-1)
                End If
                UpdateINI(aMetaTable, oXMLDoc, sIniPath)
            End If
        End If

        RestoreSettings()
        ' Reloads the file, which UpdateINI may have just rewritten, into aMeta2. The returned
        ' document is not kept.
        loadINI3(sIniPath, aMeta2)
        If aMeta2 Is Nothing Then Exit Sub

        ' The Google and Yandex version checks may change aMeta2 entries. Any non-empty warning
        ' from either one is shown together in one message box.
        sWarn1 = UpdateGoogleVersion(aMeta2)
        sWarn2 = UpdateYandexVersion(aMeta2)
        If sWarn1 <> vbNullString Or sWarn2 <> vbNullString Then
            MsgBox(sWarn1 & vbNewLine & sWarn2, MsgBoxStyle.Exclamation)
        End If

        'check for zoom Levels
        ReDim aRCTileLayer(UBound(aMeta2))


        ' z_max and z_min start at the Short default of 0. So z_min ends no higher than 0 and
        ' z_max no lower than 0. For example, layers with zMin 1 and 3 and zMax 17 and 19 give
        ' z_min 0 and z_max 19.
        Dim i As Short, z_max, z_min As Short
        lstLayers.Items.Clear()

        For i = LBound(aMeta2) To UBound(aMeta2)
            lstLayers.Items.Add(aMeta2(i).Name)
        Next i


        For i = LBound(aMeta2) To UBound(aMeta2)
            z_max = IIf(z_max > aMeta2(i).zMax, z_max, aMeta2(i).zMax)
            z_min = IIf(z_min < aMeta2(i).zMin, z_min, aMeta2(i).zMin)
        Next i
        'get scales by zoom
        ReDim aScales(z_max)
        For i = z_min To z_max
            aScales(i) = mapScale(0, i, 6)
        Next i
        ' The slider is negated so that lower zoom levels are at the top of its range. For
        ' example, zoom levels 0 to 19 give a slider range of -19 to -1... more exactly, -19 to 0.
        SliderZoom.Minimum = z_max * -1
        SliderZoom.Maximum = z_min * -1
        SetSliderValue()
        Me.lblZoom.Text = SliderZoom.Value * -1

        StartListening()
        Exit Sub


ErrorHandler:
        GeneralError(c_sModuleFileName, "Init", Err.GetException, Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Reattaches list entries to tile layers that already exist in the map. A layer found by the
    ''' names "WS"+ID and "T"+ID is wrapped again, and its checkbox follows the layer's visibility.
    ''' </summary>
    Public Sub RestoreLayersConnection()
        Dim l As clsRCTileLayer
        Dim sPrefix As String
        Dim i As Integer

        l = New clsRCTileLayer(pMap)
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        pMouseCursor.SetCursor(2)
        Call StopListening()

        lstLayers.Enabled = False
        ' The handler is removed while SetItemChecked runs, so restoring the checkbox does not act
        ' as a user click. Finally re-adds it on every path.
        RemoveHandler lstLayers.ItemCheck, AddressOf lstLayers_ItemCheck

        Try
            For i = 0 To (lstLayers.Items.Count - 1)
                sPrefix = aMeta2(i).ID
                If l.FindExistRCLayer("WS" + sPrefix, "T" + sPrefix) IsNot Nothing Then 'слой уже есть
                    aRCTileLayer(i) = CreateNewLayer(i)
                    lstLayers.SetItemChecked(i, aRCTileLayer(i).RCLayer.Visible)
                End If
            Next i
        Catch ex As Exception
            sMsg = "При восстановлении связи с загруженными слоями произошла ошибка"
            MsgBox(sMsg & ex.Message)
        Finally
            AddHandler lstLayers.ItemCheck, AddressOf lstLayers_ItemCheck
            lstLayers.Enabled = True
            Call StartListening()
            pAV.Refresh()
            l.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes a minimal ini: the xml declaration, then an ini root holding Startup (CashDir set to
    ''' Images, plus an empty StartUpDir) and an empty maps element. It returns Nothing if an error
    ''' occurs.
    ''' </summary>
    Private Function CreateBlankINI(ByRef sPath As String) As System.Xml.XmlDocument
        On Error GoTo ErrorHandler
        'Возвращает nothing, если не удалось
        Dim oXMLDoc As XmlDocument
        Dim xmlPI As XmlProcessingInstruction
        Dim MapsRoot As XmlElement

        'Create an XML object that contains the root element only.
        oXMLDoc = New XmlDocument
        ' Without this setting, the newline text nodes added below would be dropped when the
        ' document is saved.
        oXMLDoc.PreserveWhitespace = True
        xmlPI = oXMLDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        oXMLDoc.AppendChild(xmlPI)
        xmlPI = Nothing

        Dim ini As XmlElement = oXMLDoc.CreateElement("ini")
        oXMLDoc.AppendChild(ini)
        ini.AppendChild(oXMLDoc.CreateTextNode(vbNewLine))

        Dim subroot As XmlDocumentFragment
        subroot = oXMLDoc.CreateDocumentFragment

        ' ChildNodes(0) is the Startup element just appended. Appending the fragment to ini later
        ' moves its children into ini.
        subroot.AppendChild(oXMLDoc.CreateElement("Startup"))
        subroot.ChildNodes(0).AppendChild(oXMLDoc.CreateElement("CashDir"))
        subroot.ChildNodes(0).ChildNodes(0).InnerText = "Images"
        subroot.ChildNodes(0).AppendChild(oXMLDoc.CreateElement("StartUpDir"))
        ini.AppendChild(subroot)
        ini.AppendChild(oXMLDoc.CreateTextNode(vbNewLine))
        MapsRoot = oXMLDoc.CreateElement("maps")
        ini.AppendChild(MapsRoot)

        ini.AppendChild(oXMLDoc.CreateTextNode(vbNewLine))
        MapsRoot.AppendChild(oXMLDoc.CreateTextNode(vbNewLine))

        oXMLDoc.Save(sPath)

        Return oXMLDoc

ErrorHandler:
        GeneralError(c_sModuleFileName, "CreateBlankINI", Err.GetException, Err.GetException.StackTrace)
        Exit Function
    End Function
    ''' <summary>
    ''' Returns True only when the catalog list gave at least one map and every UpdateLayers2 call
    ''' succeeded. In that case the maps element of pXMLDoc is replaced and saved to sPath.
    ''' Cancelling the file dialog or a read error returns False and writes nothing.
    ''' </summary>
    Private Function UpdateINI(ByRef aMetaReturn() As clsMapMetaData, _
                               ByVal pXMLDoc As System.Xml.XmlDocument, _
                               ByVal sPath As String) As Boolean
        Dim n As Integer
        Dim f As Boolean = False
        Dim bProblem As Boolean
        Dim oSmap As New clsScanexMap
        Dim aScan As New ArrayList
        Dim sFileUrl As String
        Dim s As String
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim oXmlTest As clsScanexMap
        Dim XMLMapsNode, f_Map_Node As System.Xml.XmlNode
        Dim z As Integer

        Dim sFileName As String = "LayersConnect.ini"
        ' LayersConnect.ini is looked for next to the executing assembly first. The user is asked
        ' to pick a file only when it is not there.
        sFileUrl = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\" & sFileName
        If File.Exists(sFileUrl) = False Then
            With OpenFileDialog1
                .Filter = "*.ini|*.ini|*.xml|*.xml"
                .Title = "INI со списком адресов для запроса слоев"
                .InitialDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                .FileName = sFileName
            End With
            If OpenFileDialog1.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                sFileUrl = OpenFileDialog1.FileName
            Else
                Exit Function
            End If
        End If
        Try
            Using objReader As New System.IO.StreamReader(sFileUrl)
                s = objReader.ReadLine
                ' n counts lines from 1, so the error message can name the line that failed.
                n = n + 1
                Do Until s Is Nothing
                    'читаем по строке, определяем корректность
                    If (UCase(Strings.Left(s, 3)) <> "REM") And (Strings.Left(s, 1) <> "'") And (Trim(s) <> "") Then
                        oXmlDoc = URl2XML(s, basWeb.eUseProxy.SystemProxy, Nothing)
                        If Not oXmlDoc Is Nothing Then
                            oXmlTest = New clsScanexMap(oXmlDoc)

                            If oXmlTest.LayersCount > 0 Then
                                aScan.Add(oXmlTest)
                                ' The base URL keeps everything up to and including the first '?',
                                ' so "srv/maps?x=1" gives "srv/maps?". A line with no '?' gives an
                                ' empty string.
                                CType(aScan.Item(aScan.Count - 1), clsScanexMap).mapURlBase = Mid(s, 1, InStr(s, "?"))
                            End If
                        End If
                    End If
                    s = objReader.ReadLine
                    n = n + 1
                Loop
                objReader.Close()
            End Using
        Catch ex As Exception
            sMsg = "ошибка чтения ini файла в строке "
            MsgBox(sMsg & n & vbCrLf & sFileUrl & vbCrLf & ex.Message)
            Exit Function
        End Try

        bProblem = False 'что-то пошло не так

        For Each oSmap In aScan
            ' Every catalog is merged into aMetaReturn, even after one of them fails. The failure
            ' only blocks the save below.
            If Not UpdateLayers2(oSmap, aMetaReturn) Then bProblem = True
        Next

        If Not bProblem And aScan.Count > 0 Then

            XMLMapsNode = pXMLDoc.SelectSingleNode("//maps")
            ' RemoveAll also clears the attributes of maps. Each entry's Map node is then imported
            ' into pXMLDoc, because a node from another document cannot be appended directly.
            XMLMapsNode.RemoveAll()
            For z = 0 To UBound(aMetaReturn)
                f_Map_Node = aMetaReturn(z).Map
                XMLMapsNode.AppendChild(pXMLDoc.ImportNode(f_Map_Node, True))
                XMLMapsNode.AppendChild(pXMLDoc.CreateTextNode(vbNewLine))
                f_Map_Node = Nothing
            Next z
            pXMLDoc.Save(sPath)

            f = True
        Else
        End If

        UpdateINI = f
        Exit Function

    End Function

End Class
