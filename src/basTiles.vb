' Converts between tile indices, zoom levels and linear map coordinates on a grid of 256-pixel
' tiles whose pixel size halves at each zoom, and compares or builds ArcObjects spatial
' references. ResN supplies the pixel size that XY2LatLon, XY2TLRB and Env2XY multiply by 256 to
' place tiles. Env2XY first asks CompareSpatialReferences whether the envelope must be projected
' into the tile system. Every routine sends runtime errors to GeneralError with this module's name
' instead of raising them.
Imports Microsoft.VisualBasic
Imports System
Imports System.math
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Module basTiles
    Private Const REarth = 6378137
    Private Const iBlockPixSize As Short = 256
    Private Const c_sModuleFileName As String = "basTiles.bas"

    ' ===========================================================================
    ' Returns resolution in meters for given zoom level. Assuming 256x256 pix tiles in Mercator Proj.
    ' ===========================================================================
    Public Function ResN(ByRef n As Short) As Double
        Dim sglResAtEquator As Double
        On Error GoTo ErrorHandler
        ' 2*Atan(1)*4 is 2π, so this spreads 2π·REarth over 256 pixels: about 156543.03 per pixel
        ' at zoom 0, and n = 1 halves it to about 78271.52.
        sglResAtEquator = 2 * Math.Atan(1) * 4 * REarth / iBlockPixSize
        ResN = sglResAtEquator / 2 ^ n
        Exit Function
ErrorHandler:
        GeneralError(c_sModuleFileName, "ResN", Err.GetException, Err.GetException.StackTrace)
    End Function


    ' ===========================================================================
    ' Converts XY tile to lat lon on Sphere
    ' ===========================================================================
    Public Sub XY2LatLon(ByRef TileX As Integer, ByRef TileY As Integer, ByRef Zoom As Short, ByRef Lat As Double, ByRef Lon As Double)
        Dim PixSize As Double, Res As Double
        On Error GoTo ErrorHandler


        Res = ResN(Zoom)
        PixSize = Res * iBlockPixSize

        ' Results are in ResN's linear units, not degrees: the tile's origin corner plus half a
        ' pixel. At Zoom 1 PixSize is about 20037508.34, so TileX = 1 gives Lon ≈ 20076644.10.
        Lon = PixSize * TileX + Res / 2.0#
        Lat = PixSize * TileY + Res / 2.0#

        Exit Sub
ErrorHandler:
        GeneralError(c_sModuleFileName, "XY2LatLon", Err.GetException, Err.GetException.StackTrace)
    End Sub

    Public Sub XY2TLRB(ByRef TileX As Integer, ByRef TileY As Integer, ByRef Zoom As Short, ByRef Res As Double, ByRef TLRB As clsMyType.TLRB)
        Dim PixSize As Double
        On Error GoTo ErrorHandler

        PixSize = Res * iBlockPixSize
        ' Edges come from the Res argument, so it must match the intended zoom, e.g. ResN(Zoom). Y
        ' grows upward, so Res 78271.52 and TileY 0 give bottom 0 and Top about 20037508.34.
        TLRB.bottom = PixSize * TileY
        TLRB.Top = TLRB.bottom + PixSize

        TLRB.L = PixSize * TileX
        TLRB.R = TLRB.L + PixSize
        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "XY2TLRB", Err.GetException, Err.GetException.StackTrace)
    End Sub
    Public Sub Env2XY(ByRef pEnv As IEnvelope, ByRef Zoom As Short, ByRef Res As Double, ByRef pSR_Tiles As ISpatialReference, ByRef pRect As tagRECT)
        Dim PixSize As Double
        Dim clone As IClone
        Dim cloneEnv As IEnvelope
        On Error GoTo ErrorHandler

        ' Int floors, so negative coordinates give negative indices: YMin -5000 and YMax 30000
        ' with 20000 m tiles give Bottom -1 and Top 2.
        PixSize = Res * iBlockPixSize
        ' Projection happens on a copy so the caller's envelope keeps its own coordinates.
        clone = CType(pEnv, IClone)
        cloneEnv = clone.Clone

        ' The precision check is included, since the optional skip flag stays False.
        If Not CompareSpatialReferences(cloneEnv.SpatialReference, pSR_Tiles) Then
            Call cloneEnv.Project(pSR_Tiles)
        End If
        'Top
        pRect.Top = Int(cloneEnv.YMax / PixSize) + 1
        'Bottom
        pRect.Bottom = Int(cloneEnv.YMin / PixSize)

        'Left
        pRect.Left = Int(cloneEnv.XMin / PixSize)

        'Right
        pRect.Right = Int(cloneEnv.XMax / PixSize) + 1
        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "Env2XY", Err.GetException, Err.GetException.StackTrace)
    End Sub
    Public Function SetProjectedCoordSystem(ByRef pcsType As Integer) As ISpatialReference

        Dim pSpatRefFact As ISpatialReferenceFactory2

        On Error GoTo ErrorHandler

        pSpatRefFact = New SpatialReferenceEnvironment

        ' Builds the system from a factory code; an unknown code ends in GeneralError and Nothing
        ' is returned.
        SetProjectedCoordSystem = pSpatRefFact.CreateProjectedCoordinateSystem(pcsType)

        Exit Function

