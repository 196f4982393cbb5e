Namespace SheetSetVBDotNet
''' <summary>
''' Converts drawing paths between absolute form and three relative prefix styles, where the number
''' of prefix steps is the number of folder levels to climb.
''' </summary>
Public Class FilePathTool
    ''' <summary>
    ''' Dot writes "." per level, DotSlash ".\" per level, and DotDotSlash ".\" for the same folder
    ''' plus one "..\" per level above it; None gets the "..\" prefix.
    ''' </summary>
    Public Enum RelativePathFormat
        Dot
        DotSlash
        DotDotSlash
        None
    End Enum

    ''' <summary>
    ''' A path counts as absolute when it starts with two backslashes or has a colon as its second
    ''' character.
    ''' </summary>
    Public Shared Function PathIsRelative(ByVal path As String) As Boolean

        ' Empty and one-character strings are reported as not relative.
        If path.Length <= 1 Then
            Return False
        End If

        ' deal with UNC names
        If path Like "\\*" Then
            Return False ' this is as absolute as it can get
        End If
        ' ".\" and ".." starts are relative; otherwise "C:\proj" is absolute and "dwg\a.dwg"
        ' relative.
        Return path Like ".\*" Or path Like "..*" Or path.Substring(1, 1) <> ":"

    End Function
