Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>Tile numbers and bounds of each tile service, resolution and scale by level, and the files a tile gets.</summary>
Public Class TileRulesTests
    ' Half the width of the Mercator world: pi * 6378137 metres.
    Private Const HALF As Double = 20037508.342789244

    Private Shared Sub AssertBounds(t As clsMyType.TLRB, l As Double, bottom As Double, r As Double, top As Double)
        Assert.Equal(l, t.L, 3) : Assert.Equal(bottom, t.bottom, 3) : Assert.Equal(r, t.R, 3) : Assert.Equal(top, t.top, 3)
    End Sub

    Private Shared Function LonLatBox(xMin As Double, yMin As Double, xMax As Double, yMax As Double) As IEnvelope
        Dim e As IEnvelope = New Envelope
        e.PutCoords(xMin, yMin, xMax, yMax)
        e.SpatialReference = basTiles.SetGeographicCoordSystem(4326)
        Return e
    End Function

    <Fact>
    Public Sub ResolutionAndScaleByLevel()
        ' 256-pixel tiles: the equator over 256 pixels at level 0, halved at each level.
        Assert.Equal(156543.03392804097, basTiles.ResN(0), 6)
        Assert.Equal(1.194328566955879, basTiles.ResN(17), 9)
        ' The scale is that resolution at 96 dpi (39.37 inches a metre), shrinking with cos(latitude).
        Assert.Equal(1.0, basTiles.mapScale(0, 17) / (basTiles.ResN(17) * 96 * 39.37), 6)
        Assert.Equal(0.5, basTiles.mapScale(60, 17) / basTiles.mapScale(0, 17), 6)
    End Sub

    <Fact>
    Public Sub ScanexAndYandexTiles()
        ' Scanex counts tiles from the projection's origin, rows upward; a view's range runs from the tiles
        ' holding its min corner to one past those holding its max corner. Level 2 tiles are HALF / 2 wide.
        Dim s As Double = HALF / 2, t As clsMyType.TLRB, r As tagRECT
        Dim pSR As ISpatialReference = basTiles.SetProjectedCoordSystem(54004)
        Dim e As IEnvelope = New Envelope
        e.PutCoords(-1000, 1000, s + 1000, 1.5 * s)
        e.SpatialReference = pSR
        basTiles.Env2XY(e, 2, basTiles.ResN(2), pSR, r)
        Assert.Equal({-1, 0, 2, 2}, {r.left, r.bottom, r.right, r.top})
        basTiles.XY2TLRB(0, 1, 2, basTiles.ResN(2), t)
        AssertBounds(t, 0, s, s, HALF)
        ' Yandex names that tile from the world's top-left corner, rows downward: x 2, y 0.
        Assert.Equal(2, basYandex.GetYandexXFromScanex(0, 2))
        Assert.Equal(0, basYandex.GetYandexYFromScanex(1, 2))
    End Sub

    <Fact>
    Public Sub GoogleAndVirtualEarthTiles()
        ' Level 10: London (-0.1278, 51.5074) is in tile x 511, y 340 and Paris (2.3522, 48.8566) in 518, 352;
        ' rows count down from the north. Callers pass the level plus one and the level's resolution.
        Dim r As tagRECT, t As clsMyType.TLRB
        basGoogle.Env2XY(LonLatBox(-0.1278, 48.8566, 2.3522, 51.5074), 11, basTiles.ResN(10), Nothing, r)
        Assert.Equal({511, 352, 518, 340}, {r.left, r.bottom, r.right, r.top})
        ' Level 3 tiles are HALF / 4 wide; tile 5, 1 starts one tile east of the origin, one below the top.
        Dim s As Double = HALF / 4
        basGoogle.XY2TLRB(5, 1, 4, basTiles.ResN(3), t)
        AssertBounds(t, s, 2 * s, 2 * s, 3 * s)
        ' Virtual Earth names Google's tiles by quadkey: a digit a level, x bit + 2 * y bit, highest first.
        Assert.Equal("213", basVE.getVETileQuadKey(3, 5, 3))
    End Sub

    <Fact>
    Public Sub YahooTiles()
        ' Yahoo counts rows up from the equator: London's is 2^10 / 2 - 1 - 340 = 171 and Paris's 159.
        Dim r As tagRECT, t As clsMyType.TLRB
        basYahoo.Env2XY(LonLatBox(-0.1278, 48.8566, 2.3522, 51.5074), 11, basTiles.ResN(10), Nothing, r)
        Assert.Equal({511, 159, 518, 171}, {r.left, r.bottom, r.right, r.top})
        Dim s As Double = HALF / 4
        basYahoo.XY2TLRB(5, -2, 4, basTiles.ResN(3), t)
        AssertBounds(t, s, -2 * s, 2 * s, -s)
    End Sub

    <Fact>
    Public Sub WorldFileBesideATile()
        ' Its extension: the first and last letters of the tile's and "w", after any leading part.
        Assert.Equal("pgw", basTables.GetWorldFileExt("png"))
        Assert.Equal(".jgw", basTables.GetWorldFileExt(".jpg"))
        ' Six lines: pixel size, two rotations, minus the pixel size, X, Y; decimals with a dot in any
        ' culture (the plug-in runs on Russian Windows); a world file already there is kept.
        Dim f As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim c As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU")
        Try
            basTables.WriteWorldFile(f, 2.5, 1001.25, -4998.75)
            basTables.WriteWorldFile(f, 1, 0, 0)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = c
        End Try
        Assert.Equal({"2.5", "0", "0", "-2.5", "1001.25", "-4998.75"}, File.ReadAllLines(f))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub ImageTypeComesFromTheContent()
        ' Virtual Earth sends JPEG under .png names; an error page saved as a tile is no image.
        Dim d As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(d)
        Dim jpg As String = Path.Combine(d, "1.png"), png As String = Path.Combine(d, "2.png"), bad As String = Path.Combine(d, "3.png")
        Using b As New System.Drawing.Bitmap(3, 2)
            b.Save(jpg, System.Drawing.Imaging.ImageFormat.Jpeg)
            b.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        File.WriteAllText(bad, "<html>Not found</html>")
        Dim t As New clsImgType
        t.ReadImageInfo2(jpg)
        Assert.Equal(clsImgType.eImageType.itJPEG, t.ImageType)
        Assert.Equal({3, 2}, {t.Width, t.Height})
        Assert.Equal(clsImgType.eImageType.itPNG, basTables.CheckImageType(png))
        Assert.Equal(clsImgType.eImageType.itUNKNOWN, basTables.CheckImageType(bad))
        Directory.Delete(d, True)
    End Sub

    <Fact>
    Public Sub RasterFormatFromExtension()
        ' The output raster's extension, in any case, names its format; none means a grid.
        Dim exts() As String = {".img", ".TIF", "", ".jpg", ".jp2", ".bmp", ".Png", ".gif"}
        Assert.Equal({"IMAGINE Image", "TIFF", "GRID", "JPG", "JP2", "BMP", "PNG", "GIF"}, exts.Select(Function(e) basMosaicRaster.GetFormatFromExt(e)))
    End Sub
End Class
