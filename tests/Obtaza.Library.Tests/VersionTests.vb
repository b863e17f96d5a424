''' <summary>
''' Firmware versions as Connect reads them from the "?HS2" reply and checks them against the
''' versions a class supports.
''' </summary>
Public Class VersionTests

    <Fact>
    Public Sub VersionIsParsedBetweenDelimitersAndCompared()
        Dim V = cyneLin.Version.Parse("AI-5620 Software Version [3.14] (1)", "["c, "]"c)
        Assert.True(V = New cyneLin.Version(3, 14))
        Assert.True(V > New cyneLin.Version(3, 11))
        Assert.True(New cyneLin.Version(3, 2) < V)
        Assert.True(V >= cyneLin.Version.Parse("3.14"))
        Assert.Equal("Software Version 3.14", "Software Version " & V)
        Assert.True(Nothing < V)
    End Sub

    <Fact>
    Public Sub VersionWithoutDelimitersIsRefused()
        Assert.ThrowsAny(Of Exception)(Sub() cyneLin.Version.Parse("AI-5620 Software Version 3.14", "["c, "]"c))
    End Sub

End Class
