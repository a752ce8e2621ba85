' Stand-in for ESRI.ArcGIS.Geometry: declares the types and members that TilesOnLine uses.
' It knows the coordinate systems the code creates (geographic WGS 1984 and three Mercators) and projects between them.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryEnvelope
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

    ''' <summary>A system's name and its XY domain, kept as set.</summary>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference
        Private ReadOnly m_Name As String
        Protected m_XMin, m_XMax, m_YMin, m_YMax As Double
        Protected Sub New(sName As String)
            m_Name = sName
        End Sub
        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return m_Name
            End Get
        End Property
        Public Function HasXYPrecision() As Boolean Implements ISpatialReference.HasXYPrecision
            ' Always True here; ArcObjects returns True only once the XY domain and precision have
            ' been set.
            Return True
        End Function
        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            XMin = m_XMin : XMax = m_XMax : YMin = m_YMin : YMax = m_YMax
        End Sub
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            m_XMin = XMin : m_XMax = XMax : m_YMin = YMin : m_YMax = YMax
        End Sub
        Public Property ZCoordinateUnit As ILinearUnit Implements ISpatialReference.ZCoordinateUnit
    End Class

    ' A system that Project cannot convert from or to: geometries in it are left alone.
    Public Class UnknownCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IUnknownCoordinateSystem
        Public Sub New()
            MyBase.New("Unknown")
        End Sub
    End Class

    ''' <summary>
    ''' A system made by SpatialReferenceEnvironment. Code says which one, and so how Project converts:
    ''' 4326 geographic WGS 1984 (degrees); 102100 Web Mercator on the auxiliary sphere (3857 and the .prj
    ''' basGoogle writes are the same system); 54004 World Mercator on the WGS 1984 ellipsoid; 53004 Mercator
    ''' on a sphere of radius 6371000. Two systems are equal when their codes are.
    ''' </summary>
    Friend MustInherit Class CoordinateSystem
        Inherits SpatialReferenceBase
        Implements ISpatialReference2, IClone
        Friend ReadOnly Code As Integer
        Protected Sub New(iCode As Integer, sName As String)
            MyBase.New(sName)
            Code = iCode
        End Sub
        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Dim o As CoordinateSystem = TryCast(otherSR, CoordinateSystem)
            ' The XY domain bounds are all that is compared here, not the XY resolution that
            ' ArcObjects also checks.
            Return o IsNot Nothing AndAlso o.m_XMin = m_XMin AndAlso o.m_XMax = m_XMax AndAlso o.m_YMin = m_YMin AndAlso o.m_YMax = m_YMax
        End Function
        Public Function Clone() As IClone Implements IClone.Clone
            Return MemberwiseClone()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim o As CoordinateSystem = TryCast(other, CoordinateSystem)
            ' Equality is by code only, so names and domains are ignored; ArcObjects compares the
            ' full definitions.
            Return o IsNot Nothing AndAlso o.Code = Code
        End Function

        Private Const A As Double = 6378137.0
        Private Const R As Double = 6371000.0
        Private Shared ReadOnly E As Double = Math.Sqrt((2 - 1 / 298.257223563) / 298.257223563)

        ''' <summary>Converts x, y from system f to system t, through longitude and latitude.</summary>
        Friend Shared Sub Convert(f As CoordinateSystem, t As CoordinateSystem, ByRef x As Double, ByRef y As Double)
            If f.Code = t.Code Then Exit Sub
            Dim lam As Double = x * Math.PI / 180, phi As Double = y * Math.PI / 180
            Select Case f.Code
                Case 102100 : lam = x / A : phi = 2 * Math.Atan(Math.Exp(y / A)) - Math.PI / 2
                Case 53004 : lam = x / R : phi = 2 * Math.Atan(Math.Exp(y / R)) - Math.PI / 2
                Case 54004
                    lam = x / A
                    Dim ts As Double = Math.Exp(-y / A), prev As Double
                    phi = Math.PI / 2 - 2 * Math.Atan(ts)
                    Do
                        prev = phi
                        phi = Math.PI / 2 - 2 * Math.Atan(ts * ((1 - E * Math.Sin(phi)) / (1 + E * Math.Sin(phi))) ^ (E / 2))
                    Loop While Math.Abs(phi - prev) > 0.000000000001
            End Select
            Select Case t.Code
                Case 4326 : x = lam * 180 / Math.PI : y = phi * 180 / Math.PI
                Case 102100 : x = A * lam : y = A * Math.Log(Math.Tan(Math.PI / 4 + phi / 2))
                Case 53004 : x = R * lam : y = R * Math.Log(Math.Tan(Math.PI / 4 + phi / 2))
                Case 54004
                    Dim es As Double = E * Math.Sin(phi)
                    x = A * lam : y = A * Math.Log(Math.Tan(Math.PI / 4 + phi / 2) * ((1 - es) / (1 + es)) ^ (E / 2))
            End Select
        End Sub

        ''' <summary>False when either is Nothing or unknown: Project then leaves the geometry alone.</summary>
        Friend Shared Function CanConvert(f As ISpatialReference, t As ISpatialReference) As Boolean
            Return TypeOf f Is CoordinateSystem AndAlso TypeOf t Is CoordinateSystem
        End Function
    End Class

    Friend Class ProjectedCoordinateSystem
        Inherits CoordinateSystem
        Implements IProjectedCoordinateSystem
        Friend Sub New(iCode As Integer, sName As String)
            MyBase.New(iCode, sName)
        End Sub
    End Class

    Friend Class GeographicCoordinateSystem
        Inherits CoordinateSystem
        Implements IGeographicCoordinateSystem
        Friend Sub New()
            MyBase.New(4326, "GCS_WGS_1984")
        End Sub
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
            Select Case pcsType
                Case 102100, 3857 : Return New ProjectedCoordinateSystem(102100, "WGS_1984_Web_Mercator_Auxiliary_Sphere")
                Case 54004 : Return New ProjectedCoordinateSystem(54004, "World_Mercator")
                Case 53004 : Return New ProjectedCoordinateSystem(53004, "Sphere_Mercator")
            End Select
            ' Any code outside these four throws ArgumentException, whereas ArcObjects creates any
            ' projected system it knows.
            Throw New ArgumentException("Unknown projected coordinate system " & pcsType)
        End Function
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory2.CreateGeographicCoordinateSystem
            ' Only 4326 is known here; every other code throws, unlike ArcObjects.
            If gcsType = 4326 Then Return New GeographicCoordinateSystem()
            Throw New ArgumentException("Unknown geographic coordinate system " & gcsType)
        End Function
        ' Reads the PROJCS name and the PROJECTION of the file's WKT: Mercator_Auxiliary_Sphere is Web Mercator,
        ' named as in the file; otherwise the name must be one of the Mercators above.
        Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory2.CreateESRISpatialReferenceFromPRJFile
            Dim sWkt As String = System.IO.File.ReadAllText(prjFile)
            Dim sName As String = System.Text.RegularExpressions.Regex.Match(sWkt, "PROJCS\[""([^""]*)""").Groups(1).Value
            Dim sProjection As String = System.Text.RegularExpressions.Regex.Match(sWkt, "PROJECTION\[""([^""]*)""").Groups(1).Value
            If sProjection = "Mercator_Auxiliary_Sphere" Then Return New ProjectedCoordinateSystem(102100, sName)
            For Each iCode As Integer In {102100, 54004, 53004}
                Dim pSR As IProjectedCoordinateSystem = CreateProjectedCoordinateSystem(iCode)
                If pSR.Name = sName Then Return pSR
            Next
            ' A .prj holding a geographic or any non-Mercator system throws ArgumentException
            ' here, where ArcObjects reads any ESRI .prj.
            Throw New ArgumentException("Unknown coordinate system in " & prjFile)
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

    ' Empty (NaN bounds) until its bounds are given.
    Public Class Envelope
        Implements IEnvelope, IEnvelopeGEN, IClone
        Public Property XMin As Double = Double.NaN Implements IEnvelope.XMin
        Public Property XMax As Double = Double.NaN Implements IEnvelope.XMax
        Public Property YMin As Double = Double.NaN Implements IEnvelope.YMin
        Public Property YMax As Double = Double.NaN Implements IEnvelope.YMax
        Public Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
            Set(value As Double)
                XMax = XMin + value
            End Set
        End Property
        Public Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
            Set(value As Double)
                YMax = YMin + value
            End Set
        End Property
        Private Function Corner(x As Double, y As Double) As IPoint
            Dim p As IPoint = New Point
            p.PutCoords(x, y)
            p.SpatialReference = SpatialReference
            Return p
        End Function
        Public Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return Corner(XMin, YMin)
            End Get
            Set(value As IPoint)
                ' The corner setters throw NotImplementedException here; in ArcObjects they move
                ' that corner.
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return Corner(XMin, YMax)
            End Get
            Set(value As IPoint)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return Corner(XMax, YMax)
            End Get
            Set(value As IPoint)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property LowerRight As IPoint Implements IEnvelope.LowerRight
            Get
                Return Corner(XMax, YMin)
            End Get
            Set(value As IPoint)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = XMin : Me.YMin = YMin : Me.XMax = XMax : Me.YMax = YMax
        End Sub
        ' Keeps the common part, taking the other envelope into this one's system first; with none in common
        ' this envelope becomes empty.
        Public Sub Intersect(otherEnvelope As IEnvelope) Implements IEnvelope.Intersect
            Dim o As IEnvelope = otherEnvelope.Envelope
            If CoordinateSystem.CanConvert(o.SpatialReference, SpatialReference) Then o.Project(SpatialReference)
            PutCoords(Math.Max(XMin, o.XMin), Math.Max(YMin, o.YMin), Math.Min(XMax, o.XMax), Math.Min(YMax, o.YMax))
            If Not (XMin <= XMax And YMin <= YMax) Then PutCoords(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        End Sub
        Public Sub CenterAt(p As IPoint) Implements IEnvelope.CenterAt, IEnvelopeGEN.CenterAt
            Dim w As Double = Width, h As Double = Height
            PutCoords(p.X - w / 2, p.Y - h / 2, p.X + w / 2, p.Y + h / 2)
        End Sub
        ' asRatio False moves each side out by dx, dy; True scales the size by dx, dy about the centre.
        Public Sub Expand(dx As Double, dy As Double, asRatio As Boolean) Implements IEnvelope.Expand
            If asRatio Then
                dx = Width * (dx - 1) / 2
                dy = Height * (dy - 1) / 2
            End If
            PutCoords(XMin - dx, YMin - dy, XMax + dx, YMax + dy)
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Return Clone()
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(XMin) Or Double.IsNaN(YMin) Or Double.IsNaN(XMax) Or Double.IsNaN(YMax)
            End Get
        End Property
        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
        ' Projects the four corners and keeps their bounds.
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If Not CoordinateSystem.CanConvert(SpatialReference, newReferenceSystem) Then Exit Sub
            If Not IsEmpty Then
                Dim xs() As Double = {XMin, XMin, XMax, XMax}, ys() As Double = {YMin, YMax, YMax, YMin}
                For i As Integer = 0 To 3
                    CoordinateSystem.Convert(SpatialReference, newReferenceSystem, xs(i), ys(i))
                Next
                PutCoords(xs(0), ys(0), xs(0), ys(0))
                For i As Integer = 1 To 3
                    PutCoords(Math.Min(XMin, xs(i)), Math.Min(YMin, ys(i)), Math.Max(XMax, xs(i)), Math.Max(YMax, ys(i)))
                Next
            End If
            SpatialReference = newReferenceSystem
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Return MemberwiseClone()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim o As Envelope = TryCast(other, Envelope)
            If o Is Nothing OrElse Not (o.XMin = XMin And o.YMin = YMin And o.XMax = XMax And o.YMax = YMax) Then Return False
            If SpatialReference Is Nothing Or o.SpatialReference Is Nothing Then Return SpatialReference Is o.SpatialReference
            Return CType(SpatialReference, IClone).IsEqual(o.SpatialReference)
        End Function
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

    ' Empty (NaN coordinates) until X and Y are given.
    Public Class Point
        Implements IPoint, ITopologicalOperator2
        Public Property X As Double = Double.NaN Implements IPoint.X
        Public Property Y As Double = Double.NaN Implements IPoint.Y
        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            Me.X = X : Me.Y = Y
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim pEnv As IEnvelope = New Envelope
                pEnv.PutCoords(X, Y, X, Y)
                pEnv.SpatialReference = SpatialReference
                Return pEnv
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(X) Or Double.IsNaN(Y)
            End Get
        End Property
        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If Not CoordinateSystem.CanConvert(SpatialReference, newReferenceSystem) Then Exit Sub
            If Not IsEmpty Then CoordinateSystem.Convert(SpatialReference, newReferenceSystem, X, Y)
            SpatialReference = newReferenceSystem
        End Sub
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator2.IsKnownSimple
        Public Sub Simplify() Implements ITopologicalOperator2.Simplify
        End Sub
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator2.Intersect
            ' resultDimension is ignored and a GeometryBag is always returned, whereas ArcObjects
            ' returns a geometry of the dimension asked for.
            Return GeometryBag.EnvelopeIntersection(Me, other)
        End Function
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

    ' What Polyline and Polygon share: a list of points (a polygon's caller closes its ring).
    Public MustInherit Class Polycurve
        Implements IPolycurve, IPointCollection, ITopologicalOperator2
        Private ReadOnly m_Points As New List(Of IPoint)
        Private Function Copy(p As IPoint) As IPoint
            Dim q As IPoint = New Point
            q.PutCoords(p.X, p.Y)
            q.SpatialReference = SpatialReference
            Return q
        End Function
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            ' before and after are ignored, so each point is appended to the end; ArcObjects
            ' inserts it before or after the given index.
            m_Points.Add(Copy(inPoint))
        End Sub
        Public Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return Copy(m_Points(0))
            End Get
            Set(value As IPoint)
                If m_Points.Count = 0 Then m_Points.Add(Copy(value)) Else m_Points(0) = Copy(value)
            End Set
        End Property
        Public Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return Copy(m_Points(m_Points.Count - 1))
            End Get
            Set(value As IPoint)
                If m_Points.Count < 2 Then m_Points.Add(Copy(value)) Else m_Points(m_Points.Count - 1) = Copy(value)
            End Set
        End Property
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim pEnv As IEnvelope = New Envelope
                For Each p As IPoint In m_Points
                    If pEnv.IsEmpty Then pEnv.PutCoords(p.X, p.Y, p.X, p.Y)
                    pEnv.PutCoords(Math.Min(pEnv.XMin, p.X), Math.Min(pEnv.YMin, p.Y), Math.Max(pEnv.XMax, p.X), Math.Max(pEnv.YMax, p.Y))
                Next
                pEnv.SpatialReference = SpatialReference
                Return pEnv
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return m_Points.Count = 0
            End Get
        End Property
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If Not CoordinateSystem.CanConvert(SpatialReference, newReferenceSystem) Then Exit Sub
            For Each p As IPoint In m_Points
                p.SpatialReference = SpatialReference
                p.Project(newReferenceSystem)
            Next
            SpatialReference = newReferenceSystem
        End Sub
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator2.IsKnownSimple
        ''' <summary>
        ''' Simplify does nothing here and leaves IsKnownSimple as it was, while ArcObjects cleans
        ''' the rings and segments and marks the geometry simple.
        ''' </summary>
        Public Sub Simplify() Implements ITopologicalOperator2.Simplify
        End Sub
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator2.Intersect
            ' As for Point, resultDimension is ignored and the result is a GeometryBag of at most
            ' one envelope.
            Return GeometryBag.EnvelopeIntersection(Me, other)
        End Function
    End Class

    Public Class Polyline
        Inherits Polycurve
        Implements IPolyline
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Public Class Polygon
        Inherits Polycurve
        Implements IPolygon
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property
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

    ' Holds the geometries added to it themselves, not copies.
    Public Class GeometryBag
        Implements IGeometryBag, IGeometryCollection
        Private ReadOnly m_Items As New List(Of IGeometry)
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_Items.Count
            End Get
        End Property
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_Items(Index)
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            ' before and after are ignored here too; each geometry goes to the end.
            m_Items.Add(inGeometry)
        End Sub
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                ' Envelope, GeometryType and Project all throw NotImplementedException here;
                ' ArcObjects gives the bag's combined extent and its bag type and projects every
                ' member.
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return m_Items.Count = 0
            End Get
        End Property
        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' ITopologicalOperator2.Intersect of this stand-in compares envelopes, not shapes: the result is a bag
        ''' holding the common part of the two envelopes (in g's system), or an empty bag when they do not touch.
        ''' That is what basTables.IntersectGeometry asks: does a feature touch a tile (a rectangle)?
        ''' </summary>
        Friend Shared Function EnvelopeIntersection(g As IGeometry, other As IGeometry) As IGeometry
            Dim pBag As New GeometryBag With {.SpatialReference = g.SpatialReference}
            Dim pEnv As IEnvelope = g.Envelope
            pEnv.Intersect(other.Envelope)
            If Not pEnv.IsEmpty Then pBag.AddGeometry(pEnv)
            Return pBag
        End Function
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
