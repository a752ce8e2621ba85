Public Class SmokeTests
    <Fact>
    Public Sub DialogsAnswered()
        Using d As New Dialogs
            d.Expect("hello", "No")
            Assert.Equal(MsgBoxResult.No, MsgBox("hello there", MsgBoxStyle.YesNo))
        End Using
    End Sub
End Class
