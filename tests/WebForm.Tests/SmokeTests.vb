Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub BothPartsAnswerMaintenance()
        For Each part In {Site.WebForm(), Site.Manager()}
            Assert.Contains("メンテナンス", part.Get("/Home/Maintenance"))
            Assert.Equal(Net.HttpStatusCode.OK, part.Status)
        Next
    End Sub
End Class
