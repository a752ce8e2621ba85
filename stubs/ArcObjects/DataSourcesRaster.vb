' Stand-in for ESRI.ArcGIS.DataSourcesRaster: declares the types and members that TilesOnLine uses.
' A raster workspace is a folder of image files (PNG, JPEG, BMP, GIF, TIFF, read and written with System.Drawing),
' each placed by its world file; a "MEM" dataset is a picture in memory. A mosaic draws its rasters by their extents.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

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
        Implements IWorkspaceFactory2
        Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            ' Throws in this stub; ArcObjects' raster workspace factory creates a workspace here.
            Throw New NotImplementedException()
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            ' Throws here, though ArcObjects opens a raster workspace from connection properties.
            Throw New NotImplementedException()
        End Function
        ''' <summary>A folder that exists is a raster workspace.</summary>
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not Directory.Exists(fileName) Then Throw New DirectoryNotFoundException("No raster workspace " & fileName)
            Return New RasterWorkspace(fileName)
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return Directory.Exists(fileName)
        End Function
    End Class

    Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

    ' A folder; its raster datasets are the image files in it.
    Friend Class RasterWorkspace
        Implements IWorkspace, IRasterWorkspace, IRasterWorkspace2, IRasterWorkspace3
        Private ReadOnly m_Path As String
        Public Sub New(sPath As String)
            m_Path = Path.GetFullPath(sPath)
            If m_Path.Length > 1 Then m_Path = m_Path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End Sub
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_Path
            End Get
        End Property
        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
        Public Function OpenRasterDataset(Name As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset, IRasterWorkspace2.OpenRasterDataset
            Dim sPath As String = Path.Combine(m_Path, Name)
            If Not File.Exists(sPath) Then Throw New FileNotFoundException("No raster dataset " & Name & " in " & m_Path, sPath)
            Return New RasterDataset(sPath)
        End Function
        ''' <summary>Only "MEM": a blank picture in memory, its origin the lower-left corner.</summary>
        Public Function CreateRasterDataset(Name As String, Format As String, Origin As IPoint, ColumnCount As Integer, RowCount As Integer, cellsizeX As Double, cellsizeY As Double, NumBands As Integer, PixelType As rstPixelType, SpatialReference As ISpatialReference, Permanent As Boolean) As IRasterDataset Implements IRasterWorkspace2.CreateRasterDataset
            ' ArcObjects creates file rasters in formats such as TIFF here, not only in memory.
            If UCase(Format) <> "MEM" Then Throw New NotImplementedException()
            Dim pEnv As IEnvelope = New Envelope
            pEnv.PutCoords(Origin.X, Origin.Y, Origin.X + ColumnCount * cellsizeX, Origin.Y + RowCount * cellsizeY)
            ' NumBands, PixelType, SpatialReference and Permanent are ignored: the picture is
            ' always 32-bit ARGB, while ArcObjects honours the requested band count and pixel
            ' type.
            Return New RasterDataset(New Bitmap(ColumnCount, RowCount, PixelFormat.Format32bppArgb), pEnv, cellsizeX, cellsizeY)
        End Function
    End Class

    ' An image file placed by its world file (without one: cell size 1, lower-left corner at 0, 0), or a "MEM"
    ' picture. A file's picture is read afresh each time, so the file is never held open.
    Friend Class RasterDataset
        Implements IRasterDataset2, IDataset, IGeoDatasetSchemaEdit, IWorldFileExport
        Private ReadOnly m_Path As String
        Private ReadOnly m_Memory As Bitmap
        Friend Extent As IEnvelope
        Friend CellX, CellY As Double

        Public Sub New(sPath As String)
            m_Path = sPath
            Dim w, h As Integer
            Using pic As Bitmap = ReadPicture(sPath)
                w = pic.Width : h = pic.Height
            End Using
            Dim v As New List(Of Double)
            If File.Exists(WorldFileName(sPath)) Then
                For Each sLine As String In File.ReadAllLines(WorldFileName(sPath))
                    If sLine.Trim() <> "" Then v.Add(Double.Parse(sLine, CultureInfo.InvariantCulture))
                Next
            Else
                v.AddRange({1, 0, 0, -1, 0.5, h - 0.5})
            End If
            CellX = v(0) : CellY = -v(3)
            Extent = New Envelope
            Extent.PutCoords(v(4) - CellX / 2, v(5) + CellY / 2 - h * CellY, v(4) - CellX / 2 + w * CellX, v(5) + CellY / 2)
        End Sub

        ''' <summary>A file just written, placed as given.</summary>
        Public Sub New(sPath As String, pExtent As IEnvelope, dCellX As Double, dCellY As Double)
            m_Path = sPath
            Extent = pExtent : CellX = dCellX : CellY = dCellY
        End Sub

        Public Sub New(pMemory As Bitmap, pExtent As IEnvelope, dCellX As Double, dCellY As Double)
            m_Memory = pMemory
            Extent = pExtent : CellX = dCellX : CellY = dCellY
        End Sub

        Friend Function Picture() As Bitmap
            If m_Memory IsNot Nothing Then Return New Bitmap(m_Memory)
            Return ReadPicture(m_Path)
        End Function

        Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
            Get
                Return m_Path
            End Get
        End Property
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New Raster(Me, False)
        End Function

        Public ReadOnly Property CanAlterSpatialReference As Boolean Implements IGeoDatasetSchemaEdit.CanAlterSpatialReference
            Get
                Return True
            End Get
        End Property
        ''' <summary>A file's spatial reference goes to its .aux.xml (by name: the stand-in's systems have no WKT).</summary>
        Public Sub AlterSpatialReference(spatialReference As ISpatialReference) Implements IGeoDatasetSchemaEdit.AlterSpatialReference
            If m_Path Is Nothing Then Exit Sub
            File.WriteAllText(m_Path & ".aux.xml", "<PAMDataset>" & vbCrLf & "  <SRS>" & System.Security.SecurityElement.Escape(spatialReference.Name) & "</SRS>" & vbCrLf & "</PAMDataset>" & vbCrLf)
        End Sub

        ''' <summary>Writes (over) the file's world file.</summary>
        Public Sub Write() Implements IWorldFileExport.Write
            Dim a() As Double = {CellX, 0, 0, -CellY, Extent.XMin + CellX / 2, Extent.YMax - CellY / 2}
            File.WriteAllLines(WorldFileName(m_Path), System.Array.ConvertAll(a, Function(d) d.ToString("R", CultureInfo.InvariantCulture)))
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                ' Name, Category, Workspace and Delete all throw in this stub, while an ArcObjects
                ' raster dataset returns its name, category and workspace and can delete itself.
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IDataset.Category
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Delete() Implements IDataset.Delete
            Throw New NotImplementedException()
        End Sub
    End Class

    ' A dataset's picture with its extent and cell size; as RGB, the picture loses its transparency.
    Friend Class Raster
        Implements IRaster, IRasterBandCollection
        Friend ReadOnly Dataset As RasterDataset
        Private ReadOnly m_RGB As Boolean
        Public Sub New(pDataset As RasterDataset, bRGB As Boolean)
            Dataset = pDataset
            m_RGB = bRGB
        End Sub
        ''' <summary>
        ''' Stored but never read: Compose always draws nearest neighbour, while ArcObjects
        ''' resamples by this setting.
        ''' </summary>
        Public Property ResampleMethod As rstResamplingTypes Implements IRaster.ResampleMethod
        Friend Function Picture() As Bitmap
            Dim pic As Bitmap = Dataset.Picture()
            If Not m_RGB Then Return pic
            Dim rgb As New Bitmap(pic.Width, pic.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(rgb)
                g.DrawImage(pic, New Rectangle(0, 0, pic.Width, pic.Height), New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
            End Using
            pic.Dispose()
            Return rgb
        End Function
        Public ReadOnly Property Count As Integer Implements IRasterBandCollection.Count
            Get
                ' Bands are not modelled: Count and Item throw, while ArcObjects returns the
                ' raster's bands.
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Throw New NotImplementedException()
        End Function
        ''' <summary>Writes the picture into the workspace's folder, in the format of Name's extension, else of Format.</summary>
        Public Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset Implements IRasterBandCollection.SaveAs
            Dim sPath As String = Path.Combine(Workspace.PathName, Name)
            Using pic As Bitmap = Picture()
                WritePicture(pic, sPath, Format)
            End Using
            Return New RasterDataset(sPath, Dataset.Extent, Dataset.CellX, Dataset.CellY)
        End Function
    End Class

    Friend Module RasterFiles
        Friend Function ReadPicture(sPath As String) As Bitmap
            Using fs As FileStream = File.OpenRead(sPath), img As Image = Image.FromStream(fs)
                Dim pic As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(pic)
                    g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel)
                End Using
                Return pic
            End Using
        End Function

        ''' <summary>By the file's extension, else by the format's name; Nothing for one it can't write.</summary>
        Friend Function ImageFormatOf(sPath As String, Format As String) As ImageFormat
            For Each s As String In {Path.GetExtension(sPath).TrimStart("."c), Format}
                Select Case UCase(s)
                    Case "PNG" : Return ImageFormat.Png
                    Case "JPG", "JPEG" : Return ImageFormat.Jpeg
                    Case "BMP" : Return ImageFormat.Bmp
                    Case "GIF" : Return ImageFormat.Gif
                    Case "TIF", "TIFF" : Return ImageFormat.Tiff
                End Select
            Next
            Return Nothing
        End Function

        Friend Sub WritePicture(pic As Bitmap, sPath As String, Format As String)
            Dim pFormat As ImageFormat = ImageFormatOf(sPath, Format)
            If pFormat Is Nothing Then Throw New NotSupportedException("Can't write raster format " & Format & ": " & sPath)
            Using fs As FileStream = File.Create(sPath)
                pic.Save(fs, pFormat)
            End Using
        End Sub

        ''' <summary>x.png's is x.pgw, x.tif's x.tfw; a longer extension gets a "w": x.tiff's is x.tiffw.</summary>
        Friend Function WorldFileName(sPath As String) As String
            Dim sExt As String = Path.GetExtension(sPath).TrimStart("."c)
            Return Path.ChangeExtension(sPath, If(sExt.Length = 3, sExt.Substring(0, 1) & sExt.Substring(2) & "w", sExt & "w"))
        End Function

        Friend Function Union(rasters As List(Of Raster)) As IEnvelope
            Dim pEnv As IEnvelope = rasters(0).Dataset.Extent.Envelope
            For Each r As Raster In rasters
                Dim e As IEnvelope = r.Dataset.Extent
                pEnv.PutCoords(Math.Min(pEnv.XMin, e.XMin), Math.Min(pEnv.YMin, e.YMin), Math.Max(pEnv.XMax, e.XMax), Math.Max(pEnv.YMax, e.YMax))
            Next
            Return pEnv
        End Function

        ''' <summary>A picture of the extent at the cell size, the rasters drawn in turn where they lie (the last on top).</summary>
        Friend Function Compose(pEnv As IEnvelope, dCellX As Double, dCellY As Double, rasters As List(Of Raster)) As Bitmap
            Dim pic As New Bitmap(CInt(Math.Round(pEnv.Width / dCellX)), CInt(Math.Round(pEnv.Height / dCellY)), PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(pic)
                g.InterpolationMode = InterpolationMode.NearestNeighbor
                For Each r As Raster In rasters
                    Dim e As IEnvelope = r.Dataset.Extent
                    Dim x As Integer = CInt(Math.Round((e.XMin - pEnv.XMin) / dCellX)), y As Integer = CInt(Math.Round((pEnv.YMax - e.YMax) / dCellY))
                    Dim w As Integer = CInt(Math.Round((e.XMax - pEnv.XMin) / dCellX)) - x, h As Integer = CInt(Math.Round((pEnv.YMax - e.YMin) / dCellY)) - y
                    Using src As Bitmap = r.Picture()
                        g.DrawImage(src, New Rectangle(x, y, w, h), New Rectangle(0, 0, src.Width, src.Height), GraphicsUnit.Pixel)
                    End Using
                Next
            End Using
            Return pic
        End Function
    End Module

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

    ''' <summary>
    ''' The appended rasters, drawn in turn by their extents (the last on top), at the first one's cell size, over
    ''' their common extent cropped to the envelope a RasterGeometryProc.Clip set.
    ''' </summary>
    Public Class MosaicRaster
        Implements IMosaicRaster, IRasterCollection, IRaster, IRasterProps, ISaveAs
        Private ReadOnly m_Rasters As New List(Of Raster)
        Friend ClipEnvelope As IEnvelope
        ''' <summary>
        ''' Stored but ignored: the last raster always lies on top, while in ArcObjects MT_MIN,
        ''' MT_MAX, MT_MEAN and MT_BLEND combine overlapping cells.
        ''' </summary>
        Public Property MosaicOperatorType As rstMosaicOperatorType Implements IMosaicRaster.MosaicOperatorType
        ''' <summary>
        ''' Stored but ignored; drawing is always nearest neighbour.
        ''' </summary>
        Public Property ResampleMethod As rstResamplingTypes Implements IRaster.ResampleMethod
        Public Sub Append(Raster As IRaster) Implements IRasterCollection.Append
            m_Rasters.Add(Raster)
        End Sub
        Public Property Extent As IEnvelope Implements IRasterProps.Extent
            Get
                Dim pEnv As IEnvelope = Union(m_Rasters)
                If ClipEnvelope IsNot Nothing Then pEnv.Intersect(ClipEnvelope)
                Return pEnv
            End Get
            Set(value As IEnvelope)
                ' Setting Extent, Width, Height or PixelType throws here, while in ArcObjects
                ' these setters change the raster's output extent, size or pixel type.
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Width As Integer Implements IRasterProps.Width
            Get
                Return CInt(Math.Round(Extent.Width / m_Rasters(0).Dataset.CellX))
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Height As Integer Implements IRasterProps.Height
            Get
                Return CInt(Math.Round(Extent.Height / m_Rasters(0).Dataset.CellY))
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property PixelType As rstPixelType Implements IRasterProps.PixelType
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As rstPixelType)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function MeanCellSize() As IPnt Implements IRasterProps.MeanCellSize
            ' Throws here, while ArcObjects returns the mean cell size.
            Throw New NotImplementedException()
        End Function
        ''' <summary>The image formats, and "SDR": a folder workspace then writes the format of the name's extension.</summary>
        Public Function CanSaveAs(Format As String) As Boolean Implements ISaveAs.CanSaveAs
            Return UCase(Format) = "SDR" OrElse ImageFormatOf("", Format) IsNot Nothing
        End Function
        Public Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset Implements ISaveAs.SaveAs
            Dim sPath As String = Path.Combine(Workspace.PathName, Name)
            Dim pEnv As IEnvelope = Extent
            Dim pFirst As RasterDataset = m_Rasters(0).Dataset
            Using pic As Bitmap = Compose(pEnv, pFirst.CellX, pFirst.CellY, m_Rasters)
                WritePicture(pic, sPath, Format)
            End Using
            Return New RasterDataset(sPath, pEnv, pFirst.CellX, pFirst.CellY)
        End Function
    End Class

    Public Interface IRasterLoader
        Property MosaicColormapMode As rstMosaicColormapMode
        Sub LoadRasters(target As IRasterDataset, sources As IArray)
    End Interface

    Public Class RasterLoader
        Implements IRasterLoader
        ''' <summary>
        ''' Stored but ignored: pictures are drawn as they are, and no colormap rule applies as it
        ''' would in ArcObjects.
        ''' </summary>
        Public Property MosaicColormapMode As rstMosaicColormapMode Implements IRasterLoader.MosaicColormapMode
        ''' <summary>Draws the rasters over the target's image (the last on top), its extent grown to hold them all; rewrites its world file.</summary>
        Public Sub LoadRasters(target As IRasterDataset, sources As IArray) Implements IRasterLoader.LoadRasters
            Dim pTarget As RasterDataset = target
            Dim rasters As New List(Of Raster) From {target.CreateDefaultRaster()}
            For i As Integer = 0 To sources.Count - 1
                rasters.Add(sources.Element(i))
            Next
            Dim pEnv As IEnvelope = Union(rasters)
            Using pic As Bitmap = Compose(pEnv, pTarget.CellX, pTarget.CellY, rasters)
                WritePicture(pic, pTarget.CompleteName, "")
            End Using
            pTarget.Extent = pEnv
            pTarget.Write()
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
        ''' <summary>A mosaic is cropped to the envelope when it is drawn.</summary>
        Public Sub Clip(clipEnvelope As IEnvelope, Raster As IRaster) Implements IRasterGeometryProc.Clip
            Dim pMosaic As MosaicRaster = TryCast(Raster, MosaicRaster)
            ' Only a mosaic can be clipped here; ArcObjects clips any raster.
            If pMosaic Is Nothing Then Throw New NotImplementedException()
            pMosaic.ClipEnvelope = clipEnvelope.Envelope
        End Sub
    End Class

    Public Interface IRasterColormapToRGBConversion
        Function ColormapToRGB(pRasterDataset As IRasterDataset, pWorkspace As IWorkspace, Name As String, Format As String) As IName
        Function CreateRGBRaster(pRasterDataset As IRasterDataset) As IRaster
    End Interface

    Public Class RasterColormapToRGBConverter
        Implements IRasterColormapToRGBConversion
        Public Function ColormapToRGB(pRasterDataset As IRasterDataset, pWorkspace As IWorkspace, Name As String, Format As String) As IName Implements IRasterColormapToRGBConversion.ColormapToRGB
            ' Throws in this stub, while ArcObjects writes an RGB copy of a colormapped dataset
            ' and returns its name.
            Throw New NotImplementedException()
        End Function
        Public Function CreateRGBRaster(pRasterDataset As IRasterDataset) As IRaster Implements IRasterColormapToRGBConversion.CreateRGBRaster
            Return New Raster(pRasterDataset, True)
        End Function
    End Class

    Public Interface IWorldFileExport
        Sub Write()
    End Interface

End Namespace
