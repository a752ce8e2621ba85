Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

''' <summary>The mosaic tab: the envelope tool, the output raster, Mosaic! and the level box.</summary>
Public Class MosaicTests
    ' Half the width of the Mercator world (pi * 6378137 metres); a tile of level z is 2 * HALF / 2^z wide.
    Private Const HALF As Double = 20037508.342789244

    Private Shared Function TileSize(z As Integer) As Double
        Return 2 * HALF / 2 ^ z
    End Function

    Private Shared Function Open(s As Session) As frmTilesOnLine
        Dim f = s.Open()
        f.TabControl1.SelectedTab = f.TabPage2
        Return f
    End Function

    ' Checks the map of the list's index, its cache folder emptied first.
    Private Shared Sub Check(f As frmTilesOnLine, index As Integer, id As String)
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "Images", id)
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
        f.lstLayers.SetItemChecked(index, True)
    End Sub

    ' The envelope tool dragged in the host's 800 x 600 map area from one map point to another.
    Private Shared Sub Drag(s As Session, f As frmTilesOnLine, x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        f.TabControl2.SelectedTab = f.TabPage5
        f.cmdGetEnvelope.PerformClick()
        Dim e As IEnvelope = s.Map.Extent, tool = CType(s.App.CurrentTool.Command, ITool)
        tool.OnMouseDown(1, 0, CInt((x0 - e.XMin) / e.Width * 800), CInt((e.YMax - y0) / e.Height * 600))
        tool.OnMouseUp(1, 0, CInt((x1 - e.XMin) / e.Width * 800), CInt((e.YMax - y1) / e.Height * 600))
    End Sub

    ' Drags over the tiles x0..x1, y0..y1 (rows counted down from the top, as Google's) of level z, centre to centre.
    Private Shared Sub DragTiles(s As Session, f As frmTilesOnLine, z As Integer, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer)
        Dim t As Double = TileSize(z)
        Drag(s, f, (x0 + 0.5) * t - HALF, HALF - (y0 + 0.5) * t, (x1 + 0.5) * t - HALF, HALF - (y1 + 0.5) * t)
    End Sub

    ' The output raster typed into the save dialog (then the message expected, if any).
    Private Shared Sub ChooseOutput(s As Session, f As frmTilesOnLine, sPath As String, Optional message As String = Nothing)
        f.TabControl2.SelectedTab = f.TabPage3
        s.Dialogs.ExpectForm(Of Form)(Sub(d)
                                          d.Controls.OfType(Of TextBox)().Single().Text = sPath
                                          Dialogs.ClickButton(d, "OK")
                                      End Sub)
        If message IsNot Nothing Then s.Dialogs.Expect(message)
        f.cmdMosaicFile.PerformClick()
    End Sub

    ' The image's size in pixels and its world file's six values.
    Private Shared Sub AssertImage(sPath As String, w As Integer, h As Integer, ParamArray world As Double())
        Using b As New System.Drawing.Bitmap(sPath)
            Assert.Equal({w, h}, {b.Width, b.Height})
        End Using
        Dim v() As Double = File.ReadAllLines(Path.ChangeExtension(sPath, "pgw")).Select(Function(l) Double.Parse(l, CultureInfo.InvariantCulture)).ToArray()
        Assert.Equal(6, v.Length)
        For i As Integer = 0 To 5
            Assert.Equal(world(i), v(i), 4)
        Next
    End Sub

    Private Shared Function LogCount() As Integer
        SyncLock Session.Server.Log
            Return Session.Server.Log.Count
        End SyncLock
    End Function

    ' The tiles "x,y" of the requests (since the log had n lines) that match the pattern, sorted.
    Private Shared Function Requested(n As Integer, pattern As String) As String()
        SyncLock Session.Server.Log
            Return Session.Server.Log.Skip(n).Select(Function(l) Regex.Match(l, pattern)).Where(Function(m) m.Success) _
                .Select(Function(m) m.Groups(1).Value & "," & m.Groups(2).Value).OrderBy(Function(t) t).ToArray()
        End SyncLock
    End Function

    Private Shared Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub TheEnvelopeToolFillsTheBoxesWithTheDraggedRectangle()
        Using s As New Session
            Dim f = Open(s)
            f.TabControl2.SelectedTab = f.TabPage5
            ' A view of 8000 by 6000 map units over the 800 by 600 pixels: 10 units a pixel, y upward
            ' (kept as it is set: not snapped to a level's scale).
            f.chkDiscreteZoom.Checked = False
            Dim e As IEnvelope = New Envelope
            e.PutCoords(0, 0, 8000, 6000)
            s.Map.Extent = e
            f.cmdGetEnvelope.PerformClick()
            Dim tool = CType(s.App.CurrentTool.Command, ITool)
            tool.OnMouseDown(1, 0, 300, 150)
            tool.OnMouseUp(1, 0, 100, 450)
            Assert.Equal({"1000", "3000", "1500", "4500"}, {f.txtXmin.Text, f.txtXmax.Text, f.txtYmin.Text, f.txtYmax.Text})
            Assert.True(f.chkShowBBox.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub TheOutputRasterTakesAnImageNameAndRefusesAnUnknownExtension()
        Using s As New Session
            Dim f = Open(s)
            Dim d As String = NewFolder()
            ChooseOutput(s, f, Path.Combine(d, "m.tif"))
            Assert.Equal(Path.Combine(d, "m.tif"), f.txtOutRaster.Text)
            ChooseOutput(s, f, Path.Combine(d, "m.xyz"), "Invalid raster format")
            Assert.Equal("", f.txtOutRaster.Text)
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact>
    Public Sub MosaicDownloadsTheTilesAndWritesTheImageAndItsWorldFile()
        ' Google Map at level 12: tiles of 9783.94 m, 38.22 m a pixel; tiles 2472..2474, 1280..1281 lie in the map's box.
        Const z As Integer = 12
        Dim t As Double = TileSize(z), r As Double = t / 256
        Dim pattern As String = "mt0\.google\.com/vt/.*&x=(\d+)&y=(\d+)&z=12&"
        Using s As New Session
            Dim f = Open(s)
            Check(f, 0, "GoogleMap")
            Dim d As String = NewFolder(), m As String = Path.Combine(d, "m.png")
            DragTiles(s, f, z, 2472, 1280, 2473, 1281)
            f.UpDownLevel.Value = z
            ChooseOutput(s, f, m)
            ' Upload only: the four tiles are fetched, no raster is made.
            Dim n As Integer = LogCount()
            f.chkJustUpload.Checked = True
            f.cmdMosaic.PerformClick()
            Assert.Equal({"2472,1280", "2472,1281", "2473,1280", "2473,1281"}, Requested(n, pattern))
            Assert.False(File.Exists(m))
            ' The mosaic of the cached tiles: 2 by 2 tiles, the world file at the top-left pixel's centre; added to the map.
            n = LogCount()
            f.chkJustUpload.Checked = False
            f.chkAddToTOC.Checked = True
            f.cmdMosaic.PerformClick()
            Assert.Empty(Requested(n, pattern))
            AssertImage(m, 512, 512, r, 0, 0, -r, 2472 * t - HALF + r / 2, HALF - 1280 * t - r / 2)
            Assert.Equal("m.png", s.Map.Layer(0).Name)
            ' Clipped: the envelope widened onto the pixel grid.
            Dim x0 As Double = Math.Floor(CDbl(f.txtXmin.Text) / r), x1 As Double = Math.Floor(CDbl(f.txtXmax.Text) / r) + 1
            Dim y0 As Double = Math.Floor(CDbl(f.txtYmin.Text) / r), y1 As Double = Math.Floor(CDbl(f.txtYmax.Text) / r) + 1
            f.chkAddToTOC.Checked = False
            f.chkClip.Checked = True
            ChooseOutput(s, f, Path.Combine(d, "c.png"))
            f.cmdMosaic.PerformClick()
            AssertImage(Path.Combine(d, "c.png"), x1 - x0, y1 - y0, r, 0, 0, -r, x0 * r + r / 2, y1 * r - r / 2)
            ' Combined: the two new tiles of column 2474 join the raster, which grows east.
            n = LogCount()
            f.chkClip.Checked = False
            f.chkCombine.Checked = True
            ChooseOutput(s, f, m)
            DragTiles(s, f, z, 2473, 1280, 2474, 1281)
            f.cmdMosaic.PerformClick()
            Assert.Equal({"2474,1280", "2474,1281"}, Requested(n, pattern))
            AssertImage(m, 768, 512, r, 0, 0, -r, 2472 * t - HALF + r / 2, HALF - 1280 * t - r / 2)
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact>
    Public Sub TilesThatFailToOpenAreLeftOutOfTheMosaic()
        ' Google Map at level 12: of the cached tiles 2472..2473, 1280..1281 the upper two are no images.
        Const z As Integer = 12
        Dim t As Double = TileSize(z), r As Double = t / 256
        Using s As New Session
            Dim f = Open(s)
            Check(f, 0, "GoogleMap")
            For Each x In {2472, 2473}
                Dim sDir As String = Path.Combine(Path.GetTempPath(), "Images", "GoogleMap", "12", x.ToString)
                Directory.CreateDirectory(sDir)
                File.WriteAllText(Path.Combine(sDir, "12_" & x & "_1280.png"), "no image")
            Next
            Dim d As String = NewFolder(), m As String = Path.Combine(d, "m.png")
            DragTiles(s, f, z, 2472, 1280, 2473, 1281)
            f.UpDownLevel.Value = z
            ChooseOutput(s, f, m)
            f.cmdMosaic.PerformClick()
            AssertImage(m, 512, 256, r, 0, 0, -r, 2472 * t - HALF + r / 2, HALF - 1281 * t - r / 2)
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact>
    Public Sub MosaicOfTheSelectedTakesOnlyTheTilesTouchingTheSelectedGraphic()
        ' Google Map at level 12 under an envelope over tiles 2472..2474, 1280..1281; the selected rectangle
        ' graphic, from the centre of tile 2473, 1281 to that of 2474, 1281, touches those two alone.
        Const z As Integer = 12
        Dim t As Double = TileSize(z), r As Double = t / 256
        Dim x0 As Double = 2473.5 * t - HALF, x1 As Double = 2474.5 * t - HALF, y0 As Double = HALF - 1281.6 * t, y1 As Double = HALF - 1281.4 * t
        Using s As New Session
            Dim f = Open(s)
            Check(f, 0, "GoogleMap")
            Dim d As String = NewFolder(), m As String = Path.Combine(d, "m.png")
            DragTiles(s, f, z, 2472, 1280, 2474, 1281)
            f.UpDownLevel.Value = z
            ChooseOutput(s, f, m)
            Dim pPolygon As New Polygon With {.SpatialReference = s.Map.SpatialReference}
            For Each corner In {New Point With {.X = x0, .Y = y0}, New Point With {.X = x0, .Y = y1}, New Point With {.X = x1, .Y = y1}, New Point With {.X = x1, .Y = y0}}
                pPolygon.AddPoint(corner)
            Next
            CType(s.Map, Map).AddElement(New RectangleElement With {.Geometry = pPolygon})
            f.chkSelected.Checked = True
            Dim n As Integer = LogCount()
            f.cmdMosaic.PerformClick()
            Assert.Equal({"2473,1281", "2474,1281"}, Requested(n, "mt0\.google\.com/vt/.*&x=(\d+)&y=(\d+)&z=12&"))
            AssertImage(m, 512, 256, r, 0, 0, -r, 2473 * t - HALF + r / 2, HALF - 1281 * t - r / 2)
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact>
    Public Sub TheLevelBoxKeepsToTheFirstCheckedMapsLevels()
        Using s As New Session
            Dim f = Open(s)
            ' Landsat's levels are 1..13, Google Map's (first in the list) 1..17. A level set while no map is
            ' checked is clamped by Mosaic!, which asks whether to go on: No stops it.
            f.UpDownLevel.Value = 15
            Check(f, 5, "LANDSAT")
            DragTiles(s, f, 12, 2472, 1280, 2473, 1281)
            s.Dialogs.Expect("доступны уровни от 1 до 13" & vbCrLf & "Установлено значение 13", "No")
            f.cmdMosaic.PerformClick()
            s.Dialogs.Expect("для слоя Landsat (Scanex) доступны уровни от 1 до 13")
            f.UpDownLevel.Value = 14
            Assert.Equal(13, f.UpDownLevel.Value)
            Check(f, 0, "GoogleMap")
            f.UpDownLevel.Value = 15
            s.Dialogs.Expect("для слоя Google Map доступны уровни от 1 до 17")
            f.UpDownLevel.Value = 18
            Assert.Equal(17, f.UpDownLevel.Value)
        End Using
    End Sub

    <Fact>
    Public Sub MosaicRefusesWithAMessage()
        Using s As New Session
            Dim f = Open(s)
            s.Dialogs.Expect("нет ни одного включенного слоя")
            f.cmdMosaic.PerformClick()
            Check(f, 0, "GoogleMap")
            s.Dialogs.Expect("не выбрана рамка для операции")
            f.cmdMosaic.PerformClick()
            DragTiles(s, f, 12, 2472, 1280, 2473, 1281)
            s.Dialogs.Expect("Не введено имя нового растра")
            f.cmdMosaic.PerformClick()
            Dim d As String = NewFolder()
            Using b As New System.Drawing.Bitmap(2, 2)
                b.Save(Path.Combine(d, "old.png"), System.Drawing.Imaging.ImageFormat.Png)
            End Using
            ChooseOutput(s, f, Path.Combine(d, "old.png"))
            s.Dialogs.Expect("Растр мозаики существует")
            f.cmdMosaic.PerformClick()
            ChooseOutput(s, f, Path.Combine(d, "new.png"))
            f.chkCombine.Checked = True
            s.Dialogs.Expect("Растр мозаики НЕ существует")
            f.cmdMosaic.PerformClick()
            ' An envelope away from the map's box holds no tiles.
            Dim e As IEnvelope = New Envelope
            e.PutCoords(0, 0, 8000, 6000)
            s.Map.Extent = e
            Drag(s, f, 1000, 1000, 2000, 2000)
            s.Dialogs.Expect("нет растров для мозаики")
            f.cmdMosaic.PerformClick()
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact>
    Public Sub AMosaicTakesAtMost51Tiles()
        ' Yahoo Map at level 13: under the envelope 18 columns (4940..4957) by 3 rows (2560..2562 counted from the top)
        ' of tiles 4891.97 m wide; they go into the table column by column, so the first 51 fill 17 columns.
        ' (Yahoo counts rows up from the equator: all three rows must stay in the table.)
        Const z As Integer = 13
        Dim t As Double = TileSize(z), r As Double = t / 256
        Using s As New Session
            Dim f = Open(s)
            Check(f, 6, "YahooMap")
            Dim d As String = NewFolder(), m As String = Path.Combine(d, "y.png")
            DragTiles(s, f, z, 4940, 2560, 4957, 2562)
            f.UpDownLevel.Value = z
            ChooseOutput(s, f, m)
            f.cmdMosaic.PerformClick()
            AssertImage(m, 17 * 256, 3 * 256, r, 0, 0, -r, 4940 * t - HALF + r / 2, HALF - 2560 * t - r / 2)
            Directory.Delete(d, True)
        End Using
    End Sub
End Class
