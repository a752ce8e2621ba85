' Designer-generated half of an ArcMap tool form. It holds references to the ArcMap application,
' document, map and active view, plus event sources for the map, its screen display and display
' transformation. It also keeps tile-layer and metadata arrays, cache and startup paths, and
' output raster settings. The constructor builds the base Form and then its controls; Dispose
' releases the designer's component container before the base form's resources.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.xml
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmTilesOnLine
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' The base Form must be constructed before InitializeComponent adds controls to it.
        MyBase.New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Disposing is False on the finalizer path, where managed members such as components must
        ' not be touched.
        If Disposing Then
            ' components stays Nothing when the designer created no non-visual components, so it
            ' is checked before disposal.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs on both the explicit and finalizer paths so the base form always frees its own
        ' resources.
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public bFormClosed As Boolean

    Dim pApp As IApplication 'ESRI.ArcGIS.Framework.IApplication
    Dim pMxDoc As IMxDocument 'ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim pMap As IMap 'ESRI.ArcGIS.Carto.IMap
    Dim pAV As IActiveView 'ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Because these fields are WithEvents, assigning an object attaches their Handles-clause
    ''' handlers and assigning Nothing detaches them.
    ''' </summary>
    Dim WithEvents DisplayTransformEvents As DisplayTransformation
    Dim WithEvents pDisplayEvents As ScreenDisplay
    Dim bFinishedDisplay As Boolean
    Dim WithEvents pAVEvents As Map
    Dim iZoom As Short
    ''' <summary>
    ''' Dynamic array; it holds no elements until it is ReDim-ed.
    ''' </summary>
    Dim aScales() As Double
    Dim dPrivScale As Double
    Dim aRCTileLayer() As clsRCTileLayer
    Dim aMeta2() As clsMapMetaData
    Dim RootDocPath As String
    Dim CashDir As String
    Dim StartUpDir As String
    Dim IsInitializing As Boolean
    Dim pTilesTable As clsTilesTable
    Private s_OutRaster As String
    Private s_OutPath As String
    Private s_Extension As String
    Private s_Format As String
    Private m_pOutWs As IWorkspace
    Private WithEvents ToolEnvelope As clsToolEnvelope
    Dim pCommandItem As ICommandItem
    Dim pUserEnvelope As IEnvelope

    ''' <summary>
    ''' Public counter that starts at zero.
    ''' </summary>
    Public iDownloadersCount As Integer = 0
    Public sMsg As String

    Private Const c_sModuleFileName As String = "frmTilesOnLine.frm"
    ''' <summary>
    ''' The ANSI entry point ShellExecuteA is declared, so String arguments are marshaled as ANSI; a
    ''' return value greater than 32 means success.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias _
                               "ShellExecuteA" (ByVal hWnd As Integer, _
                               ByVal lpOperation As String, ByVal lpFile As String, _
                               ByVal lpParameters As String, ByVal lpDirectory _
                               As String, ByVal nShowCmd As Integer) As Integer
    ''' <summary>
    ''' Win32 show command that activates and displays the window at its normal size and position.
    ''' </summary>
    Private Const SW_SHOWNORMAL As Short = 1

    ''' <summary>
    ''' Tiles default to coming from both the cache and the internet.
    ''' </summary>
    Public eTilesSource As TilesSource = TilesSource.CashAndInternet

    Public WithEvents mnuPinWindow As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHide As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSep0 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuMercatorWGS84 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuMercatorSphereEsri As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuMercatorSphereWeb As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSep As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuEditIni As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSet As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents mnuMercatorAuxilarySphere As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdSaveProxySettings As System.Windows.Forms.Button
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
End Class
