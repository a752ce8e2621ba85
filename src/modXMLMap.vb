''' <summary>
''' Names of the elements and attributes of a map in TilesOnLine.ini, as clsMapMetaData's XPaths
''' read them and basWeb writes them.
''' </summary>
Module modXMLMap

    ''' <summary>
    ''' XML names are case-sensitive, so changing the spelling or case of any value here stops
    ''' existing files from matching. Values such as Name, Extent and Xmin are capitalized, while
    ''' map, id, x, y and z are lower case, and each must be kept exactly as written.
    ''' </summary>
    Public Class XmlLayerDef
        Public Const cM As String = "map"
        Public Const cMap_id As String = "id"
        Public Const cMapName As String = "Name"
        Public Const cTilesType As String = "TilesType"
        ''' <summary>
        ''' The constant's name and its value differ: the XML spelling is FileExt.
        ''' </summary>
        Public Const cTilesext As String = "FileExt"
        Public Const cURLs As String = "URLs"
        Public Const cURLBase As String = "URLBase"
        Public Const cParams As String = "Params"
        Public Const cExtent As String = "Extent"
        Public Const cXmin As String = "Xmin"
        Public Const cYmin As String = "Ymin"
        Public Const cXmax As String = "Xmax"
        Public Const cYmax As String = "Ymax"
        Public Const cZmin As String = "Zmin"
        Public Const cZmax As String = "Zmax"
        Public Const cStart As String = "Start"
        Public Const cX As String = "x"
        Public Const cY As String = "y"
        Public Const cZ As String = "z"
        Public Const cDirOut As String = "DirOut"
    End Class

    Public Class XmlParamDef
        Public Const cParam As String = "param"
        Public Const cParam_id As String = "id"
        Public Const cParam_Prefix As String = "prefix"
        Public Const cParam_Value As String = "value"
    End Class

End Module
