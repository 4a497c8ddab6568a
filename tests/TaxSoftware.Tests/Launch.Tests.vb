Public Class LaunchTests
    <Fact>
    Public Sub Placeholder()
        Assert.True(True)
    End Sub
End Class
