' Runs the add-in inside the host process to check the load greeting, and calls the licence check
' directly against a library that refuses every request.
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports SheetSetVBDotNet
Imports Xunit

Public Class StartUpTests
    <Fact>
    Public Sub HostStartGreetsOnceWhenADrawingIsActive()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim start As New ProcessStartInfo(IO.Path.Combine(folder, "AutoCAD.exe"), """" & IO.Path.Combine(folder, "SheetSetVBDotNet.dll") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using host As Process = Process.Start(start)
            ' Reading to the end before WaitForExit keeps a full output pipe from stalling the
            ' child.
            Dim commandLine As String = host.StandardOutput.ReadToEnd()
            host.WaitForExit()
            Assert.Equal(0, host.ExitCode)
            ' Idle fires once without a drawing and twice with one, so a single match shows the
            ' greeting prints once.
            Assert.Equal(1, Regex.Matches(commandLine, " loaded\.").Count)
            Assert.Equal(1, Regex.Matches(commandLine, "Version: \d").Count)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceCheckStaysInForce()
        StartUp_Class_1.Init()
        ' Both start True so False proves each was written; trialOK is set only after the licence
        ' check fails.
        Dim licensed As Boolean = True, trialOK As Boolean = True
        StartUp_Class_1.CheckLicense(licensed, trialOK)
        Assert.False(licensed)
        Assert.False(trialOK)
    End Sub
End Class
