Public Class Smoke
    <Fact>
    Public Sub Works()
        Assert.Equal(1, 1)
    End Sub
End Class
