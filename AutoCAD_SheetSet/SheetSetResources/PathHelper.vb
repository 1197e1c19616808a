Imports System.IO

Namespace SheetSetResources
    Friend Module PathHelper

        ''' <summary>
        ''' Copy a file (creating its missing parent folders) or create a folder at the target path
        ''' </summary>
        Public Function TryCopyPath(sourcePath As String, targetPath As String) As Boolean
            Try
                If File.Exists(sourcePath) Then
                    If File.Exists(targetPath) Then Return True
                    Dim sourceFolder As String = Path.GetDirectoryName(sourcePath)
                    Dim targetFolder As String = Path.GetDirectoryName(targetPath)
                    ' Recursing on the folders first makes sure the target folder exists before
                    ' the copy.
                    If TryCopyPath(sourceFolder, targetFolder) Then
                        File.Copy(sourcePath, targetPath)
                        Return True
                    End If
                    Return False
                End If
                If Directory.Exists(sourcePath) Then
                    If Not Directory.Exists(targetPath) Then
                        Directory.CreateDirectory(targetPath)
                    End If
                Else
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Resolve a relative path against a base folder, or find the nearest existing match of an absolute path under it
        ''' </summary>
        Public Function ResolveNearestPath(relativePath As String, basePath As String) As String
            Dim folder As String
            If Directory.Exists(basePath) Then
                folder = basePath
            Else
                folder = Path.GetDirectoryName(basePath)
                If Not Directory.Exists(folder) Then Return ""
            End If

            If relativePath = "." Then
                Return folder
            End If

            Dim level As Integer = 0
            Dim isDotSlash As Boolean = False
            ' relativePath must be at least two characters long here.
            If relativePath.Substring(0, 2) = ".\" Then
                isDotSlash = True
                level = 1
            Else
                Dim index As Integer = 0
                Try
                    While relativePath.Substring(index, 3) = "..\"
                        level += 1
                        index += 3
                    End While
                Catch
                    ' Fewer than three characters left end the count.
                End Try
            End If

            If level > 0 Then
                Dim remainder As String
                If isDotSlash Then
                    ' Keeps the leading backslash: ".\a\b.dwg" becomes "\a\b.dwg", joined to the
                    ' folder after its trailing slash is trimmed.
                    remainder = relativePath.Substring(level)
                Else
                    For i As Integer = 1 To level
                        folder = Path.GetDirectoryName(folder)
                    Next
                    ' For "..\..\a.dwg", level is 2: the code climbs two folders and keeps
                    ' "\a.dwg".
                    remainder = relativePath.Substring(level * 3 - 1)
                End If
                ' GetDirectoryName returns Nothing once it passes the root.
                If folder Is Nothing Then
                    Return ""
                End If
                If folder.EndsWith("\") Then
                    folder = folder.Substring(0, folder.Length - 1)
                End If
                Return folder + remainder
            End If

            If folder.EndsWith("\") Then
                folder = folder.Substring(0, folder.Length - 1)
            End If
            ' Otherwise the path is treated as absolute, and ever longer tails of it are tried
            ' under folder. For "D:\p\q\x.dwg" under "E:\b" it tries "E:\b\x.dwg", then
            ' "E:\b\q\x.dwg".
            Dim parent As String = relativePath
            Try
                Dim candidate As String, child As String
                Do
                    child = parent
                    parent = Path.GetDirectoryName(parent)
                    ' In VB, Nothing = "" is True, so reaching the top ends the search; so does a
                    ' parent equal to its child (with MONO_IOMAP the parent of "\" is "\").
                    If parent = "" OrElse parent = child Then Exit Try
                    ' A root parent ("D:\") ends with the separator, which stays on the tail.
                    candidate = folder + relativePath.Substring(parent.TrimEnd("\"c, "/"c).Length)
                    If File.Exists(candidate) Then Return candidate
                Loop Until Directory.Exists(candidate)
                Return candidate
            Catch ex As Exception
            End Try

            If File.Exists(relativePath) Then
                Return relativePath
            Else
                Return ""
            End If
        End Function

    End Module
End Namespace
