Public Class UpdateTests
    <Fact>
    Public Sub CompareVersionsComparesThreeNumericParts()
        Assert.Equal(-1, ModUpdate.CompareVersions("1.0.9", "1.1.0"))
        Assert.Equal(1, ModUpdate.CompareVersions("2.0", "1.9.9"))
        Assert.Equal(0, ModUpdate.CompareVersions("1.2", "1.2.0.7"))
        Assert.Equal(0, ModUpdate.CompareVersions("1.x.0", "1.0"))
    End Sub
End Class
