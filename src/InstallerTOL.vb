Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets installer tools discover this class and call Install and Uninstall.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class InstallerTOL
  Inherits Installer
#Region " Component Designer generated code "

  'Installer overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overloads Overrides Sub Dispose( _
    ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Component Designer
  'It can be modified using the Component Designer.  Do not modify it
  'using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container()
  End Sub

#End Region

  Sub New()
    MyBase.New()

    'This call is required by the Component Designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' Registers the assembly's COM classes so the host application can create them.
  ''' </summary>
  Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
    ' Must first run the Installers in the base class.
    MyBase.Install(stateSaver)

    Dim regsrv As New System.Runtime.InteropServices.RegistrationServices
    ' SetCodeBase writes the assembly path into the registry, so COM can load the DLL from its
    ' install folder without the global assembly cache.
    regsrv.RegisterAssembly(Me.GetType().Assembly, Runtime.InteropServices.AssemblyRegistrationFlags.SetCodeBase)
  End Sub

  ''' <summary>
  ''' Removes the COM registration that Install added.
  ''' </summary>
  Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
    ' Must first run the Installers in the base class.
    MyBase.Uninstall(savedState)

    Dim regsrv As New System.Runtime.InteropServices.RegistrationServices
    regsrv.UnregisterAssembly(Me.GetType().Assembly)
  End Sub

End Class
