' Stand-in for ArcMap's map (ESRI.ArcGIS.Carto.Map), which is also its active view: a device size in
' pixels, a map scale and an extent that follow each other at 96 dots an inch, the layers, the
' selected graphics, and the draw and delete events. It draws nothing.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Class Map
        Implements IMap, IActiveView, IGraphicsContainerSelect

        Public Event AfterDraw(Display As IDisplay, phase As esriViewDrawPhase)
        Public Event ItemDeleted(Item As Object)

        Private Const MetresPerPixel As Double = 0.0254 / 96
        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_selectedElements As New List(Of IElement)
        Private ReadOnly m_display As New ScreenDisplay
        Private m_scale As Double = 1
        Private m_sr As ISpatialReference

        Public Sub New(Optional deviceWidth As Integer = 800, Optional deviceHeight As Integer = 600)
            m_display.Transformation.DeviceWidth = deviceWidth
            m_display.Transformation.DeviceHeight = deviceHeight
            SetView(0, 0, m_scale)
        End Sub

        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                Return m_sr
            End Get
            Set(value As ISpatialReference)
                Dim pEnv As IEnvelope = Extent
                If m_sr IsNot Nothing And value IsNot Nothing Then pEnv.Project(value)
                m_sr = value
                SetView((pEnv.XMin + pEnv.XMax) / 2, (pEnv.YMin + pEnv.YMax) / 2, m_scale)
            End Set
        End Property

        Public Property MapScale As Double Implements IMap.MapScale
            Get
                Return m_scale
            End Get
            Set(value As Double)
                Dim pEnv As IEnvelope = m_display.Transformation.VisibleBounds
                SetView((pEnv.XMin + pEnv.XMax) / 2, (pEnv.YMin + pEnv.YMax) / 2, value)
            End Set
        End Property

        ''' <summary>
        ''' The visible bounds, a copy; a new extent is widened to the device's shape, its scale taken in
        ''' proportion to the bounds', so the bounds set again keep the view as it is.
        ''' </summary>
        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Dim pB As IEnvelope = m_display.Transformation.VisibleBounds
                Dim pEnv As IEnvelope = New Envelope
                pEnv.PutCoords(pB.XMin, pB.YMin, pB.XMax, pB.YMax)
                pEnv.SpatialReference = m_sr
                Return pEnv
            End Get
            Set(value As IEnvelope)
                Dim pB As IEnvelope = m_display.Transformation.VisibleBounds
                SetView((value.XMin + value.XMax) / 2, (value.YMin + value.YMax) / 2, _
                        m_scale * Math.Max(value.Width / pB.Width, value.Height / pB.Height))
            End Set
        End Property

        ''' <summary>Centres the view at a scale; the display transformation raises VisibleBoundsUpdated.</summary>
        Private Sub SetView(cx As Double, cy As Double, scale As Double)
            Dim pT As DisplayTransformation = m_display.Transformation
            Dim w As Double = scale * pT.DeviceWidth * MetresPerPixel
            Dim h As Double = scale * pT.DeviceHeight * MetresPerPixel
            Dim pEnv As IEnvelope = New Envelope
            pEnv.PutCoords(cx - w / 2, cy - h / 2, cx + w / 2, cy + h / 2)
            pEnv.SpatialReference = m_sr
            m_scale = scale
            pT.VisibleBounds = pEnv
        End Sub

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewGeography)
            RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewForeground)
        End Sub

        Public Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent AfterDraw(m_display, phase)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(Index)
            End Get
        End Property

        ''' <summary>All the layers: every layer of the stand-in is a data layer, whatever the uid.</summary>
        Public ReadOnly Property Layers(Optional uid As UID = Nothing, Optional recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                Return New SetEnumerator(m_layers.ToArray())
            End Get
        End Property

        ''' <summary>A new layer goes on top, as in ArcMap.</summary>
        Public Sub AddLayer(Layer As ILayer) Implements IMap.AddLayer
            m_layers.Insert(0, Layer)
        End Sub

        ''' <summary>Read as ArcMap reads an enumeration: to Nothing, or to the S_FALSE error at its end.</summary>
        Public Sub AddLayers(Layers As IEnumLayer, autoArrange As Boolean) Implements IMap.AddLayers
            Dim pLayer As ILayer
            Layers.Reset()
            Do
                pLayer = Layers.Next()
                If pLayer Is Nothing Then Exit Do
                AddLayer(pLayer)
            Loop
        End Sub

        ''' <summary>The host's delete of a layer, as from ArcMap's table of contents.</summary>
        Public Sub DeleteLayer(Layer As ILayer)
            m_layers.Remove(Layer)
            RaiseEvent ItemDeleted(Layer)
        End Sub

        ''' <summary>The host has no feature layers: the feature selection is empty.</summary>
        Public Property FeatureSelection As ISelection = New EmptySelection Implements IMap.FeatureSelection

        ''' <summary>The host's new graphic: ArcMap adds it to the map's graphics and selects it alone; the
        ''' stand-in keeps the selection only.</summary>
        Public Sub AddElement(Element As IElement)
            m_selectedElements.Clear()
            m_selectedElements.Add(Element)
        End Sub

        Public ReadOnly Property ElementSelectionCount As Integer Implements IGraphicsContainerSelect.ElementSelectionCount
            Get
                Return m_selectedElements.Count
            End Get
        End Property

        Public ReadOnly Property SelectedElements As IEnumElement Implements IGraphicsContainerSelect.SelectedElements
            Get
                Return New SetEnumerator(m_selectedElements.ToArray())
            End Get
        End Property

        ''' <summary>The layers or the elements as a set gives them, in order.</summary>
        Private Class SetEnumerator
            Implements IEnumLayer, IEnumElement
            Private ReadOnly m_set As New SetClass

            Public Sub New(items As Object())
                For Each item As Object In items
                    m_set.Add(item)
                Next
            End Sub

            Public Function NextLayer() As ILayer Implements IEnumLayer.Next
                Return m_set.Next()
            End Function

            Public Function NextElement() As IElement Implements IEnumElement.Next
                Return m_set.Next()
            End Function

            Public Sub Reset() Implements IEnumLayer.Reset, IEnumElement.Reset
                m_set.Reset()
            End Sub
        End Class

        Private Class EmptySelection
            Implements ISelection, IEnumFeature

            Public Function NextFeature() As IFeature Implements IEnumFeature.Next
                Return Nothing
            End Function

            Public Sub Reset() Implements IEnumFeature.Reset
            End Sub
        End Class

    End Class

End Namespace
