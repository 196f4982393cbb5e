' Checks the helpers that move sheet-set file references between absolute and relative forms,
' using a real proj\sheets folder pair under a random temporary folder so results compare against
' concrete paths.
Imports SheetSetVBDotNet
Imports SheetSetVBDotNet.FilePathTool
Imports Xunit

Public Class FilePathToolTests
    Private ReadOnly Proj As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "proj")).FullName
    Private ReadOnly Sheets As String = IO.Directory.CreateDirectory(IO.Path.Combine(Proj, "sheets")).FullName

    <Fact>
    Public Sub PathIsRelativeRules()
        ' Only a dot prefix or a folder name followed by a separator counts as relative; a bare
        ' name like "a", UNC and drive-rooted paths do not.
        Assert.False(PathIsRelative(""))
        Assert.False(PathIsRelative("a"))
        Assert.False(PathIsRelative("\\server\share\a.dwg"))
        Assert.False(PathIsRelative("C:\proj\a.dwg"))
        Assert.True(PathIsRelative(".\a.dwg"))
        Assert.True(PathIsRelative("..\dwg\a.dwg"))
        Assert.True(PathIsRelative("dwg\a.dwg"))
    End Sub

    <Fact>
    Public Sub RelativeInputComesBackAsIs()
        Assert.Equal("..\dwg\a.dwg", FixPath2Relative("..\dwg\a.dwg", Sheets, RelativePathFormat.DotDotSlash))
    End Sub

    <Fact>
    Public Sub AbsolutePathTurnsRelativeToTheHomeFolder()
        ' Here "C:\proj" is a folder under the working folder, as it is on the drive under Windows.
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(Proj)
        Try
            IO.Directory.CreateDirectory("C:\proj")
            Assert.Equal(".\dwg\a.dwg", FixPath2Relative("C:\proj\dwg\a.dwg", "C:\proj"))
            ' A sibling of the home folder climbs one level with "..\", while a path under it gets
            ' ".\".
            Assert.Equal("..\proj2\a.dwg", FixPath2Relative("C:\proj2\a.dwg", "C:\proj"))
        Finally
            ' The working folder is process-wide, so it is restored even when an assertion fails.
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    <Fact>
    Public Sub PrefixStyles()
        Assert.Equal(".", RelativePathPrefix(RelativePathFormat.Dot))
        Assert.Equal(".\", RelativePathPrefix(RelativePathFormat.DotSlash))
        Assert.Equal("..\", RelativePathPrefix(RelativePathFormat.DotDotSlash))
    End Sub

    <Fact>
    Public Sub RelativePrefixesClimbFromTheSheetSetFolder()
        Dim format As RelativePathFormat
        ' With Sheets = <temp>\proj\sheets, "..\dwg\a.dwg" climbs one level to
        ' <temp>\proj\dwg\a.dwg and reports DotDotSlash through the ByRef argument.
        Assert.Equal(Proj & "\dwg\a.dwg", FixRelativePath2Abs("..\dwg\a.dwg", Sheets, format))
        Assert.Equal(RelativePathFormat.DotDotSlash, format)
        Assert.Equal(Sheets & "\dwg\a.dwg", FixRelativePath2Abs(".\dwg\a.dwg", Sheets))
        ' Each extra ".\" climbs one more level, and "...\" climbs two, reported as Dot; a name
        ' with no prefix is joined to Sheets.
        Assert.Equal(Proj & "\dwg\a.dwg", FixRelativePath2Abs(".\.\dwg\a.dwg", Sheets))
        Assert.Equal(IO.Path.GetDirectoryName(Proj) & "\dwg\a.dwg", FixRelativePath2Abs("...\dwg\a.dwg", Sheets, format))
        Assert.Equal(RelativePathFormat.Dot, format)
        Assert.Equal(Sheets & "\a.dwg", FixRelativePath2Abs("a.dwg", Sheets))
    End Sub

    <Fact>
    Public Sub MovedDrawingIsFoundUnderTheSheetSetFolder()
        IO.File.WriteAllText(IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(Proj, "dwg")).FullName, "a.dwg"), "")
        ' The old absolute path does not exist, but the same tail under the home folder does, so
        ' the moved drawing is found there.
        Assert.Equal(Proj & "\dwg\a.dwg", FixPath2Abs("\old\proj\dwg\a.dwg", Proj))
        Dim sheetSet As String = IO.Path.Combine(Sheets, "Job.dst")
        IO.File.WriteAllText(sheetSet, "")
        ' A sheet-set file as home resolves from its folder, and the result comes back although
        ' b.dwg was never created.
        Assert.Equal(Proj & "\dwg\b.dwg", FixPath2Abs("..\dwg\b.dwg", sheetSet))
    End Sub
End Class
