' Finds and loads dependency DLLs that the runtime could not locate on its own, by hooking an
' application domain's AssemblyResolve event. Register must run first: it stores the executable's
' assembly, whose folder anchors every search, and attaches ResolveAssembly once. ResolveAssembly
' then tries a fixed sequence of candidate folders and loads the first matching DLL it finds.
' GetProgramFilesFolder supplies the Program Files base used both by the folder-list placeholders
' and by one fixed location.
Imports System.IO
Imports System.Reflection
Imports ObraNia
Imports Localization

Namespace BatchPublishing
Module AssemblyResolver

    Dim exe_assembly As Assembly
    ''' <summary>
    ''' Both arguments are optional and default to the current domain and the executing assembly.
    ''' The static flag keeps the handler from being attached more than once per process, so a later
    ''' call only replaces the stored assembly and never hooks a second domain.
    ''' </summary>
    Public Sub Register(Optional ByVal domain As System.AppDomain = Nothing,
               Optional ByVal exe_assembly_ As System.Reflection.Assembly = Nothing)
        Static handlerAdded As Boolean
        If domain Is Nothing Then domain = System.AppDomain.CurrentDomain
        If exe_assembly_ Is Nothing Then exe_assembly_ = System.Reflection.Assembly.GetExecutingAssembly
        ' This is assigned before the handler is attached, so ResolveAssembly always has a folder
        ' to search.
        exe_assembly = exe_assembly_
        If Not handlerAdded Then
            handlerAdded = True
            AddHandler domain.AssemblyResolve, AddressOf ResolveAssembly
        End If
    End Sub
    ''' <summary>
    ''' Returns the Program Files path. When it matches the table's Like pattern, it is shortened by
    ''' the length of another table string, cutting that many characters off the end.
    ''' </summary>
    Private Function GetProgramFilesFolder() As String
        Dim folder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        If folder Like StringTable.GetString65() Then
            folder = folder.Substring(0, folder.Length - StringTable.GetString66().Length)
        End If
        Return folder
    End Function

    ''' <summary>
    ''' Search order: the exe folder; the folders listed in a text file beside the exe; two fixed
    ''' subfolders under ProgramData and then under Program Files; a subfolder of the exe folder's
    ''' parent; a subfolder of the exe folder; and finally LoadSharedDlls.ExtraFolders. The first
    ''' existing file is loaded with LoadFrom. Returning Nothing lets the runtime report its own
    ''' load failure.
    ''' </summary>
    Private Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Assembly

        ' Only the short name is used, so version and culture in the requested name are ignored; a
        ' name without them is the short name itself.
        Dim shortName = args.Name.Split({StringTable.GetString67()}, StringSplitOptions.None)(0)
        ' Names with these two endings are declined straight away, so no disk search is made for
        ' them.
        If shortName.EndsWith(StringTable.GetString68()) Then Return Nothing
        If shortName.EndsWith(StringTable.GetString69()) Then Return Nothing

        Dim exe_folder = System.IO.Path.GetDirectoryName(exe_assembly.Location)
        Dim ProgramData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        Dim dllFilePath As String

        Dim programFiles As String = GetProgramFilesFolder()
        Dim AppData As String
        AppData = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        dllFilePath = System.IO.Path.Combine(exe_folder, shortName & StringTable.GetString70())
        If Not System.IO.File.Exists(dllFilePath) Then
            ' check for a file "exe_folder" witin the following exists
            Dim exe_folder_file = System.IO.Path.Combine(exe_folder, StringTable.GetString71())
            If System.IO.File.Exists(exe_folder_file) Then
                Try
                    Using fs As New FileStream(exe_folder_file,
                                             FileMode.Open,
                                             FileAccess.Read)
                        Using lines As New StreamReader(fs)
                            ' Each line is trimmed and lowercased, and placeholder tokens are
                            ' replaced with the ProgramData, Program Files and roaming AppData
                            ' paths. The first listed folder that holds the DLL ends the loop.
                            ' Errors on a single line are ignored, and an unreadable list file is
                            ' skipped as a whole.
                            Do
                                If lines.EndOfStream Then Exit Do
                                Dim newfolder = lines.ReadLine.Trim
                                newfolder = newfolder.ToLower
                                newfolder = newfolder.Replace(StringTable.GetString72(), ProgramData)
                                newfolder = newfolder.Replace(StringTable.GetString73(), programFiles)
                                newfolder = newfolder.Replace(StringTable.GetString74(), AppData)
                                Try
                                    If System.IO.Directory.Exists(newfolder) Then
                                        dllFilePath = System.IO.Path.Combine(newfolder, shortName & StringTable.GetString70())
                                        If System.IO.File.Exists(dllFilePath) Then
                                            Exit Do
                                        End If
                                    End If
                                Catch
                                End Try
                            Loop
                        End Using
                    End Using
                Catch ex As Exception

                End Try
            End If
        End If
        ' From here on, each fallback runs only while no file has been found. A leftover path from
        ' the list loop simply fails the existence check.
        If Not System.IO.File.Exists(dllFilePath) Then
            dllFilePath = System.IO.Path.Combine(ProgramData, StringTable.GetString75(), StringTable.GetString76(), shortName & StringTable.GetString70())
        End If
        If Not System.IO.File.Exists(dllFilePath) Then
            dllFilePath = System.IO.Path.Combine(GetProgramFilesFolder(), StringTable.GetString75(), StringTable.GetString76(), shortName & StringTable.GetString70())
        End If
        If Not System.IO.File.Exists(dllFilePath) Then
            dllFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(exe_folder), StringTable.GetString76(), shortName & StringTable.GetString70())
        End If
        If Not System.IO.File.Exists(dllFilePath) Then
            dllFilePath = System.IO.Path.Combine(exe_folder, StringTable.GetString76(), shortName & StringTable.GetString70())
        End If

        If Not System.IO.File.Exists(dllFilePath) Then
            For Each extraFolder In LoadSharedDlls.ExtraFolders
                dllFilePath = System.IO.Path.Combine(extraFolder, shortName & StringTable.GetString70())
                If System.IO.File.Exists(dllFilePath) Then
                    Exit For
                End If
            Next
        End If

        If System.IO.File.Exists(dllFilePath) Then
            Return System.Reflection.Assembly.LoadFrom(dllFilePath)
        End If

        Return Nothing

    End Function

End Module

End Namespace
