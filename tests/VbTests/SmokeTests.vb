Public Class SmokeTests
    <Fact>
    Public Sub EWayBillWithoutArgumentShowsMessage()
        Dim r = RunExe(Exe("001_EWayBillERP", "EWayBillERP"), Nothing)
        Assert.Equal(1, r.Boxes)
        Assert.Equal(0, r.ExitCode)
    End Sub
End Class
