Option Strict Off
Option Explicit On
Imports System.Drawing
Imports stdole
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.ADF.CATIDs
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Friend Module basMakeSymbols

    ''' <summary>
    ''' The picture marker, picture line and picture fill symbols all load this single bitmap path.
    ''' The multi-layer marker loads it too, through its picture layer.
    ''' </summary>
    Private Const m_sPicFile As String = "C:\ArcGIS\arcexe83\bin\icons\stop.bmp"
    '---------------------------------------- ----------------------------
    '-- This module is a container for functions that create various     --
    '-- symbol objects, create symbol arrays, and set their properties. --
    '--                                                                 --
    '-- In addition, public functions facilicate access to      --
    '-- public funcitons that create color and ramp objects which can   --
    '-- then be used as a property either symbol, text, or could even  --
    '-- be used to tint images.                                        --
    '---------------------------------------- ----------------------------

    Public m_dSize As Double

    '/a stock marker
    Public Function MakeNewSimpleMarkerSymbol() As ISymbol

        Dim pSimp As ISimpleMarkerSymbol

        pSimp = New SimpleMarkerSymbol

        With pSimp
            ' The size is copied when the symbol is built, so later changes to m_dSize do not
            ' resize it. Until something assigns m_dSize it is 0.
            .Size = m_dSize
            .Style = esriSimpleMarkerStyle.esriSMSCircle
            .Color = RandomColor()

            ' Outline properties only available to this type of symbol;
            ' outline makes the symbol look 'hallo'-ed.
            .Outline = True
            .OutlineSize = 0.1
            ' This is a separate random draw from the fill colour, so the outline and fill usually
            ' differ.
            .OutlineColor = RandomColor()
        End With
        MakeNewSimpleMarkerSymbol = pSimp
    End Function

    '/a stock marker
    Public Function MakeNewArrowMarkerSymbol() As ISymbol

        Dim pAMS As IArrowMarkerSymbol

        pAMS = New ArrowMarkerSymbol

        With pAMS
            .Color = RandomColor()
            .Size = m_dSize
            .Style = esriArrowMarkerStyle.esriAMSPlain
            .Angle = 45
        End With
        MakeNewArrowMarkerSymbol = pAMS
    End Function

    Public Function MakeNewCharacterMarkerSymbol() As ISymbol
        '/a character marker

        Dim pChar As ICharacterMarkerSymbol

        pChar = New CharacterMarkerSymbol

        With pChar
            .Color = RandomColor()
            .Size = m_dSize
            .CharacterIndex = 67
            .Font = MakeStdFont("ESRI Default Marker")
        End With
        MakeNewCharacterMarkerSymbol = pChar
    End Function

    Public Function MakeNewPictureMarkerSymbol() As ISymbol
        Dim pPic As IPictureMarkerSymbol

        pPic = New PictureMarkerSymbol

        With pPic
            .Size = m_dSize
            .CreateMarkerSymbolFromFile(esriIPictureType.esriIPictureBitmap, m_sPicFile)
        End With
        MakeNewPictureMarkerSymbol = pPic
    End Function

    Public Function MakeNewMultiLayerMarkerSymbol() As ISymbol
        Dim pMUL As IMultiLayerMarkerSymbol

        pMUL = New MultiLayerMarkerSymbol

        With pMUL
            .Size = m_dSize
            .AddLayer(MakeNewPictureMarkerSymbol())
            .AddLayer(MakeNewCharacterMarkerSymbol())
        End With
        MakeNewMultiLayerMarkerSymbol = pMUL
    End Function

    '/Used for polygon outline, street symbols, utility lines, etc
    Public Function MakeNewSimpleLineSymbol(Optional ByRef RGBOutlineColor As Integer = -1) As ISymbol

        Dim pSimp As ISimpleLineSymbol

        pSimp = New SimpleLineSymbol

        With pSimp
            ' Any negative value, including the default -1, picks a random colour. 0 is passed on
            ' and gives black.
            If RGBOutlineColor < 0 Then
                .Color = RandomColor()
            Else
                .Color = SetColor(RGBOutlineColor)
            End If
            .Width = m_dSize
            .Style = esriSimpleLineStyle.esriSLSSolid
        End With
        MakeNewSimpleLineSymbol = pSimp
    End Function

    '/A marker along a line
    Public Function MakeNewMarkerLineSymbol() As ISymbol

        Dim pML As IMarkerLineSymbol
        pML = New MarkerLineSymbol

        With pML
            .Width = m_dSize
            .MarkerSymbol = MakeNewSimpleMarkerSymbol()

        End With

        ' The repeat pattern is set only after the marker exists, because its sizes are read from
        ' that marker.
        SetStdLineProperties(pML, pML.MarkerSymbol.Size, pML.MarkerSymbol.Size * 2.0#)
        MakeNewMarkerLineSymbol = pML
    End Function

    '/A single symbol repeated at regular intervals along a line
    Public Function MakeNewHashLineSymbol() As ISymbol

        Dim pHL As IHashLineSymbol

        pHL = New HashLineSymbol
        With pHL
            .Width = m_dSize
            .HashSymbol = MakeNewSimpleLineSymbol()
        End With
        ' The hash pattern is sized from the hash line's width, which is m_dSize at this point.
        SetStdLineProperties(pHL, pHL.HashSymbol.Width, pHL.HashSymbol.Width * 2.0#)
        MakeNewHashLineSymbol = pHL
    End Function
    '/A classic single-color cartographic line
    Public Function MakeNewCartographicLineSymbol() As ISymbol

        Dim pCartoLine As ICartographicLineSymbol

        pCartoLine = New CartographicLineSymbol

        With pCartoLine
            .Color = RandomColor()
            .Width = m_dSize
            .Cap = esriLineCapStyle.esriLCSRound
            .Join = esriLineJoinStyle.esriLJSMitre
        End With
        ' Cartographic lines take the same mark = width, gap = twice the width pattern as the
        ' other patterned lines.
        SetStdLineProperties(pCartoLine, pCartoLine.Width, pCartoLine.Width * 2.0#)
        MakeNewCartographicLineSymbol = pCartoLine
    End Function
    '/A Picture wrapped around a line
    Public Function MakeNewPictureLineSymbol() As ISymbol

        Dim pPicLine As IPictureLineSymbol

        pPicLine = New PictureLineSymbol
        With pPicLine
            .Width = m_dSize
            .CreateLineSymbolFromFile(esriIPictureType.esriIPictureBitmap, m_sPicFile)
        End With
        ' Do not need to call SetStdLineProperties with 
        ' IPictureLineSymbol because there is no repeating pattern
        MakeNewPictureLineSymbol = pPicLine
    End Function
    ' @see MakeNewSImpleLineSymbol
    ' @see MakeNewMarkerLineSymbol
    '/Multiple symbols combined in a single line symbol
    Public Function MakeNewMultiLayerLineSymbol() As ISymbol


        Dim pMULyrLine As IMultiLayerLineSymbol

        pMULyrLine = New MultiLayerLineSymbol

        With pMULyrLine
            ' The overall width is set from the full size before it is halved for the first layer.
            .Width = m_dSize
            ' m_dSize is halved only while the simple line layer is built, so that layer is half
            ' as wide as the others. For example, a size of 4 gives a 2-wide solid line. The size
            ' must be restored before the marker line layer is added, or that layer and every
            ' later symbol would also come out at half size.
            m_dSize = m_dSize / 2.0#
            .AddLayer(MakeNewSimpleLineSymbol())
            m_dSize = m_dSize * 2.0#
            .AddLayer(MakeNewMarkerLineSymbol())
        End With

        MakeNewMultiLayerLineSymbol = pMULyrLine
    End Function
    '/Simple fill symbol (bounded by outline) with a solid fill color
    '/SimpleLineSymbol: defines color, width, and style properties
    Public Function MakeNewSimpleFillSymbol(Optional ByRef RGBFillColor As Integer = -1, _
                                         Optional ByRef RGBOutlineColor As Integer = -1, _
                                         Optional ByRef OutlineWidth As Integer = -1) As ISymbol
        Dim pSF As ISimpleFillSymbol

        pSF = New SimpleFillSymbol

        With pSF
            If RGBFillColor < 0 Then
                .Color = RandomColor()
            Else
                .Color = SetColor(RGBFillColor)
            End If
            .Style = esriSimpleFillStyle.esriSFSSolid
            ' The outline colour follows the same negative-means-random rule. Its width is
            ' m_dSize, not the OutlineWidth argument.
            .Outline = MakeNewSimpleLineSymbol(RGBOutlineColor)
        End With

        MakeNewSimpleFillSymbol = pSF
    End Function
    '/Fill with a picture (bitmap for PictureFillSymbol)
    Public Function MakeNewPictureFillSymbol() As ISymbol

        Dim pPF As IPictureFillSymbol

        pPF = New PictureFillSymbol

        With pPF
            .CreateFillSymbolFromFile(esriIPictureType.esriIPictureBitmap, m_sPicFile)
            .Angle = 30
        End With

        MakeNewPictureFillSymbol = pPF
    End Function
    '/A gradient fill pattern within an outline
    Public Function MakeNewGradientFillSymbol() As ISymbol
        Dim pGF As IGradientFillSymbol

        pGF = New GradientFillSymbol
        With pGF
            .ColorRamp = MakeNewRamp()
            .GradientAngle = 25
            .GradientPercentage = 1.0#
            '/number of bands (shading interval): 1 to 256
            .IntervalCount = 100
            .Style = esriGradientFillStyle.esriGFSLinear
            '/Outline is also a line symbol (Like most of the "Outline" props in this module)
            .Outline = Nothing
        End With

        MakeNewGradientFillSymbol = pGF
    End Function

    '/A pattern of symbols laid out on a grid
    Public Function MakeNewMarkerFillSymbol() As ISymbol

        Dim pMF As IMarkerFillSymbol

        pMF = New MarkerFillSymbol

        With pMF
            .MarkerSymbol = MakeNewCharacterMarkerSymbol()
            .GridAngle = 60.0#
            .Style = esriMarkerFillStyle.esriMFSGrid
        End With

        MakeNewMarkerFillSymbol = pMF
    End Function

    '/A pattern of evenly spaced lines
    Public Function MakeNewLineFillSymbol() As ISymbol

        Dim pLF As ILineFillSymbol

        pLF = New LineFillSymbol
        With pLF
            ' The line spacing is 1.5 times the shared size. For example, 4 gives 6.
            .Separation = m_dSize * 1.5
            .LineSymbol = MakeNewSimpleLineSymbol()
        End With
        MakeNewLineFillSymbol = pLF
    End Function
    '/ Multiple layers of fills combined in one symbol
    Public Function MakeNewMultiLayerFillSymbol() As ISymbol

        Dim pMULyrFill As IMultiLayerFillSymbol

        pMULyrFill = New MultiLayerFillSymbol
        With pMULyrFill
            .AddLayer(MakeNewSimpleFillSymbol())
            .AddLayer(MakeNewMarkerFillSymbol())
        End With

        MakeNewMultiLayerFillSymbol = pMULyrFill
    End Function
    '/Random dots (like areas, or "city points in state polygon")
    Public Function MakeNewDotDensityFillSymbol() As ISymbol

        Dim pDenseFill As IDotDensityFillSymbol

        pDenseFill = New DotDensityFillSymbol
        With pDenseFill
            ' base color
            .Color = RandomColor()

            ' This adds two markers, a circle at index 0 and a cross at index 1. DotCount(0) and
            ' DotCount(1) below refer to them by that order, so the count settings only line up if
            ' the markers are added first.
            SetSymArrayMarkers(pDenseFill)
            .BackgroundColor = RandomColor()
            .DotCount(0) = 100
            .DotCount(1) = 50
            .DotSize = 2
            .DotSpacing = 2
            ' Should dots be sporadic or evenly dispersed (evenly better shows density)?
            .FixedPlacement = False
            .Outline = MakeNewSimpleLineSymbol()
        End With

        MakeNewDotDensityFillSymbol = pDenseFill
    End Function
    '/Pie charts consist of multiple pieces pie slices,[in an array]
    '/Each slices needs to be hooked up to a data field indicatir proportion
    '/Bar charts consist of multiple "Bar" symbols in an array.
    '/Bar charts are hooked up to a data field, indicating proportions
    '/Stacked charts consist of multiple pieces that are
    '/ stacked on top of one another.
    '/All char symbols share several layer-level properteis
    Public Function MakeNewPieChartSymbol() As ISymbol

        Dim pPie As IPieChartSymbol
        Dim pChartSym As IChartSymbol
        Dim p3dChart As I3DChartSymbol

        pPie = New PieChartSymbol
        pPie.Clockwise = True
        ' This adds two solid fills. Value(0) and Value(1) below belong to them by the order they
        ' were added.
        SetSymArrayFills(pPie)
        ' This is the same pie object seen through its chart and 3D interfaces, so the settings
        ' below apply to pPie.
        pChartSym = pPie
        With pChartSym
            ' With MaxValue 10, Value(1) = 10 is drawn at full scale and Value(0) = 3 at 30
            ' percent of it.
            .MaxValue = 10
            .Value(0) = 3
            .Value(1) = 10
        End With
        p3dChart = pPie
        With p3dChart
            .Display3D = True
            .Thickness = 20
            .Tilt = 30
        End With
        MakeNewPieChartSymbol = pPie
    End Function

    Public Function MakeNewBarChartSymbol() As ISymbol
        Dim pBar As IBarChartSymbol
        Dim pChartSym As IChartSymbol
        Dim p3dChart As I3DChartSymbol

        pBar = New BarChartSymbol
        With pBar
            .ShowAxes = True
            .Spacing = 2
            .VerticalBars = True
            .Width = 20
        End With
        SetSymArrayFills(pBar)
        pChartSym = pBar
        With pChartSym
            .MaxValue = 10
            .Value(0) = 3
            .Value(1) = 10
        End With
        p3dChart = pBar
        With p3dChart
            .Display3D = True
            .Thickness = 20
        End With
        MakeNewBarChartSymbol = pBar
    End Function

    Public Function MakeNewStackedChartSymbol() As ISymbol
        Dim pStacked As IStackedChartSymbol
        Dim pChartSym As IChartSymbol
        Dim p3dChart As I3DChartSymbol

        pStacked = New StackedChartSymbol
        With pStacked
            .Fixed = False
            .UseOutline = True
            .VerticalBar = False
            .Width = 30
        End With
        SetSymArrayFills(pStacked)
        pChartSym = pStacked
        With pChartSym
            .MaxValue = 10
            .Value(0) = 3
            .Value(1) = 10
        End With
        p3dChart = pStacked
        With p3dChart
            .Display3D = True
            .Thickness = 20
        End With
        MakeNewStackedChartSymbol = pStacked
    End Function

    Public Function MakeNewTextSymbol() As ISymbol
        Dim pTxtSym As ITextSymbol

        pTxtSym = New TextSymbol
        With pTxtSym
            .Color = RandomColor()
            .Font = ESRI.ArcGIS.ADF.COMSupport.OLE.GetIFontDispFromFont(New System.Drawing.Font("Arial", 12))
            .Size = m_dSize
            ' The text is the clock time when the symbol is created, so each new text symbol shows
            ' a different string.
            .Text = VB6.Format(Now, "HH:MM:SS")
            .VerticalAlignment = esriTextVerticalAlignment.esriTVACenter
        End With
        MakeNewTextSymbol = pTxtSym
    End Function

    Public Function MakeNewColorSymbol() As ISymbol
        Dim pColorSym As IColorSymbol

        pColorSym = New ColorSymbol
        With pColorSym
            .Color = RandomColor()
        End With
        MakeNewColorSymbol = pColorSym
    End Function
    Public Function MakeNewColorRampSymbol() As ISymbol
        Dim pColorRampSym As IColorRampSymbol

        pColorRampSym = New ColorRampSymbol
        With pColorRampSym
            ' Every ramp gets two fresh random end colours, so two ramp symbols rarely match.
            .ColorRamp = MakeNewRamp
            .Invert = False
        End With
        MakeNewColorRampSymbol = pColorRampSym
    End Function

    '/Templates used to define graphic line device properties
    Public Function MakeNewTemplate(Optional ByRef dMark As Double = 10.0#, Optional ByRef dGap As Double = 20.0#) As ITemplate

        Dim pTemp As ITemplate

        pTemp = New ESRI.ArcGIS.Display.Template
        ' The dash pattern comes from m_dSize at the time of the call: mark = size and gap = twice
        ' the size. For example, a size of 4 gives 4 on and 8 off. Interval 1 leaves these lengths
        ' unscaled.
        pTemp.AddPatternElement(m_dSize, m_dSize * 2.0#)
        pTemp.Interval = 1.0#
        MakeNewTemplate = pTemp
    End Function

    '/Set any line properties
    Public Sub SetStdLineProperties(ByRef pLineProps As ILineProperties, ByVal dMark As Double, ByVal dGap As Double)

        ' A Nothing argument is ignored without error, leaving the symbol with no template.
        If (Not (pLineProps Is Nothing)) Then
            With pLineProps
                .Template = MakeNewTemplate(dMark, dGap)
            End With
        End If

    End Sub
    '/Font for the character placing markers, as in a  figure
    Public Function MakeStdFont(Optional ByVal sName As String = "ESRI Default Marker") As IFontDisp

        MakeStdFont = ESRI.ArcGIS.ADF.COMSupport.OLE.GetIFontDispFromFont(New System.Drawing.Font("ESRI Default Marker", 12))
    End Function
    '/Marker symbol array: a collection of markers that together  make up one symbol
    'other e.g: of symbol arrays - Pie, Bar, Chart
    'Dot density markers !!!!
    Public Sub SetSymArrayMarkers(ByRef pArray As ISymbolArray)

        Dim pSimp As ISimpleMarkerSymbol

        pSimp = New SimpleMarkerSymbol
        pSimp.Color = RandomColor()
        pSimp.Style = esriSimpleMarkerStyle.esriSMSCircle
        pArray.AddSymbol(pSimp)

        pSimp = New SimpleMarkerSymbol
        pSimp.Color = RandomColor()
        pSimp.Style = esriSimpleMarkerStyle.esriSMSCross
        pArray.AddSymbol(pSimp)
    End Sub
    Public Sub SetSymArrayFills(ByRef pArray As ISymbolArray)

        Dim pSF As ISimpleFillSymbol

        pSF = New SimpleFillSymbol
        pSF.Color = RandomColor()
        pSF.Style = esriSimpleFillStyle.esriSFSSolid
        pArray.AddSymbol(pSF)
        pSF = New SimpleFillSymbol
        pSF.Color = RandomColor()
        pSF.Style = esriSimpleFillStyle.esriSFSSolid
        pArray.AddSymbol(pSF)
    End Sub
    Public Function RandomColor() As IColor
        Dim clrRGB As IColor

        ' Randomize reseeds from the system timer on every call before the colour is drawn.
        Randomize()
        clrRGB = New RgbColor
        ' Rnd returns a value from 0 up to but not including 1, so this gives 1 through 16777215
        ' after CInt rounding. For example, Rnd = 0.5 gives 8388608. The result always fits in
        ' 24-bit RGB and is never 0.
        clrRGB.RGB = CInt(16777214 * Rnd() + 1)
        RandomColor = clrRGB
    End Function

    Public Function SetColor(ByRef RGBColor As Object) As IColor
        Dim clrRGB As IColor

        On Error GoTo L0
        ' The colour object is created before the conversion that can fail, so the handler at L0
        ' still has an object to set to black.
        clrRGB = New RgbColor
        ' Convert.ToUInt32 throws on negative, non-numeric or too-large input, and On Error sends
        ' that to L0. So a bad colour becomes black instead of an error.
        clrRGB.RGB = System.Convert.ToUInt32(RGBColor)
        SetColor = clrRGB
        Exit Function

L0:
        clrRGB.RGB = 0
        SetColor = clrRGB
    End Function
    Public Function MakeNewRamp() As IColorRamp

        Dim pRamp As IAlgorithmicColorRamp

        pRamp = New AlgorithmicColorRamp
        pRamp.FromColor = RandomColor()
        pRamp.ToColor = RandomColor()
        pRamp.Algorithm = esriColorRampAlgorithm.esriLabLChAlgorithm
        MakeNewRamp = pRamp
    End Function

End Module
