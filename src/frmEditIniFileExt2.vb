''' <summary>
''' Editor of the settings file: its text, saved back to the same path.
''' </summary>
Friend Class frmEditIniFileExt2
    Inherits System.Windows.Forms.Form

    ''' <summary>Set by the caller when the form is opened from code rather than on its own.</summary>
    Public bLoadFromCode As Boolean
    ''' <summary>
    ''' Path that Save writes to. Only SetIniPath sets it, so it must be called before Save is
    ''' clicked.
    ''' </summary>
    Private sIniPath As String

    Friend WithEvents txtIni As New TextBox
    Friend WithEvents cmdSave As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New()
        MyBase.New()
        Me.Text = "Редактор INI"
        Me.ClientSize = New Size(600, 440)
        txtIni.Multiline = True
        txtIni.ScrollBars = ScrollBars.Both
        txtIni.WordWrap = False
        txtIni.SetBounds(8, 8, 584, 390)
        txtIni.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        cmdSave.SetBounds(436, 408, 75, 23)
        cmdSave.Text = "Сохранить"
        cmdCancel.SetBounds(517, 408, 75, 23)
        cmdCancel.Text = "Отмена"
        ' When the form is shown with ShowDialog, this button closes it with Cancel and writes
        ' nothing. CancelButton makes Escape do the same.
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.CancelButton = cmdCancel
        Me.Controls.AddRange(New Control() {txtIni, cmdSave, cmdCancel})
    End Sub

    ''' <summary>
    ''' Call this before showing the form. A missing file leaves the box empty, and Save then
    ''' creates the file at this path.
    ''' </summary>
    Public Sub SetIniPath(ByVal sPath As String)
        sIniPath = sPath
        Me.Text = "Редактор INI - " & sPath
        If System.IO.File.Exists(sPath) Then txtIni.Text = System.IO.File.ReadAllText(sPath)
    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click
        ' Replaces the whole file with the box's text. The OK result then closes a form shown with
        ' ShowDialog.
        System.IO.File.WriteAllText(sIniPath, txtIni.Text)
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
