Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>The on-line part of opening the window: the version checks and the layer catalogs.</summary>
Public Class OnlineTests

    ''' <summary>
    ''' Both version dialogs are checked: the expected text covers the Google lines, and after the
    ''' click the last dialog shown must also hold the Yandex lines.
    ''' </summary>
    <Fact>
    Public Sub OpeningUpdatesTheGoogleAndYandexVersionsForTheSession()
        Using s As New Session
            s.Dialogs.Expect(String.Join(vbNewLine, "GoogleMap = m@131", "GoogleSat = 66"))
            s.Command.OnClick()
            Assert.Contains("YandexMap = 2.16.0" & vbNewLine & "YandexSat = 1.19.0", s.Dialogs.Seen.Last())
            ' The ini on disk still equals the shipped text afterwards, so the versions read
            ' online are not written back to it.
            Assert.Equal(Session.ShippedIni, File.ReadAllText(Session.IniPath))
            ' Asked again, the versions read before are given.
            Dim v As New clsGoogleVersion
            ' The first call reads the versions; the second must return the same table, indexed
            ' here by map type.
            v.GetGoogleVersion()
            Assert.Equal("m@131", v.GetGoogleVersion()(clsEnumMapType.enMapType.GMap))
        End Using
        ' A page that names no Google version updates nothing and says so; one that lacks a version
        ' updates the others.
        Using s As New Session
            ' The regex turns every Google line of the served versions file into "none". SetFile
            ' keeps the old text so Dispose can put it back.
            s.SetFile("versions.txt", Regex.Replace(File.ReadAllText(Path.Combine(Session.Dir, "versions.txt")), "Google(\w+)=.*", "Google$1=none"))
            s.Open("Не удалось автоматически обновить текущие версии какрт Гугл")
        End Using
        Using s As New Session
            ' Only GoogleMap is blanked, and the expected message still lists GoogleSat and goes
            ' on to the Yandex part.
            s.SetFile("versions.txt", File.ReadAllText(Path.Combine(Session.Dir, "versions.txt")).Replace("GoogleMap=m@131", "GoogleMap=none"))
            s.Open(String.Join(vbNewLine, "значениям", "", "GoogleSat = 66", "Версии карт Яндекс"))
        End Using
        Using s As New Session
            ' Each served version is lowered one step, and Open("") then expects no version dialog
            ' at all.
            s.SetFile("versions.txt", File.ReadAllText(Path.Combine(Session.Dir, "versions.txt")) _
                      .Replace("m@131", "m@130").Replace("GoogleSat=66", "GoogleSat=65").Replace("YandexMap=2.16.0", "YandexMap=2.15.0").Replace("YandexSat=1.19.0", "YandexSat=1.18.0"))
            s.Open("")
        End Using
    End Sub

    <Fact>
    Public Sub GoogleTerrainIsUpdatedAndEachMessageTellsItsOwnMaps()
        Dim doc As New XmlDocument
        doc.LoadXml(Session.ShippedIni)
        ' The node list is copied with ToList before removal, so removing nodes cannot upset the
        ' loop. Only GoogleMap is left.
        For Each node As XmlNode In doc.SelectNodes("//maps/map[@id!='GoogleMap']").Cast(Of XmlNode)().ToList()
            node.ParentNode.RemoveChild(node)
        Next
        ' The terrain map is a deep copy of GoogleMap, given its own id and output folder.
        Dim terrain As XmlNode = doc.SelectSingleNode("//maps/map").CloneNode(True)
        terrain.Attributes("id").Value = "GoogleTerrain"
        terrain.SelectSingleNode("DirOut").InnerText = "GoogleTerrain"
        ' Tiles cached by an earlier run are removed so that checking the layer must ask the
        ' server.
        If Directory.Exists(Path.Combine(Path.GetTempPath(), "Images", "GoogleTerrain")) Then Directory.Delete(Path.Combine(Path.GetTempPath(), "Images", "GoogleTerrain"), True)
        ' The ini's value is older than the served one, so opening reports GoogleTerrain =
        ' t@126,r@131 and takes it over.
        terrain.SelectSingleNode("Params/param[@id='Lyrs']").Attributes("value").Value = "t@125,r@130"
        doc.SelectSingleNode("//maps").AppendChild(terrain)
        Using s As New Session(doc.OuterXml)
            Dim f = s.Open("GoogleTerrain = t@126,r@131")
            ' No Yandex map: the Google text is not repeated for Yandex.
            Assert.Single(Regex.Matches(s.Dialogs.Seen.Last(), "GoogleMap = "))
            ' Item 1 is the appended terrain map. Its tile requests must use the updated lyrs
            ' value, not the ini's. The log is locked because the server adds to it.
            f.lstLayers.SetItemChecked(1, True)
            SyncLock Session.Server.Log
                Assert.Contains(Session.Server.Log, Function(l) l.Contains("lyrs=t@126,r@131&"))
            End SyncLock
        End Using
    End Sub

    ''' <summary>
    ''' Calls Init directly with the modifier keys instead of going through the command's click.
    ''' </summary>
    Private Shared Function OpenWithKeys(s As Session, keys As Keys) As frmTilesOnLine
        Dim f As New frmTilesOnLine
        f.Init(s.App, keys)
        Return f
    End Function

    ''' <summary>
    ''' Reads the ini from disk, so changes written by the window are seen. SelectSingleNode gives
    ''' Nothing when no map has the id.
    ''' </summary>
    Private Shared Function IniMap(id As String) As XmlNode
        Dim doc As New XmlDocument
        doc.Load(Session.IniPath)
        Return doc.SelectSingleNode("//maps/map[@id='" & id & "']")
    End Function

    <Fact>
    Public Sub ShiftMergesTheCatalogsLayersIntoTheIni()
        Using s As New Session
            s.Dialogs.Expect("GoogleMap = m@131")
            ' With Shift the catalogs' layers are appended to the existing maps, and the result is
            ' written into the ini.
            Dim f = OpenWithKeys(s, Keys.Shift)
            Assert.Equal("SPOT Saint Petersburg", f.lstLayers.Items(f.lstLayers.Items.Count - 1))
            Assert.Equal(9, f.lstLayers.Items.Count)
            Assert.Equal("http://maps.kosmosnimki.ru/TileSender.ashx?", IniMap("SPOT").SelectSingleNode("URLs/URLBase").InnerText)
            Assert.Equal("Landsat mosaic", IniMap("LANDSAT").SelectSingleNode("Name").InnerText)
            Assert.Equal("14", IniMap("LANDSAT").SelectSingleNode("Extent/Zmax").InnerText)
            Assert.NotNull(IniMap("GoogleMap"))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AltRebuildsTheListFromTheCatalogsWhenAnsweredYes()
        Using s As New Session
            ' Answered Yes, the list is rebuilt from the catalogs alone, and no version dialog is
            ' expected.
            s.Dialogs.Expect("будет полностью обновлен", "Yes")
            Dim f = OpenWithKeys(s, Keys.Alt)
            Assert.Equal({"Landsat mosaic", "SPOT Saint Petersburg"}, f.lstLayers.Items.Cast(Of String)().ToArray())
            f.Close()
        End Using
        Using s As New Session
            ' Answered No, the ordinary list of nine stays, with the usual version dialog.
            s.Dialogs.Expect("будет полностью обновлен", "No")
            s.Dialogs.Expect("GoogleMap = m@131")
            Dim f = OpenWithKeys(s, Keys.Alt)
            Assert.Equal(9, f.lstLayers.Items.Count)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ACatalogThatAnswers404IsReportedAndTheIniKept()
        Using s As New Session
            ' The catalog file names a map the server does not know. The failure is reported, and
            ' the ini must stay as shipped.
            s.SetFile("LayersConnect.ini", "http://maps.kosmosnimki.ru/TileSender.ashx?ModeKey=map&MapName=NONE")
            s.Dialogs.Expect("Не удается обновить список слоев")
            s.Dialogs.Expect("GoogleMap = m@131")
            OpenWithKeys(s, Keys.Shift).Close()
            Assert.Equal(Session.ShippedIni, File.ReadAllText(Session.IniPath))
        End Using
    End Sub

End Class
