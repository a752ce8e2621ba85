' Converts map extents into tile-grid indices, converts tile numbers back into map coordinates,
' and builds a Web Mercator auxiliary-sphere spatial reference from a .prj file. Env2XY projects
' an envelope to WGS84 and stores the zoom in the shared Level field. The helpers then derive
' bitmap size, origin and pixel scale from Level before NumXY turns coordinates into tile indices.
' CreateDefaultSR writes the .prj into the temp folder when no usable path is given.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Module basYahoo
    Private Const c_sModuleFileName As String = "basYahoo.bas"
    Private Const PI As Double = 3.14159265358979
    Private iBlockPixSize As Short = 256
    ''' <summary>
    ''' Target system for projecting envelopes in Env2XY; it is created once, when the module is
    ''' first used.
    ''' </summary>
    Private pWGS84 As ESRI.ArcGIS.Geometry.ISpatialReference = SetGeographicCoordSystem(4326)
    ''' <summary>
    ''' Zoom shared by NumTiles and the helpers below; Env2XY must set it before calling NumXY.
    ''' </summary>
    Private Level As Short

    Private Function NumTiles() As Integer
        ' Level 3 gives 2^2 = 4 tiles per side, so a 1024-pixel bitmap with its origin at 512.
        NumTiles = 2 ^ (Level - 1)
    End Function

    Private Function BitmapSize() As Integer
        BitmapSize = NumTiles() * 256
    End Function


    Private Function BitmapOrigo() As Integer
        BitmapOrigo = BitmapSize() / 2
    End Function

    Private Function getXY(ByRef Lat As Double, ByRef Lon As Double) As Double()
        Dim Arr(1) As Double
        Dim x, y As Double

        Dim SinLat As Double = Math.Sin(D2R(Lat))


        ' Longitude 90 at Level 3 gives 512 + 90 * 1024/360 = 768 pixels, which is tile column 3.
        x = Int(BitmapOrigo() + Lon * PixelsPerLonDegree())
        ' Mercator y in pixels, measured from the equator and growing northward; latitude 0 gives
        ' 0.
        y = Int(0.5 * Math.Log((1 + SinLat) / (1 - SinLat)) * PixelsPerLonRadian())

        Arr(0) = x
        Arr(1) = y

        getXY = Arr
    End Function

    Private Function NumXY(ByRef Lat As Double, ByRef Lon As Double) As Integer()
        Dim Arr(1) As Integer
        Dim XY() As Double
        Dim BlockPixSize As Integer = 256

        XY = getXY(Lat, Lon)

        ' Int floors, so a pixel value of -1 lands in tile -1 rather than tile 0.
        Arr(0) = Int(XY(0) / BlockPixSize)
        Arr(1) = Int(XY(1) / BlockPixSize)

        NumXY = Arr
    End Function

    Private Function PixelsPerLonDegree() As Double
        PixelsPerLonDegree = BitmapSize() / 360
    End Function

    Private Function PixelsPerLonRadian() As Double
        PixelsPerLonRadian = BitmapSize() / (2 * PI)
    End Function

    Private Function D2R(ByRef Degree As Double) As Double
        D2R = Degree * PI / 180
    End Function

    Public Sub Env2XY(ByRef pEnv As IEnvelope, ByRef Zoom As Short, ByRef Res As Double, ByRef pSR_Tiles As ISpatialReference, ByRef pRect As tagRECT)
        On Error GoTo L0
        Dim pCloneEnv As IClone = CType(pEnv, IClone)
        Dim pEnv_LonLat As IEnvelope = CType(pCloneEnv.Clone, IEnvelope)
        Dim LonLatMinXY() As Integer
        Dim LonLatMaxXY() As Integer

        ' Projects the clone, leaving the caller's envelope in its own system.
        pEnv_LonLat.Project(pWGS84)

        Level = Zoom
        LonLatMinXY = NumXY(pEnv_LonLat.YMin, pEnv_LonLat.XMin)
        LonLatMaxXY = NumXY(pEnv_LonLat.YMax, pEnv_LonLat.XMax)

        ' Top comes from the maximum latitude because y grows northward.
        pRect.top = LonLatMaxXY(1)
        pRect.bottom = LonLatMinXY(1)
        pRect.left = LonLatMinXY(0)
        pRect.right = LonLatMaxXY(0)
        Exit Sub
L0:
        GeneralError(c_sModuleFileName, "Env2XY", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Public Sub XY2TLRB(ByRef TileX As Integer, ByRef TileY As Integer, ByRef Zoom As Short, ByRef Res As Double, ByRef TLRB As clsMyType.TLRB)
        Dim PixSize As Double = (Res * iBlockPixSize)

        TLRB.top = (TileY + 1) * PixSize
        TLRB.bottom = TLRB.top - PixSize
        ' Columns are centred on the grid: Zoom 3 and TileX 0 give L = -2 * PixSize, and with Res
        ' 10, PixSize is 2560.
        TLRB.L = (TileX - ((2 ^ (Zoom - 1)) / 2)) * PixSize
        TLRB.R = TLRB.L + PixSize
    End Sub

    Private Function CreateProjFile() As String
        On Error GoTo L0
        Dim sPrjFileName As String
        Dim sTempFolder As String = System.IO.Path.GetTempPath

        sPrjFileName = "WGS_1984_Web_Mercator_Auxiliary_Sphere.prj"

        'Yahoo
        Dim sContent As String = "PROJCS['WGS_1984_Web_Mercator_Auxiliary_Sphere',GEOGCS['GCS_WGS_1984',DATUM['D_WGS_1984',SPHEROID['WGS_1984',6378137.0,298.257223563]],PRIMEM['Greenwich',0.0],UNIT['Degree',0.0174532925199433]],PROJECTION['Mercator_Auxiliary_Sphere'],PARAMETER['False_Easting',0.0],PARAMETER['False_Northing',0.0],PARAMETER['Central_Meridian',0.0],PARAMETER['Standard_Parallel_1',0.0],PARAMETER['Auxiliary_Sphere_Type',0.0],UNIT['Meter',1.0]]"
        ' Swaps the single quotes for the double quotes the WKT text requires.
        sContent = Replace(sContent, "'", Chr(34))

        ' The file is written only once; an existing file is reused as it is.
        If Not File.Exists(System.IO.Path.Combine(sTempFolder, sPrjFileName)) Then
            Dim sr As StreamWriter = File.CreateText(System.IO.Path.Combine(sTempFolder, sPrjFileName))
            sr.Write(sContent)
            sr.Close()
        End If
        Return (System.IO.Path.Combine(sTempFolder, sPrjFileName))
L0:
        GeneralError(c_sModuleFileName, "CreateProjFile", Err.GetException, Err.GetException.StackTrace)
    End Function

    Public Function CreateDefaultSR(Optional ByRef PrjFilePath As String = "") As ESRI.ArcGIS.Geometry.ISpatialReference
        On Error GoTo L0
        Dim pSRFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory2 = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass()

        ' PrjFilePath is ByRef, so the caller's variable receives the generated temp path.
        If Len(PrjFilePath) = 0 Or Not File.Exists(PrjFilePath) Then
            PrjFilePath = CreateProjFile()
        End If

        CreateDefaultSR = pSRFact.CreateESRISpatialReferenceFromPRJFile(PrjFilePath)

        Exit Function
L0:
        GeneralError(c_sModuleFileName, "CreateDefaultSR", Err.GetException, Err.GetException.StackTrace)
    End Function

End Module
