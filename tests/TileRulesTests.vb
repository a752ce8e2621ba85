''' <summary>Resolution and scale by level, the world file beside a tile, and the output raster's format.</summary>
Public Class TileRulesTests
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
    Public Sub RasterFormatFromExtension()
        ' The output raster's extension, in any case, names its format; none means a grid.
        Dim exts() As String = {".img", ".TIF", "", ".jpg", ".jp2", ".bmp", ".Png", ".gif"}
        Assert.Equal({"IMAGINE Image", "TIFF", "GRID", "JPG", "JP2", "BMP", "PNG", "GIF"}, exts.Select(Function(e) basMosaicRaster.GetFormatFromExt(e)))
    End Sub
End Class
