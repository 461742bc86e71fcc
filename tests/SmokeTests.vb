Public Class SmokeTests
    <Fact>
    Public Sub GlobalsHaveThreeDimensions()
        Assert.Equal(3, Ndim)
    End Sub
End Class
