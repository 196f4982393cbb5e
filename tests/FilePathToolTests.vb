Imports SheetSetVBDotNet
Imports SheetSetVBDotNet.FilePathTool
Imports Xunit

Public Class FilePathToolTests
    Private ReadOnly Proj As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "proj")).FullName
    Private ReadOnly Sheets As String = IO.Directory.CreateDirectory(IO.Path.Combine(Proj, "sheets")).FullName

    <Fact>
    Public Sub PathIsRelativeRules()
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
    Public Sub PrefixStyles()
        Assert.Equal(".", RelativePathPrefix(RelativePathFormat.Dot))
        Assert.Equal(".\", RelativePathPrefix(RelativePathFormat.DotSlash))
        Assert.Equal("..\", RelativePathPrefix(RelativePathFormat.DotDotSlash))
    End Sub

    <Fact>
    Public Sub RelativePrefixesClimbFromTheSheetSetFolder()
        Dim format As RelativePathFormat
        Assert.Equal(Proj & "\dwg\a.dwg", FixRelativePath2Abs("..\dwg\a.dwg", Sheets, format))
        Assert.Equal(RelativePathFormat.DotDotSlash, format)
        Assert.Equal(Sheets & "\dwg\a.dwg", FixRelativePath2Abs(".\dwg\a.dwg", Sheets))
        Assert.Equal(Proj & "\dwg\a.dwg", FixRelativePath2Abs(".\.\dwg\a.dwg", Sheets))
        Assert.Equal(IO.Path.GetDirectoryName(Proj) & "\dwg\a.dwg", FixRelativePath2Abs("...\dwg\a.dwg", Sheets, format))
        Assert.Equal(RelativePathFormat.Dot, format)
        Assert.Equal(Sheets & "\a.dwg", FixRelativePath2Abs("a.dwg", Sheets))
    End Sub

    <Fact>
    Public Sub MovedDrawingIsFoundUnderTheSheetSetFolder()
        IO.File.WriteAllText(IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(Proj, "dwg")).FullName, "a.dwg"), "")
        Assert.Equal(Proj & "\dwg\a.dwg", FixPath2Abs("\old\proj\dwg\a.dwg", Proj))
    End Sub
End Class
