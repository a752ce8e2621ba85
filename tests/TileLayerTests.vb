Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' The tile layers' jobs through the window as the host opens it, then the rules they rest on. The
''' shipped maps' boxes (about 145 by 118 km near Moscow) fit the 800 x 600 view at level 9, whose tiles
''' are T9 = 2 pi 6378137 / 2^9 metres wide: Google's x 308..310, rows 159..160 (down from the top).
''' </summary>
Public Class TileLayerTests
    Private Const T9 As Double = 78271.51696402048
    Private Const Scale9 As Double = 1155581.15767, Scale10 As Double = 577790.578835
    Private Shared ReadOnly Cache As String = Path.Combine(Path.GetTempPath(), "Images")
    Private m_logFrom As Integer

    ''' <summary>The window on an empty cache; the server's log is read from here.</summary>
    Private Function Open(s As Session) As frmTilesOnLine
        If Directory.Exists(Cache) Then Directory.Delete(Cache, True)
        Dim f = s.Open()
        Mark()
        Return f
    End Function

    Private Sub Mark()
        SyncLock Session.Server.Log
            m_logFrom = Session.Server.Log.Count
        End SyncLock
    End Sub

    ''' <summary>The URLs asked for since the mark, sorted.</summary>
    Private Function Requests() As String()
        SyncLock Session.Server.Log
            Return Sorted(Session.Server.Log.Skip(m_logFrom).Select(Function(l) l.Split(" "c)(1)))
        End SyncLock
    End Function

    Private Shared Function Sorted(items As IEnumerable(Of String)) As String()
        Return items.OrderBy(Function(x) x, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>The text ({0} x, {1} y) for each tile of the ranges, sorted.</summary>
    Private Shared Function Tiles(text As String, x0 As Integer, x1 As Integer, y0 As Integer, y1 As Integer) As String()
        Return Sorted(From x In Enumerable.Range(x0, x1 - x0 + 1) From y In Enumerable.Range(y0, y1 - y0 + 1) Select String.Format(text, x, y))
    End Function

    ''' <summary>A tile layer's rows as z_x_y, sorted.</summary>
    Private Shared Function Rows(layer As ILayer) As String()
        Dim t As ITable = CType(layer, IRasterCatalogLayer).CatalogTable.Table
        Dim c As ICursor = t.Search(Nothing, False), r As IRow = c.NextRow(), l As New List(Of String)
        Do Until r Is Nothing
            l.Add(r.Value(t.FindField("TileZ")) & "_" & r.Value(t.FindField("TileX")) & "_" & r.Value(t.FindField("TileY")))
            r = c.NextRow()
        Loop
        Return Sorted(l)
    End Function

    Private Shared Function Layer(s As Session, name As String) As ILayer
        Return Enumerable.Range(0, s.Map.LayerCount).Select(Function(i) s.Map.Layer(i)).Single(Function(l) l.Name = name)
    End Function

    Private Shared Function TileFile(id As String, z As Integer, x As Integer, y As Integer, ext As String) As String
        Return Path.Combine(Cache, id, z.ToString, x.ToString, z & "_" & x & "_" & y & "." & ext)
    End Function

    ''' <summary>The user drags the slider to a level and lets go.</summary>
    Private Shared Sub Slide(f As frmTilesOnLine, level As Integer)
        f.SliderZoom.Value = -level
        Raise(f.SliderZoom, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub

    Private Shared Sub Raise(c As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>A tile's aux.xml and world file: pixel size T9 / 256, the top-left pixel's centre (edges in T9).</summary>
    Private Shared Sub AssertTile(tile As String, worldExt As String, left As Double, top As Double)
        Assert.True(File.Exists(tile & ".aux.xml"), tile)
        Dim p As Double = T9 / 256
        Assert.Equal({p, 0, 0, -p, left * T9 + p / 2, top * T9 - p / 2}.Select(Function(v) Math.Round(v, 3)),
                     File.ReadAllLines(Path.ChangeExtension(tile, worldExt)).Select(Function(v) Math.Round(Double.Parse(v, CultureInfo.InvariantCulture), 3)))
    End Sub

    Private Shared Sub AssertView(s As Session, x As Double, y As Double, scale As Double)
        Dim e = s.Map.Extent
        Assert.Equal({x, y, scale}, {Math.Round((e.XMin + e.XMax) / 2), Math.Round((e.YMin + e.YMax) / 2), Math.Round(s.Map.MapScale, 2)})
    End Sub

    <Fact>
    Public Sub CheckingAMapAddsItsLayerZoomsToItsBoxAndCachesTheVisibleTiles()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            Assert.Equal(1, s.Map.LayerCount)
            Dim l = s.Map.Layer(0)
            Assert.Equal("Google Map", l.Name)
            ' The box's centre at level 9's scale; its 3 x 2 tiles, each asked for once.
            AssertView(s, 4191179, 7499152, 1155581.16)
            Assert.Equal(Tiles("9_{0}_{1}", 308, 310, 159, 160), Rows(l))
            Assert.Equal(6, Requests().Length)
            Assert.True(File.Exists(TileFile("GoogleMap", 9, 310, 160, "png")))
            f.lstLayers.SetItemChecked(0, False)
            Assert.False(l.Visible)
            f.lstLayers.SetItemChecked(0, True)
            Assert.True(l.Visible)
            Assert.Equal(1, s.Map.LayerCount)
            Assert.Equal(6, Requests().Length)
        End Using
    End Sub

    <Fact>
    Public Sub TheSliderBringsInTheNewLevelDiscreteZoomSnapsAndFixedZoomKeepsTheLevel()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            Dim l = s.Map.Layer(0)
            Mark()
            ' Level 10's view (122 x 92 km) holds tiles x 617..620, rows 319..321; level 9's rows go.
            Slide(f, 10)
            Assert.Equal(Scale10, s.Map.MapScale, 3)
            Assert.Equal(Tiles("10_{0}_{1}", 617, 620, 319, 321), Rows(l))
            Assert.Equal(12, Requests().Count(Function(u) u.Contains("&z=10&")))
            ' Discrete zoom (on at the start): the host's zoom in to a scale between levels 10 and 11
            ' snaps to level 11 (a zoom in goes one level at least).
            s.Map.MapScale = 400000
            Assert.Equal(Scale10 / 2, s.Map.MapScale, 2)
            Assert.Equal(-11, f.SliderZoom.Value)
            ' Fixed zoom: at level 12's scale the layer keeps level 11, the view's 2 x 2 tiles from the cache.
            Raise(f.chkFixedZoom, "OnClick", EventArgs.Empty)
            Assert.Equal("зафиксирован: 11", f.chkFixedZoom.Text)
            Mark()
            Slide(f, 12)
            Assert.Equal(Scale10 / 4, s.Map.MapScale, 2)
            Assert.Equal(Tiles("11_{0}_{1}", 1237, 1238, 640, 641), Rows(l))
            Assert.Empty(Requests())
        End Using
    End Sub

    <Fact>
    Public Sub CacheOnlyAsksForNothingAndNetUpdateKeepsCopiesOnlyWhenAnsweredYes()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            Dim l = s.Map.Layer(0)
            f.TabControl1.SelectedTab = f.TabPage6
            f.RadioCash.PerformClick()
            Mark()
            Slide(f, 10)
            Assert.Empty(Requests())
            Assert.Empty(Rows(l))
            s.Dialogs.Expect("Вы выбрали обновление данных", "No")
            f.RadioInet.PerformClick()
            Assert.True(f.RadioCash.Checked)
            Assert.Equal(frmTilesOnLine.TilesSource.Cash, f.eTilesSource)
            s.Dialogs.Expect("Вы выбрали обновление данных", "Yes")
            f.RadioInet.PerformClick()
            ' Back at level 9 the six cached tiles are kept as *_copy.* and asked for again.
            Slide(f, 9)
            Assert.Equal(6, Requests().Length)
            Assert.Equal(Tiles("9_{0}_{1}", 308, 310, 159, 160), Rows(l))
            Dim tile As String = TileFile("GoogleMap", 9, 308, 159, "png")
            Assert.True(File.Exists(tile) And File.Exists(tile.Replace(".png", "_copy.png")))
        End Using
    End Sub

    ''' <summary>Slides Google Map to level 10 with one tile slow, and acts once n tiles were asked for.</summary>
    Private Sub SlideToLevel10While(s As Session, f As frmTilesOnLine, slowTile As String, n As Integer, action As Action)
        s.SetFile("sources.txt", "mt0.google.com/vt/*" & slowTile & "* slow" & vbLf & File.ReadAllText(Path.Combine(Session.Dir, "sources.txt")))
        Mark()
        Using t As New Timer With {.Interval = 20}
            AddHandler t.Tick, Sub()
                                   If Requests().Length < n Then Exit Sub
                                   t.Stop()
                                   action()
                               End Sub
            t.Start()
            Slide(f, 10)
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsARunningDownloadAndKeepsTheTilesOnDisk()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            ' Level 10's tiles come column by column, rows upward: 617/321, 617/320, then 617/319, which is slow.
            SlideToLevel10While(s, f, "&x=617&y=319&", 3, Sub() f.cmdDownloaderStop.PerformClick())
            Assert.Equal(3, Requests().Length)
            Assert.Equal({"10_617_320", "10_617_321"}, Rows(s.Map.Layer(0)))
            Assert.True(File.Exists(TileFile("GoogleMap", 10, 617, 320, "png")))
            Assert.False(File.Exists(TileFile("GoogleMap", 10, 617, 319, "png")))
            Assert.False(f.cmdDownloaderStop.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub APanDuringADownloadBringsInTheTilesOfTheNewView()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            ' Level 10's first tile, 617/321, comes slowly; one tile north the view holds rows 318..320.
            SlideToLevel10While(s, f, "&x=617&y=321&", 1, Sub()
                                                              Dim e = s.Map.Extent
                                                              e.PutCoords(e.XMin, e.YMin + T9 / 2, e.XMax, e.YMax + T9 / 2)
                                                              s.Map.Extent = e
                                                          End Sub)
            Assert.Equal(Tiles("10_{0}_{1}", 617, 620, 318, 320), Rows(s.Map.Layer(0)))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToLayerAndToStartFromTheMenuAndTheListsContextMenu()
        Dim doc As New XmlDocument
        doc.LoadXml(Session.ShippedIni)
        For Each n As XmlNode In doc.SelectNodes("//map[@id='GoogleSat']/*[name()='Start' or name()='Extent']").Cast(Of XmlNode).ToList()
            n.ParentNode.RemoveChild(n)
        Next
        Using s As New Session(doc.OuterXml)
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            f.lstLayers.SelectedIndex = 0
            s.Map.MapScale = 100000000
            ' Start: x, y at level 10's scale; the layer: the box's centre at the level it fits.
            f.mnuZoomToStart.PerformClick()
            AssertView(s, 4187539, 7509955, 577790.58)
            Raise(f.ContextMenuLayer, "OnClick", EventArgs.Empty)
            AssertView(s, 4191179, 7499152, 1155581.16)
            ' A map without start and box says so, from either menu.
            f.lstLayers.SetItemChecked(1, True)
            f.lstLayers.SelectedIndex = 1
            s.Dialogs.Expect("нет стартовых параметров")
            f.cmnuZoomToStart.PerformClick()
            s.Dialogs.Expect("Не определены экстенты карты")
            f.mnuZoomToLayer.PerformClick()
            AssertView(s, 4191179, 7499152, 1155581.16)
        End Using
    End Sub

    <Fact>
    Public Sub ReopeningTheWindowReattachesTheListToTheTileLayers()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            f.lstLayers.SetItemChecked(3, True)
            f.lstLayers.SetItemChecked(3, False)
            ' The window opened again, by another command button of the host.
            Dim c As New clsTilesOnLineCommand
            c.OnCreate(s.App)
            s.Dialogs.Expect("GoogleMap = m@131")
            c.OnClick()
            Dim g = Application.OpenForms.OfType(Of frmTilesOnLine)().Last()
            Assert.NotSame(f, g)
            Assert.Equal({0}, g.lstLayers.CheckedIndices.Cast(Of Integer)())
            g.lstLayers.SetItemChecked(3, True)
            g.lstLayers.SetItemChecked(0, False)
            Assert.Equal(2, s.Map.LayerCount)
            Assert.True(Layer(s, "Yandex Map").Visible)
            Assert.False(Layer(s, "Google Map").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowRemovesItsTileLayers()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            f.lstLayers.SetItemChecked(3, True)
            Assert.Equal(2, s.Map.LayerCount)
            f.Close()
            Assert.Equal(0, s.Map.LayerCount)
        End Using
    End Sub

    <Fact>
    Public Sub ALayerDeletedFromTheMapUnchecksItsEntry()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            f.lstLayers.SetItemChecked(3, True)
            CType(s.Map, Map).DeleteLayer(Layer(s, "Google Map"))
            Assert.Equal({3}, f.lstLayers.CheckedIndices.Cast(Of Integer)())
            ' Checked again, the map gets a new layer.
            f.lstLayers.SetItemChecked(0, True)
            Assert.Equal(2, s.Map.LayerCount)
            Assert.NotNull(Layer(s, "Google Map"))
        End Using
    End Sub

    ' A map of each tile type, in the list and as a layer.
    Private Shared ReadOnly TypeMaps() As Integer = {0, 2, 3, 5, 6, 7}
    Private Shared ReadOnly TypeNames() As String = {"Google Map", "Virtual Earth Map", "Yandex Map", "Landsat (Scanex)", "Yahoo Map", "Wikimapia"}

    <Fact>
    Public Sub EachTileTypeAsksForItsTilesByItsRuleAndNamesTheirFiles()
        Using s As New Session
            ' Virtual Earth sends JPEG under .png names.
            s.SetFile("sources.txt", File.ReadAllText(Path.Combine(Session.Dir, "sources.txt")).Replace("tiles/r* png", "tiles/r* jpg"))
            Dim f = Open(s)
            For Each i In TypeMaps
                f.lstLayers.SetItemChecked(i, True)
            Next
            ' Google: x, y, z and the first (3x + y) mod 8 letters of "Galileo". Virtual Earth: the quadkey
            ' (a digit a level: x bit + 2 * y bit). Yandex: its box's Scanex tiles x 52..55, y 94..97 (from the
            ' origin, rows up) as x + 256 and 255 - y. Scanex: those. Yahoo: rows up from the equator, level + 1.
            ' Wikimapia: host i(x mod 4 + 4 * (y mod 4)).
            Dim expected = {"308&y=159&z=9&s=Gal", "308&y=160&z=9&s=Gali", "309&y=159&z=9&s=Galile", "309&y=160&z=9&s=Galileo",
                "310&y=159&z=9&s=G", "310&y=160&z=9&s=Ga"}.Select(Function(t) "http://mt0.google.com/vt/lyrs=m@131&hl=ru&x=" & t).Concat(
                {"120132322", "120310100", "120132323", "120310101", "120132332", "120310110"}.Select(Function(q) "http://r0.ortho.tiles.virtualearth.net/tiles/r" & q & ".png?g=45")).Concat(
                Tiles("http://vec01.maps.yandex.net/tiles?l=map&v=2.16.0&x={0}&y={1}&z=9", 308, 311, 158, 161)).Concat(
                Tiles("http://maps.kosmosnimki.ru/TileSender.ashx?ModeKey=tile&MapName=KOSMOSNIMKI&LayerName=LANDSAT&x={0}&y={1}&z=9", 52, 55, 94, 97)).Concat(
                Tiles("http://maps.yimg.com/hx/tl?b=1&v=4.3&.intl=en&x={0}&y={1}&z=10&r=1", 308, 310, 95, 96)).Concat(
                {"0.wikimapia.org/?x=308&y=160", "12.wikimapia.org/?x=308&y=159", "1.wikimapia.org/?x=309&y=160", "13.wikimapia.org/?x=309&y=159",
                 "2.wikimapia.org/?x=310&y=160", "14.wikimapia.org/?x=310&y=159"}.Select(Function(w) "http://i" & w & "&zoom=9&type=map&lng=1"))
            Assert.Equal(Sorted(expected), Requests())
            ' Rows and files are named z_x_y by the numbers asked for (Yandex's own, Scanex's), z the level.
            Dim r = TypeNames.Select(Function(n) Rows(Layer(s, n))).ToArray()
            Assert.Equal({Tiles("9_{0}_{1}", 308, 310, 159, 160), Tiles("9_{0}_{1}", 308, 311, 158, 161), Tiles("9_{0}_{1}", 52, 55, 94, 97), Tiles("9_{0}_{1}", 308, 310, 95, 96)},
                         {r(0), r(2), r(3), r(4)})
            Assert.Equal({r(0), r(0)}, {r(1), r(5)})
            ' Each x 308 (Scanex 52) tile's left edge is 52 tiles east of the origin; its top edge: Google's row
            ' 159 is 256 - 159 rows below the top, Yandex's 158 is Scanex's 97 (+ 1), Scanex's 94 (+ 1), Yahoo's 95 (+ 1).
            AssertTile(TileFile("GoogleMap", 9, 308, 159, "png"), "pgw", 52, 97)
            AssertTile(TileFile("VirtualEarthMap", 9, 308, 159, "png"), "jgw", 52, 97)
            AssertTile(TileFile("YandexMap", 9, 308, 158, "png"), "pgw", 52, 98)
            AssertTile(TileFile("LANDSAT", 9, 52, 94, "jpg"), "jgw", 52, 95)
            AssertTile(TileFile("YahooMap", 9, 308, 95, "png"), "pgw", 52, 96)
            AssertTile(TileFile("WikimapiaMap", 9, 308, 159, "png"), "pgw", 52, 97)
        End Using
    End Sub

    ''' <summary>The shipped ini with a copy of Landsat's map, changed by the action.</summary>
    Private Shared Function IniWithLandsatCopy(change As Action(Of XmlNode)) As String
        Dim doc As New XmlDocument
        doc.LoadXml(Session.ShippedIni)
        Dim copy As XmlNode = doc.SelectSingleNode("//map[@id='LANDSAT']").CloneNode(True)
        change(copy)
        doc.SelectSingleNode("//maps").AppendChild(copy)
        Return doc.OuterXml
    End Function

    <Fact>
    Public Sub AMapOfAnotherTileTypeIsTiledAsScanex()
        Using s As New Session(IniWithLandsatCopy(Sub(m)
                                                       m.Attributes("id").Value = "OTHER"
                                                       m.SelectSingleNode("Name").InnerText = "Other"
                                                       m.SelectSingleNode("DirOut").InnerText = "OTHER"
                                                       m.SelectSingleNode("TilesType").InnerText = "Kosmosnimki"
                                                   End Sub))
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(8, True)
            Assert.Equal(Tiles("9_{0}_{1}", 52, 55, 94, 97), Rows(s.Map.Layer(0)))
            AssertTile(TileFile("OTHER", 9, 52, 94, "jpg"), "jgw", 52, 95)
        End Using
    End Sub

    <Fact>
    Public Sub ABoxWrittenWithADotIsReadWhereTheDecimalsTakeAComma()
        Dim c As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Using s As New Session(Session.ShippedIni.Replace("<Xmin>4118821<", "<Xmin>4118821.5<").Replace("<Ymax>7558416<", "<Ymax>7558416.5<"))
            Dim f = Open(s)
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("ru-RU")
            Try
                f.lstLayers.SetItemChecked(0, True)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = c
            End Try
            AssertView(s, 4191179, 7499152, 1155581.16)
            Assert.Equal(Tiles("9_{0}_{1}", 308, 310, 159, 160), Rows(s.Map.Layer(0)))
        End Using
    End Sub

    <Fact>
    Public Sub APanDeletesTheRowsOfTilesLeftOutOfTheView()
        Using s As New Session
            Dim f = Open(s)
            For Each i In TypeMaps.Take(5)
                f.lstLayers.SetItemChecked(i, True)
            Next
            Mark()
            ' 150 km east: the view (245 km wide) no longer holds x 308 (Scanex 52) of the boxes.
            Dim e = s.Map.Extent
            e.PutCoords(e.XMin + 150000, e.YMin, e.XMax + 150000, e.YMax)
            s.Map.Extent = e
            Assert.Equal({Tiles("9_{0}_{1}", 309, 310, 159, 160), Tiles("9_{0}_{1}", 309, 310, 159, 160), Tiles("9_{0}_{1}", 309, 311, 158, 161),
                          Tiles("9_{0}_{1}", 53, 55, 94, 97), Tiles("9_{0}_{1}", 309, 310, 95, 96)}, TypeNames.Take(5).Select(Function(n) Rows(Layer(s, n))))
            Assert.Empty(Requests())
        End Using
    End Sub

    <Fact>
    Public Sub ATileThatFailsIsEmptyOrNoImageLeavesNoFileAndNoRow()
        Using s As New Session
            ' 308's are not found, 309/160 comes empty, 309/159 as text.
            s.SetFile("catalog.xml", "")
            s.SetFile("sources.txt", "mt0.google.com/vt/*&x=309&y=160&* catalog.xml" & vbLf & "mt0.google.com/vt/*&x=309&y=159&* versions.txt" & vbLf &
                      File.ReadAllText(Path.Combine(Session.Dir, "sources.txt")).Replace("mt0.google.com/vt/lyrs=* png", "mt0.google.com/vt/*&x=310&* png"))
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(0, True)
            ' The four that fail are asked for again when the view zooms to the box.
            Assert.Equal(6, Requests().Distinct().Count())
            Assert.Equal({"9_310_159", "9_310_160"}, Rows(s.Map.Layer(0)))
            Assert.Equal({"9_310_159.png", "9_310_160.png"}, Sorted(Directory.GetFiles(Path.Combine(Cache, "GoogleMap", "9"), "*.png", SearchOption.AllDirectories).Select(Function(p) Path.GetFileName(p))))
        End Using
    End Sub

    <Fact>
    Public Sub ACachedYahooTileKeepsItsPlaceAndGetsItsWorldFileAgain()
        Using s As New Session
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(6, True)
            Slide(f, 10)
            File.Delete(TileFile("YahooMap", 9, 308, 95, "pgw"))
            Slide(f, 9)
            ' Back at level 9 from the cache: Yahoo's x 308 (asked for as level 10) starts 52 tiles east of the origin,
            ' and the world file written again holds its top-left pixel's centre.
            AssertTile(TileFile("YahooMap", 9, 308, 95, "png"), "pgw", 52, 96)
            Dim t As ITable = CType(s.Map.Layer(0), IRasterCatalogLayer).CatalogTable.Table
            Dim r = t.Search(New QueryFilter With {.WhereClause = "TileX=308"}, False).NextRow()
            Assert.Equal(52 * T9, CDbl(r.Value(t.FindField("Xmin"))), 3)
        End Using
    End Sub

    <Fact>
    Public Sub AMapCheckedFarFromTheViewAsksForItsTilesAtItsBoxLevel()
        ' SPOT: Landsat's map with its own layer and box, near Saint Petersburg (fits level 10).
        Dim ini As String = IniWithLandsatCopy(
            Sub(spot)
                spot.Attributes("id").Value = "SPOT"
                spot.SelectSingleNode("Params/param[@id='LayerName']/@value").Value = "SPOT"
                spot.SelectSingleNode("Name").InnerText = "SPOT Saint Petersburg"
                spot.SelectSingleNode("DirOut").InnerText = "SPOT"
                Dim box() As String = {"Xmin", "3328453", "Ymin", "8318380", "Xmax", "3417508", "Ymax", "8384959"}
                For i As Integer = 0 To 6 Step 2
                    spot.SelectSingleNode("Extent/" & box(i)).InnerText = box(i + 1)
                Next
            End Sub)
        Using s As New Session(ini)
            Dim f = Open(s)
            f.lstLayers.SetItemChecked(8, True)
            f.lstLayers.SetItemChecked(8, False)
            Mark()
            ' Landsat's box, 700 km away, fits level 9: its 4 x 4 tiles come at once.
            f.lstLayers.SetItemChecked(5, True)
            Assert.Equal(-9, f.SliderZoom.Value)
            Assert.Equal(Tiles("http://maps.kosmosnimki.ru/TileSender.ashx?ModeKey=tile&MapName=KOSMOSNIMKI&LayerName=LANDSAT&x={0}&y={1}&z=9", 52, 55, 94, 97), Requests())
        End Using
    End Sub

End Class
