' Stand-in for ESRI.ArcGIS.Carto: declares the types and members that TilesOnLine uses.
' Its raster catalog and raster layers keep what they are given and draw nothing (no renderer).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        esriViewGeography
        esriViewForeground
    End Enum

    Public Enum esriRasterStretchTypesEnum
        esriRasterStretch_NONE
    End Enum

    Public Interface IActiveView
        Sub Refresh()
        Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope)
        Property Extent As IEnvelope
        ReadOnly Property ScreenDisplay As IScreenDisplay
    End Interface

    Public Interface ISelection
    End Interface

    Public Interface IMap
        Property MapScale As Double
        Property SpatialReference As ISpatialReference
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(Index As Integer) As ILayer
        ReadOnly Property Layers(Optional uid As UID = Nothing, Optional recursive As Boolean = False) As IEnumLayer
        Sub AddLayer(Layer As ILayer)
        Sub AddLayers(Layers As IEnumLayer, autoArrange As Boolean)
        Property FeatureSelection As ISelection
    End Interface

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
        Sub Draw(DrawPhase As esriDrawPhase, Display As IDisplay, TrackCancel As ITrackCancel)
        WriteOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface IRasterCatalogLayer
        Inherits ILayer
        ReadOnly Property CatalogTable As IRasterCatalogTable
        Sub Create(pCatalog As IRasterCatalogTable)
    End Interface

    ''' <summary>The layer of the rasters its catalog table lists; it draws nothing (the stand-in has no renderer).</summary>
    Public Class RasterCatalogLayer
        Implements IRasterCatalogLayer, IRasterCatalogDisplayProps
        Private m_CatalogTable As IRasterCatalogTable
        Public ReadOnly Property CatalogTable As IRasterCatalogTable Implements IRasterCatalogLayer.CatalogTable
            Get
                Return m_CatalogTable
            End Get
        End Property
        Public Sub Create(pCatalog As IRasterCatalogTable) Implements IRasterCatalogLayer.Create
            m_CatalogTable = pCatalog
        End Sub
        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        ''' <summary>Valid once created from a catalog table.</summary>
        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return m_CatalogTable IsNot Nothing
            End Get
        End Property
        Public Sub Draw(DrawPhase As esriDrawPhase, Display As IDisplay, TrackCancel As ITrackCancel) Implements ILayer.Draw
        End Sub
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
        Public Property DrawRastersOnly As Boolean Implements IRasterCatalogDisplayProps.DrawRastersOnly
        Public Property ResamplingType As rstResamplingTypes Implements IRasterCatalogDisplayProps.ResamplingType
    End Class

    Public Interface IRasterCatalogTable
        Property Table As ITable
        Sub Update()
    End Interface

    Public Class RasterCatalogTable
        Implements IRasterCatalogTable
        Public Property Table As ITable Implements IRasterCatalogTable.Table
        ''' <summary>The stand-in's layer draws nothing and keeps nothing read from the table, so there is nothing to renew.</summary>
        Public Sub Update() Implements IRasterCatalogTable.Update
        End Sub
    End Class

    Public Class RasterCatalogTableClass
        Inherits RasterCatalogTable
    End Class

    Public Interface IRasterCatalogDisplayProps
        Property DrawRastersOnly As Boolean
        Property ResamplingType As rstResamplingTypes
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster As IRaster
        Sub CreateFromRaster(Raster As IRaster)
        Property Renderer As IRasterRenderer
    End Interface

    ''' <summary>The layer of one raster; it draws nothing (the stand-in has no renderer).</summary>
    Public Class RasterLayer
        Implements IRasterLayer
        Private m_Raster As IRaster
        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return m_Raster
            End Get
        End Property
        ''' <summary>As ArcMap does for a picture: named after the raster's file, with an RGB renderer.</summary>
        Public Sub CreateFromRaster(Raster As IRaster) Implements IRasterLayer.CreateFromRaster
            m_Raster = Raster
            ' The cast accepts only this stub's Raster class, so any other IRaster passed here
            ' throws InvalidCastException, whereas ArcObjects' CreateFromRaster takes any raster.
            Name = System.IO.Path.GetFileName(CType(Raster, DataSourcesRaster.Raster).Dataset.CompleteName)
            Renderer = New RasterRGBRenderer
        End Sub
        Public Property Renderer As IRasterRenderer Implements IRasterLayer.Renderer
        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return m_Raster IsNot Nothing
            End Get
        End Property
        Public Sub Draw(DrawPhase As esriDrawPhase, Display As IDisplay, TrackCancel As ITrackCancel) Implements ILayer.Draw
        End Sub
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
    End Class

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface ITinLayer
        Inherits ILayer
        Property Dataset As ITin
    End Interface

    Public Interface IPageLayout
    End Interface

    Public Interface IRasterRenderer
    End Interface

    Public Interface IRasterRGBRenderer
    End Interface

    Public Interface IRasterStretch2
        Property StretchType As esriRasterStretchTypesEnum
    End Interface

    ''' <summary>Keeps its settings; the stand-in draws nothing with them.</summary>
    Public Class RasterRGBRenderer
        Implements IRasterRenderer, IRasterRGBRenderer, IRasterStretch2
        Public Property StretchType As esriRasterStretchTypesEnum Implements IRasterStretch2.StretchType
    End Class

    Public Interface IGraphicsContainerSelect
        ReadOnly Property ElementSelectionCount As Integer
        ReadOnly Property SelectedElements As IEnumElement
    End Interface

    Public Interface IEnumElement
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    ''' <summary>A rectangle graphic, as the host's rectangle tool draws it: its geometry alone.</summary>
    Public Class RectangleElement
        Implements IElement
        Public Property Geometry As IGeometry Implements IElement.Geometry
    End Class

    Public Interface IChartSymbol
        Property MaxValue As Double
        Property Value(Index As Integer) As Double
    End Interface

    Public Interface I3DChartSymbol
        Property Display3D As Boolean
        Property Thickness As Double
        Property Tilt As Double
    End Interface

    Public Interface IPieChartSymbol
        Property Clockwise As Boolean
    End Interface

    Public Class PieChartSymbol
        Implements IPieChartSymbol, ISymbol
        Public Property Clockwise As Boolean Implements IPieChartSymbol.Clockwise
    End Class

    Public Interface IBarChartSymbol
        Property ShowAxes As Boolean
        Property Spacing As Double
        Property VerticalBars As Boolean
        Property Width As Double
    End Interface

    Public Class BarChartSymbol
        Implements IBarChartSymbol, ISymbol
        Public Property ShowAxes As Boolean Implements IBarChartSymbol.ShowAxes
        Public Property Spacing As Double Implements IBarChartSymbol.Spacing
        Public Property VerticalBars As Boolean Implements IBarChartSymbol.VerticalBars
        Public Property Width As Double Implements IBarChartSymbol.Width
    End Class

    Public Interface IStackedChartSymbol
        Property Fixed As Boolean
        Property UseOutline As Boolean
        Property VerticalBar As Boolean
        Property Width As Double
    End Interface

    Public Class StackedChartSymbol
        Implements IStackedChartSymbol, ISymbol
        Public Property Fixed As Boolean Implements IStackedChartSymbol.Fixed
        Public Property UseOutline As Boolean Implements IStackedChartSymbol.UseOutline
        Public Property VerticalBar As Boolean Implements IStackedChartSymbol.VerticalBar
        Public Property Width As Double Implements IStackedChartSymbol.Width
    End Class

    Public Interface IDotDensityFillSymbol
        Inherits IFillSymbol
        Property BackgroundColor As IColor
        Property DotCount(Index As Integer) As Integer
        Property DotSize As Double
        Property DotSpacing As Double
        Property FixedPlacement As Boolean
    End Interface

    Public Class DotDensityFillSymbol
        Implements IDotDensityFillSymbol, ISymbol
        Public Property BackgroundColor As IColor Implements IDotDensityFillSymbol.BackgroundColor
        Public Property DotCount(Index As Integer) As Integer Implements IDotDensityFillSymbol.DotCount
            Get
                ' Reading or setting DotCount throws in this stub, while ArcObjects' dot density
                ' symbol keeps a dot count for each field index.
                Throw New NotImplementedException()
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property DotSize As Double Implements IDotDensityFillSymbol.DotSize
        Public Property DotSpacing As Double Implements IDotDensityFillSymbol.DotSpacing
        Public Property FixedPlacement As Boolean Implements IDotDensityFillSymbol.FixedPlacement
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    End Class

End Namespace
