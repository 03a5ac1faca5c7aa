Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub RunsUnderMono()
        Assert.Equal(3, Split("a,b,c", ",").Length)
    End Sub
End Class
