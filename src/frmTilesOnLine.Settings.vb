' Lets the user choose where map tiles come from, puts English captions on the form's controls,
' refreshes map version parameters from online lookups, switches the map projection, and saves or
' restores proxy settings as an XML file. The radio buttons keep the choice in eTilesSource. The
' two version functions read the proxy controls, change the metadata entries passed to them in
' place, and return the shared sMsg field. Saving and restoring build the same path,
' LocalApplicationData\<assembly name>\<assembly name>.cfg, and fill or read the same proxy
' controls, so the two must change together.
Imports System.Xml ' Подключаем пространство имён для сериализации
Imports System.Xml.Serialization ' Подключаем пространство имён для сериализации

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports System.ComponentModel

Partial Friend Class frmTilesOnLine
  Inherits System.Windows.Forms.Form

  '================================================================================
#Region "Объявление переменных"

#End Region
  '================================================================================

  Enum TilesSource
    ''' <summary>
    ''' Only the radio button handler below sets these values. CashAndInternet is the fallback when
    ''' Internet is refused and no other choice was held.
    ''' </summary>
    CashAndInternet
    Cash
    Internet
  End Enum

  '=================================================================================
#Region "Построение интерфейса"
  ''' <summary>
  ''' Handles the Click of all three source buttons and picks the case by the sender's Name.
  ''' Example: eTilesSource is Cash, the user clicks RadioInet and answers No. RadioInet is
  ''' unchecked, RadioCash is checked again, and eTilesSource stays Cash.
  ''' </summary>
  Private Sub RadioCashInet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles RadioInet.Click, _
                RadioCash.Click, _
                RadioCashInet.Click
    ' Returns before matching, so a control with an empty Name can never match one of the three
    ' cases.
    If String.IsNullOrEmpty(CType(sender, RadioButton).Name) Then Return
    Select Case CType(sender, RadioButton).Name
      Case RadioCashInet.Name : eTilesSource = TilesSource.CashAndInternet
      Case RadioCash.Name : eTilesSource = TilesSource.Cash
      Case RadioInet.Name
        sMsg = "Вы выбрали обновление данных" & vbNewLine & _
        "старые файлы будут переименованы в файлы с именем типа  ИМЯФайла_copy.Расширение" & vbNewLine & _
        "новые файлы могут быть не скачены" & vbNewLine & "Продолжить?"
        ' The warning says old files will be renamed to NAME_copy.ext and new files may fail to
        ' download. Only a Yes answer commits the Internet source.
        If MsgBox(sMsg, vbExclamation + vbYesNo) = vbYes Then
          eTilesSource = TilesSource.Internet
        Else
          ' The click has already checked RadioInet, so it is unchecked and the earlier button is
          ' checked again to keep the display in step with eTilesSource.
          RadioInet.Checked = False
          If eTilesSource = TilesSource.Cash Then
            RadioCash.Checked = True
          ElseIf eTilesSource = TilesSource.CashAndInternet Then
            RadioCashInet.Checked = True
          Else
            ' Reached when the held value was already Internet, for example after an earlier Yes.
            ' Declining now falls back to CashAndInternet.
            eTilesSource = TilesSource.CashAndInternet
            RadioCashInet.Checked = True
          End If
          Return
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Indexes three pages on each tab control, so TabControl1 and TabControl2 must each have at
  ''' least three pages or this throws.
  ''' </summary>
  Private Sub TranslateForm()
    With Me
      .TabControl1.TabPages(0).Text = "layers"
      .TabControl1.TabPages(1).Text = "mosaic"
      .TabControl1.TabPages(2).Text = "parameters"
      .chkDiscreteZoom.Text = "discrete zoom"
      .chkFixedZoom.Text = "fixed zoom"
      .cmdStopDownload.Text = "Stop"
      .cmdDownloaderStop.Text = "Stop"
      .GroupCash.Text = "source"
      .RadioCashInet.Text = "Cash-and-Net"
      .RadioCash.Text = "Cash (off-line)"
      .RadioInet.Text = "Net (update)"
      .TabControl2.TabPages(0).Text = "envelope"
      .TabControl2.TabPages(1).Text = "raster"
      .TabControl2.TabPages(2).Text = "more..."
      .lblLevel.Text = "level"
      .chkShowBBox.Text = "envelope"
      .chkSelected.Text = "use selection"
      .chkMosaicOnLayers.Text = "visible layers"
      .chkJustUpload.Text = "upload only"
      .cmdMosaicStopDownload.Text = "Stop"
      .cmdMosaic.Text = "Mosaic!"
      .lblOutputMosaic.Text = "output raster"
      .chkCombine.Text = "combine"
      .chkClip.Text = "clip"
      .chkAddToTOC.Text = "add to TOC"

      .mnuAbout.Text = "About"
      .mnuEditIni.Text = "Edit INI-file"
      .mnuHide.Text = "Hide window"
      .mnuMercatorSphereEsri.Text = "Mercator shpere (ESRI)"
      .mnuMercatorSphereWeb.Text = "Mercator shpere (WEB)"
      .mnuMercatorWGS84.Text = "Mercator MGS84"
      .mnuPinWindow.Text = "Pin window"
      .mnuSet.Text = "Settings"
      .mnuZoomToLayer.Text = "Zoom to layer"
      .mnuZoomToStart.Text = "Zoom to Start position"

      .cmnuZoomToLayer.Text = "Zoom to layer"
      .cmnuZoomToStart.Text = "Zoom to Start position"
    End With
  End Sub

#End Region
  '=================================================================================
#Region "проверка версий Гугл Яндекс"
  ''' <summary>
  ''' Asks clsGoogleVersion for a dictionary keyed by enMapType, then matches each metadata entry by
  ''' ID without regard to case. Entries are changed in place through ParamUpdate.
  ''' </summary>
  Private Function UpdateGoogleVersion(ByRef MapMeta() As clsMapMetaData) As String
    'проверка актуальности версии Гугл
    On Error GoTo ErrorHandler
    Dim sUpdateGoogleVersion As String = ""
    sMsg = ""

    Dim iGV = New clsGoogleVersion
    If chkProxy.Checked Then
      ' CInt needs numeric text in txtPort, which txtPort_Validating enforces. A conversion
      ' failure jumps to ErrorHandler.
      iGV.SetCustomProxy(txtProxyHost.Text, CInt(txtPort.Text), txtLogin.Text, txtPassword.Text, txtDomain.Text)
    End If
    Dim dGoogleVersion = iGV.GetGoogleVersion
    ' The version entries are used only when the CorrectVersion entry holds the text "True", and
    ' each only when the page gave it. Otherwise the user is asked to check the ini-file by hand.
    If dGoogleVersion.Item(clsEnumMapType.enMapType.CorrectVersion) = True.ToString Then
      For Each md In MapMeta
        Select Case md.ID.ToUpper
          Case "GoogleMap".ToUpper
            ' Example: the stored Lyrs is "a" and the lookup gives "b". ParamUpdate writes "b"
            ' with the "lyrs=" prefix and "GoogleMap = b" is added to the report. If the lookup
            ' gives an empty value, the entry is left alone.
            If dGoogleVersion.Item(clsEnumMapType.enMapType.GMap) <> "" AndAlso Not md.ParamValue("Lyrs") = dGoogleVersion.Item(clsEnumMapType.enMapType.GMap) Then
              md.ParamUpdate("Lyrs", "lyrs=", dGoogleVersion.Item(clsEnumMapType.enMapType.GMap), True)
              sUpdateGoogleVersion = sUpdateGoogleVersion & vbNewLine & _
                "GoogleMap = " & dGoogleVersion.Item(clsEnumMapType.enMapType.GMap)
            End If
          Case "GoogleSat".ToUpper
            If dGoogleVersion.Item(clsEnumMapType.enMapType.GSat) <> "" AndAlso Not md.ParamValue("V") = dGoogleVersion.Item(clsEnumMapType.enMapType.GSat) Then
              md.ParamUpdate("V", "v=", dGoogleVersion.Item(clsEnumMapType.enMapType.GSat), True)
              sUpdateGoogleVersion = sUpdateGoogleVersion & vbNewLine & _
                "GoogleSat = " & dGoogleVersion.Item(clsEnumMapType.enMapType.GSat)
            End If
          ' GoogleStreet takes its value from the GLabel entry but writes it to the same Lyrs
          ' parameter that GoogleMap uses.
          Case "GoogleStreet".ToUpper
            If dGoogleVersion.Item(clsEnumMapType.enMapType.GLabel) <> "" AndAlso Not md.ParamValue("Lyrs") = dGoogleVersion.Item(clsEnumMapType.enMapType.GLabel) Then
              md.ParamUpdate("Lyrs", "lyrs=", dGoogleVersion.Item(clsEnumMapType.enMapType.GLabel), True)
              sUpdateGoogleVersion = sUpdateGoogleVersion & vbNewLine & _
                "GoogleStreet = " & dGoogleVersion.Item(clsEnumMapType.enMapType.GLabel)
            End If
          Case "GoogleTerrain".ToUpper
            If dGoogleVersion.Item(clsEnumMapType.enMapType.GTerr) <> "" AndAlso Not md.ParamValue("Lyrs") = dGoogleVersion.Item(clsEnumMapType.enMapType.GTerr) Then
              md.ParamUpdate("Lyrs", "lyrs=", dGoogleVersion.Item(clsEnumMapType.enMapType.GTerr), True)
              sUpdateGoogleVersion = sUpdateGoogleVersion & vbNewLine & _
                "GoogleTerrain = " & dGoogleVersion.Item(clsEnumMapType.enMapType.GTerr)
            End If
        End Select
      Next
      ' sMsg is a form field, cleared above, and set only when a version changed.
      If Not sUpdateGoogleVersion = "" Then
        sMsg = "Версии карт Гугл автоматически обновлены для текущей сессии" & vbNewLine & _
        "Пожалуйста, самостоятельно замените версий в ini-файле текущим интернет-значениям" & vbNewLine & _
        sUpdateGoogleVersion
      End If
    Else
      sMsg = "Не удалось автоматически обновить текущие версии какрт Гугл" & vbNewLine & _
      "Пожалуйста, самостоятельно проверьте соответствие версий в ini-файле текущим интернет-значениям" & vbNewLine & _
      "и запишите их в ini-файл самостоятельно"
    End If
    ' An empty result means the lookup worked and nothing changed, so the caller has nothing to
    ' show.
    Return (sMsg)
' After GeneralError reports the failure, the function ends without setting a return value, so the
' caller receives Nothing instead of a message.
ErrorHandler:
    GeneralError(c_sModuleFileName, "UpdateGoogleVersion", Err.GetException, Err.GetException.StackTrace)
  End Function

  Private Function UpdateYandexVersion(ByRef MapMeta() As clsMapMetaData) As String
    'проверка актуальности версии Яндекс
    On Error GoTo ErrorHandler
    Dim sUpdateYandexVersion As String = ""
    sMsg = ""
    Dim sYandexVersion As String = ""

    Dim iYV = New clsYandexVersion
    If chkProxy.Checked Then
      iYV.SetCustomProxy(txtProxyHost.Text, CInt(txtPort.Text), txtLogin.Text, txtPassword.Text, txtDomain.Text)
    End If
    ' Follows the same flow as the Google check, with clsYandexVersion.
    Dim dYandexVersion = iYV.GetYandexVersion
    ' Unlike the Google check, TryGetValue is used here, so a key missing from the dictionary
    ' leaves that entry unchanged instead of throwing. When the key is missing, TryGetValue resets
    ' sYandexVersion, so a value from an earlier entry is never reused.
    If dYandexVersion.Item(clsEnumMapType.enMapType.CorrectVersion) = True.ToString Then
      For Each md In MapMeta
        Select Case md.ID.ToUpper
          Case "YandexMap".ToUpper
            If dYandexVersion.TryGetValue(clsEnumMapType.enMapType.YMap, sYandexVersion) _
            AndAlso Not md.ParamValue("V") = sYandexVersion Then
              ' Yandex versions are written with the prefix "&amp;v=", while the Google ones use
              ' "v=" or "lyrs=". Keep each prefix as it is for its source.
              md.ParamUpdate("V", "&amp;v=", sYandexVersion, True)
              sUpdateYandexVersion = sUpdateYandexVersion & vbNewLine & _
                "YandexMap = " & sYandexVersion
            End If
          Case "YandexSat".ToUpper
            If dYandexVersion.TryGetValue(clsEnumMapType.enMapType.YSat, sYandexVersion) _
            AndAlso Not md.ParamValue("V") = sYandexVersion Then
              md.ParamUpdate("V", "&amp;v=", sYandexVersion, True)
              sUpdateYandexVersion = sUpdateYandexVersion & vbNewLine & _
                "YandexSat = " & sYandexVersion
            End If
          Case "YandexHybrid".ToUpper
            If dYandexVersion.TryGetValue(clsEnumMapType.enMapType.YHybrid, sYandexVersion) _
            AndAlso Not md.ParamValue("V") = sYandexVersion Then
              md.ParamUpdate("V", "&amp;v=", sYandexVersion, True)
              sUpdateYandexVersion = sUpdateYandexVersion & vbNewLine & _
                "YandexHybrid = " & sYandexVersion
            End If
        End Select
      Next
      If Not sUpdateYandexVersion = "" Then
        sMsg = "Версии карт Яндекс автоматически обновлены для текущей сессии" & vbNewLine & _
            "Пожалуйста, самостоятельно замените версий в ini-файле текущим интернет-значениям" & vbNewLine & _
            sUpdateYandexVersion
      End If
    Else
      sMsg = "Не удалось автоматически обновить текущие версии карт Яндекс" & vbNewLine & _
      "Пожалуйста, самостоятельно проверьте соответствие версий в ini-файле текущим интернет-значениям" & vbNewLine & _
      "и запишите их в ini-файл самостоятельно"
    End If
    Return (sMsg)
ErrorHandler:
    GeneralError(c_sModuleFileName, "UpdateYandexVersion", Err.GetException, Err.GetException.StackTrace)
  End Function
#End Region
  '=================================================================================
#Region "Меню - Файл"

  'Меняем проекцию на центросферическую как в Esri Меркатор
  Private Sub mnuMercatorAuxilarySphere_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMercatorAuxilarySphere.Click
    ' Builds the spatial reference from the factory code through SetProjectedCoordSystem and
    ' assigns it to the map. Only the geography phase is then redrawn.
    pMap.SpatialReference = SetProjectedCoordSystem(102100)
    pAV.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
  End Sub
#End Region
  '=================================================================================
#Region "Меню - Сохранить настройки"
  'Сохранение настроек прокси-серверов в XML-файл
  Private Sub cmdSaveProxySettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveProxySettings.Click
    ' Copies the proxy controls into a clsSettings object. The password is written only when
    ' chkSavePassword is checked; otherwise an empty string is stored.
    Dim settings As New clsSettings
    With settings
      .SettingsVersion = "1.0"
      .SaveSettings = chkProxy.Checked
      .ProxyName = txtProxyHost.Text
      .ProxyPort = txtPort.Text
      .Domain = txtDomain.Text
      .Login = txtLogin.Text
      .SavePassword = chkSavePassword.Checked
      If chkSavePassword.Checked Then
        .Password = txtPassword.Text
      Else
        .Password = ""
      End If
    End With
    ' Создаём сериализатор
    Dim _xmlSerializer As New XmlSerializer(settings.GetType())
    ' Это имя файла, отвечает за хранение настроек программы
    Dim strSettingsPath As String = ""
    ' Example: with assembly name TOL, the file is <LocalAppData>\TOL\TOL.cfg. RestoreSettings
    ' must build exactly the same path.
    strSettingsPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
    strSettingsPath = System.IO.Path.Combine(strSettingsPath, My.Application.Info.AssemblyName)
    ' StreamWriter does not create missing folders, so the folder is created first.
    If Not System.IO.Directory.Exists(strSettingsPath) Then System.IO.Directory.CreateDirectory(strSettingsPath)
    Dim strFilePath As String = System.IO.Path.Combine(strSettingsPath, My.Application.Info.AssemblyName) + ".cfg"
    ' Any failure while opening or writing the file is passed to GeneralError instead of being
    ' thrown to the menu.
    Try
      ' Создаём поток для записи в файл
      Dim _writer As New System.IO.StreamWriter(strFilePath)
      ' Сохраняем настройки в файл
      _xmlSerializer.Serialize(_writer, settings)
      ' Закрываем поток записи
      _writer.Close()
    Catch objException As Exception
      GeneralError(c_sModuleFileName, "cmdSaveProxySettings_Click", Err.GetException, Err.GetException.StackTrace)
    End Try
  End Sub

#End Region
  '=================================================================================
#Region "Меню - Загрузить настройки"
  ' Восстанавливаем настройки
  Private Sub RestoreSettings()
    ' Это имя файла, отвечает за хранение настроек программы
    Dim strSettingsPath As String = ""
    ' Uses the same path rule as cmdSaveProxySettings_Click, but does not create the folder,
    ' because a missing file simply skips loading.
    strSettingsPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
    strSettingsPath = System.IO.Path.Combine(strSettingsPath, My.Application.Info.AssemblyName)
    Dim strFilePath As String = System.IO.Path.Combine(strSettingsPath, My.Application.Info.AssemblyName) + ".cfg"

    Dim settings As New clsSettings

    ' Пробуем прочитать настройки из файла
    If System.IO.File.Exists(strFilePath) = True Then
      ' Создаём сериализатор
      Dim _xmlSerializer As New XmlSerializer(settings.GetType())
      ' Подключаем обработчики XML данных
      AddHandler _xmlSerializer.UnknownNode, AddressOf xmlSerializer_UnknownNode
      ' Unknown elements are shown to the user in a message box, while unknown attributes are only
      ' written to the console.
      AddHandler _xmlSerializer.UnknownAttribute, AddressOf xmlSerializer_UnknownAttribute
      ' FileMode.Open needs the file to exist, which the Exists check above ensures.
      Dim _reader As New System.IO.FileStream(strFilePath, IO.FileMode.Open)
      Try
        ' Десериализация
        settings = DirectCast(_xmlSerializer.Deserialize(_reader), clsSettings)
        ' Считываем настройки
        Dim strSettingsVersion As String = settings.SettingsVersion  ' считываем версию настроек
        ' The values are copied in the same fields that saving writes. An empty saved password
        ' clears txtPassword.
        With Me
          .chkProxy.Checked = settings.SaveSettings
          .txtProxyHost.Text = settings.ProxyName
          .txtPort.Text = settings.ProxyPort
          .txtDomain.Text = settings.Domain
          .txtLogin.Text = settings.Login
          .txtPassword.Text = settings.Password
          .chkSavePassword.Checked = settings.SavePassword
        End With
      Catch objException As Exception
        GeneralError(c_sModuleFileName, "RestoreSettings", Err.GetException, Err.GetException.StackTrace)
      Finally
        ' The reader is closed even when reading the file or copying its values fails.
        _reader.Close()
        ' The serializer is only a local variable, so releasing it here ends its use after the
        ' file is closed.
        _xmlSerializer = Nothing
      End Try
    End If
  End Sub

  Private Sub xmlSerializer_UnknownNode(ByVal sender As Object, ByVal e As XmlNodeEventArgs)
    ' Called once for each element or text node in the file that clsSettings does not map.
    MsgBox("Restore settings error" & vbNewLine & " Unknown Node:" & e.Name & "" & vbTab & "" & e.Text)
  End Sub

  Private Sub xmlSerializer_UnknownAttribute(ByVal sender As Object, ByVal e As XmlAttributeEventArgs)
    ' Called once for each attribute in the file that clsSettings does not map.
    Dim attr As System.Xml.XmlAttribute = e.Attr
    Console.WriteLine("Unknown attribute " + attr.Name + "='" + attr.Value + "'")
  End Sub

  '==============================
#End Region
  '=================================================================================
#Region "Проверка корректности ввода пользователем"
  ''' <summary>
  ''' Keeps non-numeric text out of txtPort, because the version checks convert it with CInt.
  ''' </summary>
  Private Sub txtPort_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPort.Validating
    ' IsNumeric rejects empty text. It accepts decimals such as "80.5", which CInt later rounds to
    ' 80.
    If Not IsNumeric(CType(sender, TextBox).Text) Then
      MsgBox("not is numeric")
      ' Cancelling the event keeps the focus in txtPort until the text is numeric.
      e.Cancel = True
    End If
  End Sub

#End Region



End Class
