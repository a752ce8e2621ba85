Imports System.Xml

''' <summary>The window's own jobs, each as the host opens the window through the command.</summary>
Public Class WindowTests

    ''' <summary>
    ''' Builds ini text from the shipped ini by removing every map node whose id is not among the
    ''' given ids, so IniWithMaps("YandexMap") keeps one map and a call with no ids keeps none. The
    ''' matches are copied into a list first, so removing nodes does not disturb the loop.
    ''' </summary>
    Private Shared Function IniWithMaps(ParamArray ids As String()) As String
        Dim doc As New XmlDocument
        doc.LoadXml(Session.ShippedIni)
        For Each node As XmlNode In doc.SelectNodes("//maps/map").Cast(Of XmlNode)().ToList()
            If Not ids.Contains(node.Attributes("id").Value) Then node.ParentNode.RemoveChild(node)
        Next
        Return doc.OuterXml
    End Function

    <Fact>
    Public Sub OpenListsTheIniMapsAndGivesTheMapWebMercator()
        ' The ini passed to Session holds only these two maps. The list shows each map's display
        ' name, not its id: GoogleMap appears as "Google Map".
        Using s As New Session(IniWithMaps("GoogleMap", "LANDSAT"))
            Dim f = s.Open()
            Assert.Equal({"Google Map", "Landsat (Scanex)"}, f.lstLayers.Items.Cast(Of String)().ToArray())
            ' Levels 1..17 and 1..13: the slider runs from -17 to 0 (Init's range always holds level 0).
            Assert.Equal(-17, f.SliderZoom.Minimum)
            Assert.Equal(0, f.SliderZoom.Maximum)
            ' Opening puts the map in Web Mercator and sets its scale to the value of mapScale
            ' with these arguments, checked to three decimals.
            Assert.Equal("WGS_1984_Web_Mercator_Auxiliary_Sphere", s.Map.SpatialReference.Name)
            Assert.Equal(mapScale(0, 1, 6), s.Map.MapScale, 3)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingIniIsReportedAndABlankOneWritten()
        ' An empty ini path makes opening fail to find the ini. The window then reports this,
        ' writes a blank ini with the Images cache folder and an empty maps element, and lists no
        ' layers.
        Using s As New Session("")
            ' The expected dialog is registered before Open, because the message is shown while
            ' the window opens.
            s.Dialogs.Expect("ini-файл не найден")
            Dim f = s.Open("")
            Assert.Equal(0, f.lstLayers.Items.Count)
            Dim doc As New XmlDocument
            doc.Load(Session.IniPath)
            Assert.Equal("Images", doc.SelectSingleNode("//Startup/CashDir").InnerText)
            Assert.NotNull(doc.SelectSingleNode("//maps"))
        End Using
    End Sub

    <Fact>
    Public Sub TheProjectionItemsSetTheMapsSystem()
        Using s As New Session
            Dim f = s.Open()
            f.mnuMercatorWGS84.PerformClick()
            Assert.Equal("World_Mercator", s.Map.SpatialReference.Name)
            f.mnuMercatorSphereEsri.PerformClick()
            Assert.Equal("Sphere_Mercator", s.Map.SpatialReference.Name)
            f.mnuMercatorSphereWeb.PerformClick()
            Assert.Equal("WGS_1984_Web_Mercator_Auxiliary_Sphere", s.Map.SpatialReference.Name)
            ' The window is first switched to World Mercator, so the Auxiliary Sphere item is seen
            ' to change the system rather than leave Web Mercator in place.
            f.mnuMercatorWGS84.PerformClick()
            f.mnuMercatorAuxilarySphere.PerformClick()
            Assert.Equal("WGS_1984_Web_Mercator_Auxiliary_Sphere", s.Map.SpatialReference.Name)
        End Using
    End Sub

    <Fact>
    Public Sub TheIniIsEditedAndSavedAndTheAboutBoxOpens()
        Using s As New Session
            Dim f = s.Open()
            Dim shown As String = Nothing
            ' The handler runs when the edit dialog opens. It records the text shown, replaces it
            ' with a one-map ini and saves.
            s.Dialogs.ExpectForm(Of frmEditIniFileExt2)(
                Sub(d)
                    shown = d.txtIni.Text
                    d.txtIni.Text = IniWithMaps("YandexMap")
                    d.cmdSave.PerformClick()
                End Sub)
            f.mnuEditIni.PerformClick()
            ' The dialog showed the ini file as shipped, and saving wrote the new text to the ini
            ' path unchanged.
            Assert.Equal(Session.ShippedIni, shown)
            Assert.Equal(IniWithMaps("YandexMap"), File.ReadAllText(Session.IniPath))
            f.Close()
            ' A window reopened after the save reads the edited ini, so it lists only the Yandex
            ' map.
            f = s.Open("YandexMap = 2.16.0")
            Assert.Equal({"Yandex Map"}, f.lstLayers.Items.Cast(Of String)().ToArray())

            Dim about As String = Nothing
            s.Dialogs.ExpectForm(Of frmAbout)(Sub(d)
                                                  about = d.lblAbout.Text
                                                  d.cmdOK.PerformClick()
                                              End Sub)
            f.mnuAbout.PerformClick()
            Assert.Contains(My.Application.Info.Version.ToString, about)
        End Using
    End Sub

    <Fact>
    Public Sub ProxySettingsAreSavedAndRestoredThePasswordOnlyWhenAsked()
        Using s As New Session
            ' The round trip runs once with the password kept and once without.
            For Each savePassword In {True, False}
                Dim f = s.Open()
                f.TabControl1.SelectedTab = f.TabPage6
                ' A port with a non-digit fails validation on the proxy tab, and the window
                ' reports it.
                f.txtPort.Text = "80x"
                s.Dialogs.Expect("not is numeric")
                Assert.False(f.ValidateChildren())
                f.chkProxy.Checked = True
                f.txtProxyHost.Text = "127.0.0.1"
                f.txtPort.Text = Session.Server.Port
                f.txtLogin.Text = "user"
                f.txtPassword.Text = "secret"
                f.chkSavePassword.Checked = savePassword
                f.cmdSaveProxySettings.PerformClick()
                f.Close()
                f = s.Open()
                Assert.True(f.chkProxy.Checked)
                Assert.Equal(Session.Server.Port.ToString, f.txtPort.Text)
                Assert.Equal("user", f.txtLogin.Text)
                ' The login is always restored, but the password only when its box was checked on
                ' saving.
                Assert.Equal(If(savePassword, "secret", ""), f.txtPassword.Text)
                f.TabControl1.SelectedTab = f.TabPage6
                ' Turning the proxy off and saving leaves the settings file without a proxy for
                ' the next pass.
                f.chkProxy.Checked = False
                f.cmdSaveProxySettings.PerformClick()
                f.Close()
            Next
            ' A damaged settings file is reported, and the window opens with its maps all the same.
            Dim cfg As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TilesOnLine", "TilesOnLine.cfg")
            ' A truncated XML settings file makes restoring fail. The window still lists all eight
            ' shipped maps, and the file is deleted afterwards so later sessions start clean.
            File.WriteAllText(cfg, "<clsSettings")
            Try
                s.Dialogs.Expect("RestoreSettings")
                Assert.Equal(8, s.Open().lstLayers.Items.Count)
            Finally
                File.Delete(cfg)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheTitleSaysDemoAndTheWatermarkIsDrawnOverTheMap()
        Using s As New Session
            Dim f = s.Open()
            f.Show()
            Assert.Equal("TilesOnLine (demo)", f.Text)
            Dim display = CType(CType(s.Map, IActiveView).ScreenDisplay, ESRI.ArcGIS.Display.ScreenDisplay)
            ' Clearing the last drawn text means the assertion sees only what this refresh draws.
            display.LastText = Nothing
            CType(s.Map, IActiveView).Refresh()
            Assert.Equal("Tiles On-line Demo version", display.LastText)
        End Using
    End Sub

End Class
