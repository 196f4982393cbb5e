Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Namespace SheetSetVBDotNet
''' <summary>
''' Converts sheet set .dst files to XML and back through a byte substitution table, and guards
''' writes with a .dbl lock file beside the .dst. DSTtoXML and XMLtoDST fill Lookup on first use and
''' return an empty string on success or an error message. XMLtoDST takes the lock through
''' UnlockDstFile before writing and deletes it afterwards, while ConvertDST holds its own lock
''' around DSTtoXML and reports through a ByRef message and a Boolean.
''' </summary>
Public Module DSTvsXML
    ''' <summary>
    ''' Indexed by source byte in the forward conversion and searched by value in the reverse one.
    ''' </summary>
    Private Lookup As Byte()
    Public Sub InitLookup()
        Lookup = {140, 139, 142, 141, 136, 135, 138, 137, 132, 131, 134, 133, 128, 127, 130, 129, 124, 123, 126, 125, 120,
         119, 122, 121, 116, 115, 118, 117, 112, 111, 114, 113, 172, 171, 174, 173, 168, 167, 170, 169, 164,
         163, 166, 165, 160, 159, 162, 161, 156, 155, 158, 157, 152, 151, 154, 153, 148, 147, 150, 149, 144, 143, 146, 145,
         204, 203, 206, 205, 200, 199, 202, 201, 196, 195, 198, 197, 192, 191, 194, 193, 188, 187, 190, 189, 184, 183, 186, 185,
         180, 179, 182, 181, 176, 175, 178, 177, 236, 235, 238, 237, 232, 231, 234, 233, 228, 227, 230, 229, 224, 223, 226, 225,
         220, 219, 222, 221, 216, 215, 218, 217, 212, 211, 214, 213, 208, 207, 210, 209, 12, 11, 14, 13, 8, 7, 10, 9, 4, 3, 6, 5, 0,
         255, 2, 1, 252, 251, 254, 253, 248, 247, 250, 249, 244, 243, 246, 245, 240, 239, 242, 241, 44, 43, 46, 45, 40, 39, 42, 41, 36,
         35, 38, 37, 32, 31, 34, 33, 28, 27, 30, 29, 24, 23, 26, 25, 20, 19, 22, 21, 16, 15, 18, 17, 76, 75, 78, 77, 72, 71, 74, 73, 68,
         67, 70, 69, 64, 63, 66, 65, 60, 59, 62, 61, 56, 55, 58, 57, 52, 51, 54, 53, 48, 47, 50, 49, 108, 107, 110, 109, 104, 103, 106,
         105, 100, 99, 102, 101, 96, 95, 98, 97, 92, 91, 94, 93, 88, 87, 90, 89, 84, 83, 86, 85, 80, 79, 82, 81}
    End Sub

    Public Function DSTtoXML(ByVal sDST As String, ByVal sXML As String) As String

        If Lookup Is Nothing Then InitLookup()
        Try
            If sDST = sXML Then
                DSTtoXML = "The files must be different"
                Exit Function
            End If

            If Not File.Exists(sDST) Then
                DSTtoXML = sDST & " does not exist"
                Exit Function
            End If

            If File.Exists(sXML) Then File.Delete(sXML)

            Dim s() As Byte = File.ReadAllBytes(sDST)

            For I As Integer = 0 To s.Length - 1
                ' Each byte is replaced in place by the table entry at its own value, so the
                ' output has exactly the input's length.
                s(I) = Lookup(s(I))
            Next

            File.WriteAllBytes(sXML, s)
        Catch ex As Exception
            ' Exceptions become the returned message, so callers test for a non-empty string
            ' rather than catching.
            DSTtoXML = ex.Message
            Exit Function
        End Try

        Return ""

    End Function

    Public Function XMLtoDST(ByVal sXML As String, ByVal sDST As String) As String

        If Lookup Is Nothing Then InitLookup()
        Dim DblPath As String = ""
        Try
            ' The lock is taken before the path checks; if another user holds it, UnlockDstFile
            ' throws and the catch below returns its message.
            DblPath = UnlockDstFile(sDST)
            If sDST = sXML Then
                XMLtoDST = "2 file paths must be different"
                Exit Function
            End If

            If Not File.Exists(sXML) Then
                XMLtoDST = sXML & " does not exist"
                Exit Function
            End If

            If File.Exists(sDST) Then
                File.Delete(sDST)
                If File.Exists(sDST) Then
                    XMLtoDST = "The Sheet Set file is locked. No changes where saved."
                    Exit Function
                End If
            End If

            Dim s() As Byte = File.ReadAllBytes(sXML)

            For I As Integer = 0 To s.Length - 1
                ' Reverse lookup: scans entries 0 to 255 for the first whose value equals the byte
                ' and writes that index.
                For J As Integer = 0 To 255
                    If Lookup(J) = s(I) Then
                        s(I) = CByte(J)
                        Exit For
                    End If
                Next
            Next

            File.WriteAllBytes(sDST, s)
        Catch ex As Exception
            XMLtoDST = ex.Message
            Exit Function
        Finally
            ' The lock taken here is removed on every path, written or refused.
            If DblPath <> "" Then File.Delete(DblPath) 'DEL LOCK FILE
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Lock path is the .dst's folder and base name with .dbl, e.g. C:\Sets\Job.dst gives
    ''' C:\Sets\Job.dbl; a stale lock is cleared, a new one naming this user and machine is written,
    ''' and its path is returned for the caller to delete.
    ''' </summary>
    Public Function UnlockDstFile(ByVal dstPath As String) As String
        Dim dstName As String = Path.GetFileNameWithoutExtension(dstPath)
        Dim DblPath As String = Path.Combine(Path.GetDirectoryName(dstPath), dstName & ".dbl")
        Try
            ' File.Delete does not throw for a missing file, so only a lock still held open
            ' reaches the catch.
            File.Delete(DblPath)
        Catch ex As Exception
            Dim sMessage As String = ""
            Try
                ' Shares ReadWrite so the lock can be read while its holder keeps it open for
                ' writing; its non-empty lines name the holder in the thrown message.
                Dim fs As New FileStream(DblPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim sr As New StreamReader(fs)
                Using sr
                    Dim line As String = sr.ReadLine()
                    While line IsNot Nothing
                        If line <> "" Then sMessage += line + vbNewLine
                        line = sr.ReadLine
                    End While
                End Using
            Catch ex2 As Exception

            End Try
            sMessage = sMessage.Trim
            If sMessage = "" Then
                Throw New Exception("Can't save sheet set to dst file. The dst file is in use by other user.")
            Else
                Throw New Exception("Can't save sheet set to dst file. The dst file is in used: " & Environment.NewLine & sMessage.Trim)
            End If
        End Try

        Try
            Dim f As New FileStream(dstPath, FileMode.Open, FileAccess.Write, FileShare.None)
            f.Close()
        Catch

        End Try


        ' CreateNew throws if another process created the lock after the delete above, and that
        ' exception reaches the caller.
        Dim fsLock As New FileStream(DblPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
        Dim w As New StreamWriter(fsLock)
        Using w
            w.WriteLine("[UserInfo]" & System.Environment.NewLine & "UserName=" & Environment.UserName)
            w.WriteLine(Environment.NewLine)
            w.WriteLine("Machine=" & Environment.MachineName)
            w.WriteLine(Environment.NewLine)
            w.Close()
        End Using
        Return DblPath
    End Function

    Public Function ConvertDST(ByVal dstPath As String, Optional ByRef msg As String = "", Optional checkdup As Boolean = False) As Boolean
        If Not FileExists(dstPath) Then msg = "The following file doesn't exist: " & dstPath : Return False


        ' Swaps the last three characters: C:\Sets\Job.dst gives C:\Sets\Job.xml and
        ' C:\Sets\Job.dbl.
        Dim sPathXml As String = dstPath.Substring(0, dstPath.Length - 3) + "xml"
        Dim sPathLock As String = dstPath.Substring(0, dstPath.Length - 3) + "dbl"


        Try
            DeleteFile(sPathLock)
        Catch ex As Exception

        End Try


        ' A lock that survives the delete is held open by another session, so the conversion is
        ' refused.
        If FileExists(sPathLock) Then 'NOTE: THIS SHEET SET IS STILL IN USE. CLOSE AND TRY AGAIN
            msg = "The Sheet Set is in use and locked. Try again when it's not in use."
            Return False
        End If

        Dim fsLock As New FileStream(sPathLock, FileMode.CreateNew, FileAccess.Write, FileShare.None)
        Dim w As New StreamWriter(fsLock)
        w.Write("[UserInfo]" & vbCr & vbCrLf & "UserName=" & Environment.UserName & vbCr & vbCrLf & "Machine=" & Environment.MachineName & vbCr & vbCrLf & vbCrLf)
        w.Flush() : w.Close()

        System.IO.File.SetAttributes(sPathLock, File.GetAttributes(sPathLock) Or FileAttributes.Hidden)
        ' Reopened sharing only Read, so others can read the holder text but cannot delete the
        ' lock while DSTtoXML runs.
        fsLock = New FileStream(sPathLock, FileMode.Open, FileAccess.Write, FileShare.Read)

        Dim sMessage As String = DSTvsXML.DSTtoXML(dstPath, sPathXml)
        fsLock.Close()

        Try
            DeleteFile(sPathLock)
        Catch ex As Exception

        End Try


        ' Success needs both an empty message from DSTtoXML and the XML file on disk.
        If Not FileExists(sPathXml) OrElse sMessage <> "" Then
            msg = "Conversion to xml fails:" & vbCrLf & dstPath & " >>> " & sPathXml
            Return False
        End If
        Return True
    End Function

End Module


End Namespace
