' Stand-in for ESRI.ArcGIS.Geometry: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryPolyline
        esriGeometryPolygon
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension
        esriGeometry1Dimension
        esriGeometry2Dimension
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        Function HasXYPrecision() As Boolean
        Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double)
        Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double)
        Property ZCoordinateUnit As ILinearUnit
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
        Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Class UnknownCoordinateSystem
        Implements IUnknownCoordinateSystem
        Public Property Name As String Implements ISpatialReference.Name
        Public Function HasXYPrecision() As Boolean Implements ISpatialReference.HasXYPrecision
            Throw New NotImplementedException()
        End Function
        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            Throw New NotImplementedException()
        End Sub
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            Throw New NotImplementedException()
        End Sub
        Public Property ZCoordinateUnit As ILinearUnit Implements ISpatialReference.ZCoordinateUnit
    End Class

    Public Interface ILinearUnit
    End Interface

    Public Interface ISpatialReferenceFactory2
        Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem
        Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
        Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference
    End Interface

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2
        Public Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory2.CreateProjectedCoordinateSystem
            Throw New NotImplementedException()
        End Function
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory2.CreateGeographicCoordinateSystem
            Throw New NotImplementedException()
        End Function
        Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory2.CreateESRISpatialReferenceFromPRJFile
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    Public Interface IGeometry
        Property SpatialReference As ISpatialReference
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property GeometryType As esriGeometryType
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        Property Width As Double
        Property Height As Double
        Property LowerLeft As IPoint
        Property UpperLeft As IPoint
        Property UpperRight As IPoint
        Property LowerRight As IPoint
        Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double)
        Sub Intersect(otherEnvelope As IEnvelope)
        Sub CenterAt(p As IPoint)
        Sub Expand(dx As Double, dy As Double, asRatio As Boolean)
    End Interface

    Public Class Envelope
        Implements IEnvelope
        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property YMax As Double Implements IEnvelope.YMax
        Public Property Width As Double Implements IEnvelope.Width
        Public Property Height As Double Implements IEnvelope.Height
        Public Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
        Public Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
        Public Property UpperRight As IPoint Implements IEnvelope.UpperRight
        Public Property LowerRight As IPoint Implements IEnvelope.LowerRight
        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            Throw New NotImplementedException()
        End Sub
        Public Sub Intersect(otherEnvelope As IEnvelope) Implements IEnvelope.Intersect
            Throw New NotImplementedException()
        End Sub
        Public Sub CenterAt(p As IPoint) Implements IEnvelope.CenterAt
            Throw New NotImplementedException()
        End Sub
        Public Sub Expand(dx As Double, dy As Double, asRatio As Boolean) Implements IEnvelope.Expand
            Throw New NotImplementedException()
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IEnvelopeGEN
        Sub CenterAt(p As IPoint)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Sub PutCoords(X As Double, Y As Double)
    End Interface

    Public Class Point
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y
        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            Throw New NotImplementedException()
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface ICurve
        Inherits IGeometry
        Property FromPoint As IPoint
        Property ToPoint As IPoint
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Class Polyline
        Implements IPolyline
        Public Property FromPoint As IPoint Implements ICurve.FromPoint
        Public Property ToPoint As IPoint Implements ICurve.ToPoint
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Public Class Polygon
        Implements IPolygon
        Public Property FromPoint As IPoint Implements ICurve.FromPoint
        Public Property ToPoint As IPoint Implements ICurve.ToPoint
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IPointCollection
        Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(Index As Integer) As IGeometry
        Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Class GeometryBag
        Implements IGeometryBag
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface ITopologicalOperator2
        Property IsKnownSimple As Boolean
        Sub Simplify()
        Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
    End Interface

    Public Interface ITransform3D
        Sub Move3D(dx As Double, dy As Double, dz As Double)
    End Interface

End Namespace
