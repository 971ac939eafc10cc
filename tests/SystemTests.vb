''' <summary>
''' Checks the shared helpers of STLibrary.System one at a time, each test calling them directly
''' without any list or metadata object. RunAndWait leaves the command's standard output in
''' RunAndWaitOutput and empties it before each run, so a silent command leaves "". The path helpers
''' split only at the last backslash and the last dot, which gives a.tar and gz for a.tar.gz, and a
''' dot in a folder name gives no extension. The type checks compare case-sensitively against the
''' upper-case arrays, so "jpg" fails.
''' </summary>
Public Class SystemTests

    <Fact>
    Sub RunAndWait_ClearsThenHoldsTheCommandsOutput()
        RunAndWait("/bin/echo", "hello")
        Assert.Equal("hello" & vbLf, RunAndWaitOutput)
        RunAndWait("/bin/true", "")
        Assert.Equal("", RunAndWaitOutput)
    End Sub

    <Fact>
    Sub PathDiff_StripsTheFirstFilesFolderOnlyWhereTheSecondHasIt()
        Assert.Equal({"a.txt", "b.txt", "C:\X\"}, PathDiff("C:\X\a.txt", "C:\X\b.txt"))
        Assert.Equal({"a.txt", "D:\b.txt", "C:\X\"}, PathDiff("C:\X\a.txt", "D:\b.txt"))
    End Sub

    <Fact>
    Sub FileName_Path_And_Extension_SplitAtTheLastBackslashAndDot()
        Assert.Equal("a.tar", GetFileName("C:\X\a.tar.gz"))
        Assert.Equal("README", GetFileName("C:\X.d\README"))
        Assert.Equal("C:\X\", GetFilePath("C:\X\a.tar.gz"))
        Assert.Equal("gz", GetFileExtension("C:\X\a.tar.gz"))
        Assert.Equal("", GetFileExtension("C:\X.d\README"))
    End Sub

    <Fact>
    Sub GetTempFile_MakesTheSubfolderButNotTheFile()
        Dim folder = "stfile-" & Guid.NewGuid().ToString()
        Dim tempFile = GetTempFile("txt", folder)
        Assert.True(Directory.Exists(Path.Combine(Path.GetTempPath(), folder)))
        Assert.False(File.Exists(tempFile))
        Assert.EndsWith(".txt", tempFile)
    End Sub

    <Fact>
    Sub IsFileType_MatchesUpperCaseExtensionsOfItsOwnKind()
        Assert.True(IsFileTypeAudio("MP3"))
        Assert.True(IsFileTypePhoto("JPG"))
        Assert.True(IsFileTypeDocument("PDF"))
        Assert.False(IsFileTypeAudio("JPG"))
        Assert.False(IsFileTypePhoto("jpg"))
        Assert.False(IsFileTypeDocument("MP3"))
    End Sub

End Class
