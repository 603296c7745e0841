Imports Xunit

Public Class SmokeTest
    <Fact>
    Public Sub RuntimeRuns()
        Assert.Equal("net48", If(GetType(Object).Assembly.ImageRuntimeVersion.StartsWith("v4"), "net48", "other"))
    End Sub
End Class
