' Collects ArcObjects raster helpers for opening raster datasets from a folder or a personal
' geodatabase, intersecting band extents, clipping rasters and converting colormapped rasters to
' RGB. Several small lookups translate combo box texts and file extensions into the indexes and
' format names that later raster calls take. AddRasterLayerToComboBox fills a combo box with the
' map's raster layers and keeps each layer's map index as item data, so a selected item can be
' mapped back to its layer. Several functions trap errors and return Nothing or show a message box
' instead of raising.
Option Strict Off
Option Explicit On 

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility

Module basMosaicRaster


    ''' <summary>
    ''' Picks the workspace factory from the path: a path containing .MDB anywhere, in any case,
    ''' opens as a personal geodatabase, and anything else opens as a raster folder. If the path is
    ''' not a workspace the result is Nothing; on an error a message box is shown unless Silent is
    ''' True, and whatever pRasterDs holds at that point is returned.
    ''' </summary>
    Public Function OpenRasterDataset(ByRef sDir As String, ByRef sRasterDs As String, Optional ByRef Silent As Boolean = False) As IRasterDataset
        Dim pRasterDs As IRasterDataset
        Dim pRasterWorkspace As IRasterWorkspace
        Dim pRasterWorkspaceEx As IRasterWorkspaceEx
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim sRasType As String

        On Error GoTo FunctionError

        If InStr(1, UCase(sDir), ".MDB") > 0 Then
            pWorkspaceFactory = New AccessWorkspaceFactory
            sRasType = "ACCESS"
        Else
            pWorkspaceFactory = New RasterWorkspaceFactory
            sRasType = "FILE"
        End If

        If pWorkspaceFactory.IsWorkspace(sDir) Then
            If sRasType = "FILE" Then
                ' Folder workspaces are opened through IRasterWorkspace, while geodatabase
                ' workspaces need IRasterWorkspaceEx; sRasType decides which interface the opened
                ' workspace is cast to.
                pRasterWorkspace = pWorkspaceFactory.OpenFromFile(sDir, 0)
                pRasterDs = pRasterWorkspace.OpenRasterDataset(sRasterDs)
            Else
                If sRasType = "ACCESS" Then
                    pRasterWorkspaceEx = pWorkspaceFactory.OpenFromFile(sDir, 0)
                    pRasterDs = pRasterWorkspaceEx.OpenRasterDataset(sRasterDs)
                Else
                    pRasterDs = Nothing
                End If
            End If
        Else
            pRasterDs = Nothing
        End If

        pWorkspaceFactory = Nothing
        pRasterWorkspace = Nothing
        pRasterWorkspaceEx = Nothing

        ' Returns before the handler label, so a successful call never reaches the error message.
        Return pRasterDs
