''' <summary>
''' Pins the version string that clsGen reports and the example prints at start.
''' </summary>
Public Class VersionTests
    <Fact>
    Public Sub VersionIs210()
        Assert.Equal("2.1.0", New clsGen().sVersione())
    End Sub
End Class
