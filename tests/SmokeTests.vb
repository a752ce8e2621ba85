Public Class SmokeTests
    <Fact>
    Public Sub FormIsCreated()
        Dim f As New TilesOnLine.frmTilesOnLine
        Assert.NotNull(f.cmdStopKachalka.Image)
        Assert.NotNull(TilesOnLine.My.Resources.Resources.select_by_polygon)
        f.Dispose()
    End Sub
End Class