FunctionError:
        If Silent = False Then
            MsgBox("Open Raster Dataset Error :" & Err.Description)
        End If
        Return pRasterDs
    End Function

    ''' <summary>
    ''' Starts from the first band's extent and intersects it with each following band in turn, so
    ''' the result covers only the area that every band shares; for example, X ranges 0–10 and 5–15
    ''' leave 5–10. An empty collection leaves the result Nothing.
    ''' </summary>
    Public Function GetIntersectionExtents(ByVal pRasterBandCol As IRasterBandCollection) As IEnvelope
        On Error GoTo ErrorHandler

        Dim pLastEnv As IEnvelope
        Dim pRasterProps As IRasterProps
        Dim I As Short

        For I = 0 To pRasterBandCol.Count - 1
            pRasterProps = pRasterBandCol.Item(I)
            If I = 0 Then
                pLastEnv = pRasterProps.Extent
            Else
                ' Intersect changes pLastEnv in place, so the envelope narrows on each pass.
                pLastEnv.Intersect(pRasterProps.Extent)
            End If
        Next I
        GetIntersectionExtents = pLastEnv

        pLastEnv = Nothing
        pRasterProps = Nothing
        Exit Function
ErrorHandler:
        MsgBox("Error getting intersection")
    End Function

    ''' <summary>
    ''' Maps a file extension, including its dot, to a raster format name such as TIFF or GRID; the
    ''' comparison ignores case, and an empty extension is treated as a GRID.
    ''' </summary>
    Public Function GetFormatFromExt(ByRef sExt As String) As String
        Select Case UCase(sExt)
            Case ".IMG"
                GetFormatFromExt = "IMAGINE Image"
            Case ".TIF", ".TIFF"
                GetFormatFromExt = "TIFF"
            Case "" 'means a grid
                GetFormatFromExt = "GRID"
            Case ".JPG"
                GetFormatFromExt = "JPG"
            Case ".JP2"
                GetFormatFromExt = "JP2"
            Case ".BMP"
                GetFormatFromExt = "BMP"
            Case ".PNG"
                GetFormatFromExt = "PNG"
            Case ".GIF"
                GetFormatFromExt = "GIF"
            ' An unknown extension shows a message and returns an empty format name, which callers
            ' need to check for.
            Case Else
                MsgBox("Invalid raster format")
                GetFormatFromExt = ""
        End Select
    End Function

    ''' <summary>
    ''' Reduces a data type index to four pixel types: indexes up to 4 become PT_UCHAR, 5–6
    ''' PT_SHORT, 7–8 PT_LONG and 9 or more PT_FLOAT. For example, index 6 (signed 16 bit in
    ''' GetDataTypeIndex) gives PT_SHORT. The value is returned as an Object holding an Integer.
    ''' </summary>
    Public Function GetVBSupportedPixelType(ByRef iPixeltype As Short)
        If iPixeltype <= 4 Then
            GetVBSupportedPixelType = CInt(ESRI.ArcGIS.Geodatabase.rstPixelType.PT_UCHAR)
        ElseIf iPixeltype <= 6 Then
            GetVBSupportedPixelType = CInt(ESRI.ArcGIS.Geodatabase.rstPixelType.PT_SHORT)
        ElseIf iPixeltype <= 8 Then
            GetVBSupportedPixelType = CInt(ESRI.ArcGIS.Geodatabase.rstPixelType.PT_LONG)
        ElseIf iPixeltype >= 9 Then
            GetVBSupportedPixelType = CInt(ESRI.ArcGIS.Geodatabase.rstPixelType.PT_FLOAT)
        End If
    End Function


    ''' <summary>
    ''' Lists only raster layers, then selects the first of them and returns it. With no raster
    ''' layers, or on an error, the result is Nothing.
    ''' </summary>
    Public Function AddRasterLayerToComboBox(ByRef cboBox As System.Windows.Forms.ComboBox, ByRef pMap As IMap) As IRasterLayer
        Dim intCount As Short
        Dim i As Integer
        Dim pLayer As ILayer
        On Error GoTo MyErrorHandler

        cboBox.Items.Clear()
        intCount = pMap.LayerCount


        ' Add layers to combo box
        If intCount > 0 Then
            cboBox.Enabled = True
            For i = 0 To (intCount - 1)
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IRasterLayer Then
                    cboBox.Items.Add(pLayer.Name)
                    ' Item data keeps the map index because combo box positions skip non-raster
                    ' layers; for example, raster layers at map indexes 0 and 3 become items 0 and
                    ' 1, holding 0 and 3.
                    VB6.SetItemData(cboBox, cboBox.Items.Count - 1, i)
                End If
            Next

            If cboBox.Items.Count > 0 Then
                cboBox.SelectedIndex = 0
                cboBox.Text = pMap.Layer(VB6.GetItemData(cboBox, 0)).Name

                AddRasterLayerToComboBox = pMap.Layer(VB6.GetItemData(cboBox, 0))
            End If
        End If

        Exit Function

MyErrorHandler:
        Return Nothing

    End Function

    ''' <summary>
    ''' Tests whether an X edge of pExt1 lies strictly inside pExt2's X range and a Y edge lies
    ''' strictly inside its Y range; the comparisons are strict, so edges that only touch do not
    ''' count.
    ''' </summary>
    Public Function IsIntersect(ByRef pExt1 As IEnvelope, ByRef pExt2 As IEnvelope) As Boolean
        'Check if Other extent Is intersect with current Extent
        If ((((pExt1.XMax > pExt2.XMin) And (pExt1.XMax < pExt2.XMax)) Or ((pExt1.XMin > pExt2.XMin) And (pExt1.XMin < pExt2.XMax))) And (((pExt1.YMax > pExt2.YMin) And (pExt1.YMax < pExt2.YMax)) Or ((pExt1.YMin > pExt2.YMin) And (pExt1.YMin < pExt2.YMax)))) Then
            IsIntersect = True
        Else
            IsIntersect = False
        End If

    End Function

    ''' <summary>
    ''' Opens a raster folder workspace at sPath; any failure returns Nothing instead of raising.
    ''' </summary>
    Public Function SetRasterWorkspace(ByRef sPath As String) As IWorkspace
        Dim pFactory As IWorkspaceFactory
        On Error GoTo MyErrorHandler

        pFactory = New RasterWorkspaceFactory
        SetRasterWorkspace = pFactory.OpenFromFile(sPath, 0)

        pFactory = Nothing

        Exit Function
MyErrorHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Snaps the envelope to a whole number of cells from its lower-left corner and applies that
    ''' extent and size to the raster. For example, a width of 105 with cell size 10 gives 10
    ''' columns and an extent 100 wide.
    ''' </summary>
    Public Sub ClipRasterWithDefinedCellSize(ByRef CellSize As Double, ByRef pExt As IEnvelope, ByRef pRaster As IRaster)
        Dim iRow As Short
        Dim pPnt As IPoint
        Dim pEnv As IEnvelope
        Dim pRP As IRasterProps
        Dim iCol As Short
        Dim pPnt2 As IPoint
        Dim iHeight As Short
        Dim iWidth As Short

        With pExt
            iCol = System.Math.Round(Int((.XMax - .XMin) / CellSize))
            iRow = System.Math.Round(Int((.YMax - .YMin) / CellSize))
        End With

        pPnt2 = New Point
        pEnv = New Envelope
        pPnt = pExt.LowerLeft
        pPnt2.X = pPnt.X + (iCol * CellSize)
        pPnt2.Y = pPnt.Y + (iRow * CellSize)
        pEnv.LowerLeft = pPnt
        pEnv.UpperRight = pPnt2

        ' Setting Extent, Height and Width through IRasterProps redefines the raster's grid in
        ' place; the cell size becomes iCol times CellSize divided by iCol, which is exactly
        ' CellSize.
        pRP = pRaster
        pRP.Extent = pEnv
        pRP.Height = iRow
        pRP.Width = iCol
    End Sub

    ''' <summary>
    ''' Mosaic type indexes start at 1, while the resample and colormap lookups start at 0; any text
    ''' not listed returns 0, the Short default.
    ''' </summary>
    Public Function GetMosaicTypeIndex(ByRef sText As String) As Short
        Select Case sText
            Case "MT_FIRST"
                GetMosaicTypeIndex = 1
            Case "MT_LAST"
                GetMosaicTypeIndex = 2
            Case "MT_MIN"
                GetMosaicTypeIndex = 3
            Case "MT_MAX"
                GetMosaicTypeIndex = 4
            Case "MT_MEAN"
                GetMosaicTypeIndex = 5
            Case "MT_BLEND"
                GetMosaicTypeIndex = 6
        End Select
    End Function
    ''' <summary>
    ''' Unmatched text also returns 0, the same value as NearestNeighbor.
    ''' </summary>
    Public Function GetResampleTypeIndex(ByRef sText As String) As Short
        Select Case sText
            Case "NearestNeighbor"
                GetResampleTypeIndex = 0
            Case "BilinearInterpolation"
                GetResampleTypeIndex = 1
            Case "CubicConvolution"
                GetResampleTypeIndex = 2
        End Select
    End Function
    ''' <summary>
    ''' Unmatched text returns 0, which cannot be told apart from MM_FIRST.
    ''' </summary>
    Public Function GetColormapModeIndex(ByRef sText As String) As Short
        Select Case sText
            Case "MM_FIRST"
                GetColormapModeIndex = 0
            Case "MM_LAST"
                GetColormapModeIndex = 1
            Case "MM_MATCH"
                GetColormapModeIndex = 2
            Case "MM_REJECT"
                GetColormapModeIndex = 3
        End Select
    End Function
    ''' <summary>
    ''' The index is the text's position in this list of pixel depths, and GetVBSupportedPixelType
    ''' turns it into a pixel type; unmatched text returns 0, the same as 1 bit.
    ''' </summary>
    Public Function GetDataTypeIndex(ByRef sText As String) As Short
        Select Case sText
            Case "1 bit"
                GetDataTypeIndex = 0
            Case "2 bit"
                GetDataTypeIndex = 1
            Case "4 bit"
                GetDataTypeIndex = 2
            Case "unsigned 8 bit"
                GetDataTypeIndex = 3
            Case "signed 8 bit"
                GetDataTypeIndex = 4
            Case "unsigned 16 bit"
                GetDataTypeIndex = 5
            Case "signed 16 bit"
                GetDataTypeIndex = 6
            Case "unsigned 32 bit"
                GetDataTypeIndex = 7
            Case "signed 32 bit"
                GetDataTypeIndex = 8
            Case "float"
                GetDataTypeIndex = 9
            Case "double"
                GetDataTypeIndex = 10
        End Select
    End Function

    ''' <summary>
    ''' Writes an RGB copy of a colormapped dataset to sFile in pOutWs, using a format name such as
    ''' one from GetFormatFromExt, and returns its dataset name; on an error the result stays
    ''' Nothing.
    ''' </summary>
    Public Function ConvertColormapToRGB(ByRef pRasterDataset As IRasterDataset, ByRef pOutWs As IWorkspace, ByRef sFile As String, ByRef sFormat As String) As IRasterDatasetName
        On Error GoTo MyErrorHandler

        Dim pRasterColormapToRGBConversion As IRasterColormapToRGBConversion

        pRasterColormapToRGBConversion = New RasterColormapToRGBConverter

        ConvertColormapToRGB = pRasterColormapToRGBConversion.ColormapToRGB(pRasterDataset, pOutWs, sFile, sFormat)
MyErrorHandler:
        pRasterColormapToRGBConversion = Nothing
    End Function

    ''' <summary>
    ''' Builds an RGB raster from the colormap without writing a file; on an error the result is
    ''' Nothing.
    ''' </summary>
    Public Function CreateRGBFromColormap(ByRef pRasterDataset As IRasterDataset) As IRaster
        On Error GoTo MyErrorHandler

        Dim pRasterColormapToRGBConversion As IRasterColormapToRGBConversion

        pRasterColormapToRGBConversion = New RasterColormapToRGBConverter

        CreateRGBFromColormap = pRasterColormapToRGBConversion.CreateRGBRaster(pRasterDataset)

MyErrorHandler:
        pRasterColormapToRGBConversion = Nothing
    End Function

    ''' <summary>
    ''' Clips the raster in place to the envelope, saves it as a TIFF at a fixed path and returns
    ''' the same raster object.
    ''' </summary>
    Public Function ClipRaster(ByVal pRaster As IRaster, ByVal pClipEnvelop As IEnvelope) As IRaster
        Dim pRasGeomProc As IRasterGeometryProc3
        Dim pSaveAs As ISaveAs

        pRasGeomProc = New RasterGeometryProc
        pRasGeomProc.Clip(pClipEnvelop, pRaster)

        pSaveAs = pRaster
        pSaveAs.SaveAs("C:\temp\cut.tif", Nothing, "TIFF")

        ClipRaster = pRaster
        pRasGeomProc = Nothing
    End Function

End Module
