Imports System.Windows.Forms

Namespace SheetSetVBDotNet
''' <summary>
''' Public shared door to the assembly resolver: Patch passes its domain and assembly straight to
''' AppHost.AssemblyResolver.RegisterResolver, and ExtraFolders holds folders that the resolver
''' tries after every fixed location.
''' </summary>
Public Class LoadSharedDlls
    ''' <summary>
    ''' Read on every resolve, so folders added after registration still count; each entry is tried
    ''' as folder plus name plus .dll.
    ''' </summary>
    Public Shared ExtraFolders As New List(Of String)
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
    Public Shared Sub Patch(ByVal domain As System.AppDomain, ByVal exe_assembly As System.Reflection.Assembly)
        AppHost.AssemblyResolver.RegisterResolver(domain, exe_assembly)
    End Sub
End Class
End Namespace
