' Batch-plots the chosen sheets of a list of drawings inside AutoCAD, logs each drawing, and can
' merge the resulting PDF files. Run picks either a synchronous loop (RunSync) or, when a lisp
' file exists, a step mode. In step mode each call to RunDwgNext does one stage and then queues
' the JTBBATCHPUBLISH command, with currentIndex, doneloadlisp and the shared sheets list carrying
' state between calls. For each drawing, pRunDwg_Open opens it and stores its sheets, and pRunDwg
' plots every sheet through pRunLayout inside one transaction. pRunLayout resolves the plot
' settings and output path, MergePDFCollect gathers PDF outputs into pdfs, and RunEnds hands them
' to MergePDFRun to be sorted, renamed or combined.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Toolbox
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports System.IO
Imports PRINENEX
Imports AutoCAD_SheetSet
Imports BrimeBex.AutoCAD_Select
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Windows.Forms

Public Class clsRun

    ''' <summary>
    ''' Run options read here: the lisp file path, output folder, merge and grouping flags, and the
    ''' single-PDF name.
    ''' </summary>
    Public Parent As clsRunData
    Public selectedPs As PlotSettings
    Public PlotUI As PlotSettingUI
    ''' <summary>
    ''' One entry per drawing: the key is the drawing path and the value holds the sheet objects
    ''' (Sheet, dsdSheet or DrawingObject) to plot from it.
    ''' </summary>
    Public dwgs As List(Of KeyValuePair(Of String, List(Of Object))) = Nothing
    ''' <summary>
    ''' Sheet objects in the user's order. MergePDFCollect finds a sheet's index here, matched by
    ''' reference, to order the pages inside each merged PDF.
    ''' </summary>
    Public orderitems As List(Of Object)

    'Logs
    Public mLogs As LogTexts
    ''' <summary>
    ''' Maps each merged-PDF path to its source files, each stored as "index|path" so Sort_pdffiles
    ''' can restore the order. Created on first use.
    ''' </summary>
    Private pdfs As Dictionary(Of String, List(Of String))
    Private mDwg As AcadDrawing
    ''' <summary>
    ''' Errors for the drawing in progress. It is reset for each drawing and again for the merge
    ''' log, and it is turned into the log status.
    ''' </summary>
    Private errCount As Integer
    Private mLogDwg As Toolbox.LogText
    Private mLogGeneral As Toolbox.LogText

    'Async 
    Public [async] As Boolean = False
    ''' <summary>
    ''' Index into dwgs of the drawing being worked on. In step mode it advances only after the plot
    ''' stage.
    ''' </summary>
    Public currentIndex As Integer
    ''' <summary>
    ''' Step-mode toggle: False means the next call opens the drawing, and True means the next call
    ''' plots it.
    ''' </summary>
    Public doneloadlisp As Boolean
    Public async_done As Boolean

    Public Sub Run()

        Try
            mLogs = New Toolbox.LogTexts("Task", "Status")
            mLogGeneral = mLogs.Add("General", "", False)

            If Parent.lispfilepath <> "" Then
                If File.Exists(Parent.lispfilepath) Then
                    ' AutoLISP reads backslashes in a string as escapes, so the path is changed to
                    ' forward slashes before it goes into the (load ...) expression.
                    Parent.lispfilepath = Parent.lispfilepath.Replace("\", "/")
                    [async] = True
                    currentIndex = 0
                    doneloadlisp = False
                    async_done = False

                    RunStarts()
                    ' The run is stored in md_Commands.async_clsRun before the first step and is
                    ' cleared there only when no document remains open.
                    md_Commands.async_clsRun = Me
                    RunDwgNext()
                Else
                    RunSync()
                End If
            Else
                RunSync()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Public Sub RunStarts()
        Try
            ' With BACKGROUNDPLOT at 0, each plot finishes in the foreground before the code moves
            ' on, so later steps such as the PDF merge find finished files.
            SetVar("BACKGROUNDPLOT", 0)
            Toolbox.MessageBoxX.CloseProgressBar()
            ' The bar allows two progress steps per drawing, so 3 drawings give a maximum of 6.
            ' The sync path steps twice per drawing, while step mode steps once per call with two
            ' calls per drawing.
            Toolbox.MessageBoxX.StartProgressionBarX(StartUp_Class_1.ThisAssemblyInfo.ProductName, "", Me.dwgs.Count * 2, -1, -1, Nothing)
            MessageBoxX.mProgBar.DisplayForm.StartPosition = Windows.Forms.FormStartPosition.CenterScreen
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(MessageBoxX.mProgBar.DisplayForm)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Public Sub RunEnds()
        Try
            ' A drawing kept open in step mode because it was the only document is closed here,
            ' once plotting is over.
            If doc_close_on_hold IsNot Nothing Then
                doc_close_on_hold.CloseAndDiscard()
            End If
            ReSetVars()
            MessageBoxX.CloseProgressBar()

            Try
                ' Merging runs after the progress bar closes. If merging is on but no PDF was
                ' collected, a log entry with status Error is written instead.
                If Parent.mergePDF Then
                    If pdfs IsNot Nothing AndAlso pdfs.Count > 0 Then
                        MergePDFRun()
                    Else
                        mLogDwg = mLogs.Add("Merging PDF files", "", False)
                        mLogDwg.AddContent("No pdf files found. Please check your selected plotters.", False)
                        mLogDwg.Status = "Error"
                    End If
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                mLogGeneral.AddContent("Unhandled Error: " & ex.Message, False)
            End Try

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Public Sub RunSync()

        RunStarts()

        'Plot 
        Try
            currentIndex = 0
            ' RunDwgNext reads dwgs(currentIndex), which this loop advances once per drawing.
            For Each dwgitem In dwgs
                RunDwgNext()
                If MessageBoxX.mProgBar.CancelClicked Then
                    ' Pushing the index to the end marks the run as finished before leaving the
                    ' loop. RunEnds still runs afterwards, so any PDFs already collected are
                    ' merged.
                    currentIndex = dwgs.Count
                    Exit For
                End If
                currentIndex += 1
            Next
        Catch ex As Exception
            mLogGeneral.AddContent("Unhandled Error: " & ex.Message, False)
        End Try

        RunEnds()

    End Sub

    Public Sub RunDwgNext()

        Try

            ' Past the last drawing, the run is flagged as done and one more JTBBATCHPUBLISH is
            ' queued. Only step mode reaches this branch, since RunSync never calls with an index
            ' past the end.
            If currentIndex >= dwgs.Count Then
                async_done = True
                ThisDocument.SendStringToExecute("JTBBATCHPUBLISH ", True, False, True)
                Exit Sub
            End If

            Dim dwg As KeyValuePair(Of String, List(Of Object)) = dwgs(currentIndex)

            If [async] Then

                Dim doc As Document = ThisDocument()
                MessageBoxX.NextStepForward(1, dwg.Key)
                ' First stage: open the drawing, start its log and queue the lisp load. The plot
                ' waits for the next call.
                If doneloadlisp = False Then
                    errCount = 0
                    mLogGeneral.AddContent("Open: " & dwg.Key, False)
                    mLogDwg = mLogs.Add(Path.GetFileName(dwg.Key), "", False)
                    pRunDwg_Open(dwg)

                    doc = ThisDocument()
                    ' The lisp is loaded only when the open succeeded, because a failed open
                    ' leaves sheets as Nothing.
                    If sheets IsNot Nothing Then doc.SendStringToExecute($"(load ""{Parent.lispfilepath}"") ", True, False, True)
                    doneloadlisp = True
                Else
                    ' Second stage: plot, set the drawing's log status from errCount, then reset
                    ' the toggle and move on to the next drawing.
                    Try
                        pRunDwg(dwg)
                        mLogDwg.AddSectionBreak()
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        mLogDwg.AddContent("UNEXPECTED ERROR: " & ex.Message, False)
                        mLogDwg.AddSectionBreak()
                    End Try
                    If errCount > 0 Then
                        mLogDwg.Status = errCount.ToString & " error(s) occured."
                    Else
                        mLogDwg.Status = "Done"
                    End If

                    doneloadlisp = False
                    currentIndex += 1
                End If

                ' Cancel only flags the run as done here. The JTBBATCHPUBLISH below is still
                ' queued.
                If MessageBoxX.mProgBar.CancelClicked Then
                    mLogDwg.AddContent("*CANCEL*", False)
                    mLogDwg.Status = "Cancelled"
                    async_done = True
                End If

                ' Opening or closing drawings may have changed the active document, so it is
                ' fetched again.
                doc = ThisDocument()

                ' With no active document, the first open one is activated. If none is open, the
                ' run ends here: logs are shown unless the UI is suppressed, and the step-mode
                ' link is cleared.
                If doc Is Nothing Then
                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Count > 0 Then
                        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Cast(Of Document)(0)
                        doc = ThisDocument()
                    Else
                        async_done = True
                        RunEnds()
                        If mLogs IsNot Nothing AndAlso Toolbox.Commons1.suppressedUI = False Then
                            mLogs.Show(StartUp_Class_1.ThisAssemblyInfo.ProductName & " Logs", False)
                        End If
                        mLogDwg.AddContent("*ASYNC PROCESS ENCOUNTER AN UNKNOWN ERROR*", False)
                        mLogDwg.Status = "Async process error"

                        md_Commands.async_clsRun = Nothing
                        Exit Sub
                    End If
                End If
                doc.SendStringToExecute("JTBBATCHPUBLISH ", True, False, True)
            Else
                ' Sync path: open and plot in one call, stepping the progress bar before and
                ' after.
                MessageBoxX.NextStepForward(1, dwg.Key)
                errCount = 0

                mLogGeneral.AddContent("Open: " & dwg.Key, False)
                mLogDwg = mLogs.Add(Path.GetFileName(dwg.Key), "", False)
                Try
                    pRunDwg_Open(dwg)
                    pRunDwg(dwg)
                    mLogDwg.AddSectionBreak()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    mLogDwg.AddContent("UNEXPECTED ERROR: " & ex.Message, False)
                    mLogDwg.AddSectionBreak()
                End Try
                If errCount > 0 Then
                    mLogDwg.Status = errCount.ToString & " error(s) occured."
                Else
                    mLogDwg.Status = "Done"
                End If

                MessageBoxX.NextStepForward(1, dwg.Key)

                If MessageBoxX.mProgBar.CancelClicked Then
                    mLogDwg.AddContent("*CANCEL*", False)
                    mLogDwg.Status = "Cancelled"
                End If
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Private Sub pRunDwg_Open(dwg As KeyValuePair(Of String, List(Of Object)))
        Try
            Dim doc As Document
            Dim filename As String = dwg.Key.ToUpper
            ' sheets is shared with pRunDwg. In step mode it is kept across calls, between the
            ' open stage and the plot stage.
            sheets = dwg.Value
            ' exists is reset and passed to OpenDocument. pRunDwg closes the drawing afterwards
            ' only if exists is still False.
            exists = False
            'Open Files
            Try
                doc = OpenDocument(filename, True, exists, True, "")
            Catch ex As Exception
                mLogDwg.AddContent("Error: " & ex.Message, False)
                errCount += 1
                ' When the open fails, the error is counted, the active document is left
                ' unchanged, and no sheet list is kept, so nothing is loaded or plotted.
                sheets = Nothing
                Exit Sub
            End Try

            ' The opened drawing is made active because pRunDwg and ThisDocument work on the
            ' active document.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Document left open in step mode because it was the last one. RunEnds closes and discards it.
    ''' </summary>
    Private doc_close_on_hold As Document
    Private exists As Boolean = False
    Private sheets As List(Of Object)
    ''' <summary>
    ''' Plots every sheet of the active drawing under one lock and one transaction, committed after
    ''' the loop. A failing sheet is counted and logged but does not stop the others.
    ''' </summary>
    Private Sub pRunDwg(dwg As KeyValuePair(Of String, List(Of Object)))
        If sheets Is Nothing Then Exit Sub
        Try
            Dim doc As Document = ThisDocument()
            Using dl As DocumentLock = doc.LockDocument()
                Dim tr As Transaction = NewTrans(Nothing)
                ' mDwg wraps the active database and this transaction, and pRunLayout and the plot
                ' calls reuse its Transaction.
                mDwg = New AcadDrawing(ThisDatabase, tr)
                Using tr
                    For Each sh In sheets
                        Try
                            mLogDwg.AddSectionBreak()
                            If pRunLayout(sh) = False Then
                                errCount += 1
                            End If
                        Catch ex As Exception
                            errCount += 1
                            mLogDwg.AddContent("Error: " & ex.Message, False)
                        End Try
                    Next
                    tr.Commit()
                End Using
            End Using

            'Closing
            If exists = False Then
                ' In step mode, closing the only open document would leave none to receive the
                ' next queued command, so it is held for RunEnds. Otherwise named drawings are
                ' closed without saving.
                If [async] AndAlso Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Count = 1 Then
                    doc_close_on_hold = doc
                Else
                    If doc.IsNamedDrawing() Then
                        doc.CloseAndDiscard()
                    End If
                End If
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Private Function pRunLayout(sheet As Object) As Boolean
        Try
            Dim layout_name As String
            Dim titleblock_name As String = ""
            ' titleblock_name is passed to pGetLayoutName. A non-empty value afterwards means the
            ' sheet is plotted as a title-block window rather than as a whole layout.
            layout_name = frmDSTPublish.pGetLayoutName(sheet, titleblock_name, mDwg)
            Dim layout As Layout
            ' The sheet is one of three kinds. The casts leave the other two as Nothing, and later
            ' steps branch on which one is set.
            Dim dstSh As Sheet = TryCast(sheet, Sheet)
            Dim dsdSh As dsdSheet = TryCast(sheet, dsdSheet)
            Dim drawobj As AutoCAD_Select.DrawingObject = TryCast(sheet, AutoCAD_Select.DrawingObject)

            If Not mDwg.Layouts(OpenMode.ForRead).Contains(layout_name) Then
                mLogDwg.AddContent("Error: Layout not found: " & layout_name, False)
                Return False
            End If

            ' Failures when switching the current layout are ignored. The settings are still taken
            ' from mDwg.CurLayout.
            Try
                LayoutManager.Current.CurrentLayout = layout_name
            Catch
            End Try

            layout = mDwg.CurLayout(OpenMode.ForRead)

            mLogDwg.AddContent("Plot Drawing: " & mDwg.Database.Filename, False)

            If titleblock_name <> "" Then
                mLogDwg.AddContent("Plot a titleblock: " & titleblock_name, False)
            Else
                mLogDwg.AddContent("Plot layout: " & layout.LayoutName, False)
            End If

            Dim psVTR As PlotSettings
            ' Without chosen settings, a new PlotSettings is seeded from the layout itself when it
            ' has no named page setup, or else from the page setup of that name. If no name
            ' matches, it keeps its new-object values. The UI alterations are applied either way.
            If selectedPs = Nothing Then
                psVTR = New PlotSettings(layout.ModelType())
                If layout.PlotSettingsName = "" Then 'use the current layout settings as base
                    psVTR.CopyFrom(layout)
                Else
                    Dim pss As Object = GetPlotSettings(mDwg.Database, True, True, mDwg.Transaction)
                    For Each ps As PlotSettings In pss
                        If ps.PlotSettingsName = layout.PlotSettingsName Then
                            psVTR.CopyFrom(ps)
                            Exit For
                        End If
                    Next
                End If
                'set the alteration
                PlotUI.ApplyAlts(psVTR)
            Else
                ' Chosen settings are cloned when the model type differs or a title block is
                ' plotted. The title-block path changes the plot window, so cloning keeps
                ' selectedPs unchanged for later sheets.
                If selectedPs.ModelType <> layout.ModelType Or titleblock_name <> "" Then
                    psVTR = ClonePlotsetting(selectedPs, layout, False, True)
                Else
                    psVTR = selectedPs
                End If
            End If


            Dim retStr As String = ""
            Dim plotted As Boolean = False
            Dim filenameOK As Boolean = False
            Dim createfilename As Boolean = True

            ' Only plot-to-file settings need a file name, taken from the sheet's Tag and checked
            ' by CheckValidFileName. Otherwise createfilename stays True and filenameOK stays
            ' False, so the plot runs with an empty name and no folder work.
            If IsPlotToFile(psVTR) Then
                filenameOK = True
                If dstSh IsNot Nothing Then
                    retStr = dstSh.Tag
                ElseIf dsdSh IsNot Nothing Then
                    retStr = dsdSh.Tag
                ElseIf drawobj IsNot Nothing Then
                    retStr = drawobj.Tag
                End If
                createfilename = CheckValidFileName(retStr)
            End If

            If createfilename Then
                If filenameOK Then
                    mLogDwg.AddContent("", False)
                    mLogDwg.AddContent("Publish to file  : " & retStr, False)

                    ' An OutputFolder of "2" means the drawing's own folder. Otherwise, subfolders
                    ' may be added from the sheet's set and subset.
                    Dim retstr_folder As String = Parent.OutputFolder
                    If retstr_folder = "2" Then
                        retstr_folder = Path.GetDirectoryName(mDwg.Document.Name)
                    ElseIf Parent.createSubSetFolder Then
                        If dstSh IsNot Nothing Then
                            retstr_folder = Path.Combine(retstr_folder, sheet.Owner.Root.Title, sheet.SubSetPath)
                        ElseIf dsdSh IsNot Nothing Then
                            retstr_folder = Path.Combine(retstr_folder, dsdSh.Parent.Title)
                        Else
                            ' Example: root "C:\Sets\Tower" and parent path
                            ' "C:\Sets\Tower\Arch\L1" give subset "Arch\L1" and folder
                            ' OutputFolder\Tower\Arch\L1. When the parent path is the root itself,
                            ' Substring starts past the end and throws, so the subset is empty and
                            ' the folder is OutputFolder\Tower.
                            If (drawobj IsNot Nothing AndAlso drawobj.Parent.Parent_Root IsNot Nothing) Then

                                Dim RootPath As String = drawobj.Parent.Parent_Root.Path
                                Dim SubSetPath As String = drawobj.Parent.Parent.Path
                                Try
                                    SubSetPath = SubSetPath.Substring(RootPath.Length + 1)
                                Catch ex As Exception
                                    SubSetPath = ""
                                End Try
                                RootPath = Path.GetFileName(RootPath)
                                If SubSetPath = "" Then
                                    retstr_folder = Path.Combine(retstr_folder, RootPath)
                                Else

                                    retstr_folder = Path.Combine(retstr_folder, RootPath, SubSetPath)
                                End If
                            End If

                        End If
                    End If
                    mLogDwg.AddContent("Publish to folder: " & retstr_folder, False)
                    ' The folder is created when missing so that the plot can write into it.
                    If Not Directory.Exists(retstr_folder) Then
                        Directory.CreateDirectory(retstr_folder)
                    End If

                    retStr = Path.Combine(retstr_folder, retStr)
                    ' Collapses doubled separators left by Combine when the parts already carry
                    ' them; the leading "\\" of a UNC path is kept.
                    retStr = If(retStr.StartsWith("\\"), "\", "") & retStr.Replace("\\", "\")
                End If

                '----- Plot -----
                Dim plotResult As New List(Of String)

                ' Title-block sheets read the block handle from the DrawingObject's XTagObject.
                If titleblock_name <> "" Then
                    Dim brefData As BrefData = TryCast(drawobj.XTagObject, BrefData)
                    plotted = pRunLayout_TitleBlock(brefData, psVTR, retStr, mDwg, plotResult)
                Else
                    plotted = RunPlot(psVTR, retStr, mDwg.Transaction, plotResult, False, 1)
                End If

                mLogDwg.AddContent("", False)
                ' Messages returned by the plot routine are copied into this drawing's log.
                For Each log0 In plotResult
                    mLogDwg.AddContent(log0, False)
                Next
                '----- End -----

                If filenameOK And Parent.mergePDF Then
                    ' Only outputs whose path ends in "pdf" are collected for merging.
                    If retStr.ToLower.EndsWith("pdf") Then
                        MergePDFCollect(retStr, dstSh, dsdSh, drawobj)
                    End If
                End If

            Else
                ' An invalid name skips the plot, so plotted stays False and pRunDwg counts an
                ' error.
                mLogDwg.AddContent("Invalid file name: " & retStr, False)
                mLogDwg.AddContent("File name might contain invalid characters, or file name is too long.", False)
            End If
            Return plotted
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function
    Private Function pRunLayout_TitleBlock(ByVal brefData As BrefData, ByVal ps As PlotSettings, ByRef filename As String, ByVal mDwg As AcadDrawing, ByVal PlotResult As List(Of String)) As Boolean
        Try
            ' The title block is found again from its stored handle in this drawing. A null id
            ' means the handle no longer resolves.
            Dim brefId As ObjectId = Handent(brefData.handle, mDwg)
            If brefId = Nothing Then
                mLogDwg.AddContent("Can't get the title block back from the entity handle.", False)
                Return False
            End If

            Dim bref As Autodesk.AutoCAD.DatabaseServices.BlockReference
            bref = TryCast(mDwg.Transaction.GetObject(brefId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)

            If bref IsNot Nothing Then
                Dim extents As Extents3d = bref.GeometricExtents
                Dim pMin As Autodesk.AutoCAD.Geometry.Point3d = extents.MinPoint
                Dim pMax As Autodesk.AutoCAD.Geometry.Point3d = extents.MaxPoint
                ' The window is the block's 2D bounding box. A width or height under 0.01 drawing
                ' units is rejected.
                Dim vLen As Double = pMax.X - pMin.X
                Dim vHei As Double = pMax.Y - pMin.Y
                Dim sheetWin As New Extents2d( _
                    New Autodesk.AutoCAD.Geometry.Point2d(pMin.X, pMin.Y), _
                    New Autodesk.AutoCAD.Geometry.Point2d(pMax.X, pMax.Y))

                If vLen < 0.01 OrElse vHei < 0.01 Then
                    mLogDwg.AddContent("Can't get the title block extent window. Length and/or Height are too close to zero", False)
                    Return False
                End If

                ZoomWin(sheetWin.MinPoint, sheetWin.MaxPoint)

                Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
                ' The window area is set before the plot type is switched to Window; then the
                ' scale is set to fit and orientation is chosen automatically. These changes go
                ' into ps, which pRunLayout has made separate from selectedPs.
                psv.SetPlotWindowArea(ps, sheetWin)
                psv.SetPlotType(ps, Autodesk.AutoCAD.DatabaseServices.PlotType.Window)
                psv.SetStdScaleType(ps, Autodesk.AutoCAD.DatabaseServices.StdScaleType.ScaleToFit)
                SetAutoOrientation(ps)

                Return RunPlot(ps, filename, mDwg.Transaction, PlotResult, False, 1)
            Else
                mLogDwg.AddContent("Can't get the title block back from the entity handle.", False)
                Return False
            End If

        Catch ex As Exception
            mLogDwg.AddContent("Unexpected error occurs at plotting a title block: " & ex.Message, False)
            Return False
        End Try
    End Function

    Sub ZoomWin(ByVal min2d As Autodesk.AutoCAD.Geometry.Point2d, ByVal max2d As Autodesk.AutoCAD.Geometry.Point2d)
        Dim view As New ViewTableRecord()

        ' Example: min (0,0) and max (420,297) give centre (210,148.5), height 297 and width 420.
        view.CenterPoint = min2d + ((max2d - min2d) / 2.0)
        view.Height = max2d.Y - min2d.Y
        view.Width = max2d.X - min2d.X

        ' A failed view change is ignored, and plotting goes on with the window set in the plot
        ' settings.
        Try
            ThisEditor().SetCurrentView(view)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try
    End Sub

    Private Sub MergePDFCollect(pdffilename As String, dstSh As Sheet, dsdSh As dsdSheet, dwgSh As AutoCAD_Select.DrawingObject)
        If pdfs Is Nothing Then pdfs = New Dictionary(Of String, List(Of String))

        Dim destdir As String = Parent.OutputFolder
        ' With OutputFolder "2", the merged file goes beside the plotted file.
        If destdir = "2" Then destdir = Path.GetDirectoryName(pdffilename)
        Dim destPDF As String = ""
        ' One PDF named op1PDFName receives everything. Otherwise sheet-set sheets are grouped by
        ' sheet-set name or subset name, the subset falling back to the sheet set at top level, or
        ' else by the current drawing's name. Other sheets are grouped by the drawing's folder
        ' name or the drawing's name.
        If Parent.op1PDF Then
            destPDF = Path.Combine(destdir, Parent.op1PDFName & ".pdf")
        Else
            If dstSh IsNot Nothing Then
                If Parent.groupSheetUnderSheetSet Then
                    destPDF = dstSh.Owner.Name
                ElseIf Parent.groupSheetUnderSubSet Then
                    If dstSh.Parent Is Nothing Then
                        destPDF = dstSh.Owner.Name
                    Else
                        destPDF = dstSh.Parent.Name
                    End If
                Else
                    destPDF = Path.GetFileNameWithoutExtension(ThisFileName(Nothing))
                End If
            ElseIf Parent.groupLayoutUnderFolder Then
                destPDF = Path.GetFileName(Path.GetDirectoryName(ThisFileName(Nothing)))
            Else
                destPDF = Path.GetFileNameWithoutExtension(ThisFileName(Nothing))
            End If
            destPDF = Path.Combine(destdir, destPDF & ".pdf")
        End If

        Dim pdfCollection As List(Of String)
        Dim key_exists As Boolean = False
        ' Keys are matched case-insensitively and the existing key's spelling is kept, so "A.pdf"
        ' and "a.pdf" share one list.
        For Each key In pdfs.Keys
            If key.ToLower = destPDF.ToLower Then
                destPDF = key
                key_exists = True
            End If
        Next

        If key_exists Then
            pdfCollection = pdfs(destPDF)
        Else
            pdfCollection = New List(Of String)
            pdfs(destPDF) = pdfCollection
        End If

        ' The sheet's position in orderitems is added as a prefix, as in "3|C:\out\S3.pdf". A
        ' sheet not found there gets no prefix.
        Dim i As Integer = 0
        For Each obj In orderitems
            If obj Is dstSh OrElse obj Is dwgSh OrElse obj Is dsdSh Then
                pdffilename = i.ToString & "|" & pdffilename
                Exit For
            End If
            i += 1
        Next
        pdfCollection.Add(pdffilename)
    End Sub
    Private Sub MergePDFRun()
        If pdfs IsNot Nothing Then
            ' errCount is reused to count errors for the merge log entry.
            errCount = 0

            mLogDwg = mLogs.Add("Merging PDF files", "", False)
            For Each dest In pdfs.Keys
                Try
                    Dim pdffiles As List(Of String) = pdfs(dest)
                    'Order pdf files as bookmark
                    Sort_pdffiles(pdffiles)
                    mLogDwg.AddSectionBreak()
                    mLogDwg.AddContent("Destination PDF file: " & dest, False)
                    If pdffiles.Count = 0 Then
                        mLogDwg.AddContent("No source pdf page found.", False)
                    Else
                        ' A single source is moved onto the destination, replacing any existing
                        ' file. When the source already is the destination, it is left alone.
                        If pdffiles.Count = 1 Then
                            mLogDwg.AddContent("1 source pdf page found: " & pdffiles(0), False)
                            Try
                                If pdffiles(0).ToLower <> dest.ToLower Then
                                    If File.Exists(dest) Then
                                        mLogDwg.AddContent("1 destination pdf file exists and will be deleted", False)
                                        File.Delete(dest)
                                    End If
                                    File.Move(pdffiles(0), dest)
                                End If
                            Catch ex As Exception
                                errCount += 1
                                mLogDwg.AddContent("Error rename file: " & ex.Message, False)
                            End Try
                        Else
                            mLogDwg.AddContent("--------------", False)
                            mLogDwg.AddContent("Merge files: ", False)
                            mLogDwg.AddContent("--------------", False)
                            For Each pdff In pdffiles
                                mLogDwg.AddContent(">> " & pdff, False)
                            Next
                            ' Several sources are combined into one file, and the sources are
                            ' deleted after a successful save.
                            If CombinePDFFiles(dest, pdffiles, True) = False Then errCount += 1
                        End If
                    End If
                Catch ex As Exception
                    errCount += 1
                    mLogDwg.AddContent("Error: " & ex.Message, False)
                End Try
            Next
            If errCount > 0 Then
                mLogDwg.Status = "Error"
            Else
                mLogDwg.Status = "Done"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sorts by the number before "|" and then strips the prefix. Because pdffiles is replaced by a
    ''' new list, the dictionary entry keeps its prefixed strings.
    ''' </summary>
    Private Sub Sort_pdffiles(ByRef pdffiles As List(Of String))
        pdffiles.Sort(Function(ByVal pdf1 As String, ByVal pdf2 As String)
                          Dim p1 As Integer = pdf1.IndexOf("|")
                          Dim p2 As Integer = pdf2.IndexOf("|")
                          ' Val reads the prefix as a number, so "10|" sorts after "9|" instead of
                          ' before it as text would. Example: "2|b.pdf" and "0|a.pdf" end up as
                          ' a.pdf, b.pdf.
                          p1 = Val(pdf1.Substring(0, p1))
                          p2 = Val(pdf2.Substring(0, p2))
                          Return p1.CompareTo(p2)
                      End Function)

        'rename
        Dim pdffiles_renameback As New List(Of String)
        For Each pdff As String In pdffiles
            Dim p As Integer = pdff.IndexOf("|")
            pdffiles_renameback.Add(pdff.Substring(p + 1))
        Next
        pdffiles = pdffiles_renameback
    End Sub
    ''' <summary>
    ''' Appends all pages of each existing source in list order and adds one bookmark per page. Any
    ''' failure outside the per-file handlers, including the save, is logged and returns False.
    ''' </summary>
    Public Function CombinePDFFiles(ByVal targetPDF As String, ByVal sourcePDFFiles As List(Of String), Optional ByVal deleteSourceFiles As Boolean = True) As Boolean
        Try
            Dim outputDocument As New PdfDocument
            Dim BookmarkList As New List(Of String)
            Dim mergedFiles As New List(Of String)
            Using outputDocument
                For Each fpdf In sourcePDFFiles
                    If File.Exists(fpdf) Then
                        Dim inputDocument As PdfDocument = Nothing
                        Try
                            ' PdfSharp needs Import mode to copy a document's pages into another
                            ' document.
                            inputDocument = PdfReader.Open(fpdf, PdfDocumentOpenMode.Import)
                        Catch ex As Exception
                            mLogDwg.AddContent("Can't open pdf: " & fpdf & " >>> " & ex.Message, False)
                            inputDocument = Nothing
                        End Try
                        Dim bookmarkName = Path.GetFileNameWithoutExtension(fpdf)
                        If inputDocument IsNot Nothing Then
                            Try
                                Using inputDocument
                                    For Each page In inputDocument.Pages
                                        outputDocument.AddPage(page)
                                        ' One bookmark name is added per page, so BookmarkList
                                        ' indexes line up with the output page numbers.
                                        BookmarkList.Add(bookmarkName)
                                    Next
                                End Using
                                ' A source that is the target file itself is never queued for
                                ' deletion.
                                If fpdf.ToLower <> targetPDF.ToLower Then mergedFiles.Add(fpdf)
                            Catch ex As Exception
                                mLogDwg.AddContent("Can't add pdf pages to target document: " & fpdf & " >>> " & ex.Message, False)
                            End Try
                        End If
                    Else
                        mLogDwg.AddContent("File not found: " & fpdf, False)
                    End If
                Next

                CreateBookmarks(outputDocument, BookmarkList)

                ' Saving writes targetPDF, and the sources stay on disk until the deletion step
                ' below.
                outputDocument.Save(targetPDF)
            End Using
            ' Only sources whose pages were all added are deleted, none that is the merged file
            ' itself, and only once the merged file is saved.
            If deleteSourceFiles Then
                For Each fpdf In mergedFiles
                    Try
                        System.IO.File.Delete(fpdf)
                    Catch ex As Exception
                        mLogDwg.AddContent("Can't delete pdf file: " & fpdf & " >>> " & ex.Message, False)
                    End Try
                Next
            End If
            Return True
        Catch ex As Exception
            mLogDwg.AddContent("Can't save pdf: " & targetPDF & " >>> " & ex.Message, False)
            Return False
        End Try
    End Function

    Private Shared Sub CreateBookmarks(ByVal outpdf As PdfDocument, ByVal bookmarks As List(Of String))
        ' Documents with fewer than two pages get no outline.
        If outpdf.Pages.Count < 2 Then Exit Sub

        Dim i As Integer = 0
        For Each page In outpdf.Pages
            Dim bookmarkname As String
            Try
                ' A page beyond the end of the names list is named "Page n", with n counting from
                ' zero.
                bookmarkname = bookmarks(i)
            Catch ex As Exception
                bookmarkname = "Page " & i.ToString
            End Try
            i += 1

            ' The third argument makes each outline entry open.
            outpdf.Outlines.Add(bookmarkname, page, True)
        Next
    End Sub


End Class
