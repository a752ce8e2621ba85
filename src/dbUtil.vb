' Gathers ArcGIS data helpers used across the program. It has text and workspace tests that
' classify a path as a coverage, a personal geodatabase, an SDE connection or a plain folder,
' output-name checks that split a path, apply format rules and ask before overwriting, and
' routines that open, create and delete shapefiles, geodatabase feature classes, rasters and TINs.
' A typical output path runs through ResolveOutputFeatureClassName, which classifies the target
' with GetWorkspaceCategory and checks the name, then CreateOutFClass, which takes the same
' category and names and builds the fields with CreateBasicFields. Validation failures are stored
' by SetError in two module-level fields that callers read back with GetErrorMessage and
' GetErrorCode, the latter resetting the code. Many open helpers swallow errors and return
' Nothing, so callers test the result instead of catching exceptions.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.VisualBasic.Compatibility
Imports stdole
Imports ESRI.ArcGIS.Catalog

Module dbUtil

    ' Description  : Contains common data handling functions.
    '=================================================================================

    Private m_sErrorMsg As String
    ''' <summary>
    ''' Together with the message field above, this holds the last failure recorded by SetError and
    ''' is shared by every routine here that reports one. The code is 2 when the user declines an
    ''' overwrite and 1 for other failures. GetErrorCode resets it to 0 after each read, while the
    ''' message stays until overwritten.
    ''' </summary>
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Used only as the module label that DelField passes to GeneralError.
    ''' </summary>
    Const c_sModuleFileName As String = "D:\GisMaster9\Bas\Utils\dbUtil.bas"

    ''' <summary>
    ''' Returns the spatial reference of the dataset behind a feature, TIN or raster layer, not the
    ''' map's. A raster layer is resolved through band 0 of its raster to that band's raster
    ''' dataset. Any other layer type leaves pGeoDataset unset, so the final property read raises,
    ''' and with no handler here the error goes to the caller.
    ''' </summary>
    Public Function GetLayerSourceSpatialRef(ByRef pLayer As ESRI.ArcGIS.Carto.ILayer) As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pRasterBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim pRasterBandCollection As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pTinLayer As ESRI.ArcGIS.Carto.ITinLayer

        If TypeOf pLayer Is IFeatureLayer Then
            pFeatureLayer = pLayer
            pGeoDataset = pFeatureLayer.FeatureClass
        ElseIf TypeOf pLayer Is ITinLayer Then
            pTinLayer = pLayer
            pGeoDataset = pTinLayer.Dataset
        ElseIf TypeOf pLayer Is IRasterLayer Then
            pRasterLayer = pLayer
            pRasterBandCollection = pRasterLayer.Raster
            pRasterBand = pRasterBandCollection.Item(0)
            pGeoDataset = pRasterBand.RasterDataset
        End If
        GetLayerSourceSpatialRef = pGeoDataset.SpatialReference
    End Function

    ''' <summary>
    ''' The test is purely on the text and no file is opened, so a path that does not exist still
    ''' qualifies. The handler only turns an error from InStr into False.
    ''' </summary>
    Public Function LocationSupportsAccess(ByRef sContainer As String) As Boolean
        On Error GoTo EH
        ' Any path containing ".mdb", in any case, counts as a personal geodatabase, including
        ' paths to items inside it.
        LocationSupportsAccess = (InStr(1, sContainer, ".mdb", CompareMethod.Text) > 0)
        Exit Function
EH:
        LocationSupportsAccess = False
    End Function

    ''' <summary>
    ''' Rasters are accepted anywhere that is not a coverage, a personal geodatabase path or an SDE
    ''' connection path. VB's And does not short-circuit, so IsCoverage always tries to open the
    ''' location as an ArcInfo workspace, even when a cheaper text test already rules it out.
    ''' </summary>
    Public Function LocationSupportsRasters(ByRef sContainer As String) As Boolean
        On Error GoTo EH
        LocationSupportsRasters = (Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer))
        Exit Function
EH:
        LocationSupportsRasters = False
    End Function

    ''' <summary>
    ''' Uses the same three exclusions as LocationSupportsRasters, so the two give the same answer
    ''' for every path. GetDefaultOutWorkspaceName relies on this test for TIN output.
    ''' </summary>
    Public Function LocationSupportsTins(ByRef sContainer As String) As Boolean
        On Error GoTo EH
        LocationSupportsTins = (Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer))
        Exit Function
EH:
        LocationSupportsTins = False
    End Function

    ''' <summary>
    ''' A location counts as SDE only when its text begins with Database, as catalog paths under the
    ''' Database Connections folder do. A drive-rooted path to a connection file therefore returns
    ''' False.
    ''' </summary>
    Public Function LocationSupportsSDE(ByRef sContainer As String) As Boolean
        On Error GoTo EH
        LocationSupportsSDE = (InStr(sContainer, "Database") = 1)
        Exit Function
EH:
        LocationSupportsSDE = False
    End Function

    ''' <summary>
    ''' Shapefile folders use the same three exclusions as rasters and TINs. GetWorkspaceCategory
    ''' checks this first, so any ordinary folder path is classed as FOLDER before the geodatabase
    ''' tests run.
    ''' </summary>
    Public Function LocationSupportsShapefiles(ByRef sContainer As String) As Boolean
        On Error GoTo EH
        LocationSupportsShapefiles = _
           (Not IsCoverage(sContainer) And _
           (Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer)))
        Exit Function
EH:
        LocationSupportsShapefiles = False
    End Function

    ''' <summary>
    ''' Decides whether sContainer is an ArcInfo coverage by opening its parent folder as an ArcInfo
    ''' workspace and asking for a feature dataset named after the last path part. Example:
    ''' C:\work\roads is checked as dataset roads in workspace C:\work. Resume Next turns any
    ''' failure into False: if the open or the lookup raises, pFDS stays Nothing and execution
    ''' continues into the assignment.
    ''' </summary>
    Public Function IsCoverage(ByRef sContainer As Object) As Boolean
        On Error GoTo EH

        Dim fs As Scripting.FileSystemObject, sParentFolder As String, sChildFolder As String
        Dim pFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

        fs = New Scripting.FileSystemObject
        sParentFolder = fs.GetParentFolderName(sContainer)
        sChildFolder = fs.GetFileName(sContainer)

        pWSF = New ESRI.ArcGIS.DataSourcesFile.ArcInfoWorkspaceFactory
        pFWS = pWSF.OpenFromFile(sParentFolder, 0)
        pFDS = pFWS.OpenFeatureDataset(sChildFolder)
        IsCoverage = Not pFDS Is Nothing

        Exit Function
EH:
        Resume Next
    End Function

   ''' <summary>
   ''' Tries to open sConnect as a feature workspace in a fixed order: as a shapefile folder, as a
   ''' personal geodatabase, then its parent as a personal geodatabase, then through the catalog,
   ''' first with the path itself and then with its parent. Each step runs only when the previous
   ''' one produced no workspace. With Resume Next, a raising open leaves pWS as Nothing and the
   ''' next fallback is tried. If every attempt fails, Nothing is returned.
   ''' </summary>
   Public Function OpenFeatureWorkspace(ByRef sConnect As String) As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        On Error GoTo EH

        Dim pWSF As IWorkspaceFactory, pWS As IFeatureWorkspace
        Dim pGxCatalog As IGxCatalog, pGxDB As IGxDatabase
        Dim fs As Scripting.FileSystemObject, iNumFound As Integer

        pWSF = New ShapefileWorkspaceFactory
        pWS = pWSF.OpenFromFile(sConnect, 0)
        If pWS Is Nothing Then
            pWSF = New AccessWorkspaceFactory
            pWS = pWSF.OpenFromFile(sConnect, 0)
            If pWS Is Nothing Then
                fs = New Scripting.FileSystemObject
                ' pWSF is still the Access factory here, so the parent folder is tried as a
                ' personal geodatabase. This covers a path that names an item inside an .mdb.
                pWS = pWSF.OpenFromFile(fs.GetParentFolderName(sConnect), 0)
                If pWS Is Nothing Then
                    pGxCatalog = New GxCatalog

                    ' Guard against ArcCatalog's "leaf node" caching of contents
                    pGxDB = pGxCatalog.GetObjectFromFullName(sConnect, iNumFound)
                    ' If the catalog lookup found nothing, pGxDB is Nothing and this call raises.
                    ' Resume Next then leaves pWS as Nothing, so the parent path is tried next.
                    pWS = pGxDB.Workspace()
                    If pWS Is Nothing Then
                        pGxDB = pGxCatalog.GetObjectFromFullName(fs.GetParentFolderName(sConnect), iNumFound)
                        pWS = pGxDB.Workspace()
                    End If
                End If
            End If
        End If
        OpenFeatureWorkspace = pWS
        Exit Function
