' Stand-in for ESRI.ArcGIS.DataSourcesRaster: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Enum rstMosaicOperatorType
        MT_FIRST
        MT_LAST
        MT_MIN
        MT_MAX
        MT_MEAN
        MT_BLEND
    End Enum

    Public Enum rstMosaicColormapMode
        MM_FIRST
        MM_LAST
        MM_MATCH
        MM_REJECT
    End Enum

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(Name As String) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace3
    End Interface

    Public Class RasterWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

    Public Interface IRasterProps
        Property Extent As IEnvelope
        Property Width As Integer
        Property Height As Integer
        Property PixelType As rstPixelType
        Function MeanCellSize() As IPnt
    End Interface

    Public Interface IRasterBand
        ReadOnly Property RasterDataset As IRasterDataset
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Count As Integer
        Function Item(Index As Integer) As IRasterBand
        Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset
    End Interface

    Public Interface IRawPixels
        Function CreatePixelBlock(Size As IPnt) As IPixelBlock
        Sub Read(tlc As IPnt, block As IPixelBlock)
    End Interface

    Public Class DblPnt
        Implements IPnt
        Public Property X As Double Implements IPnt.X
        Public Property Y As Double Implements IPnt.Y
    End Class

    Public Class DblPntClass
        Inherits DblPnt
    End Class

    Public Interface IRasterCollection
        Sub Append(Raster As IRaster)
    End Interface

    Public Interface IMosaicRaster
        Property MosaicOperatorType As rstMosaicOperatorType
    End Interface

    Public Class MosaicRaster
        Implements IMosaicRaster
        Public Property MosaicOperatorType As rstMosaicOperatorType Implements IMosaicRaster.MosaicOperatorType
    End Class

    Public Interface IRasterLoader
        Property MosaicColormapMode As rstMosaicColormapMode
        Sub LoadRasters(target As IRasterDataset, sources As IArray)
    End Interface

    Public Class RasterLoader
        Implements IRasterLoader
        Public Property MosaicColormapMode As rstMosaicColormapMode Implements IRasterLoader.MosaicColormapMode
        Public Sub LoadRasters(target As IRasterDataset, sources As IArray) Implements IRasterLoader.LoadRasters
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IRasterGeometryProc
        Sub Clip(clipEnvelope As IEnvelope, Raster As IRaster)
    End Interface

    Public Interface IRasterGeometryProc3
        Inherits IRasterGeometryProc
    End Interface

    Public Class RasterGeometryProc
        Implements IRasterGeometryProc3
        Public Sub Clip(clipEnvelope As IEnvelope, Raster As IRaster) Implements IRasterGeometryProc.Clip
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IRasterColormapToRGBConversion
        Function ColormapToRGB(pRasterDataset As IRasterDataset, pWorkspace As IWorkspace, Name As String, Format As String) As IName
        Function CreateRGBRaster(pRasterDataset As IRasterDataset) As IRaster
    End Interface

    Public Class RasterColormapToRGBConverter
        Implements IRasterColormapToRGBConversion
        Public Function ColormapToRGB(pRasterDataset As IRasterDataset, pWorkspace As IWorkspace, Name As String, Format As String) As IName Implements IRasterColormapToRGBConversion.ColormapToRGB
            Throw New NotImplementedException()
        End Function
        Public Function CreateRGBRaster(pRasterDataset As IRasterDataset) As IRaster Implements IRasterColormapToRGBConversion.CreateRGBRaster
            Throw New NotImplementedException()
        End Function
    End Class

    Public Interface IWorldFileExport
        Sub Write()
    End Interface

End Namespace
