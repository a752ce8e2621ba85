' Stand-in for ESRI.ArcGIS.CatalogUI: declares the types and members that TilesOnLine uses.
' GxDialog stands in for ArcMap's catalog save dialog: a small form with a path box and OK/Cancel.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect As Boolean
        Property Title As String
        Property Name As String
        ReadOnly Property FinalLocation As IGxObject
        ReadOnly Property ReplacingObject As Boolean
        Function DoModalSave(parentWindow As Integer) As Boolean
    End Interface

    Public Interface IGxObjectFilterCollection
        Sub AddFilter(filter As IGxObjectFilter, DefaultFilter As Boolean)
    End Interface

    Public Class GxDialog
        Implements IGxDialog, IGxObjectFilterCollection
        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property Title As String Implements IGxDialog.Title
        Public Property Name As String Implements IGxDialog.Name
        Public Property FinalLocation As IGxObject Implements IGxDialog.FinalLocation
        Public Property ReplacingObject As Boolean Implements IGxDialog.ReplacingObject

        ''' <summary>The dialog lists nothing, so there is nothing to filter: the typed path is taken as it is.</summary>
        Public Sub AddFilter(filter As IGxObjectFilter, DefaultFilter As Boolean) Implements IGxObjectFilterCollection.AddFilter
        End Sub

        ''' <summary>
        ''' Shows a modal form titled Title with a path box (holding Name) and OK/Cancel. On OK, Name becomes the
        ''' path's file name, FinalLocation its folder and ReplacingObject whether the file exists already.
        ''' </summary>
        Public Function DoModalSave(parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            Using f As New System.Windows.Forms.Form With {.Text = Title, .ClientSize = New System.Drawing.Size(400, 70),
                    .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False,
                    .ShowInTaskbar = False, .StartPosition = System.Windows.Forms.FormStartPosition.CenterParent}
                Dim box As New System.Windows.Forms.TextBox With {.Text = Name, .Location = New System.Drawing.Point(8, 8), .Width = 384}
                Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(236, 38), .DialogResult = System.Windows.Forms.DialogResult.OK}
                Dim cancel As New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(317, 38), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
                f.Controls.AddRange({box, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                If f.ShowDialog(System.Windows.Forms.Control.FromHandle(New IntPtr(parentWindow))) <> System.Windows.Forms.DialogResult.OK Then Return False
                Dim path As String = IO.Path.GetFullPath(box.Text.Trim())
                Name = IO.Path.GetFileName(path)
                FinalLocation = New GxFolder(IO.Path.GetDirectoryName(path))
                ReplacingObject = IO.File.Exists(path)
                Return True
            End Using
        End Function
    End Class

    Public Class GxDialogClass
        Inherits GxDialog
    End Class

End Namespace