EH:
        Resume Next
    End Function

    ''' <summary>
    ''' Classifies the container that would hold sName, judged from its parent folder, into the
    ''' category strings that ResolveOutputFeatureClassName and CreateOutFClass switch on. Example:
    ''' for C:\data\city.mdb\roads the parent contains .mdb, and IsAccessDataset(C:\data, city.mdb)
    ''' fails, so the result is PERSONAL GEODATABASE. For C:\data\city.mdb\net\roads the parent's
    ''' parent is the database and net is checked as a feature dataset. A coverage parent gives an
    ''' empty string.
    ''' </summary>
    Public Function GetWorkspaceCategory(ByRef sName As String) As String
        Dim fs As Scripting.FileSystemObject, sParentFolder As String
        Dim sName2 As String

        fs = New Scripting.FileSystemObject
        sParentFolder = fs.GetParentFolderName(sName)

        If LocationSupportsShapefiles(sParentFolder) Then
            GetWorkspaceCategory = "FOLDER"
        ElseIf LocationSupportsAccess(sParentFolder) Then
            sName2 = fs.GetParentFolderName(sParentFolder)
            If IsAccessDataset(sName2, fs.GetFileName(sParentFolder)) Then
                GetWorkspaceCategory = "PERSONAL GEODATABASE FEATURE DATASET"
            Else
                GetWorkspaceCategory = "PERSONAL GEODATABASE"
            End If
        ElseIf LocationSupportsSDE(sParentFolder) Then
            sName2 = fs.GetParentFolderName(sParentFolder)
            If IsSDEDataset(sName2, fs.GetFileName(sParentFolder)) Then
                GetWorkspaceCategory = "SDE FEATURE DATASET"
            Else
                GetWorkspaceCategory = "SDE CONNECTION"
            End If
        Else
            GetWorkspaceCategory = ""
        End If
    End Function

    ''' <summary>
    ''' Finds a starting output location for a data type. It begins at ArcCatalog's last browse
    ''' location and walks up one parent folder at a time until the type's location test passes.
    ''' sType is compared case-insensitively, and GRID and RASTER share the raster test. Example for
    ''' TIN: starting at C:\data\city.mdb\ds, the two .mdb paths fail and C:\data passes.
    ''' </summary>
    Public Function GetDefaultOutWorkspaceName(Optional ByRef sType As String = "") As String
        Dim found As Boolean, obj As Object
        Dim sPath As String

        sPath = GetLastBrowseLocation
        obj = CreateObject("Scripting.FileSystemObject")
        Select Case UCase(sType)
            Case "TIN"
                found = False
                Do While Not found
                    If (LocationSupportsTins(sPath)) Then
                        found = True
                    Else
                        sPath = obj.GetParentFolderName(sPath)
                        ' An empty parent means the walk has passed the root. The temp location is
                        ' then accepted without testing it, which also ends the loop.
                        If (sPath = "") Then sPath = GetWriteableLocation : found = True
                    End If
                Loop
            Case "GRID"
                found = False
                Do While Not found
                    If (LocationSupportsRasters(sPath)) Then
                        found = True
                    Else
                        sPath = obj.GetParentFolderName(sPath)
                        If (sPath = "") Then sPath = GetWriteableLocation : found = True
                    End If
                Loop
            Case "RASTER"
                found = False
                Do While Not found
                    If (LocationSupportsRasters(sPath)) Then
                        found = True
                    Else
                        sPath = obj.GetParentFolderName(sPath)
                        If (sPath = "") Then sPath = GetWriteableLocation : found = True
                    End If
                Loop
            Case "SHAPEFILE", "FILE"
                found = False
                Do While Not found
                    If (LocationSupportsShapefiles(sPath)) Then
                        found = True
                    Else
                        sPath = obj.GetParentFolderName(sPath)
                        If (sPath = "") Then sPath = GetWriteableLocation : found = True
                    End If
                Loop
            ' All other types only avoid coverages, so a personal geodatabase or SDE path is
            ' accepted as it is.
            Case Else   ' meaning KEY, ALTTIC, SDE, FEATURECLASS, etc etc
                found = False
                Do While Not found
                    If (Not IsCoverage(sPath)) Then
                        found = True
                    Else
                        sPath = obj.GetParentFolderName(sPath)
                        If (sPath = "") Then sPath = GetWriteableLocation : found = True
                    End If
                Loop
        End Select

        GetDefaultOutWorkspaceName = sPath
    End Function

    ''' <summary>
    ''' Reads ArcCatalog's last browse location from the current user's registry settings through
    ''' the Windows Script Host shell object.
    ''' </summary>
    Private Function GetLastBrowseLocation() As String
        Dim shell As Object
        On Error GoTo EH
        shell = CreateObject("WScript.Shell")
        GetLastBrowseLocation = shell.RegRead("HKEY_CURRENT_USER\Software\ESRI\ArcCatalog\Settings\LastBrowseLocation")
        Exit Function
