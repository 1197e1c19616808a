Imports System.IO

Namespace AutoCAD_SheetSet
Public Class FilePathTool


    ''' <summary>
    ''' Prefixes: Dot ".", DotSlash ".\", DotDotSlash "..\". None also maps to "..\".
    ''' </summary>
    Enum RelativePathFormat
        Dot
        DotSlash
        DotDotSlash
        None
    End Enum

    ''' <summary>
    ''' Test whether path is a relative path
    ''' </summary>
    Public Shared Function PathIsRelative(path As String) As Boolean
        ' Empty and one-character paths are not relative. A Nothing path throws.
        If path.Length <= 1 Then Return False

        ' if path contains "\\?\", it is absolute path
        If path Like "*\\?\*" Then
            Return False
        End If

        Return Not (path Like "?:*" Or 'drive letter like "C:"
            path Like "\*") And 'root path
            path.Substring(1, 1) <> ":"
    End Function

    ''' <summary>
    ''' Fix absolute path to relative path (source path is not affected)
    ''' </summary>
    Public Shared Function FixPath2Relative(ByVal path As String, ByVal currentpath As String, Optional format As RelativePathFormat = RelativePathFormat.Dot) As String
        Try
            If PathIsRelative(path) Then Return path

            Dim basePath As String
            If Directory.Exists(currentpath) Then
                basePath = currentpath
            Else
                basePath = IO.Path.GetDirectoryName(currentpath)
            End If

            ' s_level counts the starting folder as one, plus one per parent climbed until the
            ' path contains basePath as whole folder names (case-insensitive, "/" taken as "\").
            Dim s_level = 1
            While Not (path & "\").Replace("/", "\").ToUpper.Contains(basePath.Replace("/", "\").TrimEnd("\"c).ToUpper & "\")
                basePath = IO.Path.GetDirectoryName(basePath)
                s_level += 1
                If basePath Is Nothing Then
                    ' can not compare, return old path to avoid null reference exception
                    Return path
                End If
            End While


            ' For "C:\p\q\x.dwg" from "C:\p\r": basePath is "C:\p", s_level is 2, unique is
            ' "q\x.dwg".
            Dim unique = path.Substring(basePath.Length)
            If unique.StartsWith("\") Then unique = unique.Substring(1)

            Dim fileurl As String = ""
            Dim unit = RelativePathPrefix(format)
            ' Dot format: level 1 gives ".\x.dwg", level 2 gives "..\q\x.dwg".
            For j = 1 To s_level
                fileurl = unit & fileurl
            Next

            If format = RelativePathFormat.DotDotSlash Then
                ' Level 2 becomes ".\..\q\x.dwg"; FixRelativePath2Abs resolves this form back.
                fileurl = fileurl.Substring(1) ' mimic relative xref in CAD
                Try
                    If fileurl.Substring(0, 5) = "..\.." Then
                        fileurl = fileurl.Substring(2)
                    End If
                Catch ex As Exception
                End Try
            End If

            If fileurl.EndsWith("\") Then
                Return fileurl & unique
            Else
                Return fileurl & "\" & unique
            End If
        Catch ex As Exception
            ' Any exception returns the input unchanged.
            Return path
        End Try
    End Function

    Public Shared Function RelativePathPrefix(format As RelativePathFormat) As String
        If format = RelativePathFormat.Dot Then
            Return "."
        ElseIf format = RelativePathFormat.DotSlash Then
            Return ".\"
        Else
            Return "..\"
        End If
    End Function

    ''' <summary>
    ''' Fix *relative* path to absolute path (source path is not affected)
    ''' </summary>
    Public Shared Function FixRelativePath2Abs(path As String, sourceFolderPath As String, Optional ByRef format As RelativePathFormat = RelativePathFormat.Dot) As String
        ' A bare name with no backslash is joined to the source folder.
        If Not path.Contains("\") Then
            If sourceFolderPath.Last = "\" Then
                Return sourceFolderPath + path
            Else
                Return sourceFolderPath + "\" + path
            End If
        End If

        ' Longest prefix first, because "." also matches ".\" and "..\". On return, format holds
        ' the last prefix tried, which is Dot when none matched.
        For Each f As RelativePathFormat In {RelativePathFormat.DotDotSlash,
                                             RelativePathFormat.DotSlash,
                                             RelativePathFormat.Dot}
            format = f
            Dim prefix = RelativePathPrefix(format)
            Dim count = prefix.Length

            If path.StartsWith(prefix) Then
                Dim p = sourceFolderPath
                Dim np = path
                ' "..\" is kept so the loop climbs one folder per "..\". The first "." or ".\"
                ' means the current folder and is removed without climbing.
                If format <> RelativePathFormat.DotDotSlash Then
                    np = np.Substring(count)
                End If
                While p IsNot Nothing AndAlso np.StartsWith(prefix)
                    np = np.Substring(count)
                    p = IO.Path.GetDirectoryName(p)
                End While

                ' Walking past the root, or nothing left, sends the path on to the next prefix.
                If p Is Nothing OrElse np = "" Then Continue For

                If np.Substring(0, 1) = "." Then
                    ' For ".\..\q\x.dwg", DotSlash leaves "..\q\x.dwg", which this call resolves
                    ' one folder up.
                    Return FixRelativePath2Abs(np, p, format) 'fix 刪除..\前多餘的..\字符
                ElseIf np.Substring(0, 1) = "\" OrElse p.Last = "\" Then
                    Return p + np
                Else
                    Return p + "\" + np
                End If
            End If
        Next

        Return path
    End Function


    ''' <summary>
    ''' Fix relative path to absolute path; when it is not found under sourceFolderPath, the parent folders of sourceFolderPath are searched for the same trailing path.
    ''' </summary>
    ''' <param name="path">The relative path will be converted.</param>
    ''' <param name="sourceFolderPath">BaseFolderPath of Drawing</param>
    Public Shared Function FixPath2Abs(ByVal path As String, sourceFolderPath As String) As String
        Try
            Dim format As RelativePathFormat
            path = FixRelativePath2Abs(path, sourceFolderPath, format)

            ' sourceFolderPath may name the drawing file itself; its folder is used.
            If FileIO.FileSystem.FileExists(sourceFolderPath) Then
                sourceFolderPath = IO.Path.GetDirectoryName(sourceFolderPath)
            End If

            If FileIO.FileSystem.FileExists(path) OrElse FileIO.FileSystem.DirectoryExists(path) Then
                ' An existing target under the source folder (case-insensitive) is kept as is.
                If path.ToUpper.Contains(sourceFolderPath.ToUpper) Then Return path
            End If
FindSourcePathAgain:
            Dim s As String = path
GetParent:
            ' Each pass keeps a longer tail of path. For "D:\o\q\x.dwg" under "E:\n" it tries
            ' "E:\n\x.dwg", then "E:\n\q\x.dwg". Past the root, the search restarts one source
            ' folder higher.
            s = IO.Path.GetDirectoryName(s)


            If s = Nothing Then
                sourceFolderPath = IO.Path.GetDirectoryName(sourceFolderPath)

                ' No parent left means no match, so the resolved path is returned.
                If sourceFolderPath = Nothing Then
                    Return path
                End If
                If sourceFolderPath.EndsWith("\") Then
                    sourceFolderPath = sourceFolderPath.Substring(0, sourceFolderPath.Length - 1)
                End If
                GoTo FindSourcePathAgain
            End If

            If s.EndsWith("\") Then
                s = s.Substring(0, s.Length - 1)
            End If

            Dim cu As String = path.Substring(s.Length)
            Dim npath = sourceFolderPath + cu

            If FileIO.FileSystem.FileExists(npath) OrElse FileIO.FileSystem.DirectoryExists(npath) Then
                Return npath
            Else
                GoTo GetParent
            End If
        Catch
        End Try
        ' After any exception, the path from FixRelativePath2Abs is returned when that step
        ' already ran.
        Return path
    End Function

End Class
End Namespace
