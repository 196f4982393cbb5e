Imports FENROTOR_World
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Core

Namespace SheetSetVBDotNet
''' <summary>
''' Runs the add-in's startup work: Init activates the toolbox, builds the shared license object
''' with a 30-day trial and hooks the host's Idle event so that a load message is printed once a
''' drawing is open. CheckLicense reads mLicense, so Init must have run first.
''' </summary>
Public Class StartUp_Class_1
    Public Shared mLicense As FENROTOR_World.License

    Public Shared Sub Init()
        Toolbox.Commons1.Activate("<TOOLBOX-LICENSE-KEY>")

        ' Idle fires repeatedly; the handler does nothing until a document is active.
        AddHandler Core.Application.Idle, AddressOf Try_AddFENROTORLogo

        mLicense = FENROTOR_World.License.NewLicense(New LicenseOptions() With {
                       .ProductName = GetAssemblyInfo.ProductName,
                       .ProductVersion = GetAssemblyInfo.Version,
                       .iCode = "<LICENSE-ICODE>",
                       .AppPath = My.Application.Info.DirectoryPath,
                       .SpecialKey = "<LICENSE-SPECIAL-KEY>",
                       .TrialMode = FENROTOR_World.License.TrialMode.Day,
                       .TrialLimit = 30
                       }, "<TOOLBOX-LICENSE-KEY>")

    End Sub


    Public Shared Sub Terminate()
      
    End Sub

    Private Shared Sub Try_AddFENROTORLogo(sender As Object, e As EventArgs)
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        If doc IsNot Nothing Then
            Try
                ' Static keeps the flag across calls, and with RemoveHandler the message prints
                ' once; if writing throws first, the handler stays attached and retries on the
                ' next Idle.
                Static bAdded As Boolean = False
                If bAdded = False Then
                    ' Print a Success Message to the AutoCAD prompt:
                    Dim ed As Autodesk.AutoCAD.EditorInput.Editor = doc.Editor
                    ed.WriteMessage("FENROTOR Sheet Set Creator by FENROTOR World Inc. loaded.")
                    ed.WriteMessage(vbCrLf & "Version: " & My.Application.Info.Version.ToString() & vbCrLf)

                    RemoveHandler Core.Application.Idle, AddressOf Try_AddFENROTORLogo

                    bAdded = True
                End If
            Catch ex As System.Exception
            End Try
        End If
    End Sub

    Friend Shared Sub CheckLicense(ByRef bCheckLicense As Boolean,
                            ByRef bCheckTrial As Boolean)
        ' Each check is true only when the library's result equals LicensedResult; the trial is
        ' checked only when not licensed, otherwise bCheckTrial keeps the caller's value.
        bCheckLicense = mLicense.Licensed(False, False, True) = LicensedResult()
        If Not bCheckLicense Then
            bCheckTrial = mLicense.TrialOK(0, False) = LicensedResult()
        End If
    End Sub

    Private Shared Function LicensedResult() As String
        Return "<LICENSED-RESULT>"
    End Function

    Friend Shared Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        ' Builds a new AssemblyInfo over this assembly on each call.
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function


End Class
End Namespace
