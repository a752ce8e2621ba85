' Stand-in for ESRI.ArcGIS.Display: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    ''' <summary>
    ''' Symbol, color and ramp classes here only store what is set on them, or throw; ScreenDisplay
    ''' draws nothing and only records the text given to DrawText; DisplayTransformation maps pixels
    ''' by plain linear scaling over its visible bounds, whereas the ArcObjects classes render to
    ''' the device.
    ''' </summary>
    Public Enum esriSimpleMarkerStyle
        esriSMSCircle
        esriSMSCross
    End Enum

    Public Enum esriArrowMarkerStyle
        esriAMSPlain
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid
    End Enum

    Public Enum esriLineCapStyle
        esriLCSRound
    End Enum

    Public Enum esriLineJoinStyle
        esriLJSMitre
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid
    End Enum

    Public Enum esriGradientFillStyle
        esriGFSLinear
    End Enum

    Public Enum esriMarkerFillStyle
        esriMFSGrid
    End Enum

    Public Enum esriTextVerticalAlignment
        esriTVACenter
    End Enum

    Public Enum esriColorRampAlgorithm
        esriLabLChAlgorithm
    End Enum

    Public Enum esriIPictureType
        esriIPictureBitmap
    End Enum

    Public Interface IDisplay
        Property DisplayTransformation As IDisplayTransformation
        ReadOnly Property hDC As Integer
        Sub StartDrawing(hDC As Integer, cacheID As Short)
        Sub FinishDrawing()
        Sub SetSymbol(sym As ISymbol)
        Sub DrawText(shape As IGeometry, Text As String)
        Sub DrawPolyline(polylineGeometry As IGeometry)
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        Property ActiveCache As Short
    End Interface

    Public Interface IScreenDisplay2
        Inherits IScreenDisplay
        Sub Validate(bValue As Boolean)
    End Interface

    ''' <summary>The map's display: its drawing calls draw nothing; the last text drawn is kept.</summary>
    Public Class ScreenDisplay
        Implements IScreenDisplay2
        Public ReadOnly Transformation As New DisplayTransformation
        Public Property LastText As String
        Public Property ActiveCache As Short Implements IScreenDisplay.ActiveCache
        Public Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return Transformation
            End Get
            Set(value As IDisplayTransformation)
                ' Setting the transformation throws in this stub, whereas ArcObjects lets
                ' IDisplay.DisplayTransformation be replaced.
                Throw New NotSupportedException("The map's display keeps its transformation.")
            End Set
        End Property
        Public ReadOnly Property hDC As Integer Implements IDisplay.hDC
            Get
                ' Always 0 in this stub, whereas ArcObjects gives the handle of the device context
                ' the display draws to.
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' StartDrawing, FinishDrawing, SetSymbol and DrawPolyline have empty bodies here, unlike
        ''' ArcObjects, where they begin and end a drawing pass, set the active symbol and render
        ''' the polyline.
        ''' </summary>
        Public Sub StartDrawing(hDC As Integer, cacheID As Short) Implements IDisplay.StartDrawing
        End Sub
        Public Sub FinishDrawing() Implements IDisplay.FinishDrawing
        End Sub
        Public Sub SetSymbol(sym As ISymbol) Implements IDisplay.SetSymbol
        End Sub
        Public Sub DrawText(shape As IGeometry, Text As String) Implements IDisplay.DrawText
            ' DrawText renders nothing in this stub; it only keeps the string in LastText, a
            ' property that the ArcObjects display does not have.
            LastText = Text
        End Sub
        Public Sub DrawPolyline(polylineGeometry As IGeometry) Implements IDisplay.DrawPolyline
        End Sub
        Public Sub Validate(bValue As Boolean) Implements IScreenDisplay2.Validate
        End Sub
    End Class

    Public Interface IDisplayTransformation
        Property VisibleBounds As IEnvelope
        Function ToMapPoint(x As Integer, y As Integer) As IPoint
    End Interface

    Public Interface ITransformEvents_Event
        Event VisibleBoundsUpdated(sender As IDisplayTransformation, sizeChanged As Boolean)
    End Interface

    ''' <summary>The map area's transformation: visible bounds over a device size in pixels.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation, ITransformEvents_Event
        Public DeviceWidth As Integer
        Public DeviceHeight As Integer
        Private m_bounds As IEnvelope
        Public Event VisibleBoundsUpdated(sender As IDisplayTransformation, sizeChanged As Boolean) Implements ITransformEvents_Event.VisibleBoundsUpdated

        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Return m_bounds
            End Get
            Set(value As IEnvelope)
                m_bounds = value
                RaiseEvent VisibleBoundsUpdated(Me, False)
            End Set
        End Property

        ''' <summary>A pixel of the map area (from its top left) in map coordinates.</summary>
        Public Function ToMapPoint(x As Integer, y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim pPt As IPoint = New Point
            ' The stub scales linearly by DeviceWidth and DeviceHeight and ignores rotation,
            ' whereas the ArcObjects transformation also applies its Rotation when converting
            ' device points to map points.
            pPt.PutCoords(m_bounds.XMin + x * m_bounds.Width / DeviceWidth, m_bounds.YMax - y * m_bounds.Height / DeviceHeight)
            pPt.SpatialReference = m_bounds.SpatialReference
            Return pPt
        End Function
    End Class

    Public Interface IColor
        Property RGB As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        Public Property RGB As Integer Implements IColor.RGB
    End Class

    Public Interface ISymbol
    End Interface

    Public Interface ISymbolArray
        Sub AddSymbol(Symbol As ISymbol)
    End Interface

    Public Interface ITextSymbol
        Property Color As IColor
        Property Font As stdole.IFontDisp
        Property Size As Double
        Property Text As String
        Property VerticalAlignment As esriTextVerticalAlignment
    End Interface

    Public Class TextSymbol
        Implements ITextSymbol, ISymbol
        Public Property Color As IColor Implements ITextSymbol.Color
        Public Property Font As stdole.IFontDisp Implements ITextSymbol.Font
        Public Property Size As Double Implements ITextSymbol.Size
        Public Property Text As String Implements ITextSymbol.Text
        Public Property VerticalAlignment As esriTextVerticalAlignment Implements ITextSymbol.VerticalAlignment
    End Class

    Public Interface ILineSymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol, ISymbol
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface ILineProperties
        Property Template As ITemplate
    End Interface

    Public Interface IMarkerLineSymbol
        Inherits ILineSymbol
        Property MarkerSymbol As IMarkerSymbol
    End Interface

    Public Class MarkerLineSymbol
        Implements IMarkerLineSymbol, ISymbol
        Public Property MarkerSymbol As IMarkerSymbol Implements IMarkerLineSymbol.MarkerSymbol
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface IHashLineSymbol
        Inherits ILineSymbol
        Property HashSymbol As ILineSymbol
    End Interface

    Public Class HashLineSymbol
        Implements IHashLineSymbol, ISymbol
        Public Property HashSymbol As ILineSymbol Implements IHashLineSymbol.HashSymbol
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface ICartographicLineSymbol
        Inherits ILineSymbol
        Property Cap As esriLineCapStyle
        Property Join As esriLineJoinStyle
    End Interface

    Public Class CartographicLineSymbol
        Implements ICartographicLineSymbol, ISymbol
        Public Property Cap As esriLineCapStyle Implements ICartographicLineSymbol.Cap
        Public Property Join As esriLineJoinStyle Implements ICartographicLineSymbol.Join
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface IPictureLineSymbol
        Inherits ILineSymbol
        Sub CreateLineSymbolFromFile(Type As esriIPictureType, Filename As String)
    End Interface

    Public Class PictureLineSymbol
        Implements IPictureLineSymbol, ISymbol
        Public Sub CreateLineSymbolFromFile(Type As esriIPictureType, Filename As String) Implements IPictureLineSymbol.CreateLineSymbolFromFile
            ' Throws in this stub, whereas ArcObjects builds the line symbol from the picture
            ' file.
            Throw New NotImplementedException()
        End Sub
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface IMultiLayerLineSymbol
        Inherits ILineSymbol
        Sub AddLayer(Layer As ILineSymbol)
    End Interface

    Public Class MultiLayerLineSymbol
        Implements IMultiLayerLineSymbol, ISymbol
        Public Sub AddLayer(Layer As ILineSymbol) Implements IMultiLayerLineSymbol.AddLayer
            ' Throws in this stub, whereas ArcObjects adds the line symbol as a new layer.
            Throw New NotImplementedException()
        End Sub
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double Implements ILineSymbol.Width
    End Class

    Public Interface IMarkerSymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
        Property Outline As Boolean
        Property OutlineSize As Double
        Property OutlineColor As IColor
    End Interface

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol, ISymbol
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
        Public Property Outline As Boolean Implements ISimpleMarkerSymbol.Outline
        Public Property OutlineSize As Double Implements ISimpleMarkerSymbol.OutlineSize
        Public Property OutlineColor As IColor Implements ISimpleMarkerSymbol.OutlineColor
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
    End Class

    Public Interface IArrowMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriArrowMarkerStyle
    End Interface

    Public Class ArrowMarkerSymbol
        Implements IArrowMarkerSymbol, ISymbol
        Public Property Style As esriArrowMarkerStyle Implements IArrowMarkerSymbol.Style
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
    End Class

    Public Interface ICharacterMarkerSymbol
        Inherits IMarkerSymbol
        Property CharacterIndex As Integer
        Property Font As stdole.IFontDisp
    End Interface

    Public Class CharacterMarkerSymbol
        Implements ICharacterMarkerSymbol, ISymbol
        Public Property CharacterIndex As Integer Implements ICharacterMarkerSymbol.CharacterIndex
        Public Property Font As stdole.IFontDisp Implements ICharacterMarkerSymbol.Font
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
    End Class

    Public Interface IPictureMarkerSymbol
        Inherits IMarkerSymbol
        Sub CreateMarkerSymbolFromFile(Type As esriIPictureType, Filename As String)
    End Interface

    Public Class PictureMarkerSymbol
        Implements IPictureMarkerSymbol, ISymbol
        Public Sub CreateMarkerSymbolFromFile(Type As esriIPictureType, Filename As String) Implements IPictureMarkerSymbol.CreateMarkerSymbolFromFile
            ' Throws in this stub, whereas ArcObjects builds the marker symbol from the picture
            ' file.
            Throw New NotImplementedException()
        End Sub
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
    End Class

    Public Interface IMultiLayerMarkerSymbol
        Inherits IMarkerSymbol
        Sub AddLayer(Layer As IMarkerSymbol)
    End Interface

    Public Class MultiLayerMarkerSymbol
        Implements IMultiLayerMarkerSymbol, ISymbol
        Public Sub AddLayer(Layer As IMarkerSymbol) Implements IMultiLayerMarkerSymbol.AddLayer
            ' Throws in this stub, whereas ArcObjects adds the marker symbol as a new layer.
            Throw New NotImplementedException()
        End Sub
        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
    End Class

    Public Interface IFillSymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol, ISymbol
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface IPictureFillSymbol
        Inherits IFillSymbol
        Sub CreateFillSymbolFromFile(Type As esriIPictureType, Filename As String)
        Property Angle As Double
    End Interface

    Public Class PictureFillSymbol
        Implements IPictureFillSymbol, ISymbol
        Public Sub CreateFillSymbolFromFile(Type As esriIPictureType, Filename As String) Implements IPictureFillSymbol.CreateFillSymbolFromFile
            ' Throws in this stub, whereas ArcObjects builds the fill symbol from the picture
            ' file.
            Throw New NotImplementedException()
        End Sub
        Public Property Angle As Double Implements IPictureFillSymbol.Angle
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface IGradientFillSymbol
        Inherits IFillSymbol
        Property ColorRamp As IColorRamp
        Property GradientAngle As Double
        Property GradientPercentage As Double
        Property IntervalCount As Integer
        Property Style As esriGradientFillStyle
    End Interface

    Public Class GradientFillSymbol
        Implements IGradientFillSymbol, ISymbol
        Public Property ColorRamp As IColorRamp Implements IGradientFillSymbol.ColorRamp
        Public Property GradientAngle As Double Implements IGradientFillSymbol.GradientAngle
        Public Property GradientPercentage As Double Implements IGradientFillSymbol.GradientPercentage
        Public Property IntervalCount As Integer Implements IGradientFillSymbol.IntervalCount
        Public Property Style As esriGradientFillStyle Implements IGradientFillSymbol.Style
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface IMarkerFillSymbol
        Inherits IFillSymbol
        Property MarkerSymbol As IMarkerSymbol
        Property GridAngle As Double
        Property Style As esriMarkerFillStyle
    End Interface

    Public Class MarkerFillSymbol
        Implements IMarkerFillSymbol, ISymbol
        Public Property MarkerSymbol As IMarkerSymbol Implements IMarkerFillSymbol.MarkerSymbol
        Public Property GridAngle As Double Implements IMarkerFillSymbol.GridAngle
        Public Property Style As esriMarkerFillStyle Implements IMarkerFillSymbol.Style
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface ILineFillSymbol
        Inherits IFillSymbol
        Property Separation As Double
        Property LineSymbol As ILineSymbol
    End Interface

    Public Class LineFillSymbol
        Implements ILineFillSymbol, ISymbol
        Public Property Separation As Double Implements ILineFillSymbol.Separation
        Public Property LineSymbol As ILineSymbol Implements ILineFillSymbol.LineSymbol
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface IMultiLayerFillSymbol
        Inherits IFillSymbol
        Sub AddLayer(Layer As IFillSymbol)
    End Interface

    Public Class MultiLayerFillSymbol
        Implements IMultiLayerFillSymbol, ISymbol
        Public Sub AddLayer(Layer As IFillSymbol) Implements IMultiLayerFillSymbol.AddLayer
            ' Throws in this stub, whereas ArcObjects adds the fill symbol as a new layer.
            Throw New NotImplementedException()
        End Sub
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

    Public Interface IColorSymbol
        Property Color As IColor
    End Interface

    Public Class ColorSymbol
        Implements IColorSymbol, ISymbol
        Public Property Color As IColor Implements IColorSymbol.Color
    End Class

    Public Interface IColorRamp
    End Interface

    Public Interface IColorRampSymbol
        Property ColorRamp As IColorRamp
        Property Invert As Boolean
    End Interface

    Public Class ColorRampSymbol
        Implements IColorRampSymbol, ISymbol
        Public Property ColorRamp As IColorRamp Implements IColorRampSymbol.ColorRamp
        Public Property Invert As Boolean Implements IColorRampSymbol.Invert
    End Class

    Public Interface IAlgorithmicColorRamp
        Inherits IColorRamp
        Property FromColor As IColor
        Property ToColor As IColor
        Property Algorithm As esriColorRampAlgorithm
    End Interface

    Public Class AlgorithmicColorRamp
        Implements IAlgorithmicColorRamp
        Public Property FromColor As IColor Implements IAlgorithmicColorRamp.FromColor
        Public Property ToColor As IColor Implements IAlgorithmicColorRamp.ToColor
        Public Property Algorithm As esriColorRampAlgorithm Implements IAlgorithmicColorRamp.Algorithm
    End Class

    Public Interface ITemplate
        Sub AddPatternElement(mark As Double, gap As Double)
        Property Interval As Double
    End Interface

    Public Class Template
        Implements ITemplate
        Public Sub AddPatternElement(mark As Double, gap As Double) Implements ITemplate.AddPatternElement
            ' Throws in this stub, whereas ArcObjects appends a mark and gap pair to the
            ' template's pattern.
            Throw New NotImplementedException()
        End Sub
        Public Property Interval As Double Implements ITemplate.Interval
    End Class

End Namespace
