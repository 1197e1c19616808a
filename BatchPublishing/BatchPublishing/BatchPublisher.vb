' Runs a batch of drawing jobs through an external console program and then merges their PDF
' output. RunBatch calls LoadInput, which reads the job list from JSON and sets up the progress
' bar and logs. For each job it writes a per-drawing JSON file, runs the console program through
' RunAccoreConsole, and reads the same file back to collect the results. FinishBatch writes the
' updated jobs to an output JSON. Unless the run was cancelled, it groups sheets that share a PDF
' destination and passes each group to MergePdfGroup and MergePdfFiles, then shows the logs and
' closes the main form.
Imports System.Collections.Generic
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO
Imports Toolbox
Imports ObraNia
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Localization

Namespace BatchPublishing
Friend Class BatchPublisher
#Region "Public Properties"
    Public MainForm As frmMain
    ''' <summary>
    ''' This is the list of the drawings to be processed.
    ''' </summary>
    Public Jobs As List(Of clsRun2Core)
    ''' <summary>
    ''' Logs holds one entry per drawing plus a summary entry and, once merging starts, a merge
    ''' entry.
    ''' </summary>
    Public Logs As LogTexts
#End Region
#Region "Private Properties"
    Private drawingLog As LogText
    Private summaryLog As LogText
    ''' <summary>
    ''' Set when the user cancels in RunBatch; FinishBatch then skips merging.
    ''' </summary>
    Private isCancelled As Boolean

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Collect all the properties from the inputjson
    ''' </summary>
    Private Function LoadInput() As Boolean
        Commons1.Activate(StringTable.GetString21())
        Dim jobsFilePath As String = System.IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.inputjson_all_filepath)
        Try
            If File.Exists(jobsFilePath) Then
                Me.Jobs = clsRun2Core.JsonSerialize_New(GetType(List(Of clsRun2Core)), jobsFilePath, Nothing)
            Else
                MessageBoxX.Show(StringTable.GetString22() & jobsFilePath, False, False, False)
                Return False
            End If
        Catch
            MessageBoxX.Show(StringTable.GetString23() & jobsFilePath, False, False, False)
            Return False
        End Try
        If Me.Jobs Is Nothing Then
            Me.Jobs = New List(Of clsRun2Core)
        End If
        ' Two progress steps per job, because RunBatch steps forward before and after each
        ' drawing; three jobs give six steps.
        MessageBoxX.StartProgressionBarX(My.Application.Info.ProductName, StringTable.GetString10(), Me.Jobs.Count * 2, -1, -1, Me.MainForm)
        Me.Logs = New LogTexts(StringTable.GetString24(), StringTable.GetString25())
        Me.summaryLog = Me.Logs.Add(StringTable.GetString26(), StringTable.GetString10(), False)

        Return True
    End Function
    ''' <summary>
    ''' Function to write the results to the JSON file
    ''' </summary>
    Private Sub FinishBatch()
        ' Delete the input json file as it is no longer needed.
        File.Delete(System.IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.inputjson_all_filepath))

        ' Serialize the results to a JSON file
        Dim jsonFilePath As String = System.IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.outputjson_all_filepath)
        clsRun2Core.JsonSerialize_ToFile(Me.Jobs, GetType(List(Of clsRun2Core)), jsonFilePath, Newtonsoft.Json.Formatting.Indented)
        If Not Me.isCancelled Then
            Try
                Dim result_destination As New List(Of String)
                Dim oneLeft As Boolean
                ' Each pass finds the first sheet whose destination path has not been handled yet,
                ' merges its whole group, and restarts the scan. The loop ends when a full pass
                ' finds nothing new. Paths are compared in upper case, so destinations that differ
                ' only by case form one group.
                Do
                    oneLeft = False
                    For Each _input As clsRun2Core In Me.Jobs
                        For Each sheet In _input.sheets
                            ' Example: two sheets in different jobs, both with output folder
                            ' C:\out and destination "set". Both resolve to C:\out\set plus the
                            ' suffix and are merged on the first pass. The second pass finds
                            ' nothing, and the loop ends.
                            If Not sheet.pdfDestination = StringTable.GetString10() Then
                                ' NOT EMPTY
                                ' merge the files with this name
                                Dim fileresult = System.IO.Path.Combine(sheet.outputfolder, sheet.pdfDestination)
                                If Not fileresult.EndsWith(StringTable.GetString27()) Then fileresult += StringTable.GetString27()
                                If Not result_destination.Contains(fileresult.ToUpper) Then
                                    #Region "Merge all PDFs into one"
                                    oneLeft = True
                                    result_destination.Add(fileresult.ToUpper)
                                    MergePdfGroup(sheet, fileresult)
                                    #End Region
                                    Exit For
                                End If
                            End If
                        Next
                        If oneLeft Then Exit For
                    Next
                Loop While oneLeft
            Catch ex As System.Exception
                Me.summaryLog.AddContent(StringTable.GetString36() & ex.Message, False)
            End Try
        End If
        MessageBoxX.CloseProgressBar()
        ' Shown modally, so the main form closes only after the user dismisses the log window.
        Me.Logs.DisplayForm(StringTable.GetString10(), False).ShowDialog(Me.MainForm)
        Me.MainForm.Close()
    End Sub

    ''' <summary>
    ''' Created on the first merge and shared by every group, so all groups log into one entry with
    ''' section breaks between them.
    ''' </summary>
    Private LogPDFMerge As LogText = Nothing
    ''' <summary>
    ''' Collects every sheet across all jobs whose folder-plus-destination path equals
    ''' fileDestination, ignoring case. It clears their destinations so FinishBatch's loop will not
    ''' pick them again, and sorts them by ID so page order follows ID rather than job order. It
    ''' then merges them and sets the log status, recording any failure in the log instead of
    ''' passing it on.
    ''' </summary>
    Private Sub MergePdfGroup(ByVal mergeSheet As plotSheet,
                   ByVal fileDestination As String)
        If Me.LogPDFMerge Is Nothing Then
            Me.LogPDFMerge = Me.Logs.Add(StringTable.GetString28(), StringTable.GetString10(), False)
        End If
        With Me.LogPDFMerge
            .AddSectionBreak()
            .AddContent(StringTable.GetString29() & fileDestination, False)
            mergeSheet.pdfDestination = StringTable.GetString10()
            ' List of PDFs to Merge
            Dim pdfListMerge As New List(Of plotSheet)
            pdfListMerge.Add(mergeSheet)
            For Each _input As clsRun2Core In Me.Jobs
                For Each sheet In _input.sheets
                    If sheet Is mergeSheet Then Continue For
                    If Not sheet.pdfDestination = StringTable.GetString10() Then
                        ' NOT EMPTY
                        ' merge the files with this name
                        Dim fileresult = System.IO.Path.Combine(sheet.outputfolder, sheet.pdfDestination)
                        If Not fileresult.EndsWith(StringTable.GetString27()) Then fileresult += StringTable.GetString27()
                        If fileresult.ToUpper = fileDestination.ToUpper Then
                            sheet.pdfDestination = StringTable.GetString10()
                            pdfListMerge.Add(sheet)
                        End If
                    End If
                Next
            Next
            pdfListMerge.Sort(Function(x, y) x.ID.CompareTo(y.ID))
            .AddContent(StringTable.GetString30(), False)
            .AddContent(StringTable.GetString31(), False)
            .AddContent(StringTable.GetString30(), False)
            For Each sheet As plotSheet In pdfListMerge
                .AddContent(StringTable.GetString32() & sheet.outputresult, False)
            Next
            Try

                If MergePdfFiles(fileDestination, pdfListMerge, True) Then
                    .Status = StringTable.GetString33()
                Else
                    .Status = StringTable.GetString34()
                    .AddContent(StringTable.GetString35(), False)
                End If
            Catch ex As System.Exception
                .Status = StringTable.GetString34()
                .AddContent(StringTable.GetString36() & ex.Message, False)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Appends every page of each sheet's output PDF, in list order, to a new document and saves it
    ''' to fileDestination. Missing or unreadable sources are logged and skipped. Only sources whose
    ''' pages were all imported are listed for deletion. A failure while saving is rethrown to
    ''' MergePdfGroup.
    ''' </summary>
    Private Function MergePdfFiles(ByVal fileDestination As String,
                        ByVal pdfListMerge As List(Of plotSheet),
                        Optional ByVal doDeleteFiles As Boolean = True) As Boolean
        Dim targetDoc As New PdfDocument
        Dim pageNames As New List(Of String)
        Dim mergedFiles As New List(Of String)
        Try
            Using targetDoc
                For Each mergeItem As plotSheet In pdfListMerge
                    Dim importFile As String = mergeItem.outputresult
                    If File.Exists(importFile) Then
                        Dim sourceDoc As PdfDocument = Nothing
                        Try
                            sourceDoc = PdfReader.Open(importFile, PdfDocumentOpenMode.Import)
                        Catch ex As System.Exception
                            Me.LogPDFMerge.AddContent(StringTable.GetString37() & importFile & StringTable.GetString38() & ex.Message, False)
                            sourceDoc = Nothing
                        End Try
                        If Not sourceDoc Is Nothing Then
                            Dim leftFileName As String = System.IO.Path.GetFileNameWithoutExtension(importFile)
                            Try
                                Using sourceDoc
                                    For Each page2Import As PdfPage In sourceDoc.Pages
                                        targetDoc.AddPage(page2Import)
                                        ' One name is added per imported page, keeping pageNames
                                        ' aligned by index with the target pages for AddBookmarks.
                                        pageNames.Add(leftFileName)
                                    Next
                                End Using
                                mergedFiles.Add(importFile)
                            Catch ex As System.Exception
                                Me.LogPDFMerge.AddContent(StringTable.GetString39() & importFile & StringTable.GetString38() & ex.Message, False)
                            End Try
                        End If
                    Else
                        Me.LogPDFMerge.AddContent(StringTable.GetString41() & importFile, False)
                    End If
                Next
                AddBookmarks(targetDoc, pageNames)
                targetDoc.Save(fileDestination)
            End Using
            ' Sources are removed only after the merged file is saved, and only those whose pages
            ' it holds; a source with the merged file's own name is that file now and stays.
            If doDeleteFiles Then
                For Each importFile As String In mergedFiles
                    If importFile.ToUpper = fileDestination.ToUpper Then Continue For
                    Try
                        File.Delete(importFile)
                    Catch ex As System.Exception
                        Me.LogPDFMerge.AddContent(StringTable.GetString40() & importFile & StringTable.GetString38() & ex.Message, False)
                    End Try
                Next
            End If
            Return True
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds one outline entry per page, named after its source file, only when there are at least
    ''' two pages. Example: sources A (2 pages) and B (1 page) give A, A, B. A page with no matching
    ''' name gets the fallback prefix plus its index.
    ''' </summary>
    Private Shared Sub AddBookmarks(ByVal targetDoc As PdfDocument, ByVal pageNames As List(Of String))
        If targetDoc.Pages.Count >= 2 Then
            Dim index As Integer = 0
            For Each importedPage In targetDoc.Pages
                Dim bookmarkName As String
                Try
                    bookmarkName = pageNames.Item(index)
                Catch
                    bookmarkName = StringTable.GetString42() & index.ToString
                End Try
                index = index + 1
                targetDoc.Outlines.Add(bookmarkName, importedPage, True)
            Next
        End If
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Processes jobs in order. Cancelling before a job marks that job and stops the loop, but
    ''' FinishBatch still runs.
    ''' </summary>
    Public Sub RunBatch()
        Dim accoreconsolePath As String
        If Not Me.LoadInput Then
            Me.MainForm.Close()
            Return
        End If
        For Each dataInput As clsRun2Core In Me.Jobs
            ' Only a job with a non-default console path updates it; later jobs reuse the last
            ' path set.
            If Not dataInput.accoreconsole = StringTable.GetString10() Then accoreconsolePath = dataInput.accoreconsole
            Me.summaryLog.AddContent(StringTable.GetString43() & dataInput.drawingpath, False)
            Me.drawingLog = Me.Logs.Add(System.IO.Path.GetFileName(dataInput.drawingpath), StringTable.GetString10(), False)
            ' Lets the progress window process the cancel click before it is checked.
            Application.DoEvents()
            If MessageBoxX.mProgBar.CancelClicked Then
                dataInput.errMsg = StringTable.GetString44()
                Me.drawingLog.Status = dataInput.errMsg
                Me.isCancelled = True
                Exit For
            End If
            MessageBoxX.NextStepForward(1, dataInput.drawingpath)
            Dim filepath As String = System.IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.inputjsonfilepath)
            ' The console run is expected to rewrite this same file, which is read back below. Its
            ' done flag decides whether the results are copied into the job.
            dataInput.Save2File(filepath)
            Try
                Me.drawingLog.AddContent(StringTable.GetString43() & dataInput.drawingpath, False)
                RunAccoreConsole(dataInput, accoreconsolePath)
                Dim dataOutput As clsRun2Core = clsRun2Core.FromFile(filepath)
                If dataOutput.done Then
                    dataInput.errMsg = dataOutput.errMsg
                    ' Copying sheets into the job is what gives FinishBatch the output paths and
                    ' destinations to merge.
                    dataInput.sheets = dataOutput.sheets
                    dataInput.errMsg_PageSetup = dataOutput.errMsg_PageSetup
                    If Not dataInput.errMsg = StringTable.GetString10() Then
                        Me.drawingLog.AddContent(dataInput.errMsg, False)
                        Me.drawingLog.Status = dataInput.errMsg
                    Else
                        Me.drawingLog.Status = StringTable.GetString33()
                    End If
                    If Not dataInput.errMsg_PageSetup = StringTable.GetString10() Then
                        Me.drawingLog.AddContent(dataInput.errMsg_PageSetup, False)
                        ' The status is overwritten in order: the general error, then the
                        ' page-setup error, then any sheet error, so the last message set wins.
                        Me.drawingLog.Status = dataInput.errMsg_PageSetup
                    End If
                    Me.drawingLog.AddContent(dataInput.sheets.Count.ToString() & StringTable.GetString45(), False)
                    For Each sheet As plotSheet In dataInput.sheets
                        Me.drawingLog.AddSectionBreak()
                        Me.drawingLog.AddContent(sheet.outputfilename, False)
                        If Not sheet.errMsg = StringTable.GetString10() Then
                            Me.drawingLog.Status = sheet.errMsg
                            Me.drawingLog.AddContent(sheet.errMsg, False)
                        End If
                        Me.drawingLog.AddContent(StringTable.GetString46(), False)
                        For Each _log As String In sheet.logs
                            Me.drawingLog.AddContent(_log, False)
                        Next
                    Next
                    Me.drawingLog.AddSectionBreak()
                    Me.drawingLog.AddContent(StringTable.GetString47(), False)
                    Dim logfile As String = dataOutput.textwindows_logfilepath
                    If File.Exists(logfile) Then
                        dataInput.textwindows_logs = File.ReadAllText(logfile)
                    Else
                        dataInput.textwindows_logs = StringTable.GetString48()
                    End If
                    Me.drawingLog.AddContent(dataInput.textwindows_logs, False)
                Else
                    dataInput.errMsg = StringTable.GetString49()
                    Me.drawingLog.Status = dataInput.errMsg
                    Me.summaryLog.AddContent(dataInput.errMsg, False)
                End If
            Catch ex As System.Exception
                dataInput.errMsg = StringTable.GetString50() & ex.Message
                Me.drawingLog.Status = dataInput.errMsg
                Me.summaryLog.AddContent(dataInput.errMsg, False)
            End Try
            MessageBoxX.NextStepForward(1, dataInput.drawingpath)
            Application.DoEvents()
        Next
        Me.FinishBatch()
    End Sub
    ''' <summary>
    ''' Builds a script from table fragments, choosing pieces by the PlotStamp and PDFSHX flags and
    ''' inserting an adjusted app subfolder path. It writes the script to the app folder and starts
    ''' the console program hidden, with the drawing and script paths as arguments. Output is read
    ''' as Unicode and appended to the form's console box. A start failure shows a message and
    ''' returns normally, so RunBatch still reads the job file back.
    ''' </summary>
    Private Sub RunAccoreConsole(ByVal dataInput As clsRun2Core,
                   ByVal accoreconsole As String)
        Dim str As String

        Dim appfolder As String = My.Application.Info.DirectoryPath
        appfolder = System.IO.Path.Combine(appfolder, StringTable.GetString51())
        appfolder = Replace(appfolder, StringTable.GetString52(), StringTable.GetString53())

        str = StringTable.GetString54()
        str += StringTable.GetString55()
        If dataInput.PlotStamp Then
            str += StringTable.GetString56()
        Else
            str += StringTable.GetString57()
        End If
        If dataInput.PDFSHX Then
            str += StringTable.GetString58()
        Else
            str += StringTable.GetString59()
        End If
        str += String.Format(StringTable.GetString60(), appfolder) & StringTable.GetString61()
        str += StringTable.GetString62()

        Dim startfilename As String = System.IO.Path.Combine(clsRun2Core.GetAppFolderPath(), StringTable.GetString63())
        File.WriteAllText(startfilename, str)

        Dim startInfo As New ProcessStartInfo(accoreconsole, StringTable.GetString10())
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        startInfo.RedirectStandardOutput = True
        startInfo.StandardOutputEncoding = Encoding.Unicode
        startInfo.Arguments = String.Format(StringTable.GetString64(), dataInput.drawingpath, startfilename)
        Try
            Using myProcess As Process = Process.Start(startInfo)
                Me.MainForm.txConsole.Clear()
                ' Reading all output before WaitForExit keeps a full output buffer from blocking
                ' the child process while this method waits for it.
                Dim result As String = myProcess.StandardOutput.ReadToEnd()
                myProcess.WaitForExit()
                AppendConsoleText(result)
            End Using
        Catch ex As System.Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Public Delegate Sub ConsoleAppendHandler(ByVal str As String)
    ''' <summary>
    ''' Called off the UI thread, it re-invokes itself through the form. On the UI thread it appends
    ''' the text after a table separator.
    ''' </summary>
    Public Sub AppendConsoleText(ByVal str As String)
        If Me.MainForm.txConsole.InvokeRequired Then
            Dim d As New ConsoleAppendHandler(AddressOf AppendConsoleText)
            Me.MainForm.Invoke(d, str)
        Else
            Me.MainForm.txConsole.AppendText(StringTable.GetString61() & str)
        End If
    End Sub
#End Region


End Class
End Namespace
