Imports System.IO

Namespace AppHost
''' <summary>
''' Answers the runtime's assembly-not-found requests by probing a chain of folders for name.dll and
''' loading the first match. RegisterResolver records the requesting assembly and attaches
''' Solve_assembly_not_found to the domain's AssemblyResolve event once. The handler reuses one
''' candidate path, replacing it at each step only while the previous candidate does not exist, and
''' a final existence check decides between loading it and returning Nothing.
''' </summary>
Module AssemblyResolver
    Private patch_assembly As System.Reflection.Assembly

    Private Function Get_program_files_dir() As String
        Dim Programs_dir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        ' A 32-bit process still probes the plain folder: "C:\Program Files (x86)" loses its last
        ' 6 characters and becomes "C:\Program Files".
        If Programs_dir Like "*(x86)" Then Programs_dir = Programs_dir.Substring(0, Programs_dir.Length - " (x86)".Length)
        Return Programs_dir
    End Function

    Private Function Solve_assembly_not_found(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        patch_assembly.GetReferencedAssemblies()

        Dim assemblyName As String
        assemblyName = args.Name.Split(","c)(0)

        ' Resource and satellite lookups are not served here; returning Nothing means this handler
        ' leaves them unresolved.
        If assemblyName.EndsWith(".resource") Then
            Return Nothing
        ElseIf assemblyName.EndsWith(".resources") Then
            Return Nothing
        End If

        'Look in executing parent folder
        Dim CurrentFolder As String
        ' Probing starts from the folder of the assembly holding this code, not from the process's
        ' working directory.
        CurrentFolder = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim SharedFolder As String
        SharedFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim Programs_dir As String
        Programs_dir = Get_program_files_dir()
        Dim AppData_dir As String
        AppData_dir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        '--SET Current_dll_path

        Dim Current_dll_path As String = Path.Combine(CurrentFolder, assemblyName + ".dll")
        If Not IO.File.Exists(Current_dll_path) Then
            Dim FileConfigPath As String
            FileConfigPath = Path.Combine(CurrentFolder, "Shared Files Locations.ini")
            If IO.File.Exists(FileConfigPath) Then
                Try
                    Dim fs As New FileStream(FileConfigPath, FileMode.Open, FileAccess.Read)
                    Dim sr As New StreamReader(fs)
                    Dim fileLocation As New List(Of String)
                    While Not sr.EndOfStream
                        Dim line As String
                        line = sr.ReadLine()
                        ' Lines are trimmed and lowercased before the placeholders are replaced,
                        ' so %ProgramData% in any letter case matches; the expanded text is then
                        ' tested as a folder.
                        line = line.Trim()
                        line = line.ToLower()
                        line = line.Replace("%programdata%", SharedFolder)
                        line = line.Replace("%programfile%", Programs_dir)
                        line = line.Replace("%appdata%", AppData_dir)
                        Try
                            If IO.Directory.Exists(line) Then
                                Current_dll_path = Path.Combine(line, assemblyName + ".dll")
                                ' The first listed folder that holds the dll wins; if none does,
                                ' the last tried candidate stays behind and fails the checks
                                ' below.
                                If IO.File.Exists(Current_dll_path) Then Exit While
                            End If
                        Catch
                        End Try
                    End While
                    fs.Close()
                Catch ex As Exception

                End Try
            End If
        End If

        '--CHECK commondata folder
        If Not IO.File.Exists(Current_dll_path) Then
            ' Each fallback replaces the candidate only while it still does not exist, so an
            ' earlier hit is kept.
            Current_dll_path = Path.Combine(SharedFolder, "FENROTOR World", "Shared Files", assemblyName + ".dll")
        End If

        '--CHECK Program Files folder
        If Not IO.File.Exists(Current_dll_path) Then
            Current_dll_path = Path.Combine(Get_program_files_dir(), "FENROTOR World", "Shared Files", assemblyName + ".dll")
        End If

        '--CHECK Folder above
        If Not IO.File.Exists(Current_dll_path) Then
            ' The parent of the add-in folder is probed, e.g. C:\Apps\Tool gives C:\Apps\Shared
            ' Files\name.dll.
            Current_dll_path = Path.Combine(System.IO.Path.GetDirectoryName(CurrentFolder), "Shared Files", assemblyName + ".dll")
        End If

        '--CHECK Same Folder
        If Not IO.File.Exists(Current_dll_path) Then Current_dll_path = Path.Combine(CurrentFolder, "Shared Files", assemblyName + ".dll")

        If Not IO.File.Exists(Current_dll_path) Then
            For Each F As String In SheetSetVBDotNet.LoadSharedDlls.ExtraFolders
                Current_dll_path = Path.Combine(F, assemblyName + ".dll")
                If IO.File.Exists(Current_dll_path) Then Exit For
            Next

        End If

        If IO.File.Exists(Current_dll_path) Then
            ' LoadFrom loads from the found path; returning Nothing tells the runtime this handler
            ' could not resolve the name.
            Return System.Reflection.Assembly.LoadFrom(Current_dll_path)
        Else
            Return Nothing
        End If

    End Function

    Private _resolver_is_enabled As Boolean
    ''' <summary>
    ''' Custom resolving Dlls that are located at SharedDLL folder in order to solve "Assembly not found" problem when using ObjectARX
    ''' </summary>
    ''' <param name="domain">Current Application Domain</param>
    ''' <param name="exe_assembly">The executable assembly.</param>
    ''' <remarks>
    ''' The codes will search in this order: Current Directory, the folders listed in Shared Files Locations.ini,
    ''' Common application data (C:\ProgramData), Program Files, the Shared Files folder above and inside the current folder,
    ''' finally the folders in ExtraFolders.
    ''' </remarks>
    Public Sub RegisterResolver(Optional ByVal domain As System.AppDomain = Nothing, Optional ByVal exe_assembly As System.Reflection.Assembly = Nothing)

        If domain Is Nothing Then domain = System.AppDomain.CurrentDomain

        If exe_assembly Is Nothing Then exe_assembly = System.Reflection.Assembly.GetExecutingAssembly()

        ' Replaced on every call, even after the handler is already attached.
        patch_assembly = exe_assembly

        ' The flag attaches the handler once; later calls, even with another domain, only update
        ' patch_assembly.
        If _resolver_is_enabled = False Then
            _resolver_is_enabled = True
            AddHandler domain.AssemblyResolve, New System.ResolveEventHandler(AddressOf Solve_assembly_not_found)

        End If

    End Sub
End Module
End Namespace
