''' <summary>
''' Converts map extents to tile indices, and tile indices to projected bounds, for a spherical
''' Mercator tile grid; it also builds the Web Mercator spatial reference used for tiles. Env2XY
''' stores Zoom in the shared Level field, then calls NumXY and getXY, and the pixel-scale helpers
''' read Level. Those helpers are therefore valid only after Level is set. XY2TLRB uses only its own
''' arguments. CreateDefaultSR falls back to a .prj file that CreateProjFile writes once into the
''' temp folder.
''' </summary>
Module basGoogle

    Const PI As Double = 3.14159265358979

    ''' <summary>
    ''' Tile edge in pixels, used by XY2TLRB; NumXY keeps its own local 256.
    ''' </summary>
    Dim iBlockPixSize As Short = 256
    Dim pWGS84 As ESRI.ArcGIS.Geometry.ISpatialReference = SetGeographicCoordSystem(4326)

    ''' <summary>
    ''' Zoom level shared by the pixel helpers. Zoom 1 gives one tile, since NumTiles is
    ''' 2^(Level-1).
    ''' </summary>
    Dim Level As Short

    Const c_sModuleFileName As String = "basGoogle.bas"

    Private Function NumTiles() As Integer
        NumTiles = 2 ^ (Level - 1)
    End Function

    Private Function BitmapSize() As Integer
        BitmapSize = NumTiles() * 256
    End Function

    Private Function BitmapOrigo() As Integer
        BitmapOrigo = BitmapSize() / 2
    End Function

    ''' <summary>
    ''' Projects degrees to global pixel coordinates, with the origin at the bitmap centre and y
    ''' growing southward. At Level 3 the bitmap is 1024 pixels and the origin is 512, so longitude
    ''' 90 gives x = 512 + 90*1024/360 = 768. Latitude 0 gives y = 512.
    ''' </summary>
    Private Function getXY(ByRef Lat As Double, ByRef Lon As Double) As Double()
        Dim sng_Sin_Phi As Double
        Dim dblX As Double
        Dim dblY As Double
        Dim arXY(1) As Double

        sng_Sin_Phi = Math.Sin(D2R(Lat))
        dblX = Int(BitmapOrigo() + Lon * PixelsPerLonDegree())
        dblY = Int(BitmapOrigo() - 0.5 * Math.Log((1 + sng_Sin_Phi) / (1 - sng_Sin_Phi)) * PixelsPerLonRadian())

        arXY(0) = dblX
        arXY(1) = dblY

        Return arXY

    End Function

    ''' <summary>
    ''' Floors pixel coordinates to tile indices. For example, x 768 / 256 gives tile column 3.
    ''' </summary>
    Private Function NumXY(ByRef Lat As Double, ByRef Lon As Double) As Integer()
        Dim IBlkPixSize As Integer = 256

        Dim arXY As Double()
        Dim arNumXY(1) As Integer

        arXY = getXY(Lat, Lon)
        arNumXY(0) = Int(arXY(0) / IBlkPixSize)
        arNumXY(1) = Int(arXY(1) / IBlkPixSize)

        Return arNumXY
    End Function

    Private Function PixelsPerLonDegree() As Double
        PixelsPerLonDegree = BitmapSize() / 360
    End Function

    Private Function PixelsPerLonRadian() As Double
        PixelsPerLonRadian = BitmapSize() / (2 * Math.PI)
    End Function

    Private Function D2R(ByRef Degree As Double) As Double
        D2R = Degree * PI / 180
    End Function

    Public Sub Env2XY(ByRef pEnv As ESRI.ArcGIS.Geometry.IEnvelope, ByRef Zoom As Short, ByRef Res As Double, ByRef pSR_Tiles As ESRI.ArcGIS.Geometry.ISpatialReference, ByRef pRect As ESRI.ArcGIS.esriSystem.tagRECT)
        ' Returns the xy tile coordinates of the spatial extent

        On Error GoTo L0

        Dim cloner As ESRI.ArcGIS.esriSystem.IClone
        ' Reprojects a clone so the caller's envelope keeps its own coordinate system.
        cloner = pEnv
        Dim pEnv_WGS As ESRI.ArcGIS.Geometry.IEnvelope
        pEnv_WGS = cloner.Clone()

        pEnv_WGS.Project(pWGS84)
        Dim TR() As Integer, BL() As Integer

        Level = Zoom
        ' The minimum latitude yields the larger pixel y, so BL(1) becomes bottom and bottom is
        ' numerically greater than top.
        BL = NumXY(pEnv_WGS.YMin, pEnv_WGS.XMin)
        TR = NumXY(pEnv_WGS.YMax, pEnv_WGS.XMax)


        ' Return RECTangle. RECT fields: top, left, bottom, right
        pRect.top = TR(1)   ' Y
        pRect.bottom = BL(1)   ' Y
        pRect.left = BL(0)   ' X
        pRect.right = TR(0)  ' X

        Exit Sub

L0:
        GeneralError(c_sModuleFileName, "Env2XY", Err.GetException(), Err.GetException.StackTrace)

    End Sub

    ''' <summary>
    ''' Bounds are in projected units, with Size = Res*256 per tile, measured from the grid centre.
    ''' At Zoom 3 the grid is 4 tiles wide, so half is 2. TileX 3 gives L = Size and R = 2*Size.
    ''' TileY 0 (the northernmost row) gives bottom = Size and top = 2*Size.
    ''' </summary>
    Public Sub XY2TLRB(ByRef TileX As Integer, ByRef TileY As Integer, ByRef Zoom As Short, ByRef Res As Double, ByRef TLRB As clsMyType.TLRB)
        Dim Size As Double = Res * iBlockPixSize
        TLRB.bottom = (2 ^ (Zoom - 1) / 2 - TileY - 1) * Size
        TLRB.top = TLRB.bottom + Size
        TLRB.L = (TileX - 2 ^ (Zoom - 1) / 2) * Size
        TLRB.R = TLRB.L + Size

    End Sub

    Private Function CreateProjFile() As String
        On Error GoTo L0

        Dim sTempFolder As String
        Dim sFileName As String
        Dim writer As System.IO.StreamWriter

        sTempFolder = System.IO.Path.GetTempPath
        sFileName = "WGS_1984_Web_Mercator_Auxiliary_Sphere.prj"
        Dim prjString As String
        prjString = "PROJCS['WGS_1984_Web_Mercator_Auxiliary_Sphere',GEOGCS['GCS_WGS_1984',DATUM['D_WGS_1984',SPHEROID['WGS_1984',6378137.0,298.257223563]],PRIMEM['Greenwich',0.0],UNIT['Degree',0.0174532925199433]],PROJECTION['Mercator_Auxiliary_Sphere'],PARAMETER['False_Easting',0.0],PARAMETER['False_Northing',0.0],PARAMETER['Central_Meridian',0.0],PARAMETER['Standard_Parallel_1',0.0],PARAMETER['Auxiliary_Sphere_Type',0.0],UNIT['Meter',1.0]]"
        ' Replace "'" with " quote
        prjString = Replace(prjString, "'", Chr(34))
        ' An existing file of this name is reused without checking its contents.
        If Not System.IO.File.Exists(System.IO.Path.Combine(sTempFolder, sFileName)) Then
            writer = System.IO.File.CreateText(System.IO.Path.Combine(sTempFolder, sFileName))
            writer.Write(prjString)
            writer.Close()
        End If

        ' Return path of the projection file
        Return System.IO.Path.Combine(sTempFolder, sFileName)

        Exit Function

L0:
        GeneralError(c_sModuleFileName, "CreateProjFile", Err.GetException(), Err.GetException.StackTrace)

    End Function

    Public Function CreateDefaultSR(Optional ByRef PrjFilePath As String = "") As ESRI.ArcGIS.Geometry.ISpatialReference
        ' Creates a default spatial reference used for coordinate tranformation of tiles
        On Error GoTo L0

        Dim pSpatialRefFact As New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
        ' PrjFilePath is ByRef, so the caller's variable receives the temp-file path when the
        ' fallback runs.
        If Len(PrjFilePath) = 0 Or Not System.IO.File.Exists(PrjFilePath) Then
            PrjFilePath = CreateProjFile()
        End If
        CreateDefaultSR = pSpatialRefFact.CreateESRISpatialReferenceFromPRJFile(PrjFilePath)

        Exit Function

L0:
        GeneralError(c_sModuleFileName, "CreateDefaultSR", Err.GetException(), Err.GetException.StackTrace)

    End Function

End Module