ErrorHandler:
        GeneralError(c_sModuleFileName, "SetProjectedCoordSystem ", Err.GetException, Err.GetException.StackTrace)
    End Function


    Function SetGeographicCoordSystem(ByRef gcsType As Integer) As ISpatialReference

        Dim pSpatRefFact As ISpatialReferenceFactory2


        On Error GoTo ErrorHandler


        pSpatRefFact = New SpatialReferenceEnvironment

        SetGeographicCoordSystem = pSpatRefFact.CreateGeographicCoordinateSystem(gcsType)

        Exit Function
ErrorHandler:

        GeneralError(c_sModuleFileName, "SetGeographicCoordSystem ", Err.GetException, Err.GetException.StackTrace)

    End Function
    Public Function CompareSpatialReferences(ByVal pSourceSR As ISpatialReference, ByVal pTargetSR As ISpatialReference, Optional ByRef bSkipPrecisionEqual As Boolean = False) As Boolean
        Dim pClone1 As IClone
        Dim pClone2 As IClone

        On Error GoTo ErrorHandler

        pClone1 = pSourceSR

        pClone2 = pTargetSR
        ' References match only if IClone.IsEqual holds and, unless bSkipPrecisionEqual is True,
        ' their XY precision matches too; an error in either test leaves the result False.
        If Not (pClone1.IsEqual(pClone2)) Then
            CompareSpatialReferences = False
            Exit Function
        End If

        If Not (bSkipPrecisionEqual) Then
            Dim pSR2 As ISpatialReference2
            pSR2 = pSourceSR
            If Not (pSR2.IsXYPrecisionEqual(pTargetSR)) Then
                CompareSpatialReferences = False
                Exit Function
            End If

        End If

        CompareSpatialReferences = True
        Exit Function
ErrorHandler:
        GeneralError(c_sModuleFileName, "CompareSpatialReferences ", Err.GetException, Err.GetException.StackTrace)
    End Function


    ' ===========================================================================
    ' Returns map scale by Latitude and Tile
    ' ===========================================================================
    Public Function mapScale(ByRef LatDD As Double, ByRef Zoom As Short, Optional ByVal iDigits As Integer = 6) As Double
        On Error GoTo ErrorHandler
        ' Atan(1)*4/180 turns degrees into radians; the constant shrinks with the cosine of
        ' latitude and halves per zoom. LatDD 60 with Zoom 1 gives the constant over 4, about
        ' 147914388.181818.
        mapScale = Math.Round(591657552.727273# * Cos(LatDD * Atan(1) * 4 / 180) / (2 ^ Zoom), iDigits)
        Exit Function
ErrorHandler:
        GeneralError(c_sModuleFileName, "mapScale ", Err.GetException, Err.GetException.StackTrace)
    End Function
    Public Sub PrintScales()
        Dim Zoom As Short
        On Error GoTo ErrorHandler


        ' Debug output only: equator scale for zooms 1 to 17.
        For Zoom = 1 To 17
            System.Diagnostics.Debug.Print(CStr(Zoom) & " " & CStr(mapScale(0, Zoom, 6)))
        Next
        Exit Sub

ErrorHandler:
        GeneralError(c_sModuleFileName, "ss ", Err.GetException, Err.GetException.StackTrace)

    End Sub

End Module
