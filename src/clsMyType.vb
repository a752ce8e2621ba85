' Declares two plain value structures: TLRB holds four edge coordinates, and TilesMetaData bundles
' one map's tile settings in a single record.
Imports ESRI.ArcGIS.Geometry

<System.Runtime.InteropServices.ProgId("clsMyType_NET.clsMyType")> Public Class clsMyType
    Public Structure TLRB
        Dim top As Double
        Dim L As Double
        Dim R As Double
        Dim bottom As Double
    End Structure

    ''' <summary>
    ''' Most fields share names with clsMapMetaData properties, but zMin and zMax are Short here
    ''' rather than Integer.
    ''' </summary>
    Public Structure TilesMetaData
        Dim ID As String
        Dim Name As String
        Dim FileExt As String
        Dim zMin As Short
        Dim zMax As Short
        Dim SRType As String
        Dim SRNum As Integer
        Dim pSR As ISpatialReference
        Dim URLBase As String
        Dim TilesUID As String
        Dim DirOut As String
        Dim CreateLayerDir As String
    End Structure
End Class
