' Holds one batch-plot job that is read from JSON and written back to it, and runs that job inside
' AutoCAD. Run either queues a lisp load and returns, or it builds optional page-setup settings
' from another drawing (Step1), plots every sheet in one transaction (Step2) and records done or
' errMsg. PlotLayout picks the layout and plot settings for each sheet and hands window plots of a
' title block to Step2_CreatePDFs__TitleBlock, which zooms with ZoomWin. The steps share
' pageSetupSettings and drawing as instance state, so Step1 must finish before Step2 starts.
' Shared helpers find folders and the console executable and handle the JSON.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports BrimeBex
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports Resources

Namespace NorsaFen

Public Class clsRun2Core

    ''' <summary>
    ''' Set by Step2_CreatePDFs and read by PlotLayout. JsonIgnore keeps it out of the saved job.
    ''' </summary>
    <JsonIgnore>
    Dim drawing As AcadDrawing ' as open drawing object
    ''' <summary>
    ''' Built by Step1_SetupPageSetup. It is Nothing when no page setup is named or none matched,
    ''' and PlotLayout then uses each layout's own settings.
    ''' </summary>
    <JsonIgnore>
    Dim pageSetupSettings As Autodesk.AutoCAD.DatabaseServices.PlotSettings

    'Must match with accore_publish.lsp
    Public PageSetupDrawing As String
    ''' <summary>
    ''' Matched without regard to case against the page setup names in PageSetupDrawing.
    ''' </summary>
    Public PageSetup As String
    'Alt settings to override plot
    Public AltPlotter As String
    ''' <summary>
    ''' These three overrides go to ApplyAlts, both for the shared page setup and for every sheet
    ''' that falls back to its layout's settings.
    ''' </summary>
    Public AltPlotStyle As String
    Public AltPaperSize As String


    ''' <summary>
    ''' Set only when the overrides fail in Step1. The page setup is still used, without them.
    ''' </summary>
    Public errMsg_PageSetup As String

    'Specific to this class
    Public drawingpath As String

    ''' <summary>
    ''' When this names an existing file, Run queues it for loading instead of plotting.
    ''' </summary>
    Public lispfilepath As String
    ''' <summary>
    ''' Sheets are plotted in list order. A failing sheet gets its own errMsg and the rest still
    ''' run.
    ''' </summary>
    Public sheets As List(Of plotSheet)

    'for calling accoreconsole from lisp
    Public accoreconsole As String

    Public PDFSHX As Boolean
    Public PlotStamp As Boolean

    'Output
    Public errMsg As String
    ''' <summary>
    ''' True only when Step1 and Step2 both return without throwing. Failures caught per sheet do
    ''' not clear it.
    ''' </summary>
    Public done As Boolean

    ''' <summary>
    ''' Json.NET skips static members by default, so these shared fields are not written and only
    ''' instance fields travel in the job file.
    ''' </summary>
    Public Shared externalappname = StringTable.GetString0()
    Public Shared inputjsonfilepath = StringTable.GetString1()
    ''' <summary>
    ''' Filled at the start of every Run from the GetString4 system variable.
    ''' </summary>
    Public textwindows_logfilepath As String
    Public textwindows_logs As String
    Public Shared inputjson_all_filepath = StringTable.GetString2()
    Public Shared outputjson_all_filepath = StringTable.GetString3()

    ''' <summary>
    ''' Parameterless constructor that Json.NET uses when it builds the object from the job file.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The lisp branch returns before any plotting. Otherwise Step1 must build pageSetupSettings
    ''' before Step2 reads it, and Step3 runs whether or not those steps threw.
    ''' </summary>
    Public Sub Run()
        textwindows_logfilepath = CStr(Application.GetSystemVariable(StringTable.GetString4()))


        If Me.lispfilepath <> StringTable.GetString5() Then
            If File.Exists(Me.lispfilepath) Then

                ' Each GetString6 text in the path is replaced by GetString7 before the path goes
                ' into the GetString8 format.
                Me.lispfilepath = Me.lispfilepath.Replace(StringTable.GetString6(), StringTable.GetString7())

                Dim doc = Commons1.ThisDocument()
                ' SendStringToExecute only queues the text. It runs after this command returns,
                ' not inside Run.
                doc.SendStringToExecute(String.Format(StringTable.GetString8(), Me.lispfilepath), True, False, True)
                ' Cleared before returning. Because PublishDST saves the job after Run, the saved
                ' file no longer names the lisp, and a later Run goes on to plot.
                Me.lispfilepath = StringTable.GetString5()
                doc.SendStringToExecute(StringTable.GetString9(), True, False, True)
                Exit Sub
            End If
        End If

        Try

            ' An exception from either step lands in errMsg and leaves done False.
            Step1_SetupPageSetup()

            Step2_CreatePDFs()

            Me.done = True
        Catch ex As Exception
            Me.errMsg = ex.Message
        End Try

        Step3_CopyOutputs_ErrLogs()
    End Sub

    ''' <summary>
    ''' Opens PageSetupDrawing hidden and takes the first named plot settings whose name matches
    ''' PageSetup. It copies them into settings made for the current database.
    ''' </summary>
    Private Sub Step1_SetupPageSetup()
        pageSetupSettings = Nothing

        If Me.PageSetup <> StringTable.GetString5() AndAlso Me.PageSetupDrawing <> StringTable.GetString5() Then

            'Open hidden
            Dim pageSetupDb = Commons1.OpenDwgAsHiddenDatabase(Me.PageSetupDrawing, Nothing)
            Dim lay = BrimeBex.Plot.GetPlotSettings(pageSetupDb, False, True, Nothing)
            For Each ps In lay
                If ps.PlotSettingsName.ToUpper = Me.PageSetup.ToUpper Then
                    'Brand new instance, to avoid effecting the PageSetup read from db.
                    pageSetupSettings = BrimeBex.Plot.NewPlotSettings(ps.ModelType, Commons1.ThisDatabase(), Nothing)
                    pageSetupSettings.CopyFrom(ps)
                    Try
                        ' An override failure is recorded but does not drop the page setup.
                        BrimeBex.Plot.ApplyAlts(pageSetupSettings, Me.AltPlotter, Me.AltPaperSize, Me.AltPlotStyle)
                    Catch ex As Exception
                        Me.errMsg_PageSetup = StringTable.GetString10() & ex.Message
                    End Try
                    Exit For
                End If
            Next

            ' Closed and disposed after the search, whether or not a match was found.
            ' pageSetupSettings was filled by CopyFrom into its own instance.
            pageSetupDb.CloseInput(True)
            pageSetupDb.Dispose()

        Else
            'no page setup
            pageSetupSettings = Nothing
        End If
    End Sub

    Private Sub Step3_CopyOutputs_ErrLogs()

    End Sub

    ''' <summary>
    ''' The document is locked because the command runs in session context. Every sheet is then
    ''' plotted through one transaction, which AcadDrawing also wraps.
    ''' </summary>
    Private Sub Step2_CreatePDFs()
        Dim doc = Commons1.ThisDocument()
        Using doc.LockDocument()

            Dim tr = Commons1.NewTrans(Nothing)
            ' drawing wraps the same transaction, so every GetObject in PlotLayout and
            ' Step2_CreatePDFs__TitleBlock reads through it.
            Me.drawing = New AcadDrawing(Commons1.ThisDatabase(), tr)
            Using tr

                ' Each sheet is logged as a title-block plot or a layout plot, then plotted. A
                ' False result or an exception becomes that sheet's errMsg, and the loop moves on.
                For Each mysheet In Me.sheets

                    If mysheet.titleblockhandle = StringTable.GetString5() Then
                        mysheet.logs.Add(StringTable.GetString11() & mysheet.layoutname)
                    Else
                        mysheet.logs.Add(StringTable.GetString12())
                    End If

                    Try
                        If Not PlotLayout(mysheet) Then
                            mysheet.errMsg = StringTable.GetString13()
                        End If
                    Catch ex As Exception
                        mysheet.errMsg = StringTable.GetString14() & ex.Message
                    End Try
                Next

                ' Committed once, after all sheets. If an exception escapes before this point,
                ' disposing the uncommitted transaction aborts it.
                tr.Commit()
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Resolves the sheet's layout, makes it current, picks plot settings, builds the output path
    ''' when plotting to file, then plots. Returns the plot result, or False when the layout is
    ''' missing or the file name is invalid.
    ''' </summary>
    Private Function PlotLayout(plotsheet As plotSheet) As Boolean
        Dim layoutName = plotsheet.layoutname

        'Re-check layout name by handle
        If plotsheet.layoutnamehandle <> StringTable.GetString5() Then
            For Each lid As DictionaryEntry In Me.drawing.Layouts(OpenMode.ForRead)
                Dim deid = CType(lid.Value, Autodesk.AutoCAD.DatabaseServices.ObjectId)
                Dim acc As Autodesk.AutoCAD.DatabaseServices.Layout = CType(drawing.Transaction.GetObject(deid, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Layout)

                If acc.Handle.ToString = plotsheet.layoutnamehandle Then
                    layoutName = acc.LayoutName
                    Exit For
                End If
            Next

        End If

        ' A missing layout is logged and returns False, which Step2 turns into the GetString13
        ' errMsg.
        If Not Me.drawing.Layouts(OpenMode.ForRead).Contains(layoutName) Then
            plotsheet.logs.Add(StringTable.GetString15() & layoutName)
            Return False
        End If

        ' An error from the layout switch is dropped, and curLayout below is whichever layout is
        ' current at that point.
        Try
            LayoutManager.Current.CurrentLayout = layoutName
        Catch ex As Exception
        End Try
        Dim curLayout As Autodesk.AutoCAD.DatabaseServices.Layout = Me.drawing.CurLayout(OpenMode.ForRead)

        'Prepare Plotsettings
        'Plotsetting from page setup
        Dim pso As Autodesk.AutoCAD.DatabaseServices.PlotSettings
        ' Three cases. Without a page setup, each sheet gets fresh settings from its own layout
        ' plus the overrides. With a page setup for the other space type, or for a title-block
        ' sheet, a clone is fitted to curLayout. Otherwise the one shared page setup is used.
        If Me.pageSetupSettings Is Nothing Then
            pso = New Autodesk.AutoCAD.DatabaseServices.PlotSettings(curLayout.ModelType)
            'Copy from layout
            If curLayout.PlotSettingsName = StringTable.GetString5() Then
                pso.CopyFrom(curLayout)
            Else
                Dim allPlotSettings = BrimeBex.Plot.GetPlotSettings(Me.drawing.Database, True, True, Me.drawing.Transaction)
                For Each Lay In allPlotSettings
                    If Lay.PlotSettingsName = curLayout.PlotSettingsName Then
                        pso.CopyFrom(Lay)
                        Exit For
                    End If
                Next
            End If

            'Apply alt setttings
            Try
                ' In this branch an override failure only adds a log line to the sheet.
                BrimeBex.Plot.ApplyAlts(pso, Me.AltPlotter, Me.AltPaperSize, Me.AltPlotStyle)
            Catch ex As Exception
                plotsheet.logs.Add(StringTable.GetString10() & ex.Message)
            End Try

        ElseIf Me.pageSetupSettings.ModelType <> curLayout.ModelType Or plotsheet.titleblockhandle <> StringTable.GetString5() Then
            pso = BrimeBex.Plot.ClonePlotsetting(Me.pageSetupSettings, curLayout, False, True)
        Else
            ' The same object serves every sheet that reaches this branch.
            pso = Me.pageSetupSettings
        End If

        '========================
        Dim opath As String = StringTable.GetString5()
        Dim success As Boolean = False
        Dim plotToFile As Boolean = False
        Dim validfilename As Boolean = True

        ' Only plot-to-file settings need a file name. For device plots, opath stays GetString5
        ' and validfilename stays True.
        If BrimeBex.Plot.IsPlotToFile(pso) Then

            plotToFile = True
            'File name
            opath = plotsheet.outputfilename
            validfilename = md_Commands.CheckValidFileName(opath)
        End If

        If validfilename Then
            'Subfolders.
            If plotToFile Then

                'Does out put directory exist.
                Dim parentdir As String = plotsheet.outputfolder
                ' CreateDirectory also makes any missing parent folders, so subfolders may hold a
                ' nested path.
                If Not Directory.Exists(parentdir) Then
                    Directory.CreateDirectory(parentdir)
                End If

                Dim childdir As String = parentdir
                If plotsheet.subfolders <> StringTable.GetString5() Then
                    childdir = System.IO.Path.Combine(parentdir, plotsheet.subfolders)
                End If
                If Not Directory.Exists(childdir) Then
                    Directory.CreateDirectory(childdir)
                End If

                ' Example: outputfolder D:\Plots, subfolders A1 and outputfilename S01 give
                ' D:\Plots\A1\S01. A rooted outputfilename would replace the folders, because
                ' Path.Combine keeps only the rooted part.
                opath = System.IO.Path.Combine(childdir, opath)

                opath = opath.Replace(StringTable.GetString16(), StringTable.GetString6())

                plotsheet.logs.Add(StringTable.GetString17() & opath)
            End If

            Dim plotLogs As New List(Of String)
            If plotsheet.titleblockhandle <> StringTable.GetString5() Then
                success = Step2_CreatePDFs__TitleBlock(plotsheet, pso, opath, drawing, plotLogs)
            Else
                success = BrimeBex.Plot.RunPlot(pso, opath, Me.drawing.Transaction, plotLogs, False, 1)
            End If

            ' A GetString5 line separates the earlier entries from the plot's own log lines.
            plotsheet.logs.Add(StringTable.GetString5())
            For Each line In plotLogs
                plotsheet.logs.Add(line)
            Next

            If plotToFile Then
                ' Recorded whenever the plot goes to a file, even if the plot returned False.
                plotsheet.outputresult = opath
            End If
        Else
            plotsheet.logs.Add(StringTable.GetString18() & opath)
            plotsheet.logs.Add(StringTable.GetString19())
        End If
        Return success
    End Function

    ''' <summary>
    ''' Plots a window around the title block found by handle, scaled to fit. Returns False when the
    ''' handle is not a block reference, when the block is smaller than 0.01 in either direction, or
    ''' when anything throws. In the last case the exception message goes to the sheet log.
    ''' </summary>
    Private Function Step2_CreatePDFs__TitleBlock(outsheet As plotSheet, pso As Autodesk.AutoCAD.DatabaseServices.PlotSettings, ByRef opath As String, acadDrawing As AcadDrawing, logs As List(Of String)) As Boolean

        Try
            Dim blo As Autodesk.AutoCAD.DatabaseServices.Entity = Commons2.Handent(outsheet.titleblockhandle, acadDrawing)
            Dim BBR As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(blo, Autodesk.AutoCAD.DatabaseServices.BlockReference)
            If BBR IsNot Nothing Then

                outsheet.logs.Add(StringTable.GetString20() & BBR.Name)

                ' Extents are in world coordinates, and dropping Z gives the 2D plot window.
                Dim envel As Autodesk.AutoCAD.DatabaseServices.Extents3d = BBR.GeometricExtents
                Dim minpt As Autodesk.AutoCAD.Geometry.Point3d = envel.MinPoint
                Dim maxpt As Autodesk.AutoCAD.Geometry.Point3d = envel.MaxPoint

                Dim wid = maxpt.X - minpt.X
                Dim hei = maxpt.Y - minpt.Y

                Dim validator As PlotSettingsValidator = PlotSettingsValidator.Current
                Dim ppd As New Autodesk.AutoCAD.DatabaseServices.Extents2d(New Point2d(minpt.X, minpt.Y), New Point2d(maxpt.X, maxpt.Y))

                ' Example: a block 420 wide but 0.005 high is rejected here, and nothing is
                ' plotted.
                If wid < 0.01 OrElse hei < 0.01 Then
                    outsheet.logs.Add(StringTable.GetString21())
                    Return False
                End If

                ' The view is zoomed to the same window before plotting.
                Me.ZoomWin(ppd.MinPoint, ppd.MaxPoint)

                ' The window area is set before the plot type becomes Window, so that type has an
                ' area to use.
                validator.SetPlotWindowArea(pso, ppd)

                validator.SetPlotType(pso, Autodesk.AutoCAD.DatabaseServices.PlotType.Window)
                validator.SetStdScaleType(pso, Autodesk.AutoCAD.DatabaseServices.StdScaleType.ScaleToFit)

                BrimeBex.Plot.SetAutoOrientation(pso)

                Return BrimeBex.Plot.RunPlot(pso, opath, acadDrawing.Transaction, logs, False, 1)

            Else
                outsheet.logs.Add(StringTable.GetString22())
                Return False
            End If

        Catch ex As Exception
            outsheet.logs.Add(StringTable.GetString23() & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sets the current view to the rectangle from min2d to max2d. Example: (0,0) to (420,297)
    ''' gives centre (210,148.5), width 420 and height 297. Only AutoCAD runtime exceptions from
    ''' SetCurrentView are ignored; others propagate.
    ''' </summary>
    Public Sub ZoomWin(min2d As Point2d, max2d As Point2d)
        Dim newView As New ViewTableRecord

        newView.CenterPoint = min2d + ((max2d - min2d) / 2.0)
        newView.Height = max2d.Y - min2d.Y
        newView.Width = max2d.X - min2d.X
        Try
            Commons1.ThisEditor().SetCurrentView(newView)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try

    End Sub


    '====================



    Public Shared Function GetAppFolderPath() As String
        ' CommonDocuments followed by the GetString24 and GetString25 folders. PublishDST reads
        ' and writes the job file there.
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), StringTable.GetString24(), StringTable.GetString25())
    End Function

    ''' <summary>
    ''' Walks the subkeys of the GetString26 key under HKLM in reverse of the order returned. It
    ''' looks for a version matching the GetString27 pattern and, within it, a revision starting
    ''' with GetString28 whose GetString29 value differs from GetString5. Returns that value
    ''' combined with GetString30, or Nothing when no key qualifies.
    ''' </summary>
    Public Shared Function accoreconsoleFilePath() As String
        Dim autocadVersion As Microsoft.Win32.RegistryKey = Registry.LocalMachine
        autocadVersion = autocadVersion.OpenSubKey(StringTable.GetString26())
        'versions from newest to oldest
        For Each version As String In autocadVersion.GetSubKeyNames().Reverse()
            If version Like StringTable.GetString27() Then
                'for each revision
                Dim revision As Microsoft.Win32.RegistryKey = autocadVersion.OpenSubKey(version)
                For Each rev As String In revision.GetSubKeyNames()
                    If rev.StartsWith(StringTable.GetString28()) Then
                        Dim localisationPath As String = CStr(revision.OpenSubKey(rev).GetValue(StringTable.GetString29()))
                        If localisationPath <> StringTable.GetString5() Then
                            localisationPath = System.IO.Path.Combine(localisationPath, StringTable.GetString30())
                            Return localisationPath
                        End If
                    End If
                Next
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Overwrites datapath, and T defaults to the object's runtime type. Any failure is rethrown as
    ''' a new Exception carrying the GetString31 prefix and only the inner message.
    ''' </summary>
    Public Shared Sub JsonSerialize_ToFile(_Object As Object, T As Type, datapath As String, Optional formatting As Formatting = Formatting.Indented)
        If T Is Nothing Then T = _Object.GetType


        Try
            Using writer As New StreamWriter(datapath, append:=False)
                Dim js As New JsonSerializer
                js.Formatting = formatting
                js.Serialize(writer, _Object, T)

            End Using
        Catch ex As Exception
            Throw New Exception(StringTable.GetString31() & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Works like JsonSerialize_ToFile but returns the text. Failures get the GetString32 prefix.
    ''' </summary>
    Public Shared Function JsonSerialize_ToString(_Object As Object, T As Type, Optional formatting As Newtonsoft.Json.Formatting = Newtonsoft.Json.Formatting.Indented) As String
        If T Is Nothing Then T = _Object.GetType


        Try
            Using writer As New StringWriter
                Dim js As New JsonSerializer
                js.Formatting = formatting
                js.Serialize(writer, _Object, T)
                Return writer.ToString
            End Using
        Catch ex As Exception
            Throw New Exception(StringTable.GetString32() & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' datapath wins over FromString, and when both are Nothing the result is Nothing. The
    ''' StreamReader is opened before the Try, so a file that cannot be opened throws its own
    ''' exception rather than the prefixed one.
    ''' </summary>
    Public Shared Function JsonSerialize_New(T As Type, Optional datapath As String = Nothing, Optional FromString As String = Nothing)
        Dim JR As Object
        Dim js As New JsonSerializer

        If datapath IsNot Nothing Then
            Dim sr As StreamReader = New StreamReader(datapath)
            Try
                Using sr
                    JR = js.Deserialize(sr, T)
                End Using
            Catch ex As Exception
                Throw New Exception(StringTable.GetString33() & ex.Message)
            End Try
            Return JR
        ElseIf FromString IsNot Nothing Then
            Dim sr As StringReader = New StringReader(FromString)
            Try
                Using sr
                    JR = js.Deserialize(sr, T)
                End Using
            Catch ex As Exception
                Throw New Exception(StringTable.GetString34() & ex.Message)
            End Try
            Return JR
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes this job, indented, over filepath. Errors surface as described for
    ''' JsonSerialize_ToFile.
    ''' </summary>
    Public Sub Save2File(filepath As String)
        JsonSerialize_ToFile(Me, GetType(clsRun2Core), filepath)
    End Sub

    ''' <summary>
    ''' Returns Object holding a clsRun2Core, so callers cast it.
    ''' </summary>
    Public Shared Function FromFile(filepath As String)
        Return CType(JsonSerialize_New(GetType(clsRun2Core), filepath, Nothing), clsRun2Core)
    End Function


End Class

End Namespace
