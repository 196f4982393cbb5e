' Stand-in for the Toolbox component library, which is not to be had here: it holds only the member
' that the add-in calls. Activate takes the key and unlocks nothing.
Namespace Toolbox
    Public Class Commons1
        Public Shared Sub Activate(ByVal key As String)
        End Sub
    End Class
End Namespace