EH:
        ' The writeable temp location is returned when the setting cannot be read.
        GetLastBrowseLocation = GetWriteableLocation()
    End Function

    ''' <summary>
    ''' Deletes the named item in sDir by trying to open it as a shapefile, then as a raster
    ''' dataset, then as a TIN, and deleting through the first one that opens. Only if none opens is
    ''' sDir\sName removed as a plain file. Returns False when nothing was found. Any raised error
    ''' is recorded through SetError with code 1 and also returns False.
    ''' </summary>
    Public Function DeleteFile(ByRef sDir As String, ByRef sName As String) As Boolean
        On Error GoTo EH
        Dim pFClass As IFeatureClass, pDataset As IDataset
        Dim pRasterDS As IRasterDataset, sError As String
        Dim pTin As ESRI.ArcGIS.Geodatabase.ITin
        Dim fs As Scripting.FileSystemObject

        pFClass = OpenShapeFile(sDir, sName)
        If Not pFClass Is Nothing Then
            pDataset = pFClass
            pDataset.Delete()
            DeleteFile = True
            Exit Function
        End If

        pRasterDS = OpenRasterDataset(sDir, sName)
        If Not pRasterDS Is Nothing Then
            pDataset = pRasterDS
            pDataset.Delete()
            DeleteFile = True
            Exit Function
        End If

        pTin = OpenTin(sDir, sName)
        If Not pTin Is Nothing Then
            pDataset = pTin
            pDataset.Delete()
            DeleteFile = True
            Exit Function
        End If

        ' Unknown file type
        fs = New Scripting.FileSystemObject
        ' Only a file is removed here. A folder with that name that none of the openers recognised
        ' is left in place, and the result is False.
        If fs.FileExists(sDir & "\" & sName) Then
            fs.DeleteFile(sDir & "\" & sName)
            DeleteFile = True
            Exit Function
        End If

        DeleteFile = False
        Exit Function
EH:
        SetError(1, Err.Description())
        DeleteFile = False
    End Function

    ''' <summary>
    ''' Checks whether sInString can be written as a new output, splitting it into sOutDir and
    ''' sOutName for the caller; both are set even when the answer is False. An existing output,
    ''' file or folder, is deleted only if bQueryOverwrite is set and the user answers Yes, and then
    ''' DeleteFile's result is returned. Declining records error code 2. An existing output without
    ''' a prompt, or a missing folder, records code 1.
    ''' </summary>
    Public Function CanCreateFile(ByRef sInString As String, _
                                ByRef sType As String, _
                                ByRef sOutDir As String, _
                                ByRef sOutName As String, _
                                ByRef bQueryOverwrite As Boolean) As Boolean

        Dim fs As Object, sError As String
        Dim uvMsgBoxResult As MsgBoxResult

        fs = CreateObject("Scripting.FileSystemObject")
        sOutDir = fs.GetParentFolderName(sInString)
        sOutName = fs.GetFileName(sInString)

        ' Example: a bare name roads with sType SHAPEFILE takes sOutDir from
        ' GetDefaultOutWorkspaceName(SHAPEFILE) and keeps roads as sOutName.
        If sOutDir = "" Then sOutDir = GetDefaultOutWorkspaceName(sType)
        If fs.FolderExists(sOutDir & "\" & sOutName) Or _
            fs.FileExists(sOutDir & "\" & sOutName) Then
            If bQueryOverwrite Then
                uvMsgBoxResult = MsgBox("Specified output exists. Overwrite?", vbYesNo, "Object Exists")
                If uvMsgBoxResult = vbYes Then
                    CanCreateFile = DeleteFile(sOutDir, sOutName)
                    Exit Function
                Else
                    SetError(2, "Specified output already exists.")

                    CanCreateFile = False
                    Exit Function
                End If
            Else
                SetError(1, "Specified output already exists.")

                CanCreateFile = False
                Exit Function
            End If
        Else
            ' When nothing exists at the target, the only requirement is that the containing
            ' folder exists. Write permission is not checked.
            If fs.FolderExists(sOutDir) Then
                CanCreateFile = True
                Exit Function
            Else
                SetError(1, "Specified output directory not found.")

                CanCreateFile = False
                Exit Function
            End If
        End If

    End Function

    ''' <summary>
    ''' Resolves a generic file output and always prompts before overwriting. The type FILE makes a
    ''' bare name default to a folder that accepts shapefiles.
    ''' </summary>
    Public Function ResolveOutputFileName(ByRef sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        Dim fs As Object
        fs = CreateObject("Scripting.FileSystemObject")
        ResolveOutputFileName = CanCreateFile(sInString, "FILE", sOutDir, sOutName, True)
    End Function

    ''' <summary>
    ''' Validates a raster output name before handing it to CanCreateFile with type Raster and an
    ''' overwrite prompt. A name containing &lt;TEMPORARY, in any case, is accepted at once with
    ''' bWriteTemp set, and sOutDir and sOutName are left untouched. Otherwise the last path part
    ''' may have at most 13 characters and the full path may contain no spaces: slope_grid_01 has 13
    ''' and passes, while slope_grid_001 has 14 and fails with code 1.
    ''' </summary>
    Public Function ResolveOutputRasterName(ByRef sInString As String, _
                                            ByRef sOutDir As String, _
                                            ByRef sOutName As String, _
                                            ByRef bWriteTemp As Boolean) As Boolean

        Dim fs As Object, sName As String, sError As String
        If IsTempRasterName(sInString) Then
            bWriteTemp = True
            ResolveOutputRasterName = True
            Exit Function
        End If

        bWriteTemp = False
        fs = CreateObject("Scripting.FileSystemObject")
        sName = fs.GetFileName(sInString)
        If Len(sName) > 13 Then
            SetError(1, "The output grid name (excluding path) can't exceed 13 characters")
            ResolveOutputRasterName = False
        ElseIf InStr(sInString, " ") > 0 Then
            SetError(1, "The output grid name (including path) can't contain space characters")
            ResolveOutputRasterName = False
        Else
            ResolveOutputRasterName = CanCreateFile(sInString, "Raster", sOutDir, sOutName, True)
        End If
    End Function
    ''' <summary>
    ''' Matches the marker anywhere in the upper-cased string, not only at its start.
    ''' </summary>
    Private Function IsTempRasterName(ByRef sName As String) As Boolean
        IsTempRasterName = InStr(UCase(sName), "<TEMPORARY") > 0
    End Function

    ''' <summary>
    ''' Appends .shp only when sInString has no extension at all, and because sInString is ByRef the
    ''' caller's string changes too. A name with another extension, such as roads.v2, passes through
    ''' unchanged. The check then runs with type Shapefile, so sOutName includes the extension, for
    ''' example roads.shp.
    ''' </summary>
    Public Function ResolveOutputShapefileName(ByRef sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        Dim fs As Object, sExt As String
        fs = CreateObject("Scripting.FileSystemObject")

        sExt = fs.GetExtensionName(sInString)
        'if no .shp extension, added it automatically
        If sExt = "" Then
            sInString = sInString & ".shp"
        End If
        ResolveOutputShapefileName = CanCreateFile(sInString, "Shapefile", sOutDir, sOutName, True)
    End Function

    ''' <summary>
    ''' TIN output gets only the generic existence and folder checks, with an overwrite prompt; no
    ''' rule on name length or spaces applies.
    ''' </summary>
    Public Function ResolveOutputTinName(ByRef sInString As String, ByRef sOutDir As String, ByRef sOutName As String) As Boolean
        ResolveOutputTinName = CanCreateFile(sInString, "Tin", sOutDir, sOutName, True)
    End Function

    ' After calling this routine, the IN/OUT parameters will reference the actual feature workspace/class
    Public Function ResolveOutputFeatureClassName(ByRef sInString As String, _
                                                    ByRef sOutCat As String, ByRef sOutWSName As String, ByRef sOutDSName As String, _
                                                    ByRef sOutFCName As String, ByRef bQueryOverwrite As Boolean) As Boolean

        ' Fills sOutCat from GetWorkspaceCategory, then sets the workspace, feature dataset and
        ' class names that CreateOutFClass expects for that category. sOutDSName is written only
        ' for the two feature dataset categories. FOLDER output goes through the shapefile rules,
        ' so sOutWSName is the folder and sOutFCName gains .shp. Geodatabase and SDE targets are
        ' opened and checked with CanCreateGDBFeatureClass, always prompting before an overwrite.
        ' An empty category records code 1.
        Dim fs As Scripting.FileSystemObject, pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim uvMsgBoxResult As MsgBoxResult, sNewFolderName As String
        Dim bOK As Boolean

        ResolveOutputFeatureClassName = False

        ' Based on the category of the passed in path, determine what to do with it
        sOutCat = GetWorkspaceCategory(sInString)
        Select Case sOutCat
            Case "FOLDER"
                bOK = ResolveOutputShapefileName(sInString, sOutWSName, sOutFCName)

            Case "PERSONAL GEODATABASE FEATURE DATASET"
                fs = New Scripting.FileSystemObject
                ' Example: C:\g.mdb\net\roads gives workspace C:\g.mdb, dataset net and class
                ' roads.
                sNewFolderName = fs.GetParentFolderName(sInString)
                sOutWSName = fs.GetParentFolderName(sNewFolderName)
                sOutDSName = fs.GetFileName(sNewFolderName)
                sOutFCName = fs.GetFileName(sInString)

                pFWS = OpenAccessDatabase(sOutWSName)
                bOK = CanCreateGDBFeatureClass(pFWS, sOutFCName, True)

            Case "PERSONAL GEODATABASE"
                fs = New Scripting.FileSystemObject
                sOutWSName = fs.GetParentFolderName(sInString)
                sOutFCName = fs.GetFileName(sInString)

                pFWS = OpenAccessDatabase(sOutWSName)
                bOK = CanCreateGDBFeatureClass(pFWS, sOutFCName, True)

            Case "SDE FEATURE DATASET"
                fs = New Scripting.FileSystemObject
                sNewFolderName = fs.GetParentFolderName(sInString)
                sOutWSName = fs.GetParentFolderName(sNewFolderName)
                sOutDSName = fs.GetFileName(sNewFolderName)
                sOutFCName = fs.GetFileName(sInString)

                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                bOK = CanCreateGDBFeatureClass(pFWS, sOutFCName, True)

            Case "SDE CONNECTION"
                fs = New Scripting.FileSystemObject
                sOutWSName = fs.GetParentFolderName(sInString)
                sOutFCName = fs.GetFileName(sInString)

                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                bOK = CanCreateGDBFeatureClass(pFWS, sOutFCName, True)

            Case Else
                SetError(1, "Unsupported output feature category")
                ResolveOutputFeatureClassName = False
                Exit Function
        End Select

        ResolveOutputFeatureClassName = bOK
    End Function

    ''' <summary>
    ''' Returns the first name made of prefix, number and suffix, counting up from 1, for which no
    ''' file or folder exists in sDir. A trailing backslash on sDir is dropped before joining.
    ''' Example: with ai1 and ai2 present the result is ai3, and the number is not zero-padded. If
    ''' sDir itself does not exist, ai1 is returned.
    ''' </summary>
    Public Function GetUniqueFileName(ByRef sDir As String, Optional ByRef sPrefix As String = "ai", Optional ByRef sSuffix As String = "") As String

        Const c_lStartIndex As Integer = 1
        Dim fs As Scripting.FileSystemObject, found As Boolean, lIndex As Integer, sName As String, sSearchDir As String

        fs = New Scripting.FileSystemObject

        found = False
        lIndex = c_lStartIndex
        sSearchDir = sDir
        If Right(sDir, 1) = "\" Then
            sSearchDir = Left(sDir, Len(sDir) - 1)
        End If

        Do While Not found
            sName = sPrefix & VB6.Format(lIndex) & sSuffix
            If Not fs.FolderExists(sSearchDir & "\" & sName) And _
                    Not fs.FileExists(sSearchDir & "\" & sName) Then
                GetUniqueFileName = sName
                Exit Do
            End If
            lIndex = lIndex + 1
        Loop
    End Function

    ' SET ANY UNDEFINED NUMERIC BASIC FIELD POINTER TO nothing BE4 CALLING
    Public Function CreateBasicFields(ByRef shapeType As esriGeometryType, _
                                        ByRef hasM As Boolean, _
                                        ByRef hasZ As Boolean, _
                                        ByRef pSpaRef As ISpatialReference, _
                                        Optional ByRef dGridSize As Double = 0) As IFields
        ' Builds a field set holding an OBJECTID field and a SHAPE geometry field. The SHAPE
        ' field's definition carries the geometry type, the M and Z flags, the spatial reference
        ' and one spatial index grid. Because dGridSize is ByRef, a computed grid size is written
        ' back to the caller's variable. On any error, such as pSpaRef being Nothing when a size
        ' must be computed, the function prints the error, asserts in debug builds and returns
        ' Nothing.
        On Error GoTo EH
        Dim pFields As IFields, pFieldsEdit As IFieldsEdit
        Dim pGeoDefEdit As IGeometryDefEdit, pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim dArea As Double
        Dim yMin As Double, xMin As Double, yMax As Double, xMax As Double

        pFields = New Fields
        pFieldsEdit = pFields

        pField = New Field
        pFieldEdit = pField
        pGeoDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDef

        ' A zero or negative grid size means derive one: a tenth of the square root of the domain
        ' area when the reference has an XY domain, otherwise a fixed 1000.
        If dGridSize <= 0 Then
            If pSpaRef.HasXYPrecision Then
                ' For example, a 0–10000 by 0–10000 domain gives √(100,000,000 / 100) = 1000.
                pSpaRef.GetDomain(xMin, xMax, yMin, yMax)
                dArea = (xMax - xMin) * (yMax - yMin)
                dGridSize = Math.Sqrt(dArea / 100)
            Else
                dGridSize = 1000
            End If
        End If
        With pGeoDefEdit
            .GeometryType = shapeType
            .HasM = hasM
            .HasZ = hasZ
            .SpatialReference = pSpaRef
            ' There is only one grid level; GridSize(0) sets its cell size.
            .GridCount = 1
            .GridSize(0) = dGridSize
        End With

        'add an OID field
        pFieldEdit = New Field
        With pFieldEdit
            .Name = "OBJECTID"
            .AliasName = "OBJECTID"
            .Type = esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.AddField(pFieldEdit)


        'add the shape field, which is defined in the geometry definition
        pFieldEdit = New Field
        With pFieldEdit
            .Name = "SHAPE"
            .IsNullable = True
            .Type = esriFieldType.esriFieldTypeGeometry
            .GeometryDef = pGeoDefEdit
            .Required = True
        End With
        pFieldsEdit.AddField(pFieldEdit)

        CreateBasicFields = pFieldsEdit
        Exit Function
EH:
        Debug.Print("CreateBasicFields_ERR: " & Err.Description())
        Debug.Assert(False)
    End Function

    ''' <summary>
    ''' Creates a raster workspace named by the last part of sDir inside sDir's parent folder, then
    ''' replaces any dataset named sName there with a new raster. Example: C:\out\rasters\ becomes
    ''' C:\out\rasters, so workspace rasters is created in C:\out\. Resume Next lets a failing step
    ''' continue. A missing dataset at the lookup leaves pDataset as Nothing and skips the delete. A
    ''' failed workspace creation makes every later step fail, and the function returns Nothing.
    ''' Without pSR an unknown coordinate system is used.
    ''' </summary>
    Public Function CreateRasterDS(ByVal sDir As String, _
                                    ByVal sName As String, _
                                    ByRef sType As String, _
                                    ByRef pOrigin As IPoint, _
                                    ByRef nCols As Integer, _
                                    ByRef nRows As Integer, _
                                    ByRef nCellX As Double, _
                                    ByRef nCellY As Double, _
                                    ByRef eRSTPixelType As rstPixelType, _
                                    Optional ByRef pSR As ISpatialReference = Nothing, _
                                    Optional ByRef nNumBands As Object = 1, _
                                    Optional ByRef bIsPermanent As Boolean = True) As IRasterDataset

        'Create a raster object
        Dim sSubDir As String
        Dim fs As Object, pWKSpaceF As IWorkspaceFactory, pWKSpaceN As IName
        Dim pRasterWKS As IRasterWorkspace2, pSpatRef As ISpatialReference, sLocalError As String
        Dim pProps As IPropertySet, pDataset As IDataset

        On Error GoTo EH

        'get the name and directory (by stripping dir from file name)
        pWKSpaceF = New RasterWorkspaceFactory

        If Right(sDir, 1) = "\" Then
            sDir = Mid(sDir, 1, Len(sDir) - 1)
        End If
        sSubDir = priv_FileDir(sDir)

        'create the raster workspace
        If Right(sSubDir, 1) <> "\" Then sSubDir = sSubDir & "\"
        pWKSpaceN = pWKSpaceF.Create(sSubDir, priv_FileName(sDir, False), pProps, 0)
        pRasterWKS = pWKSpaceN.Open

        'create the spatial reference
        If Not (pSR Is Nothing) Then
            pSpatRef = pSR
        Else
            pSpatRef = New UnknownCoordinateSystem
        End If

        'delete an output file with the same name if exists, as we are in overwrite mode
        pDataset = pRasterWKS.OpenRasterDataset(sName)
        If Not (pDataset Is Nothing) Then pDataset.Delete()

        'create the new raster dataset
        CreateRasterDS = pRasterWKS.CreateRasterDataset(sName, sType, pOrigin, nCols, nRows, nCellX, nCellY, nNumBands, eRSTPixelType, pSpatRef, bIsPermanent)

        Exit Function

EH:
        Resume Next
    End Function

    ''' <summary>
    ''' Creates a simple feature class in an SDE feature dataset, with Z values and no M values,
    ''' using the standard feature class identifier. The grid size is passed as 0, so
    ''' CreateBasicFields derives it from pDomain. The return type is untyped, so callers receive an
    ''' Object. On error the message is printed, a debug assertion fires and Nothing is returned.
    ''' </summary>
    Public Function CreateSDEFeatureClass(ByRef pFD As IFeatureDataset, _
                                            ByRef name As String, ByRef shapeType As esriGeometryType, _
                                            ByRef pDomain As ISpatialReference)
        On Error GoTo EH
        Dim pOrigFields As IFields
        Dim pUID As UID, pFeat As IFeature
        Dim pFW As IFeatureWorkspace, sLocal As String
        Dim iError As Integer, sError As String

        pUID = New UID
        pUID.Value = "esriGeoDatabase.Feature"

        pOrigFields = CreateBasicFields(shapeType, False, True, pDomain, 0)

        CreateSDEFeatureClass = pFD.CreateFeatureClass(name, pOrigFields, _
            pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")

        Exit Function
EH:
        Debug.Print("CreateSDEFeatureClass_ERR: " & Err.Description)
        Debug.Assert(False)
    End Function

    'This is specifically for Feature classes write on both Access and SDE.
    Public Sub CopyFeatureClassFields(ByRef pInFC As IFeatureClass, ByRef pOutFC As IFeatureClass, ByRef lOutStartFieldIndex As Integer, ByRef pCopiedFieldIndexes As ILongArray)
        ' Adds to pOutFC a clone of each input field whose name the output lacks, skipping
        ' geometry and ObjectID fields. lOutStartFieldIndex receives the output field count before
        ' any additions. pCopiedFieldIndexes lists the input index of every copied field, in input
        ' order. Example: input fields OBJECTID, SHAPE, NAME, POP and output fields OBJECTID,
        ' SHAPE, NAME give a start index of 3 and copied indexes [3].
        Dim sOutputFieldName As String, x As Integer
        Dim pClone As IClone, pField As IField, pInFields As IFields, pOutFields As IFields
        Dim pFieldEdit As IFieldEdit

        pInFields = pInFC.Fields
        pOutFields = pOutFC.Fields
        lOutStartFieldIndex = pOutFields.FieldCount
        pCopiedFieldIndexes = New LongArray
        For x = 0 To pInFields.FieldCount - 1
            sOutputFieldName = pInFields.Field(x).Name
            If pOutFields.FindField(sOutputFieldName) < 0 Then
                'exclude Fields we are not interested
                If Not (pInFields.Field(x).Type = esriFieldType.esriFieldTypeGeometry) And _
                    Not (pInFields.Field(x).Type = esriFieldType.esriFieldTypeOID) Then

                    pClone = pInFields.Field(x)
                    pFieldEdit = pClone.Clone
                    pOutFC.AddField(pFieldEdit)
                    pCopiedFieldIndexes.Add(x)
                End If
            End If
        Next x

    End Sub
    Public Sub AddField(ByRef pFeatureCls As IFeatureClass, _
                        ByRef sFieldName As String, _
                        ByRef isN As Boolean, _
                        ByRef fieldType As esriFieldType, _
                        ByRef fieldLength As Short, _
                        Optional ByRef fieldPrecision As Short = 0, _
                        Optional ByRef fieldScale As Short = 0, _
                        Optional ByRef bSilent As Boolean = False)

        ' Adds one field to pFeatureCls. Precision and scale are set only when positive, so their
        ' default 0 leaves them unset. Errors appear in a message box unless bSilent is set;
        ' otherwise they are swallowed.
        On Error GoTo EH
        Dim pFieldEdit As IFieldEdit, pField As IField

        pFieldEdit = New Field
        With pFieldEdit
            .Name = sFieldName
            .IsNullable = isN
            .Type = fieldType
            .Length = fieldLength
            If fieldPrecision > 0 Then
                .Precision = fieldPrecision
            End If
            If fieldScale > 0 Then
                .Scale = fieldScale
            End If
        End With
        pField = pFieldEdit
        pFeatureCls.AddField(pField)
        Exit Sub
EH:
        If Not bSilent Then
            MsgBox("dbUtil.AddField: " & Err.Description)
        End If
    End Sub

    ' this subroutine deletes a field from a feature class
    Public Sub DelField(ByRef pFeatureClass As IFeatureClass, ByRef sFieldName As String, Optional ByRef Silent As Boolean = False)
        ' Removes the named field if it is present. A Nothing class, an empty name or a name not
        ' found returns quietly. Errors from the delete go to GeneralError with this module's
        ' label unless Silent is set.
        Dim pField As IField, pFields As IFields
        On Error GoTo EH
        If pFeatureClass Is Nothing Then Exit Sub
        If sFieldName = "" Then Exit Sub

        pFields = pFeatureClass.Fields

        If pFields.FindField(sFieldName) >= 0 Then
            pField = pFields.Field(pFields.FindField(sFieldName))
            pFeatureClass.DeleteField(pField)
        End If
        Exit Sub
EH:
        If Not Silent Then
            GeneralError(c_sModuleFileName, "DelField", Err.GetException(), Err.GetException.StackTrace)
        End If
    End Sub

    ''' <summary>
    ''' Scans every feature of pFC with a recycling cursor, takes simple statistics on sFieldName
    ''' and returns the minimum and maximum through the ByRef outputs. There is no handler, so any
    ''' error from the statistics raises to the caller.
    ''' </summary>
    Public Sub GetNumericFieldMinMax(ByRef pFC As IFeatureClass, ByRef sFieldName As String, ByRef dMin As Double, ByRef dMax As Double)
        Dim pDataStat As IDataStatistics, pStatResults As IStatisticsResults
        pDataStat = New DataStatistics
        pDataStat.Cursor = pFC.Search(Nothing, True)
        pDataStat.Field = sFieldName
        pDataStat.SimpleStats = True
        pStatResults = pDataStat.Statistics
        dMin = pStatResults.Minimum
        dMax = pStatResults.Maximum
    End Sub

    Public Function CreateAccessFeatureClass(ByRef pFDS As IFeatureDataset, _
                                            ByRef sFCName As String, _
                                            ByRef shapeType As esriGeometryType, _
                                            ByRef hasM As Boolean, _
                                            ByRef hasZ As Boolean, _
                                            ByRef pDomain As ISpatialReference) As IFeatureClass

        ' Creates a simple feature class in pFDS with the standard feature identifier. The grid
        ' size is passed as 0, so CreateBasicFields derives it from pDomain's XY domain or falls
        ' back to 1000.
        Dim pFields As IFields, pUID As UID

        'the spatial index grid extent will be automatically calculated by the GDB.
        pFields = CreateBasicFields(shapeType, hasM, hasZ, pDomain, 0)

        pUID = New UID
        pUID.Value = "esriGeoDatabase.Feature"

        'Create feature class in the Geodatabase
        CreateAccessFeatureClass = pFDS.CreateFeatureClass(sFCName, pFields, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")

    End Function

    ''' <summary>
    ''' No check is made, so a Nothing class or a failing delete raises to the caller.
    ''' </summary>
    Public Sub DeleteFeatureClass(ByRef pFClass As IFeatureClass)
        Dim pDS As IDataset

        pDS = pFClass
        pDS.Delete()
    End Sub
    ' you can designate dGridSize to specify the shape file's grid size (default to 1000 or an acceptable scale factor)
    Public Function CreateShapefile(ByRef sDir As String, ByRef sName As String, ByRef shapeType As esriGeometryType, ByRef hasM As Boolean, ByRef hasZ As Boolean, ByRef pSR As ISpatialReference, Optional ByRef dGridSize As Double = 0) As IFeatureClass
        ' Creates sName as a shapefile in folder sDir, first deleting any existing shapefile of
        ' that name. No class identifier is given, so the workspace picks its default. dGridSize
        ' follows CreateBasicFields, where 0 or less means derive a size from pSR. Errors are
        ' printed and skipped with Resume Next, so a failing step generally yields Nothing instead
        ' of an exception.
        On Error GoTo EH
        Dim pDS As IDataset, pFC As IFeatureClass
        Dim pFields As IFields, pFD As IFeatureDataset, pWSF As IWorkspaceFactory
        Dim pFW As IFeatureWorkspace, pDomain As IEnvelope, pProps As IPropertySet

        pWSF = New ShapefileWorkspaceFactory
        pProps = New PropertySet
        pProps.SetProperty("DATABASE", sDir)
        ' The DATABASE property names the folder that holds the shapefiles. If this open fails,
        ' pFW stays Nothing and nothing is created.
        pFW = pWSF.Open(pProps, 0)
        If Not pFW Is Nothing Then

            pFC = OpenShapeFile(sDir, sName)
            If Not pFC Is Nothing Then
                pDS = pFC
                pDS.Delete()
            End If

            pFields = CreateBasicFields(shapeType, hasM, hasZ, pSR, dGridSize)

            CreateShapefile = pFW.CreateFeatureClass(sName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        End If
        Exit Function
EH:
        Debug.Print("CreateShape_ERR: " & Err.Description)
        Resume Next

    End Function

    ''' <summary>
    ''' Reads the M flag from the geometry definition of the class's shape field. If FindField does
    ''' not find the shape field it returns -1, and the Field lookup then raises, since there is no
    ''' handler here.
    ''' </summary>
    Public Function FeatureClassHasM(ByRef pFC As IFeatureClass) As Boolean
        Dim pFields As IFields, pField As IField, pGeoDef As IGeometryDef
        Dim index As Integer

        pFields = pFC.Fields
        index = pFields.FindField(pFC.ShapeFieldName)
        pField = pFields.Field(index)
        pGeoDef = pField.GeometryDef

        FeatureClassHasM = pGeoDef.HasM
    End Function

    ''' <summary>
    ''' Same lookup as FeatureClassHasM, reading the Z flag instead; Is3DFeatureClass returns the
    ''' same value.
    ''' </summary>
    Public Function FeatureClassHasZ(ByRef pFC As IFeatureClass) As Boolean
        Dim pFields As IFields, pField As IField, pGeoDef As IGeometryDef
        Dim index As Integer

        pFields = pFC.Fields
        index = pFields.FindField(pFC.ShapeFieldName)
        pField = pFields.Field(index)
        pGeoDef = pField.GeometryDef

        FeatureClassHasZ = pGeoDef.HasZ
    End Function

    ''' <summary>
    ''' Opens folder sDir as a shapefile workspace; any error leaves the result as Nothing.
    ''' </summary>
    Public Function OpenShapefileWorkspace(ByRef sDir As String) As IWorkspace
        On Error GoTo EH

        Dim pWorkspaceF As IWorkspaceFactory
        Dim pProps As IPropertySet

        pWorkspaceF = New ShapefileWorkspaceFactory
        pProps = New PropertySet
        pProps.SetProperty("DATABASE", sDir)
        OpenShapefileWorkspace = pWorkspaceF.Open(pProps, 0)

        Exit Function
EH:
    End Function

    ''' <summary>
    ''' Returns shapefile class name from folder sDir. It returns Nothing when sDir is not a
    ''' shapefile workspace or the class cannot be opened. IsWorkspace runs before the handler is
    ''' armed, so an error from it raises to the caller. DeleteFile and CreateShapefile take a
    ''' Nothing result to mean the shapefile is absent.
    ''' </summary>
    Public Function OpenShapeFile(ByRef sDir As String, ByRef name As String) As IFeatureClass
        Dim pWSF As IWorkspaceFactory, pWS As IFeatureWorkspace, pShapeFClass As IFeatureClass
        Dim pProps As IPropertySet, bIsW As Boolean

        pWSF = New ShapefileWorkspaceFactory
        bIsW = pWSF.IsWorkspace(sDir)
        If bIsW Then
            On Error GoTo EH
            pProps = New PropertySet
            pProps.SetProperty("DATABASE", sDir)
            pWS = pWSF.Open(pProps, 0)

            OpenShapeFile = pWS.OpenFeatureClass(name)

        End If
EH:
    End Function

    ''' <summary>
    ''' Opens coverage sName in ArcInfo workspace sDir and returns its feature class named sFCType.
    ''' Returns Nothing when sDir is not such a workspace or either lookup fails.
    ''' </summary>
    Public Function OpenCoverage(ByRef sDir As String, ByRef sName As String, ByRef sFCType As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory, pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFCC As ESRI.ArcGIS.Geodatabase.IFeatureClassContainer, pProps As ESRI.ArcGIS.esriSystem.IPropertySet, bIsW As Boolean

        pWSF = New ArcInfoWorkspaceFactory
        bIsW = pWSF.IsWorkspace(sDir)
        If bIsW Then
            On Error GoTo EH
            pProps = New PropertySet
            pProps.SetProperty("DATABASE", sDir)
            pFWS = pWSF.Open(pProps, 0)

            pFDS = pFWS.OpenFeatureDataset(sName)

            pFCC = pFDS
            OpenCoverage = pFCC.ClassByName(sFCType)
        End If
        Exit Function

EH:
    End Function

    'OpenAccessDatabase and CreateAccessDatabase function creates a personal Geodatabase or opens a personal
    Public Function CreateAccessDatabase(ByRef sDir As String, ByRef sDBName As String, ByRef bOverwrite As Boolean) As IWorkspace
        ' Creates personal geodatabase sDBName, given without extension, in sDir and returns it
        ' opened. With bOverwrite, an existing sDir\sDBName.mdb is deleted first. There is no
        ' handler, so creation errors raise to the caller.
        Dim pWSF As IWorkspaceFactory, pWN As IName, pProps As IPropertySet
        Dim fs As Object
        If bOverwrite Then
            fs = CreateObject("Scripting.FileSystemObject")
            If fs.FileExists(sDir & "\" & sDBName & ".mdb") Then
                Kill(sDir & "\" & sDBName & ".mdb")
            End If
        End If
        pWSF = New AccessWorkspaceFactoryClass
        pProps = New PropertySet
        pWN = pWSF.Create(sDir, sDBName, pProps, 0)
        CreateAccessDatabase = pWN.Open()

    End Function

    ''' <summary>
    ''' Creates a simple feature class in pFDS using the dataset's own spatial reference, so no
    ''' separate reference is accepted. A dGridSize of 0 lets CreateBasicFields derive a size from
    ''' that reference's domain.
    ''' </summary>
    Public Function CreateFeatureClassDS(ByRef pFDS As IFeatureDataset, _
                                         ByRef sFCName As String, _
                                         ByRef shapeType As esriGeometryType, _
                                         ByRef hasM As Boolean, _
                                         ByRef hasZ As Boolean, _
                                         Optional ByRef dGridSize As Double = 0) As IFeatureClass

        Dim pFields As IFields, pUID As UID
        Dim pGeoDS As IGeoDataset, pDomain As ISpatialReference

        pGeoDS = pFDS
        pDomain = pGeoDS.SpatialReference

        'the spatial index grid extent will be automatically calculated by the GDB.
        pFields = CreateBasicFields(shapeType, hasM, hasZ, pDomain, dGridSize)

        pUID = New UID
        pUID.Value = "esriGeoDatabase.Feature"

        'Create feature class in the Geodatabase
        CreateFeatureClassDS = pFDS.CreateFeatureClass(sFCName, pFields, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")

    End Function

    ''' <summary>
    ''' Creates a stand-alone simple feature class in pFWS with spatial reference pSR and the
    ''' DEFAULTS configuration keyword; no class identifier is given. CreateOutFClass uses it for
    ''' both personal geodatabase and SDE outputs.
    ''' </summary>
    Public Function CreateFeatureClassWS(ByRef pFWS As IFeatureWorkspace, _
                                         ByRef sFCName As String, _
                                         ByRef shapeType As esriGeometryType, _
                                         ByRef hasM As Boolean, _
                                         ByRef hasZ As Boolean, _
                                         ByRef pSR As ISpatialReference, _
                                         Optional ByRef dGridSize As Double = 0) As IFeatureClass

        Dim pFields As IFields

        'the spatial index grid extent will be automatically calculated by the GDB.
        pFields = CreateBasicFields(shapeType, hasM, hasZ, pSR, dGridSize)

        CreateFeatureClassWS = pFWS.CreateFeatureClass(sFCName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "DEFAULTS")

    End Function

    ''' <summary>
    ''' Reports whether sDSName is a feature dataset in personal geodatabase sDBName. Any failure,
    ''' including a path that is not a geodatabase, returns False.
    ''' </summary>
    Public Function IsAccessDataset(ByRef sDBName As String, ByRef sDSName As String) As Boolean
        On Error GoTo EH
        Dim pWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory, pFDS As IFeatureDataset
        Dim pFWS As IFeatureWorkspace, pProps As IPropertySet, pWKSOpen As IWorkspace

        pWSF = New AccessWorkspaceFactoryClass
        pProps = New PropertySet
        pProps.SetProperty("DATABASE", sDBName)
        pFWS = pWSF.Open(pProps, 0)

        pFDS = pFWS.OpenFeatureDataset(sDSName)
        IsAccessDataset = Not pFDS Is Nothing
        Exit Function
EH:
        IsAccessDataset = False
    End Function

    ''' <summary>
    ''' The same test for an SDE connection path. A failed connection leaves pFWS as Nothing, so the
    ''' lookup raises and the handler returns False.
    ''' </summary>
    Public Function IsSDEDataset(ByRef sDBName As String, ByRef sDSName As String) As Boolean
        On Error GoTo EH
        Dim pFWS As IFeatureWorkspace, sLocError As String, pFDS As IFeatureDataset

        pFWS = OpenSDEWorkspaceWithConnection(sDBName)

        pFDS = pFWS.OpenFeatureDataset(sDSName)
        IsSDEDataset = Not pFDS Is Nothing
        Exit Function
EH:
        IsSDEDataset = False
    End Function

    ''' <summary>
    ''' Opens personal geodatabase sDBName as a feature workspace. There is no handler, so a missing
    ''' or invalid file raises to the caller.
    ''' </summary>
    Public Function OpenAccessDatabase(ByRef sDBName As String) As IFeatureWorkspace
        Dim pWSF As IWorkspaceFactory
        Dim pProps As IPropertySet

        pWSF = New AccessWorkspaceFactoryClass
        pProps = New PropertySet
        pProps.SetProperty("DATABASE", sDBName)
        OpenAccessDatabase = pWSF.Open(pProps, 0)

    End Function

    ''' <summary>
    ''' Opens class sFCName in personal geodatabase sDBName; any failure returns Nothing.
    ''' </summary>
    Public Function OpenAccessFeatureClass(ByRef sDBName As String, ByRef sFCName As String) As IFeatureClass
        On Error GoTo EH
        Dim pFWS As IFeatureWorkspace

        pFWS = OpenAccessDatabase(sDBName)
        OpenAccessFeatureClass = pFWS.OpenFeatureClass(sFCName)
        Exit Function
EH:
        OpenAccessFeatureClass = Nothing
    End Function

    ''' <summary>
    ''' Resolves the catalog's Database Connections folder to its file system path. If the lookup
    ''' fails, the result is Nothing.
    ''' </summary>
    Public Function GetConnectionsFolder() As String
        Dim pGxCatalog As IGxCatalog, iNumFound As Integer
        Dim pGxRDbFolder As IGxRemoteDatabaseFolder


        On Error GoTo EH

        pGxCatalog = New GxCatalog
        pGxRDbFolder = pGxCatalog.GetObjectFromFullName("Database Connections", iNumFound)
        GetConnectionsFolder = pGxRDbFolder.Path
        Exit Function
EH:
    End Function

    ''' <summary>
    ''' Returns True when the dataset's spatial reference has a Z coordinate unit. That unit comes
    ''' back through pOutLU, which is Nothing otherwise.
    ''' </summary>
    Public Function HasZUnitsDefined(ByRef pInGDS As IGeoDataset, ByRef pOutLU As ILinearUnit) As Boolean
        Dim pSR As ISpatialReference
        pSR = pInGDS.SpatialReference
        pOutLU = pSR.ZCoordinateUnit
        HasZUnitsDefined = Not (pOutLU Is Nothing)
    End Function

    ''' <summary>
    ''' Opens sName from the raster workspace that OpenRasterWorkspace returns for sDir. Any error
    ''' returns Nothing, which DeleteFile reads as no raster of that name.
    ''' </summary>
    Public Function OpenRasterDataset(ByRef sDir As String, ByRef sName As String) As IRasterDataset
        On Error GoTo EH

        Dim pRasterWKS As IRasterWorkspace

        pRasterWKS = OpenRasterWorkspace(sDir, False)
        OpenRasterDataset = pRasterWKS.OpenRasterDataset(sName)
        Exit Function
EH:
    End Function

    ' EX: OpenSDEWorkspaceWithConnection("c:\blah\stuff\connect.sde")
    Public Function OpenSDEWorkspaceWithConnection(ByRef sConnect As String) As IWorkspace
        ' Resolves a connection path through the catalog and returns its workspace. A path the
        ' catalog cannot resolve leaves pGxDB as Nothing, so the handler returns Nothing.
        On Error GoTo EH

        Dim pGxCatalog As IGxCatalog
        Dim pGxDB As IGxDatabase, iNumFound As Integer

        pGxCatalog = New GxCatalog
        pGxDB = pGxCatalog.GetObjectFromFullName(sConnect, iNumFound)
        OpenSDEWorkspaceWithConnection = pGxDB.Workspace()
        Exit Function
EH:
    End Function

    ''' <summary>
    ''' Connects to SDE using server, instance, user and password properties. There is no handler,
    ''' so connection errors raise to the caller.
    ''' </summary>
    Public Function OpenSDEWorkspace(ByRef server As String, ByRef instance As String, ByRef Username As String, ByRef Password As String) As IFeatureWorkspace

        Dim pWSF As IWorkspaceFactory, pProps As IPropertySet

        pWSF = New SdeWorkspaceFactoryClass()
        pProps = New PropertySet

        With pProps
            .SetProperty("Server", server)
            .SetProperty("Instance", instance)
            .SetProperty("User", Username)
            .SetProperty("Password", Password)
        End With
        OpenSDEWorkspace = pWSF.Open(pProps, 0)
    End Function

    ' NOTE :: IMPORTANT, if you want to fill a data using this module, YOU ARE REQUIRED
    ' to create the table according to the geodatabase data design standards.

    ' pGeom is defined (new) by the calling procedure as the result of a pGeomArray.next statement
    ' IGeometry is essentially the interface for constructing the proper polygon shape object
    ' pFC MUST be predefined by encasing one of the access functions in dbutil to obtain the feature class
    ' This module is not capable of creating feature class itself, but it is critical to know type of feature it is
    Public Sub AddShapeToFeatureClass(ByRef pGeom As ESRI.ArcGIS.Geometry.IGeometry, ByRef pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass)
        ' Creates one feature in pFC, sets its shape to pGeom and stores it. Any error stops the
        ' sequence and is shown to the user: one specific error number gets a dedicated message,
        ' and every other error shows its number and description. Nothing is raised to the caller,
        ' so a failed store cannot be detected from the return.
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        On Error GoTo CantCreateFeature

        pFeature = pFC.CreateFeature()
        pFeature.Shape = pGeom
        pFeature.Store()
        Exit Sub

CantCreateFeature:
        Select Case Err.Number
            Case -2147220936
                MsgBox("The feature class domain extent is not large enough.  Its spatial reference needs to be re-adjusted.", MsgBoxStyle.Information, "Small Domain")
            Case Else
                MsgBox(CStr(Err.Number) & ": " & Err.Description, MsgBoxStyle.Exclamation, "AddShapeToFeatureClass()")
        End Select

    End Sub

    ''' <summary>
    ''' Moves pGeom in place by the center of pFCls's XY domain. It is a relative move, so a
    ''' geometry built around 0,0 ends up centered in the domain. Example: a domain of X 0 to 1000
    ''' and Y 0 to 2000 moves the geometry by 500, 1000, leaving Z unchanged.
    ''' </summary>
    Public Sub MoveGeom2FCls(ByRef pGeom As ESRI.ArcGIS.Geometry.IGeometry, _
                             ByRef pFCls As ESRI.ArcGIS.Geodatabase.IFeatureClass)

        Dim dx As Double, dy As Double
        Dim pTransform3D As ESRI.ArcGIS.Geometry.ITransform3D, xMin As Double, xMax As Double, yMin As Double, yMax As Double
        Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference, pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset

        pGeoDS = pFCls
        pSR = pGeoDS.SpatialReference
        pSR.GetDomain(xMin, xMax, yMin, yMax)

        dx = (xMin + xMax) / 2
        dy = (yMin + yMax) / 2
        pTransform3D = pGeom
        pTransform3D.Move3D(dx, dy, 0)
    End Sub

    ''' <summary>
    ''' Returns TIN sName from folder sDir. Returns Nothing when sDir is not a TIN workspace or
    ''' holds no TIN of that name. There is no handler, so an error while opening raises.
    ''' </summary>
    Public Function OpenTin(ByRef sDir As String, ByRef sName As String) As ESRI.ArcGIS.Geodatabase.ITin
        Dim pWSF As IWorkspaceFactory, pTinWS As ESRI.ArcGIS.Geodatabase.ITinWorkspace
        pWSF = New TinWorkspaceFactory

        If pWSF.IsWorkspace(sDir) Then
            pTinWS = pWSF.OpenFromFile(sDir, 0)
            If (pTinWS.IsTin(sName)) Then
                OpenTin = pTinWS.OpenTin(sName)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the last backslash-separated part of sFilePath after stripping surrounding quotes.
    ''' With bNoExtension, a three-letter extension is removed only when its dot is fourth from the
    ''' end: roads.shp gives roads, .shp gives an empty string, and data.tiff is returned whole.
    ''' </summary>
    Private Function priv_FileName(ByVal sFilePath As String, Optional ByRef bNoExtension As Boolean = False) As String
        Dim i As Short, j As Short, sChar As String, sFileName As String

        On Error GoTo EH

        'Remove quotes from sFilePath
        sFilePath = priv_RemoveQuotes(sFilePath)

        'Loop through the path, starting with the end, to find the first \
        For i = Len(sFilePath) To 1 Step -1
            sChar = Mid(sFilePath, i, 1)

            If sChar = "\" Then
                Exit For
            End If
        Next i
        ' When no backslash is found, the loop leaves i at 0, so j is 1 and the whole string is
        ' taken.
        j = i + 1

        If (j - 1 = Len(sFilePath)) Then
            sFileName = Left(sFilePath, 1)
        Else
            sFileName = Mid(sFilePath, j)
        End If

        If bNoExtension Then
            If Len(sFileName) > 3 Then
                If (Mid(sFileName, Len(sFileName) - 3, 1) = ".") Then
                    If Len(sFileName) > 4 Then
                        priv_FileName = Mid(sFileName, 1, Len(sFileName) - 4)
                    Else
                        priv_FileName = ""
                    End If
                Else
                    priv_FileName = sFileName   ' No extension given
                End If
            Else
                priv_FileName = sFileName
            End If
        Else
            priv_FileName = sFileName
        End If
        Exit Function
EH:
        Debug.Assert(False)
        Debug.Print("priv_FileName_ERR: " & Err.Description())
    End Function

    ''' <summary>
    ''' Trims the value, then removes at most one quote character, double or single, from each end,
    ''' checking the two ends separately. So 'C:\a b' becomes C:\a b, and a value opened with a
    ''' double quote and closed with a single one also loses both. A value that is a single quote
    ''' character alone becomes empty.
    ''' </summary>
    Private Function priv_RemoveQuotes(ByVal sTempExp As Object) As String
        '###Summary Removes quotes from a string.
        '###Parameters
        '@IN@ sTempExp - expression (string) to have quotes removed

        On Error GoTo EH
        sTempExp = Trim(sTempExp)
        priv_RemoveQuotes = sTempExp

        If (sTempExp <> Chr(34)) And (sTempExp <> "'") Then
            If Left(Trim(sTempExp), 1) = Chr(34) _
               Or Left(Trim(sTempExp), 1) = "'" _
               Or (Right(Trim(sTempExp), 1) = Chr(34) _
               Or Right(Trim(sTempExp), 1) = "'") Then

                If (Left(Trim(sTempExp), 1) = Chr(34) Or Left(Trim(sTempExp), 1) = "'") Then
                    sTempExp = Mid(sTempExp, 2)
                End If
                If (Right(Trim(sTempExp), 1) = Chr(34) Or Right(Trim(sTempExp), 1) = "'") Then
                    sTempExp = Mid(sTempExp, 1, Len(sTempExp) - 1)
                End If
                priv_RemoveQuotes = sTempExp
            Else
                priv_RemoveQuotes = sTempExp
            End If
        Else
            priv_RemoveQuotes = ""
        End If
        Exit Function
EH:
        Debug.Assert(False)
        Debug.Print("RemoveQuotes_ERR: " & Err.Description())
    End Function

    ''' <summary>
    ''' Returns the TEMP folder, then TMP, and falls back to c: when neither variable is set. The
    ''' folder is not checked for write access.
    ''' </summary>
    Public Function GetWriteableLocation() As String
        Dim sPath As String

        sPath = Environ("TEMP")
        If (sPath = "") Then
            sPath = Environ("TMP")
            If (sPath = "") Then
                sPath = "c:"
            End If
        End If
        GetWriteableLocation = sPath
    End Function

    ''' <summary>
    ''' Same result as FeatureClassHasZ: the Z flag of the shape field's geometry definition.
    ''' </summary>
    Function Is3DFeatureClass(ByRef pFC As IFeatureClass) As Boolean
        Dim pFields As IFields, pField As IField, pGeoDef As IGeometryDef, iIndex As Integer

        pFields = pFC.Fields
        iIndex = pFields.FindField(pFC.ShapeFieldName)
        pField = pFields.Field(iIndex)
        pGeoDef = pField.GeometryDef
        Is3DFeatureClass = pGeoDef.HasZ
    End Function

    ''' <summary>
    ''' Decides whether class sName may be created in pWS. The answer is True when the class does
    ''' not exist, or after deleting it when bQueryOverwrite is set and the user answers Yes.
    ''' Declining records code 2, and an existing class without a prompt records code 1.
    ''' </summary>
    Public Function CanCreateGDBFeatureClass(ByRef pWS As IFeatureWorkspace, ByRef sName As String, ByRef bQueryOverwrite As Boolean) As Boolean
        Dim pFC As IFeatureClass, uMsg As MsgBoxResult, sVar As String
        Dim pDS As IDataset
        On Error GoTo EH
        ' sVar marks whether an error came from the OpenFeatureClass call (OPEN) or from a later
        ' step such as the delete, so the handler can tell them apart.
        sVar = "OPEN"
        pFC = pWS.OpenFeatureClass(sName)
        sVar = "NULL"
        If Not (pFC Is Nothing) Then
            If bQueryOverwrite Then
                ' Check if the output already exists....
                uMsg = MsgBox("Specified output exists. Overwrite?", MsgBoxStyle.YesNo, "Object Exists")
                If uMsg = MsgBoxResult.Yes Then
                    pDS = pFC
                    pDS.Delete()
                    CanCreateGDBFeatureClass = True
                Else
                    SetError(2, "Specified output already exists.")
                    CanCreateGDBFeatureClass = False
                End If
            Else
                SetError(1, "Specified output already exists.")
                CanCreateGDBFeatureClass = False
            End If
        Else
            CanCreateGDBFeatureClass = True
        End If
        Exit Function
EH:
        ' OpenFeatureClass raising for a missing name is the normal "free to create" path here,
        ' not a failure. A missing workspace is one.
        If sVar = "OPEN" And Not pWS Is Nothing Then CanCreateGDBFeatureClass = True : Exit Function

        SetError(1, Err.Description())

        CanCreateGDBFeatureClass = False
    End Function

    ''' <summary>
    ''' Creates the output class from the category and names filled in by
    ''' ResolveOutputFeatureClassName. The category is matched case-insensitively, and an unmatched
    ''' one returns Nothing. Feature dataset targets ignore pSR and take the dataset's spatial
    ''' reference, while shapefile and stand-alone targets use pSR. dGridSize is passed on to
    ''' CreateBasicFields, where 0 means derive a size.
    ''' </summary>
    Public Function CreateOutFClass(ByRef sOutCat As String, ByRef sOutWSName As String, _
                ByRef sOutDSName As String, ByRef sOutFCName As String, ByRef eGeomType As esriGeometryType, _
                ByRef bHasM As Boolean, ByRef bHasZ As Boolean, ByRef pSR As ISpatialReference, Optional ByRef dGridSize As Double = 0) As IFeatureClass
        Dim pFC As IFeatureClass, pFDS As IFeatureDataset, pFWS As IFeatureWorkspace

        Select Case UCase(sOutCat)
            Case "FOLDER"
                pFC = CreateShapefile(sOutWSName, sOutFCName, eGeomType, bHasM, bHasZ, pSR, dGridSize)
            Case "PERSONAL GEODATABASE FEATURE DATASET"
                pFWS = OpenAccessDatabase(sOutWSName)
                pFDS = pFWS.OpenFeatureDataset(sOutDSName)
                pFC = CreateFeatureClassDS(pFDS, sOutFCName, eGeomType, bHasM, bHasZ, dGridSize)
            Case "PERSONAL GEODATABASE"
                pFWS = OpenAccessDatabase(sOutWSName)
                pFC = CreateFeatureClassWS(pFWS, sOutFCName, eGeomType, bHasM, bHasZ, pSR, dGridSize)
            Case "SDE FEATURE DATASET"
                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                pFDS = pFWS.OpenFeatureDataset(sOutDSName)
                pFC = CreateFeatureClassDS(pFDS, sOutFCName, eGeomType, bHasM, bHasZ, dGridSize)
            Case "SDE CONNECTION"
                pFWS = OpenSDEWorkspaceWithConnection(sOutWSName)
                pFC = CreateFeatureClassWS(pFWS, sOutFCName, eGeomType, bHasM, bHasZ, pSR, dGridSize)
        End Select

        CreateOutFClass = pFC
    End Function

    ''' <summary>
    ''' Creates a single-band raster dataset in an existing raster workspace folder sDir. Unlike
    ''' CreateRasterDS, it neither creates the workspace nor removes a dataset of the same name, and
    ''' errors raise to the caller.
    ''' </summary>
    Public Function CreateRasterSurf(ByRef sDir As String, _
                                      ByRef sName As String, _
                                      ByRef sFormat As String, _
                                      ByRef pOrigin As IPoint, _
                                      ByRef nCol As Integer, _
                                      ByRef nRow As Integer, _
                                      ByRef cellsizeX As Double, _
                                      ByRef cellsizeY As Double, _
                                      ByRef ePixelType As rstPixelType, _
                                      ByRef pSR As ISpatialReference2, _
                                      ByRef bPerm As Boolean) As IRasterDataset

        Dim pWSF As IWorkspaceFactory, pWS As IWorkspace, pRasterWKS As IRasterWorkspace2, nNumBands As Integer

        pWSF = New RasterWorkspaceFactory
        pWS = pWSF.OpenFromFile(sDir, 0)
        pRasterWKS = pWS
        nNumBands = 1
        CreateRasterSurf = pRasterWKS.CreateRasterDataset(sName, sFormat, pOrigin, nCol, nRow, cellsizeX, cellsizeY, nNumBands, ePixelType, pSR, bPerm)
    End Function

    ''' <summary>
    ''' Returns band number band of pRDS as its raw pixel interface; band indexes start at 0.
    ''' </summary>
    Public Function GetRawPixels(ByRef pRDS As IRasterDataset, ByRef band As Integer) As IRawPixels
        ' Downcast to get the band collection interface

        Dim pRasterBandCollection As IRasterBandCollection, pRasterBand As IRasterBand

        pRasterBandCollection = pRDS
        pRasterBand = pRasterBandCollection.Item(band)
        GetRawPixels = pRasterBand
    End Function

    ''' <summary>
    ''' Opens folder sWKSName as a raster workspace; errors raise to the caller.
    ''' </summary>
    Public Function GetRasterWorkspace(ByRef sWKSName As String) As IRasterWorkspace
        Dim pWSF As IWorkspaceFactory

        pWSF = New RasterWorkspaceFactory
        GetRasterWorkspace = pWSF.OpenFromFile(sWKSName, 0)
    End Function

    ''' <summary>
    ''' Opens raster sName in folder sDir. Unlike OpenRasterDataset it has no handler, so a missing
    ''' dataset raises.
    ''' </summary>
    Public Function GetRasterDataset(ByRef sDir As String, ByRef sName As String) As IRasterDataset
        Dim pRasterWKS As IRasterWorkspace
        pRasterWKS = GetRasterWorkspace(sDir)
        GetRasterDataset = pRasterWKS.OpenRasterDataset(sName)
    End Function

    'coverage name or shapefile shape name
    'writeable workspace : Windows directory actually also works.  Just set sPrefix = " "
    Public Function GetUniqueFeatureClassName(ByRef pWS As IFeatureWorkspace, Optional ByRef sPrefix As Object = Nothing) As String

        ' Returns the unique name (string) for a feature class that does not yet exist in the designated workspace
        On Error GoTo EH

        ' Returns the prefix followed by the smallest number from 1 whose class cannot be opened
        ' in pWS, adding .shp for shapefile workspaces. A missing or empty sPrefix becomes ai. If
        ' opening a missing name raises, the handler ends the function, and because the candidate
        ' was already assigned to the result, that candidate is returned. Example: ai1 and ai2
        ' open and ai3 does not, so the result is ai3.
        Dim bFound As Boolean, iIndex As Integer, pFC As IFeatureClass, sPre As String, sExt As String
        Dim pDataset As IDataset

        If sPrefix <> "" Then sPre = sPrefix Else sPre = "ai"

        iIndex = 1

        pDataset = pWS
        If InStr(UCase(pDataset.Category), "SHAPEFILE") > 0 Then sExt = ".shp" Else sExt = ""

        Do Until bFound = True
            GetUniqueFeatureClassName = sPre & VB6.Format(iIndex, "") & sExt
            pFC = pWS.OpenFeatureClass(GetUniqueFeatureClassName)

            If pFC Is Nothing Then
                bFound = True
            Else
                iIndex = iIndex + 1
            End If
        Loop

        Exit Function
EH:
    End Function

    'pass in err code and error message
    Public Sub SetError(ByRef code As Integer, ByRef sMsg As String)
        ' Each call overwrites both the code and the message.
        m_lErrorCode = code
        m_sErrorMsg = sMsg
    End Sub

    'retrieve last error message 
    Public Function GetErrorMessage() As String
        ' The message is not cleared on read, so it may be left over from an earlier failure.
        GetErrorMessage = m_sErrorMsg
    End Function

    'retrieve last error code
    Public Function GetErrorCode() As Integer
        ' After this read the code is 0 until the next SetError, so a second read returns 0.
        GetErrorCode = m_lErrorCode
        m_lErrorCode = 0
    End Function

    ''' <summary>
    ''' Reads the whole band iRasterBand of pRaster into one pixel block anchored at column 0, row
    ''' 0, and returns the block's first plane as a safe array. Width, height, pixel type and mean
    ''' cell sizes come back through the optional ByRef arguments. The block covers every pixel at
    ''' once, so memory grows with width times height. On error the function asserts in debug
    ''' builds, prints the message and returns Nothing.
    ''' </summary>
    Public Function ReadRasterPixelsSafeArray(ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                                              Optional ByRef iRasterBand As Object = 0, _
                                              Optional ByRef ppNumCols As Integer = 0, _
                                              Optional ByRef ppNumRows As Object = Nothing, _
                                              Optional ByRef ppPixelType As ESRI.ArcGIS.Geodatabase.rstPixelType = Nothing, _
                                              Optional ByRef ppCellSizeX As Double = 0#, _
                                              Optional ByRef ppCellSizeY As Double = 0#) As Object
        On Error GoTo EH

        Dim pRasterBandCollection As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pRasterBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim pRawPixels As ESRI.ArcGIS.DataSourcesRaster.IRawPixels
        Dim pPT As ESRI.ArcGIS.Geodatabase.IPnt
        Dim pOrigPT As ESRI.ArcGIS.Geodatabase.IPnt, dX As Double, dY As Double
        Dim pPixelBlock As ESRI.ArcGIS.Geodatabase.IPixelBlock
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps

        pRasterBandCollection = pRaster
        pRasterBand = pRasterBandCollection.Item(iRasterBand)
        pRawPixels = pRasterBand
        pRasterProps = pRawPixels

        dX = pRasterProps.Width
        dY = pRasterProps.Height
        ppNumCols = dX
        ppNumRows = dY
        ppPixelType = pRasterProps.PixelType
        ppCellSizeX = pRasterProps.MeanCellSize.X
        ppCellSizeY = pRasterProps.MeanCellSize.Y

        ' This point holds the raster width in X and the height in Y, so a single read fills the
        ' block completely.
        pPT = New ESRI.ArcGIS.DataSourcesRaster.DblPntClass
        With pPT
            .X = dX
            .Y = dY
        End With
        pPixelBlock = pRawPixels.CreatePixelBlock(pPT)

        pOrigPT = New ESRI.ArcGIS.DataSourcesRaster.DblPntClass
        With pOrigPT
            .X = 0
            .Y = 0
        End With

        ' Read the entire raster dataset
        pRawPixels.Read(pOrigPT, pPixelBlock)

        ReadRasterPixelsSafeArray = pPixelBlock.SafeArray(0)

        Exit Function
EH:
        Debug.Assert(False)
        Debug.Print("ReadRasterPixels_ERR: " & Err.Description())
        'this error is essentially processed by the calling function
    End Function

    ''' <summary>
    ''' Returns the part of sPath before its last backslash, so C:\out\rasters gives C:\out. When
    ''' there is no backslash, or the only one is the first character, the result is left as
    ''' Nothing.
    ''' </summary>
    Private Function priv_FileDir(ByRef sPath As String) As String
        Dim i As Short, sChar As String

        On Error GoTo EH

        ' Loop through the path, starting with the end, to find the first \
        For i = Len(sPath) To 1 Step -1
            sChar = Mid(sPath, i, 1)

            If sChar = "\" Then
                Exit For
            End If
        Next i

        If i > 1 Then
            priv_FileDir = Mid(sPath, 1, i - 1)
        Else
            Exit Function
        End If
        Exit Function
EH:
        Debug.Assert(False)
        Debug.Print("TableDir_ERR: " & Err.Description)
    End Function


    ' this function returns the grid size based on the extent, regardless of current data type
    Private Function CalcDefaultIndexGridExtent(ByRef pInFC As IFeatureClass, Optional ByRef pTargetSR As ISpatialReference = Nothing) As Double
        ' Derives a grid size from the class extent as the square root of a hundredth of its area.
        ' Example: a 5000 by 2000 extent gives sqrt(10,000,000 / 100), about 316. An empty extent
        ' falls back to the class's own XY domain, then to pTargetSR's domain. When pTargetSR is
        ' given, an extent or own domain is projected into it. If all sources are empty the result
        ' is 0.
        Dim pGDS As IGeoDataset, dW_H As Double, dExtentX As Double, dExtentY As Double, pEnvFromSR As IEnvelope
        Dim pFieldEdit As IFieldEdit, pField As IField, pQueryFrmt As String, sName As String
        Dim pSpatRef As ISpatialReference, yMin As Double, xMin As Double, yMax As Double, xMax As Double

        pGDS = pInFC
        pEnvFromSR = pGDS.Extent
        If Not pEnvFromSR.IsEmpty Then
            If Not pTargetSR Is Nothing Then
                pEnvFromSR.Project(pTargetSR)
            End If
        Else
            pSpatRef = pGDS.SpatialReference
            If pSpatRef.HasXYPrecision Then
                pSpatRef.GetDomain(xMin, xMax, yMin, yMax)
                pEnvFromSR.PutCoords(xMin, yMin, xMax, yMax)
                If Not pTargetSR Is Nothing Then
                    pEnvFromSR.Project(pTargetSR)
                End If
            ElseIf Not pTargetSR Is Nothing Then
                If pTargetSR.HasXYPrecision Then
                    pTargetSR.GetDomain(xMin, xMax, yMin, yMax)
                    pEnvFromSR.PutCoords(xMin, yMin, xMax, yMax)
                End If
            End If
        End If

        If Not pEnvFromSR.IsEmpty Then
            dW_H = pEnvFromSR.Height * pEnvFromSR.Width
            CalcDefaultIndexGridExtent = Math.Sqrt(dW_H / 100)
            Exit Function
        End If

        CalcDefaultIndexGridExtent = 0 'cannot calculate extent. Assume no GRID index.
    End Function

    ' this function returns the grid size relative to the mean point distance
    Private Function CalcDefaultIndexGridPoint(ByRef InFC As IFeatureClass, Optional ByRef lngNumfeat As Integer = Nothing, Optional ByRef pTargetSR As ISpatialReference = Nothing) As Double
        ' Sizes the grid so that an average cell holds one point: the square root of the extent
        ' area divided by the feature count. Example: a 10000 by 10000 extent with 400 points
        ' gives sqrt(100,000,000 / 400) = 500. When pTargetSR is given, the extent is projected
        ' into it first.
        Dim dExtentX As Double, dExtentY As Double, pEnvelop As IEnvelope, pGDS As IGeoDataset, sError As String

        pGDS = InFC
        pEnvelop = pGDS.Extent
        If Not pTargetSR Is Nothing Then pEnvelop.Project(pTargetSR)

        If IsNothing(lngNumfeat) Then lngNumfeat = InFC.FeatureCount(Nothing)
        dExtentY = pEnvelop.Height
        dExtentX = pEnvelop.Width

        CalcDefaultIndexGridPoint = Math.Sqrt(dExtentY * dExtentX / lngNumfeat)

    End Function


    ''' <summary>
    ''' Chooses a spatial index grid size from the data. An empty class uses the extent-based size,
    ''' a point class the point-spacing size, and any other class samples feature envelopes. If the
    ''' sampled shapes' mean short-to-long side ratio exceeds 0.5, the size is halfway between the
    ''' smallest and largest sampled side; otherwise it is half the largest side. When pTargetSR is
    ''' given, sampled shapes are read projected into it.
    ''' </summary>
    Public Function CalcDefaultIndexGridSize(ByRef InFC As IFeatureClass, _
                                      Optional ByRef pTargetSR As ISpatialReference = Nothing) As Double

        Dim dMaxExt As Double, dMinExt As Double, dMultiplier As Double
        Dim i As Integer, j As Integer, k As Integer, lNext As Integer, lCountBatch As Integer, lTotal As Integer, lFeat As Integer

        Dim pFeat As IFeature, pFCursor As IFeatureCursor, pEnv As IEnvelope
        Dim pQF As IQueryFilter, pField As IField, sOIDField As String, sSearch As String
        Dim pIDs As New Collection, pFields As IFields

        lTotal = InFC.FeatureCount(Nothing)

        If lTotal = 0 Then
            CalcDefaultIndexGridSize = CalcDefaultIndexGridExtent(InFC, pTargetSR)
            Exit Function

        ElseIf InFC.ShapeType = esriGeometryType.esriGeometryPoint Then
            CalcDefaultIndexGridSize = CalcDefaultIndexGridPoint(InFC, lTotal, pTargetSR)
            Exit Function

        Else
            dMaxExt = 0
            dMinExt = 1000000000000
            dMultiplier = 1

            ' At most 1000 ObjectIDs are sampled. Example: 5000 features give a step of 5 and IDs
            ' 1, 6, 11 and so on up to 4996; with 300 features the step is 1 and IDs 1 to 300 are
            ' used.
            lFeat = lTotal * 1

            If lFeat > 1000 Then lFeat = 1000

            sOIDField = InFC.OIDFieldName

            ' use ObjectIDs to sample the features
            For i = 1 To lTotal Step CInt(lTotal / lFeat)
                pIDs.Add(i)
            Next i

            ' IDs are queried 250 at a time in an OID IN(...) where clause. The Collection is
            ' 1-based, so item j + k runs from 1 up to the count. Example: 300 IDs give one query
            ' of 250 and one of 50.
            For j = 0 To pIDs.Count - 1 Step 250
                lCountBatch = Min(pIDs.Count - j, 250)

                sSearch = sOIDField & " IN("
                For k = 1 To lCountBatch
                    sSearch = sSearch & CStr(pIDs(j + k)) & ","
                Next k
                ' The trailing comma left by the loop is cut before the list is closed.
                sSearch = Mid(sSearch, 1, Len(sSearch) - 1) & ")"

                pQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
                pQF.WhereClause = sSearch
                If Not pTargetSR Is Nothing Then pQF.OutputSpatialReference(InFC.ShapeFieldName) = pTargetSR

                pFCursor = InFC.Search(pQF, True)

                pFeat = pFCursor.NextFeature
                Do Until pFeat Is Nothing
                    pEnv = pFeat.Extent
                    dMaxExt = Max(dMaxExt, Max(pEnv.Width, pEnv.Height))
                    dMinExt = Min(dMinExt, Min(pEnv.Width, pEnv.Height))
                    ' Each sampled feature adds its short side over its long side to dMultiplier:
                    ' 1 for a square envelope, near 0 for a thin one. Once any envelope has a zero
                    ' side, dMinExt stays 0 and each later feature adds only 0.0001.
                    If dMinExt <> 0 Then
                        dMultiplier = dMultiplier + (Min(pEnv.Width, pEnv.Height) / Max(pEnv.Width, pEnv.Height))
                    Else
                        dMultiplier = dMultiplier + 0.0001
                    End If
                    pFeat = pFCursor.NextFeature
                Loop


            Next j
            ' dMultiplier starts at 1 and is divided by the number of requested IDs. Example:
            ' squarish shapes with sides from 10 to 30 give a ratio above 0.5 and a size of 10 +
            ' (30 - 10) / 2 = 20; long thin lines give 30 / 2 = 15 instead.
            If dMultiplier / pIDs.Count > 0.5 Then
                CalcDefaultIndexGridSize = (dMinExt + ((dMaxExt - dMinExt) / 2)) * 1 ' Float scale factor
            Else
                CalcDefaultIndexGridSize = (dMaxExt / 2) * 1 ' Float scale factor
            End If

        End If

    End Function

    ''' <summary>
    ''' Untyped helpers that compare with &lt; and &gt;. On a tie each returns its second argument,
    ''' and IIf evaluates both arguments.
    ''' </summary>
    Private Function Min(ByRef v1, ByRef v2)
        Min = IIf(v1 < v2, v1, v2)
    End Function

    Private Function Max(ByRef v1, ByRef v2)
        Max = IIf(v1 > v2, v1, v2)
    End Function

    ''' <summary>
    ''' Opens personal geodatabase sGDBName and compacts it when the workspace supports compaction
    ''' and reports that it can compact; otherwise it does nothing. Open errors raise to the caller.
    ''' </summary>
    Public Sub CompactGDB(ByRef sGDBName As String)
        Dim pWSF As IWorkspaceFactory
        Dim pAccessWS As IWorkspace
        Dim bCanCompact As Boolean

        pWSF = New AccessWorkspaceFactory
        pAccessWS = pWSF.OpenFromFile(sGDBName, 0)


        If TypeOf pAccessWS Is IDatabaseCompact Then
            Dim pCompact As IDatabaseCompact
            pCompact = pAccessWS
            bCanCompact = pCompact.CanCompact
            If bCanCompact Then
                pCompact.Compact()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports whether shapefile sFeatureClass exists in folder sWorkspace. Resume Next is enabled
    ''' only after the folder is opened, so errors from that open raise to the caller. After that, a
    ''' failed class open leaves pFeatureClass as Nothing and returns False.
    ''' </summary>
    Public Function ShapeFeatureExists(ByRef sWorkspace As String, ByRef sFeatureClass As String) As Boolean
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, pWorkspaceF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, pFWS As IFeatureWorkspace
        pWorkspaceF = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
        pWorkspace = pWorkspaceF.OpenFromFile(sWorkspace, 0)
        pFWS = pWorkspace  'Cast for access to feature class creation factory.
        On Error Resume Next
        pFeatureClass = pFWS.OpenFeatureClass(sFeatureClass)
        If pFeatureClass Is Nothing Then
            ShapeFeatureExists = False
        Else
            ShapeFeatureExists = True
        End If
        Exit Function
    End Function

End Module
