''' <summary>
''' The About box: the program's name and version.
''' </summary>
Friend Class frmAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblAbout As New Label
    Friend WithEvents cmdOK As New Button

    Public Sub New()
        MyBase.New()
        ' Title, name and version come from the assembly's attributes through My.Application.Info,
        ' so the box follows the built version.
        Me.Text = "О программе " & My.Application.Info.Title
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New Size(300, 110)
        lblAbout.SetBounds(12, 12, 276, 50)
        lblAbout.Text = My.Application.Info.Title & vbCrLf & "Версия " & My.Application.Info.Version.ToString
        cmdOK.SetBounds(213, 75, 75, 23)
        cmdOK.Text = "OK"
        ' With this result the button closes the box when it is shown with ShowDialog.
        ' AcceptButton lets Enter do the same.
        cmdOK.DialogResult = DialogResult.OK
        Me.AcceptButton = cmdOK
        Me.Controls.AddRange(New Control() {lblAbout, cmdOK})
    End Sub

End Class
