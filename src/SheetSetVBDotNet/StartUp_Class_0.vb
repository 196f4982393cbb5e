Imports Autodesk.AutoCAD.Runtime


Namespace SheetSetVBDotNet
''' <summary>
''' Host entry point for the add-in: Initialize attaches the assembly resolver before calling
''' StartUp_Class_1.Init, so any assembly load during Init already goes through the shared-folder
''' search; Terminate does nothing.
''' </summary>
Public Class StartUp_Class_0
    Implements IExtensionApplication

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        'Load additional DLL
        AppHost.AssemblyResolver.RegisterResolver()

        'Additional codes from other module 
        '(such as license start up and load message)
        StartUp_Class_1.Init()
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
        'NOTE:
        'Shutdown or terminate processing can be done here
        'to release AutoCAD resources if desired
    End Sub

End Class
End Namespace
