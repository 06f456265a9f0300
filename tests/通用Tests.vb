''' <summary>
''' Checks two helpers: NumberToTime writes seconds as two-digit hours, minutes and seconds, e.g.
''' 3723 as 01:02:03, and MakeSureDirectoryPathExists creates folders only up to the last backslash.
''' </summary>
Public Class 通用Tests
    <Fact>
    Public Sub NumberToTimePadsEachField()
        Assert.Equal("01:02:03", NumberToTime(3723))
        Assert.Equal("00:00:59", NumberToTime(59))
    End Sub

    <Fact>
    Public Sub MakeSureDirectoryPathExistsMakesFoldersUpToLastBackslash()
        Dim Root As String = "mk" & Now.Ticks
        MakeSureDirectoryPathExists(Root & "\a\b\name")
        Assert.Equal(1, PathFileExists(Root & "\a\b"))
        Assert.Equal(0, PathFileExists(Root & "\a\b\name"))
    End Sub
End Class