#Region "Relative Paths"
    'if path is relative then return path 
    Public Shared Function FixPath2Relative(ByVal path As String, ByVal currentpath As String, Optional ByVal format As RelativePathFormat = RelativePathFormat.Dot) As String
        ' remove the name of the file/directory to make the checks easier
        Try
            ' Already-relative input comes back untouched, so a second call adds no second prefix.
            If PathIsRelative(path) Then
                Return path
            End If

            Dim homefolder As String

            ' currentpath may be the sheet set file or its folder; a file is replaced by its
            ' folder.
            If IO.Directory.Exists(currentpath) Then
                homefolder = currentpath
            Else
                homefolder = IO.Path.GetDirectoryName(currentpath)
            End If

            ' determine the path to the current folder
            Dim index As Integer = 1
            ' Climbs until the home folder, ended by "\", is a case-insensitive substring of path,
            ' counting levels in index: "C:\proj\dwg\a.dwg" against "C:\proj\sheets" stops at
            ' "C:\proj" with index 2, and "C:\proj2\a.dwg" against "C:\proj" climbs to "C:\".
            Do Until (path & "\").ToUpper.Contains(homefolder.ToUpper.TrimEnd("\"c) & "\")
                homefolder = IO.Path.GetDirectoryName(homefolder)
                index += 1

                ' Past the drive root GetDirectoryName gives Nothing, so a path sharing no folder
                ' comes back unchanged.
                If homefolder Is Nothing Then
                    ' the path is not relative, so return the path
                    ' as-is
                    Return path

                End If
            Loop

            ' get the relative path less the prefix
            Dim pathSuffix As String = path.Substring(homefolder.Length)

            ' check if the file name starts with a \ and remove it
            If pathSuffix.StartsWith("\") Then
                pathSuffix = pathSuffix.Substring(1)
            End If

            ' now add the prefix
            Dim prefix As String = FilePathTool.RelativePathPrefix(format)
            Dim relativePathPrefix As String = ""

            ' index 2 gives ".." for Dot, ".\.\" for DotSlash and "..\..\" for DotDotSlash.
            For i As Integer = 1 To index
                relativePathPrefix = prefix & relativePathPrefix
            Next

            ' The first character is dropped and a leading ".\" before "..\" removed: index 1
            ' gives ".\", index 2 gives "..\", so the example becomes "..\dwg\a.dwg".
            If format = RelativePathFormat.DotDotSlash Then
                ' trim off the \ at the beginning
                relativePathPrefix = relativePathPrefix.Substring(1)
                ' check if we need to fix the problem with if the .dwg and folder
                ' are on the same path
                Try
                    ' With index 1 the prefix has two characters, Substring throws and the empty
                    ' Catch keeps ".\".
                    If relativePathPrefix.Substring(0, 5) = ".\..\" Then
                        relativePathPrefix = relativePathPrefix.Substring(2)
                    End If

                Catch ex As ArgumentOutOfRangeException

                End Try
            End If

            ' now add the prefix to the relative path
            If relativePathPrefix.EndsWith("\") Then
                Return relativePathPrefix & pathSuffix
            End If

            ' Dot prefixes lack a trailing backslash, so one is inserted: index 1 gives ".\a.dwg".
            Return relativePathPrefix & "\" & pathSuffix
        Catch
            ' Any exception, such as an invalid path character, yields the input unchanged.
            Return path
        End Try
    End Function
    Public Shared Function RelativePathPrefix(ByVal format As RelativePathFormat) As String
        If format = RelativePathFormat.Dot Then
            Return "."
        ElseIf format = RelativePathFormat.DotSlash Then
            Return ".\"
        Else
            Return "..\"
        End If
    End Function


    ''' <summary>
    ''' format is ByRef and serves as the loop variable, so the caller's variable holds the style
    ''' being tried when the loop returns, or Dot when none applied.
    ''' </summary>
    Public Shared Function FixRelativePath2Abs(ByVal path As String, ByVal sourceFolderPath As String, Optional ByRef format As RelativePathFormat = RelativePathFormat.Dot) As String
        ' a bare file name is placed in the source folder
        If Not path.Contains("\") Then
            ' A name without a backslash is joined to the folder with no prefix handling.
            If sourceFolderPath.Last = "\" Then
                Return sourceFolderPath & path
            End If
            Return sourceFolderPath & "\" & path

        End If
        ' Longer prefixes are tried first, since "." alone matches any path starting with a dot.
        For Each format In {RelativePathFormat.DotDotSlash, RelativePathFormat.DotSlash, RelativePathFormat.Dot}
            Dim prefix As String = RelativePathPrefix(format)
            Dim prefixlength As Integer = prefix.Length
            ' check if the file name is relative to the sheetset folder
            If path.StartsWith(prefix) Then
                ' start with the last folder to check if home folder is in the working folder path
                Dim homefolder As String = sourceFolderPath
                Dim suffix As String = path

                ' For DotDotSlash every "..\" climbs one level; for the other styles the first
                ' prefix stands for the folder itself and only later ones climb.
                If format = RelativePathFormat.DotDotSlash Then

                Else
                    ' remove the first format of characters
                    suffix = suffix.Substring(prefixlength)
                End If

                ' ".\.\dwg\a.dwg" or "..\dwg\a.dwg" from "C:\proj\sheets" leaves "dwg\a.dwg" under
                ' "C:\proj"; if climbing passes the root or nothing is left, the next style is
                ' tried.
                Do While homefolder IsNot Nothing AndAlso suffix.StartsWith(prefix)
                    ' remove the first format of characters
                    suffix = suffix.Substring(prefixlength)

                    homefolder = IO.Path.GetDirectoryName(homefolder)
                Loop

                ' is the first folder of the path name In the home folder?
                If homefolder IsNot Nothing AndAlso suffix <> "" Then

                    ' A suffix still starting with a dot mixes styles, as in ".\..\x", and is
                    ' resolved again from the folder reached, giving "C:\proj\x".
                    If suffix.Substring(0, 1) = "." Then
                        Return FixRelativePath2Abs(suffix, homefolder, format)
                    ElseIf suffix.Substring(0, 1) = "\" OrElse homefolder.Last = "\" Then
                        ' is there a \ at the start of the suffix or homefolder
                        Return homefolder & suffix
                    Else
                        Return homefolder & "\" & suffix
                    End If
                End If
            End If
        Next

        ' Not relative to the sheetset folder, so can't fix. Just return the path
        Return path
    End Function

    ' this is the main fuction converts any path to an absolute path 
    ' /dwg/file.dwg -> C:/proj/mainModel/dwg/file.dwg
    Public Shared Function FixPath2Abs(ByVal path As String, ByVal sourceFolderPath As String) As String
        'check if \..\ or \.\
        Try
            Dim format As RelativePathFormat
            ' A sheet set file given as source is reduced to its folder.
            If IO.File.Exists(sourceFolderPath) Then
                sourceFolderPath = IO.Path.GetDirectoryName(sourceFolderPath)
            End If
            ' Relative input is resolved first, and the final fallback returns this resolved form,
            ' not the original text.
            path = FixRelativePath2Abs(path, sourceFolderPath, format)

            ' determine if path contains full path up to drive letter:
            '  path: "C:\proj\mainmodel\dwg\file.dwg", "C:\proj\model1\dwg","c:\XREfs":
            If IO.File.Exists(path) OrElse IO.Directory.Exists(path) Then
                ' An existing path inside the source folder is kept.
                If (path & "\").ToUpper.Contains(sourceFolderPath.ToUpper.TrimEnd("\"c) & "\") Then
                    Return path
                End If
            End If
            ' path:/dwg/file.dwg
            'check for file or folder at same path level above sheetset location:
            '   "C:\proj\mainModel\file.dwg"
            Do
                'Function will trim off last folder each loop

                Dim tmpsourcefolderpath As String = path

                ' Tries ever longer tails of path under the source folder: "D:\old\proj\dwg\a.dwg"
                ' against "C:\proj" tests "C:\proj\a.dwg", then "C:\proj\dwg\a.dwg", returning the
                ' first that exists.
                Do
                    tmpsourcefolderpath = IO.Path.GetDirectoryName(tmpsourcefolderpath)
                    ' Comparing to Nothing in VB is also true for an empty string.
                    If tmpsourcefolderpath = Nothing Then
                        Exit Do

                    End If

                    ' is there a backslash at the end of the path string?
                    If tmpsourcefolderpath.EndsWith("\") Then
                        tmpsourcefolderpath = tmpsourcefolderpath.Substring(0, tmpsourcefolderpath.Length - 1)
                    End If

                    ' file is the tail after the trimmed folder, starting with "\".
                    Dim file As String = path.Substring(tmpsourcefolderpath.Length)
                    Dim absPath As String = sourceFolderPath & file

                    If IO.File.Exists(absPath) OrElse IO.Directory.Exists(absPath) Then
                        Return absPath
                    End If
                Loop

                ' Path.GetDirectoryName will throw an error if 
                ' path is nothing or has illegal values such as |*,etc
                sourceFolderPath = IO.Path.GetDirectoryName(sourceFolderPath)

                ' After the walk passes the drive root, nothing matched and the resolved path is
                ' returned.
                If sourceFolderPath = Nothing Then

                    Exit Do

                End If

                ' A root such as "C:\" is trimmed so joining with a tail starting "\" doesn't
                ' double the separator.
                If sourceFolderPath.EndsWith("\") Then
                    sourceFolderPath = sourceFolderPath.Substring(0, sourceFolderPath.Length - 1)
                End If

            Loop

        Catch

        End Try

        'current folder or subfolder is top-most folder in the path.  no folders/files in path are
        'above sheetset folder, so dont fix path.
        Return path
    End Function

#End Region
End Class

End Namespace
