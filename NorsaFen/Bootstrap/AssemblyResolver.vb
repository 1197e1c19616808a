' Supplies dependencies the runtime cannot find on its own by handling AppDomain.AssemblyResolve.
' HookAssemblyResolve records which assembly anchors the search and attaches ResolveAssembly.
' ResolveAssembly then probes a fixed series of folders for the requested simple name and loads
' the first file it finds with Assembly.LoadFrom. GetProgramFilesPath and the shared
' LoadSharedDlls.ExtraFolders list feed into that series. Every resolve reads the assembly stored
' by the latest hook call, so that assembly must be set before the first resolve event fires.
Imports System.IO
Imports System.Reflection
Imports Resources

Namespace Bootstrap

Friend Module AssemblyResolver

    ''' <summary>
    ''' Anchor for the search, since probing starts in its folder. Each HookAssemblyResolve call
    ''' replaces it.
    ''' </summary>
    Private targetAssembly As Assembly
    Private hooked As Boolean

    ''' <summary>
    ''' When an argument is Nothing, it falls back to the current domain or to the executing
    ''' assembly.
    ''' </summary>
    Public Sub HookAssemblyResolve(Optional domain As AppDomain = Nothing, Optional exeAssembly As Assembly = Nothing)
        If domain Is Nothing Then
            domain = AppDomain.CurrentDomain
        End If
        If exeAssembly Is Nothing Then
            exeAssembly = Assembly.GetExecutingAssembly()
        End If
        targetAssembly = exeAssembly
        ' The handler is attached only on the first call. Later calls, even with another domain,
        ' change only targetAssembly, so the event never runs the handler twice.
        If Not hooked Then
            hooked = True
            AddHandler domain.AssemblyResolve, AddressOf ResolveAssembly
        End If
    End Sub

    Private Function GetProgramFilesPath() As String
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        ' Like tests a pattern. On a match, the path loses as many trailing characters as the
        ' GetString38 text has.
        If folder Like StringTable.GetString37() Then
            folder = folder.Substring(0, folder.Length - StringTable.GetString38().Length)
        End If
        Return folder
    End Function

    Private Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Assembly
        targetAssembly.GetReferencedAssemblies()
        Dim result As Assembly
        ' The simple name is the text before the GetString39 text, or the whole name when it has
        ' none.
        Dim name As String = args.Name.Split({StringTable.GetString39()}, StringSplitOptions.None)(0)
        ' Names ending in GetString40 or GetString41 get Nothing at once, so no folder is probed
        ' for them.
        If name.EndsWith(StringTable.GetString40()) Then
            result = Nothing
        ElseIf name.EndsWith(StringTable.GetString41()) Then
            result = Nothing
        Else
            Dim assemblyFolder As String = Path.GetDirectoryName(targetAssembly.Location)
            Dim commonAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim appData As String
            Dim programFiles As String = GetProgramFilesPath()
            appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim dllPath As String = Path.Combine(assemblyFolder, name & StringTable.GetString42())
            ' Probe order, where each step runs only when the file from the step before is
            ' missing: the assembly's own folder, then the folders listed in the GetString43 file,
            ' then four fixed folders, then ExtraFolders.
            If Not File.Exists(dllPath) Then
                Dim listFile As String = Path.Combine(assemblyFolder, StringTable.GetString43())
                If File.Exists(listFile) Then
                    Try
                        Using reader As New StreamReader(New FileStream(listFile, FileMode.Open, FileAccess.Read))
                            Do
                                If reader.EndOfStream Then
                                    Exit Do
                                End If
                                ' Each line is trimmed and lowercased before the placeholders are
                                ' replaced. A placeholder therefore matches only in lowercase
                                ' form, while the folder paths put in its place keep their own
                                ' case.
                                Dim line As String = reader.ReadLine().Trim()
                                line = line.ToLower()
                                line = line.Replace(StringTable.GetString44(), commonAppData)
                                line = line.Replace(StringTable.GetString45(), programFiles)
                                line = line.Replace(StringTable.GetString46(), appData)
                                ' A bad line is skipped without ending the scan. If no listed
                                ' folder holds the file, dllPath keeps either the first candidate
                                ' or the last one tried, and the checks below find it missing.
                                Try
                                    If Directory.Exists(line) Then
                                        dllPath = Path.Combine(line, name & StringTable.GetString42())
                                        If File.Exists(dllPath) Then
                                            Exit Do
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            Loop
                        End Using
                    Catch ex As Exception
                    End Try
                End If
            End If
            If Not File.Exists(dllPath) Then
                dllPath = Path.Combine(commonAppData, StringTable.GetString47(), StringTable.GetString48(), name & StringTable.GetString42())
            End If
            If Not File.Exists(dllPath) Then
                dllPath = Path.Combine(GetProgramFilesPath(), StringTable.GetString47(), StringTable.GetString48(), name & StringTable.GetString42())
            End If
            If Not File.Exists(dllPath) Then
                ' This candidate sits in the parent of the assembly folder.
                dllPath = Path.Combine(Path.GetDirectoryName(assemblyFolder), StringTable.GetString48(), name & StringTable.GetString42())
            End If
            If Not File.Exists(dllPath) Then
                dllPath = Path.Combine(assemblyFolder, StringTable.GetString48(), name & StringTable.GetString42())
            End If
            If Not File.Exists(dllPath) Then
                For Each folder As String In NorsaFen.LoadSharedDlls.ExtraFolders
                    dllPath = Path.Combine(folder, name & StringTable.GetString42())
                    If File.Exists(dllPath) Then
                        Exit For
                    End If
                Next
            End If
            ' Returning Nothing tells the runtime that this resolve failed.
            If File.Exists(dllPath) Then
                result = Assembly.LoadFrom(dllPath)
            Else
                result = Nothing
            End If
        End If
        Return result
    End Function

End Module

End Namespace
