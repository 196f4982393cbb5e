' Checks the assembly-resolve hook that finds shared DLLs outside the add-in folder: it is patched
' onto the test domain, then assemblies saved to temporary folders are loaded by name to see which
' folder serves them and in what order sources are searched.
Imports System.Reflection
Imports System.Reflection.Emit
Imports SheetSetVBDotNet
Imports Xunit

Public Class SharedDllsTests
    Private Shared ReadOnly AddInFolder As String = IO.Path.GetDirectoryName(GetType(LoadSharedDlls).Assembly.Location)

    Public Sub New()
        ' Runs before every test, as xUnit makes a new instance per test.
        LoadSharedDlls.Patch(AppDomain.CurrentDomain, GetType(LoadSharedDlls).Assembly)
    End Sub

    ' Writes an empty assembly called name into a new temporary folder, lowercase as the ini needs.
    Private Shared Function SaveAssembly(ByVal name As String) As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(name), AssemblyBuilderAccess.Save, folder)
        builder.DefineDynamicModule(name, name & ".dll")
        builder.Save(name & ".dll")
        Return folder
    End Function

    Private Shared Function LoadByFullName(ByVal name As String) As Assembly
        Return Assembly.Load(name & ", Version=0.0.0.0, Culture=neutral, PublicKeyToken=null")
    End Function

    <Fact>
    Public Sub ExtraFoldersServeAnAssemblyNotBesideTheAddIn()
        Dim folder As String = SaveAssembly("ProbeExtra")
        ' ExtraFolders is shared and grows across tests, so each test uses its own assembly name.
        LoadSharedDlls.ExtraFolders.Add(folder)
        Assert.Equal(IO.Path.Combine(folder, "ProbeExtra.dll"), LoadByFullName("ProbeExtra").Location)
        Dim simple As String = SaveAssembly("ProbeSimple")
        LoadSharedDlls.ExtraFolders.Add(simple)
        Assert.Equal(IO.Path.Combine(simple, "ProbeSimple.dll"), Assembly.Load("ProbeSimple").Location)
    End Sub

    <Fact>
    Public Sub IniFolderComesBeforeExtraFolders()
        Dim listed As String = SaveAssembly("ProbeIni")
        LoadSharedDlls.ExtraFolders.Add(SaveAssembly("ProbeIni"))
        Dim ini As String = IO.Path.Combine(AddInFolder, "Shared Files Locations.ini")
        ' The spaces check that entries are trimmed; the listed folder wins over the extra folder
        ' holding a same-named copy.
        IO.File.WriteAllLines(ini, {"  " & listed & "  "})
        Try
            Assert.Equal(IO.Path.Combine(listed, "ProbeIni.dll"), LoadByFullName("ProbeIni").Location)
        Finally
            ' Deleted so later tests see no ini file.
            IO.File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub ResourceNamesAreNotResolved()
        LoadSharedDlls.ExtraFolders.Add(SaveAssembly("Probe.resources"))
        ' A .resources name is refused even though a matching file sits in an extra folder.
        Assert.Throws(Of IO.FileNotFoundException)(Function() LoadByFullName("Probe.resources"))
    End Sub
End Class
