' Exercises the DST/XML conversion functions through files in a fresh temporary folder, checking
' decoded text, a byte-for-byte round trip guarded by a .dbl lock file, and the error strings for
' bad paths. An empty string return means success; any other return is the error message.
Imports SheetSetVBDotNet
Imports Xunit

Public Class DSTvsXMLTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder and
    ''' Job.dst or Job.xml never carry over.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private ReadOnly Dst As String = IO.Path.Combine(Folder, "Job.dst")
    Private ReadOnly Xml As String = IO.Path.Combine(Folder, "Job.xml")

    <Fact>
    Public Sub DstDecodesToXml()
        IO.File.WriteAllBytes(Dst, New Byte() {208, 205, 20, 227, 224})
        Assert.Equal("", DSTtoXML(Dst, Xml))
        Assert.Equal("<?xml", IO.File.ReadAllText(Xml))
    End Sub

    <Fact>
    Public Sub XmlEncodesToDstUnderALockAndBack()
        ' All 256 byte values, so the round trip must keep arbitrary bytes, not just text.
        Dim original As Byte() = Enumerable.Range(0, 256).Select(Function(b) CByte(b)).ToArray()
        IO.File.WriteAllBytes(Xml, original)
        Dim lock As String = UnlockDstFile(Dst)
        Assert.Equal(IO.Path.Combine(Folder, "Job.dbl"), lock)
        Dim holder As String = IO.File.ReadAllText(lock)
        Assert.Contains("UserName=" & Environment.UserName, holder)
        Assert.Contains("Machine=" & Environment.MachineName, holder)

        Assert.Equal("", XMLtoDST(Xml, Dst))
        ' Encoding back removes the lock that UnlockDstFile created.
        Assert.False(IO.File.Exists(lock))
        IO.File.Delete(Xml)
        Assert.Equal("", DSTtoXML(Dst, Xml))
        Assert.Equal(original, IO.File.ReadAllBytes(Xml))
    End Sub

    <Fact>
    Public Sub ConversionsRefuseSamePathsAndMissingSource()
        Assert.Equal("The files must be different", DSTtoXML(Dst, Dst))
        ' Dst was never written in this test's folder, so the missing-source check fires once the
        ' paths differ.
        Assert.Equal(Dst & " does not exist", DSTtoXML(Dst, Xml))
        Assert.Equal("2 file paths must be different", XMLtoDST(Xml, Xml))
        Assert.Equal(Xml & " does not exist", XMLtoDST(Xml, Dst))
    End Sub

    <Fact>
    Public Sub ConvertDstWritesXmlBesideItAndLeavesNoLock()
        IO.File.WriteAllBytes(Dst, New Byte() {208, 205, 20, 227, 224})
        Dim msg As String = ""
        Assert.True(ConvertDST(Dst, msg))
        Assert.Equal("<?xml", IO.File.ReadAllText(Xml))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "Job.dbl")))

        Dim missing As String = IO.Path.Combine(Folder, "Missing.dst")
        Assert.False(ConvertDST(missing, msg))
        Assert.Equal("The following file doesn't exist: " & missing, msg)
    End Sub
End Class
