Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The ArcMap command that opens the TilesOnLine window. ArcMap finds it in its command category,
''' where it registers itself when InstallerTOL registers the assembly for COM.
''' </summary>
<ComVisible(True), Guid("5c3d1a52-7f0e-4b8e-9a61-2d4e8b7c9f10"), ProgId("TilesOnLine.clsTilesOnLineCommand")> _
Public NotInheritable Class clsTilesOnLineCommand
    Implements ICommand

    Private m_pApp As IApplication
    Private m_frm As frmTilesOnLine

    <ComRegisterFunction(), ComVisible(False)> _
    Private Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Private Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public ReadOnly Property Caption() As String Implements ICommand.Caption
        Get
            Return "TilesOnLine"
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        m_pApp = hook
    End Sub

    ''' <summary>
    ''' Shift and Alt held while clicking are passed to Init, which then merges or rebuilds the
    ''' maps from the catalogs. A hidden window is shown again as it is.
    ''' </summary>
    Public Sub OnClick() Implements ICommand.OnClick
        If m_frm Is Nothing OrElse m_frm.bFormClosed OrElse m_frm.IsDisposed Then
            m_frm = New frmTilesOnLine
            m_frm.Init(m_pApp, Control.ModifierKeys)
            m_frm.RestoreLayersConnection()
        End If
        m_frm.Show()
    End Sub

End Class
