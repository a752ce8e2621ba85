Imports System.Xml

''' <summary>A map of TilesOnLine.ini read and edited through clsMapMetaData; a Scanex catalog merged into the maps.</summary>
Public Class MapMetaDataTests
    Private Const YandexMap As String = "<map id=""YandexMap""><Name>Yandex Map</Name><TilesType>Yandex</TilesType><FileExt>png</FileExt>" &
        "<URLs><URLBase>http://vec01/</URLBase><URLBase>http://vec02/</URLBase></URLs>" &
        "<Params><param id=""L"" prefix=""l="" value=""map"" /><param id=""V"" prefix=""&amp;v="" value=""2.15.0"" /></Params>" &
        "<Extent><Xmin>4118821</Xmin><Zmax>17</Zmax></Extent></map>"

    Private Const Catalog As String = "<Map><Name>KOSMOSNIMKI</Name>" &
        "<RasterLayer MinZoom=""2"" MaxZoom=""14""><Name>L1</Name><Title>Landsat</Title><TileType>png</TileType>" &
        "<Extent><Xmin>100</Xmin><Ymin>200</Ymin><Xmax>300</Xmax><Ymax>400</Ymax></Extent>" &
        "<Start><StartX>150</StartX><StartY>250</StartY><StartZ>5</StartZ></Start></RasterLayer>" &
        "<RasterLayer MinZoom=""1"" MaxZoom=""9""><Name>L2</Name><Title>Relief</Title><TileType>jpg</TileType></RasterLayer></Map>"

    Private Shared Function MapOf(sXml As String) As clsMapMetaData
        Dim d As New XmlDocument
        d.LoadXml(sXml)
        Return New clsMapMetaData With {.Map = d.DocumentElement}
    End Function

    ' The URLBase texts, or the params as id|prefix|value, as the node holds them.
    Private Shared Function Texts(n As XmlNode, sPath As String) As String
        Return String.Join(" ", n.SelectNodes(sPath).Cast(Of XmlNode).Select(Function(x) If(x.Attributes("id") Is Nothing, x.InnerText,
            x.Attributes("id").Value & "|" & x.Attributes("prefix").Value & "|" & x.Attributes("value").Value)))
    End Function

    <Fact>
    Public Sub TilesTypeGivesTheTilesProjection()
        Dim m As clsMapMetaData = MapOf(YandexMap)
        Assert.Equal({"World_Mercator.aux.xml", "54004"}, {m.SRAuxName, CStr(m.SRNum)})
        m.TilesType = "osm"
        Assert.Equal("YANDEX", m.TilesType)
        ' Web Mercator: number 0, the projection comes from basGoogle's .prj.
        m.TilesType = "VirtualEarth"
        Assert.Equal({"WGS_1984_Web_Mercator_Auxiliary_Sphere.aux.xml", "0"}, {m.SRAuxName, CStr(m.SRNum)})
    End Sub

    <Fact>
    Public Sub EditsWriteIntoTheMapNode()
        Dim m As clsMapMetaData = MapOf(YandexMap), n As XmlNode = m.Map
        ' Tiles are png or jpg only.
        m.FileExt = "JPG"
        m.FileExt = "gif"
        Assert.Equal("JPG", n.SelectSingleNode("FileExt").InnerText)
        m(1) = "http://vec03/"
        m.AddURLBase("http://vec04/")
        m.DelUrlBase(0)
        Assert.Equal("http://vec03/ http://vec04/", Texts(n, "URLs/URLBase"))
        ' A version update changes the value only; the prefix stays.
        m.ParamUpdate("V", "&ver=", "3.0", True)
        m.ParamUpdate("L", "layer=", "sat")
        m.AddParam("X", "&x=", "")
        m.Param(2, "value") = "7"
        Assert.Equal("L|layer=|sat V|&v=|3.0 X|&x=|7", Texts(n, "Params/param"))
        m.DelParam(0)
        Assert.Equal("V|&v=|3.0 X|&x=|7", Texts(n, "Params/param"))
    End Sub

    <Fact>
    Public Sub CatalogLayersBecomeMaps()
        Dim d As New XmlDocument
        d.LoadXml(Catalog)
        Dim s As New clsScanexMap(d), maps() As clsMapMetaData = Nothing
        Assert.True(basWeb.UpdateLayers2(s, maps))
        ' A Scanex map a layer: its Name is the map's id and folder, its Title the map's name.
        Assert.Equal(2, maps.Length)
        Dim m As clsMapMetaData = maps(0)
        Assert.Equal({"L1", "Landsat", "SCANEX", "png", "L1"}, {m.ID, m.Name, m.TilesType, m.FileExt, m.DirOut})
        Assert.Equal({"100", "200", "300", "400", "150", "250"}, {m.Xmin, m.Ymin, m.Xmax, m.Ymax, m.X, m.Y})
        Assert.Equal({2, 14, 5}, {m.zMin, m.zMax, m.Z})
        Assert.Equal({"tile", "KOSMOSNIMKI", "L1"}, {m.ParamValue("ModeKey"), m.ParamValue("MapName"), m.ParamValue("LayerName")})
        ' Its request: ModeKey, MapName, LayerName, x, y, z, once each in that order (ModeKey follows the "?").
        Dim p(,) As String = m.Params
        Assert.Equal("ModeKey=tile&MapName=KOSMOSNIMKI&LayerName=L1&x=&y=&z=", String.Join("", Enumerable.Range(0, m.ParamsCount).Select(Function(i) p(1, i) & p(2, i))))
        ' Merged again, a listed layer (its Name matching a map's id) updates that map: nothing is added.
        Dim iParams As Integer = m.ParamsCount
        Assert.True(basWeb.UpdateLayers2(s, maps))
        Assert.Equal(2, maps.Length)
        Assert.Equal(iParams, maps(0).ParamsCount)
    End Sub
End Class
