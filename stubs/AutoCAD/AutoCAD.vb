' Stand-in for AutoCAD, the host program (a CAD system, not rebuilt here): only the members that the
' add-in calls, and a start that does the host's part of loading an add-in, as NETLOAD does.
' Editor.WriteMessage writes to the host's command line, here standard output.
Imports System.Reflection

Namespace Autodesk.AutoCAD.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        Public Sub WriteMessage(ByVal message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Public Shared Event Idle As EventHandler
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Friend Shared Sub RaiseIdle()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD
    ''' <summary>
    ''' Loads the add-in DLL named on the command line, creates its IExtensionApplication class and
    ''' calls Initialize, raises Idle with no drawing open, opens a drawing, raises Idle twice and
    ''' calls Terminate.
    ''' </summary>
    Public Module Host
        Public Sub Main(ByVal args As String())
            Dim addin As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
            Dim appType As Type = addin.GetTypes().First(Function(t) t.GetInterfaces().Contains(GetType(Runtime.IExtensionApplication)))
            Dim app = CType(Activator.CreateInstance(appType), Runtime.IExtensionApplication)
            app.Initialize()
            ApplicationServices.Core.Application.RaiseIdle()
            ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = New ApplicationServices.Document()
            ApplicationServices.Core.Application.RaiseIdle()
            ApplicationServices.Core.Application.RaiseIdle()
            app.Terminate()
        End Sub
    End Module
End Namespace
