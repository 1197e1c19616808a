' The publish form's handlers read the user's choices from the window and check them. They then
' hand the checked sheets either to an in-process clsRun or, in background mode, to a JSON job
' file that a separate executable is started to process. Shared fields such as outfolderpath,
' selectedPs, mLogs, freeze and mLispFilePath carry state between handlers. LoadEditorToDocument
' copies the controls into the active document's data before a publish or a close. LoadUIFromText
' and SaveUIToText move control values and recent-path lists to and from application settings.
' Session buttons go through DocsControls and set the active document's Modified flag before each
' call.
Imports System.Drawing.Drawing2D
Imports System.IO

Imports Autodesk.AutoCAD.ApplicationServices
Imports FENROTOR.DST.Publish.frmDST_NEW
Imports BrimeBex.AutoCAD_Select
Imports BrimeBex.Resources

Partial Public Class frmDSTPublish
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks run in a fixed order (sheet selection, plot setting, plot device, merge file name,
    ''' output folder), and the first failure shows a message and stops. After that the work goes to
    ''' an in-process run or to a background job, depending on chPublishInBackground.
    ''' </summary>
    Private Sub cmdPublish_Click(sender As Object, e As EventArgs) Handles cmdPublish.Click
        Try
            ' Pushes the checkbox state into the PDFSHX system variable before plotting, so the
            ' variable matches the box even if it was changed elsewhere after the form loaded.
            Call chPDFSHX_CheckedChanged(chPDFSHX, Nothing)
            If treeviewAcadSelect.CountDrawings() = 0 Or firstDwgSelected = "" Then
                Commons.MessageBoxShow("No sheet selected.")
                Exit Sub 'Not Select any sheet to publish
            End If

            'Check the selected plot setting on the treeview
            Try
                ' Any exception from reading the plot setting is reported here, because the outer
                ' Catch only handles AutoCAD runtime exceptions.
                selectedPs = PlotUI.SelectedPlotSetting(True)
            Catch ex As Exception
                Commons.MessageBoxShow("Invalid Plot Settings.")
                Exit Sub
            End Try

            ' A setting whose device is "None" cannot plot; a Nothing setting passes this check.
            If selectedPs IsNot Nothing AndAlso selectedPs.PlotConfigurationName = "None" Then
                Commons.MessageBoxShow("Invalid Plot Device: None")
                Exit Sub
            End If

#Region "RE-CHECK INFO"
            ' Refreshes the active document's data from the controls, so the PageSetup, Alt*
            ' values and lispfilepath read further down are current.
            LoadEditorToDocument(DocsControls.ActiveDocument)

            ' Adds the formula to fieldbox's saved texts, which SaveUIToText later writes to
            ' SavedFormulas.
            Call fieldbox.AddSaveText(txFormula.Text)

            '_____________________
            If chMergePDF.Checked Then
                If opAllInOne.Checked Then
                    ' The single merged file name is checked only when merging everything into one
                    ' PDF; the custom merge option skips it.
                    If md_Commands.CheckValidFileName(txAllInOneFileName.Text) = False Then
                        md_Commands.MessageBoxShow("Invalid PDF file name")
                        Exit Sub
                    End If
                End If
            End If

#End Region

            ' pOutputPath returns either a folder path or a marker: "1" means the folder of
            ' the first checked drawing, "2" means each drawing's own folder, "No Doc" means
            ' no drawing is open, and "" means the current drawing hasn't been saved. Only real
            ' paths are checked for existence below.
            outfolderpath = pOutputPath()
            ' The markers "1" and "2" skip the existence check; "1" is resolved from the first
            ' drawing below, and "2" is applied per sheet in the background branch.
            If outfolderpath <> "1" AndAlso outfolderpath <> "2" Then
                If outfolderpath = "No Doc" Then
                    Commons.MessageBoxShow("Can't publish to current drawing folder. No drawing is open.")
                    Exit Sub
                ElseIf outfolderpath = "" AndAlso IsNamedDrawing(ThisDocument) = False Then
                    Commons.MessageBoxShow("Can't publish to current drawing folder. Drawing hasn't been saved.")
                    Exit Sub
                Else
                    If Directory.Exists(outfolderpath) = False Then
                        Commons.MessageBoxShow("Output folder not found")
                        Exit Sub
                    End If
                End If
            End If

            If chPublishInBackground.Checked = False Then

                ' The in-process run gets the parent document data, the checked drawings with
                ' their order, the logs and the chosen plot setting.
                Dim run As New clsRun

                With run
                    .Parent = DocsControls.ActiveDocument.Data
                    .orderitems = New List(Of Object)
                    GetCheckedSheets(.dwgs, False, .orderitems)

                    If outfolderpath = "1" Then
                        ' Marker "1" becomes the folder of the first collected drawing, e.g. a key
                        ' of C:\Jobs\A.dwg gives C:\Jobs, and that folder is stored on the parent
                        ' data.
                        outfolderpath = Path.GetDirectoryName(.dwgs(0).Key)
                    End If
                    .mLogs = mLogs
                    .PlotUI = PlotUI
                    .selectedPs = selectedPs
                    .Parent.OutputFolder = outfolderpath
                End With

                ' freeze stays set while the run works, so cbDwgForPageSetup_SelectedIndexChanged
                ' ignores changes; the form is hidden and AutoCAD's main window gets focus for the
                ' plot.
                freeze = True
                ThisApplication.MainWindow.Focus()
                Call Me.Hide()
                run.Run()
                ' The run's logs are copied back so cmdPreLog can show them later.
                mLogs = run.mLogs
                cmdPreLog.Enabled = True
                ' When the run went asynchronous, the handler returns with the form still hidden
                ' and skips the Show and log display at the end.
                If run.async = True Then
                    freeze = False
                    Exit Sub
                End If

            End If

            ' The job file at a fixed path in the app folder is the hand-off for background runs.
            ' If it already exists, a new job is refused and that folder is opened in the shell.
            If chPublishInBackground.Checked Then

                '____IN THE BACKGROUND__________________

                Dim inputjson_all_filepath As String = IO.Path.Combine(clsRun2Core.GetAppFolderPath, clsRun2Core.inputjson_all_filepath)
                If File.Exists(inputjson_all_filepath) Then
                    Commons.MessageBoxShow("PUBLISH IN THE BACKGROUND" & vbCrLf &
                            "-----------------------" & vbCrLf &
                            "Following file exists: " & inputjson_all_filepath & vbCrLf &
                            "-----------------------" & vbCrLf &
                            "A publish run in the background hasn't finish its process. Please wait or terminate it or delete the file before create a new run.")
                    Dim psi As New ProcessStartInfo(clsRun2Core.GetAppFolderPath) With {.UseShellExecute = True}
                    Process.Start(psi)
                    Exit Sub
                End If

                Dim lRuns As New List(Of clsRun2Core)
                ' Prefers accoreconsole.exe from AutoCAD's own install folder and falls back to
                ' the path clsRun2Core supplies.
                Dim accoreconsole_path = Path.Combine(ThisApplication.AcadApplication.Path, "accoreconsole.exe")
                If File.Exists(accoreconsole_path) = False Then
                    accoreconsole_path = clsRun2Core.accoreconsoleFilePath()
                End If

                ' Fills lRuns with clsRun2Core entries, each carrying a drawingpath and its
                ' sheets.
                GetCheckedSheets2(lRuns)

                If outfolderpath = "1" Then
                    ' Marker "1" becomes the folder of the first run's drawing, the same rule as
                    ' the in-process branch.
                    outfolderpath = Path.GetDirectoryName(lRuns(0).drawingpath)
                ElseIf outfolderpath = "2" Then

                End If

                For Each run As clsRun2Core In lRuns
                    run.accoreconsole = accoreconsole_path

                    ' With marker "2", each sheet goes to its own drawing's folder and subfolders
                    ' is cleared, so output lands beside the drawing. Otherwise every sheet shares
                    ' one folder and keeps its subfolders.
                    If outfolderpath = "2" Then
                        Dim drawingfolder = Path.GetDirectoryName(run.drawingpath)

                        For Each s In run.sheets
                            s.outputfolder = drawingfolder
                            s.subfolders = ""
                        Next

                    Else

                        For Each s In run.sheets
                            s.outputfolder = outfolderpath
                        Next

                    End If
                Next

                '++++Apply document plot settings to runs
                For Each run As clsRun2Core In lRuns
                    ' The background job cannot read this form, so the options are copied into
                    ' each run. Page setup, plotter, paper size and plot style are copied only
                    ' when their combo is past index 0; otherwise the run keeps its own default.
                    run.PDFSHX = chPDFSHX.Checked
                    run.PlotStamp = chPlotStamp.Checked
                    run.lispfilepath = DocsControls.ActiveDocument.Data.lispfilepath

                    If cbPageSetup.SelectedIndex > 0 Then
                        ' Entry 0 of cbDwgForPageSetup resolves through ThisFileName(Nothing); any
                        ' other entry uses the path LoadEditorToDocument stored, which it writes
                        ' only for entries other than 0.
                        If cbDwgForPageSetup.SelectedIndex = 0 Then
                            run.PageSetupDrawing = ThisFileName(Nothing)
                        Else
                            run.PageSetupDrawing = DocsControls.ActiveDocument.Data.PageSetupDrawing
                        End If
                        run.PageSetup = DocsControls.ActiveDocument.Data.PageSetup 'this is for futher searching
                    End If

                    If cbPlotters.SelectedIndex > 0 Then
                        run.AltPlotter = DocsControls.ActiveDocument.Data.AltPlotter
                    End If

                    If cbPapersize.SelectedIndex > 0 Then
                        run.AltPaperSize = DocsControls.ActiveDocument.Data.AltPaperSize
                    End If

                    If cbCTB.SelectedIndex > 0 Then
                        run.AltPlotStyle = DocsControls.ActiveDocument.Data.AltPlotStyle
                    End If
                Next

                ' Writes all runs as indented JSON to the job file; that same file is what the
                ' pending-job check above looks for.
                clsRun2Core.JsonSerialize_ToFile(lRuns, GetType(List(Of clsRun2Core)), inputjson_all_filepath, Newtonsoft.Json.Formatting.Indented)

                ' The external app is expected beside this assembly; if it is missing or fails to
                ' start, no job is left behind.
                Dim FullExternalAppName As String = Path.Combine(ThisAssemblyInfo.DirectoryPath, clsRun2Core.externalappname)
                If File.Exists(FullExternalAppName) = True Then
                    Try
                        Dim p As New ProcessStartInfo(FullExternalAppName, "") With {.UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Normal}
                        Process.Start(p)
                    Catch ex As Exception
                        ' Deleting the job file here keeps a failed launch from blocking the next
                        ' publish at the pending-job check.
                        File.Delete(inputjson_all_filepath)
                        Commons.MessageBoxShow("Unhandled error ocurs: " & ex.Message)
                    End Try
                Else
                    File.Delete(inputjson_all_filepath)
                    Commons.MessageBoxShow("File not found: " & FullExternalAppName & Environment.NewLine &
                      "Please check the installation of the app.")
                End If

                ' Background mode never hid the form, so it exits without the Show and log display
                ' below.
                Exit Sub
            End If

            ' Reached only after a synchronous in-process run: freeze is cleared, the form
            ' reappears, and logs are shown unless the UI is suppressed.
            freeze = False

            Call Me.Show()
            If mLogs IsNot Nothing Then
                If Commons1.suppressedUI = False Then mLogs.Show(ThisAssemblyInfo.ProductName & " Logs", False)
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here, shown with their stack trace.
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Debounce tick: it keeps returning while the last keystroke was under 333 ms ago, then tears
    ''' the timer down and refreshes the preview once. E.g. keys at 0 and 400 ms: the tick at 500
    ''' sees 100 ms and waits, and the tick at 1000 sees 600 ms and refreshes.
    ''' </summary>
    Private Sub txFormula_Validated_TimerTicked()
        If (Now - timerCall).TotalMilliseconds < 333 Then Exit Sub
        RemoveHandler timer.Elapsed, AddressOf txFormula_Validated_TimerTicked
        timer.Stop()
        timer.Dispose()
        timer = Nothing
        Call chPreviewFilename_CheckedChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on every text change despite its name. Only when preview is on and the upper-cased text
    ''' differs from cFormula does it record the keystroke time and start a timer.
    ''' </summary>
    Private Sub txFormula_Validated(sender As Object, e As EventArgs) Handles txFormula.TextChanged
        If chPreviewFilename.Checked = True Then
            If cFormula <> txFormula.Text.ToUpper Then
                timerCall = Now
                ' A running timer will see the new timerCall on its next tick, so no second timer
                ' is created.
                If (Not timer Is Nothing AndAlso timer.Enabled = True) Then
                    Exit Sub
                End If

                ' SynchronizingObject is set right after creation, before Start, so even the first
                ' tick is marshalled to the form.
                timer = New Timers.Timer
                ' The tick runs on the form's thread, like this handler.
                timer.SynchronizingObject = Me
                AddHandler timer.Elapsed, AddressOf txFormula_Validated_TimerTicked
                timer.Start()
                timer.Interval = 500

            End If
        End If
    End Sub

    ''' <summary>
    ''' With no logs yet, the button also disables itself.
    ''' </summary>
    Private Sub cmdPreLog_Click(sender As Object, e As EventArgs) Handles cmdPreLog.Click
        If mLogs Is Nothing Then
            Commons.MessageBoxShow("Not yet any log saved")
            cmdPreLog.Enabled = False
        Else
            mLogs.Show(ThisAssemblyInfo.ProductName & " Logs", False)
        End If


    End Sub

    ''' <summary>
    ''' Restores control values from MainForm2Text, merges the saved folder and drawing lists into
    ''' the combos, forces a selection in each, and derives radio and checkbox states that depend on
    ''' the restored ones.
    ''' </summary>
    Private Sub LoadUIFromText()

        Call LoadFromText(Me, My.MySettings.Default.MainForm2Text, Nothing)
        cbOutputFolder_Fill()


        If My.Settings.OutputFolders <> "" Then
            ' The stored lists are pipe-separated with a trailing "|", so the empty last segment
            ' is skipped, and folders already in the combo are not added twice.
            Dim folders() = My.Settings.OutputFolders.Split("|")
            For Each f In folders
                If f <> "" AndAlso Not cbOutputFolder.Items.Contains(f) Then cbOutputFolder.Items.Add(f)
            Next
        End If

        If My.Settings.DrawingPathForPageSetup <> "" Then
            Dim Paths = My.Settings.DrawingPathForPageSetup.Split("|")
            ' Saved drawing paths are passed to cbDwgForPageSetup_Add in reverse of their stored
            ' order.
            For Each p In Paths.Reverse()
                Call cbDwgForPageSetup_Add(p)
            Next


        End If

        ' Makes sure both combos have a selection, so LoadEditorToDocument and the publish code
        ' read a defined entry.
        If cbDwgForPageSetup.SelectedIndex < 0 Then
            cbDwgForPageSetup.SelectedIndex = 0
        End If

        If cbOutputFolder.SelectedIndex < 0 Then
            cbOutputFolder.SelectedIndex = 0
        End If

        tooltip.SetToolTip(cbOutputFolder, cbOutputFolder.Text)
        Call pUpdate_cbPageSetups()

        ' The options restored from text decide the default option of each radio group: it is
        ' checked when none of the others is.
        opSheetsInDwgName.Checked = Not (opSheetsInSubSet.Checked Or opSheetsInShSet.Checked)

        opLayoutsInDwgName.Checked = Not opLayoutsInFolderName.Checked

        If My.Settings.Maximized Then Me.WindowState = FormWindowState.Maximized

        ' This box follows the live PDFSHX system variable rather than the saved text.
        chPDFSHX.Checked = (ThisApplication.GetSystemVariable("PDFSHX") = 1)

        opCustom.Checked = Not opAllInOne.Checked

        ' Brings grMergePDF's enabled state in line with the restored merge checkbox.
        Call chMergePDF_CheckedChanged(Nothing, Nothing)

        ' The log button is enabled only if logs survive from an earlier run.
        cmdPreLog.Enabled = (mLogs IsNot Nothing)


        Call txTitleBlockName_Validated(Nothing, Nothing)

        Call SetupFieldsIfBlank()


    End Sub

    ''' <summary>
    ''' Serialises the form through SaveToText with the listed controls, then the saved formulas,
    ''' recent paths and window state, and saves the settings at the end.
    ''' </summary>
    Private Sub SaveUIToText()
        Dim controls As New List(Of Control)
        controls.AddRange({txProperties, cbCTB, cbPlotters, cbPageSetup, cbPapersize, cbOutputFolder, cbDwgForPageSetup, chStartUp})
        My.Settings.MainForm2Text = SaveToText(Me, controls)

        If fieldbox IsNot Nothing Then

            ' Formulas are joined with CRLF; Trim removes the leading CRLF added before the first
            ' one.
            Dim fieldsText As String = ""
            For Each st In fieldbox.mSavedTexts
                fieldsText &= vbCrLf & st
            Next

            My.Settings.SavedFormulas = fieldsText.Trim

        End If

        Call SaveUIToText_Outputfolder()
        Call SaveUIToText_DwgForPageSetup()

        My.Settings.Maximized = (Me.WindowState = FormWindowState.Maximized)

        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Entries before index 3 are not saved. The counter reaches 9 on the ninth saved item and
    ''' exits, so at most nine folders are written, each followed by "|".
    ''' </summary>
    Private Sub SaveUIToText_Outputfolder()
        Dim folders As String = ""
        Dim counter As Integer = 0
        For i = 3 To cbOutputFolder.Items.Count - 1
            folders += cbOutputFolder.Items(i) + "|"
            counter += 1
            If counter > 8 Then Exit For
        Next
        My.Settings.OutputFolders = folders
    End Sub

    Private Sub SaveUIToText_DwgForPageSetup()
        Dim folders As String = ""
        Dim counter As Integer = 0
        ' Same limit as the output folders, starting after entry 0, so at most nine drawing paths
        ' are kept.
        For i = 1 To cbDwgForPageSetup.Items.Count - 1
            folders += cbDwgForPageSetup.Items(i) + "|"
            counter += 1
            If counter > 8 Then Exit For
        Next
        My.Settings.DrawingPathForPageSetup = folders
    End Sub


    ''' <summary>
    ''' Optionally saves the UI, then clears the cached drawing files and DwgData.
    ''' </summary>
    Private Sub ClearMemoryToCloseOrEndAWorkingSession(Optional saveUI As Boolean = True)

        If saveUI Then SaveUIToText()

        DrawingFile.ClearSavedDrawingFiles()
        DwgData.Clear()

    End Sub


    ''' <summary>
    ''' Each cleanup stage has its own Try, so a failure in one does not skip the rest. The first
    ''' catches everything (no open document); the others catch only AutoCAD runtime exceptions.
    ''' </summary>
    Private Sub frmDSTPublish_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            LoadEditorToDocument(DocsControls.ActiveDocument)
        Catch 'if no document
        End Try

        Try
            RemoveHandlersToAutoCADDocs()
            PlotUI.Dispose()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

        Try
            ClearMemoryToCloseOrEndAWorkingSession()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

        ' Detaches from shared and control events, so those sources stop calling this form's
        ' handlers after it closes.
        RemoveHandler DrawingFile.GetCustomDrawingObjects, AddressOf DrawingFileGetCustomDrawingObjects
        RemoveHandler cbDwgForPageSetup.SelectedIndexChanged, AddressOf Me.cbDwgForPageSetup_SelectedIndexChanged
        RemoveHandler treeviewAcadSelect.DragDropped, AddressOf DragDropped
        RemoveHandler treeviewAcadSelect.DrawingObjectAdded, AddressOf DrawingObjectAdded
        RemoveHandler DrawingFile.DrawingDataIsGoingToClose, AddressOf DrawingDatabaseIsGoingToClose

    End Sub

    Private Sub DebugThis(ByVal LogText As String)
        ' Echoes to the AutoCAD command line when an editor exists, and always appends to log.txt
        ' in the app folder.
        If Commons1.ThisEditor IsNot Nothing Then Commons1.ThisEditor.WriteMessage("#" & LogText & vbCrLf)
        Dim logFileName As String = IO.Path.Combine(clsRun2Core.GetAppFolderPath(), "log.txt")
        Dim f As New IO.StreamWriter(logFileName, True)
        f.WriteLine("#" & LogText & Environment.NewLine)
        f.Close()
    End Sub


    Private Sub cmdActivate_Click(sender As Object, e As EventArgs) Handles cmdActivate.Click

        ' The button's visibility follows the string EnterActivationKey returns.
        If StartUp_Class_1.PELREDEX_License.EnterActivationKey("", 0) <> "ACTIVATION-KEY-PLACEHOLDER" Then
            cmdActivate.Visible = True
        Else
            cmdActivate.Visible = False
        End If
    End Sub

    Private Function IsNamedDrawing(doc As Document) As Boolean
        Return doc.IsNamedDrawing
    End Function

    Private Sub cmdOpenOutput_Click(sender As Object, e As EventArgs) Handles cmdOpenOutput.Click
        ' Resolves the output markers for opening: "1" and "2" both open the folder of the first
        ' selected drawing, and "No Doc" or an unsaved drawing stops with a message.
        Dim folderpath = Me.pOutputPath
        If folderpath = "2" Or folderpath = "1" Then
            If firstDwgSelected <> "" Then
                folderpath = Path.GetDirectoryName(firstDwgSelected)
            Else
                Commons.MessageBoxShow("No specific output folder path selected")
                Exit Sub
            End If
        ElseIf folderpath = "No Doc" Then
            Commons.MessageBoxShow("No drawing is open")
            Exit Sub
        ElseIf folderpath = "" Then
            If IsNamedDrawing(ThisDocument) = False Then
                Commons.MessageBoxShow("Drawing hasn't been saved")
                Exit Sub

            End If
        End If

        Try
            ' Any failure to open the path through the shell is reported as "Folder not found".
            Process.Start(New ProcessStartInfo(folderpath) With {.UseShellExecute = True})
        Catch
            Commons.MessageBoxShow("Folder not found")
        End Try
    End Sub

    '_____________________________________
    Private Sub cbDwgForPageSetup_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Ignores selection changes while a run holds freeze.
        If freeze = True Then Exit Sub

        Call pUpdate_cbPageSetups()

    End Sub

    Private Sub frmDSTPublish_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Icon = ResourceImages.Icon01()
    End Sub

    Private Sub frmDSTPublish_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' A minimise is undone right away: the form goes back to Normal at its minimum size.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            Me.Size = MinimumSize
        End If
    End Sub

    Private Sub cmdPlotStamp_Click(sender As Object, e As EventArgs) Handles cmdPlotStamp.Click
        Dim doc As Document = ThisDocument()
        If doc IsNot Nothing Then
            ' Starts AutoCAD's PLOTSTAMP command in the current drawing; with no drawing open, it
            ' only sets NoAcadDocMode.
            doc.SendStringToExecute("PLOTSTAMP" & vbCr, False, False, True)
        Else
            NoAcadDocMode = True
        End If
    End Sub

    Private Sub chPlotStamp_CheckedChanged(sender As Object, e As EventArgs) Handles chPlotStamp.CheckedChanged
        Dim doc As Document = ThisDocument()
        If doc IsNot Nothing Then
            If chPlotStamp.Checked Then
                ' The command-line form of PLOTSTAMP takes ON or OFF, and the space and carriage
                ' return finish the input.
                doc.SendStringToExecute("-PLOTSTAMP ON " & vbCr, False, False, True)
            Else
                doc.SendStringToExecute("-PLOTSTAMP OFF " & vbCr, False, False, True)
            End If

        Else
            NoAcadDocMode = True
        End If
    End Sub

    Private Sub chMergePDF_CheckedChanged(sender As Object, e As EventArgs) Handles chMergePDF.CheckedChanged
        grMergePDF.Enabled = chMergePDF.Checked
    End Sub

    Private Sub frmDSTPublish_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

    End Sub

    Private Sub trvDST_Click(sender As Object, e As EventArgs) Handles trvDST.Click
        Dim node As TreeNode = trvDST.GetNodeAt(trvDST.PointToClient(Control.MousePosition))

        If node IsNot Nothing Then
            ' Ctrl-click or Shift-click on a node toggles its check. Ctrl+Shift together matches
            ' neither value, so it does nothing.
            If Control.ModifierKeys = Keys.Control Or Control.ModifierKeys = Keys.Shift Then
                node.Checked = Not node.Checked
            End If
        End If
    End Sub

    Private Sub trvDST_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles trvDST.AfterCheck

    End Sub

    '_______________________________________________________
    Private Sub cmdLoadLisp_Click(sender As Object, e As EventArgs) Handles cmdLoadLisp.Click

        ' The button toggles: with no lisp chosen it asks for one, otherwise it clears the choice.
        ' Cancelling the dialog leaves the path empty.
        If mLispFilePath = "" Then

            Dim OFD As New OpenFileDialog
            OFD.Filter = "Lisp File|*.lsp"
            OFD.RestoreDirectory = True
            OFD.Title = "Select a lisp file to load to every drawing before plot"

            If OFD.ShowDialog = DialogResult.OK Then
                mLispFilePath = OFD.FileName

            End If
        Else
            mLispFilePath = ""

        End If

        Call UpdateLoadLispCmdText()
    End Sub

    Private Sub UpdateLoadLispCmdText()
        ' The button shows the lisp file name, or "None", with an image matching the state.
        Dim lispname As String = "None"
        If mLispFilePath <> "" Then
            lispname = Path.GetFileName(mLispFilePath)
            cmdLoadLisp.Image = ResourceImages.Image03()
        Else
            cmdLoadLisp.Image = ResourceImages.Image02()
        End If

        cmdLoadLisp.Text = "Load Lisp To Every Drawing Before Plot: " + lispname
    End Sub

    Private Sub chPDFSHX_CheckedChanged(sender As Object, e As EventArgs) Handles chPDFSHX.CheckedChanged
        If chPDFSHX.Checked Then
            ' PDFSHX is an application-wide system variable, so this affects every later plot, not
            ' only this publish.
            ThisApplication.SetSystemVariable("PDFSHX", 1)
        Else
            ThisApplication.SetSystemVariable("PDFSHX", 0)

        End If

    End Sub

    Private Sub chStartUp_CheckedChanged(sender As Object, e As EventArgs) Handles chStartUp.CheckedChanged
        ' Saved at once; Initialize_DocSSPs reads it on the next start to decide whether to begin
        ' a new session.
        My.Settings.StartUpNewSession = chStartUp.Checked
    End Sub

    Private Sub cbOutputFolder_TextUpdate(sender As Object, e As EventArgs) Handles cbOutputFolder.TextUpdate

    End Sub

    Private Sub cbOutputFolder_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cbOutputFolder.SelectionChangeCommitted
        tooltip.SetToolTip(cbOutputFolder, cbOutputFolder.Text)
    End Sub

    '__________________________________________

    Private Sub Initialize_DocSSPs()
        ' DocsControls is created once and reused, while its Form is reset to this instance each
        ' time.
        If DocsControls Is Nothing Then
            DocsControls = New DocSSPControls(New DocSSPs, Me)
        End If
        DocsControls.Form = Me

        ' A new session starts when the setting asks for it or nothing is loaded. The saved UI is
        ' loaded first on that path too, so btnNew saves it back unchanged.
        If My.Settings.StartUpNewSession OrElse DocsControls.ActiveDocument Is Nothing Then
            If DocsControls.ActiveDocument IsNot Nothing Then
                ' The active document is marked unmodified just before CloseAll.
                DocsControls.ActiveDocument.Modified = False
            End If
            DocsControls.CloseAll()
            Call LoadUIFromText()
            btnNew.PerformClick()
            Exit Sub

        Else
            Call LoadUIFromText()

            ' Refills the output folder list after the UI text is restored, before the active
            ' document's values are loaded into the editor.
            Call cbOutputFolder_Fill()

            Call LoadDocumentToEditor(DocsControls.ActiveDocument)

            ' With title block plotting off, the validation handler is run with titleblockchanged
            ' set, so the dependent controls are brought in line.
            If Me.chPlotTitleBlock.Checked = False Then
                titleblockchanged = True
                Call txTitleBlockName_Validated(Me.txTitleBlockName, Nothing)
            End If
        End If

    End Sub

    '_______________________________________
    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Saves the UI and clears the caches, creates a new document, and loads it into the
        ' editor. LoadUIFromText runs last, so the settings just saved override what the new
        ' document set on the controls it restores.
        Dim doc As DocSSPControls = DocsControls
        Call ClearMemoryToCloseOrEndAWorkingSession(True)

        If DocsControls.ActiveDocument IsNot Nothing Then
            DocsControls.ActiveDocument.Modified = False
        End If

        doc.ClickNew()
        Call LoadDocumentToEditor(DocsControls.ActiveDocument)

        ShowCurrentSheetSet()

        Call LoadUIFromText()
    End Sub

    '_______________________________________

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        ' The current document is marked unmodified before the open dialog runs.
        DocsControls.ActiveDocument.Modified = False
        DocsControls.ClickOpen()
    End Sub

    '_______________________________________

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' The document is marked modified before saving, and the caption then shows its file path.
        DocsControls.ActiveDocument.Modified = True
        DocsControls.ClickSave()
        Me.Text = ThisAssemblyInfo.ProductName & " | " & DocsControls.ActiveDocument.FilePath
    End Sub

    '_______________________________________

    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        DocsControls.ClickSaveAs()
        Me.Text = ThisAssemblyInfo.ProductName & " | " & DocsControls.ActiveDocument.FilePath
    End Sub
    '_______________________________________

    Private Sub btnCloseWithoutSave_Click(sender As Object, e As EventArgs) Handles btnCloseWithoutSave.Click
        ' Autosave is turned off and the document marked unmodified before closing; btnNew_Click
        ' then starts a fresh session, which also saves the UI settings.
        DocsControls.AutoSave = False
        If DocsControls.ActiveDocument IsNot Nothing Then
            DocsControls.ActiveDocument.Modified = False
        End If
        DocsControls.CloseAll()
        btnNew_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copies the controls into doc.Data and marks the document modified; a Nothing document is
    ''' ignored. PageSetupDrawing is written only when entry 0 is not selected, so for entry 0 the
    ''' earlier value stays and publishing uses ThisFileName instead.
    ''' </summary>
    Friend Sub LoadEditorToDocument(Optional ByVal doc As DocSSP = Nothing)
        If doc IsNot Nothing Then

            With doc.Data
                .OutputFolder = pOutputPath()
                If cbDwgForPageSetup.SelectedIndex <> 0 Then
                    .PageSetupDrawing = cbDwgForPageSetup.Text
                End If

                .PageSetup = cbPageSetup.Text
                .AltPlotter = cbPlotters.Text
                .AltPlotStyle = cbCTB.Text
                .AltPaperSize = cbPapersize.Text

                .createSubSetFolder = chCreateSubsetFolder.Checked
                .mergePDF = chMergePDF.Checked

                .op1PDF = opAllInOne.Checked
                .op1PDFName = txAllInOneFileName.Text

                .groupSheetUnderSubSet = opSheetsInSubSet.Checked
                .groupLayoutUnderFolder = opLayoutsInFolderName.Checked
                .groupSheetUnderSheetSet = opSheetsInShSet.Checked

                .plotStamp = chPlotStamp.Checked

                .PlotInBackGround = chPublishInBackground.Checked

                .PlotTitleBlocks = chPlotTitleBlock.Checked
                .TitleBlockName = txTitleBlockName.Text

                .FilenameFormula = txFormula.Text
                ' The drawing tree is stored through its ToString form.
                .treeviewFileList = treeviewAcadSelect.ToString
                .lispfilepath = mLispFilePath

                doc.Modified = True
            End With
        End If
    End Sub

End Class
