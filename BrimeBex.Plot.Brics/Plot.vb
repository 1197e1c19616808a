' Drives plotting in BricsCAD through the Teigha and Bricscad plotting APIs: it builds
' PlotSettings for model or paper space, adapts them to another plotter, paper size or plot style
' table, validates them into a PlotInfo and runs the plot engine with or without a progress
' dialog. RunPlot is the main path: it aligns the settings with the active layout via
' NewPlotSettings and ClonePlotsetting, moves to the nearest allowed paper via
' FindSimilarPapersizes, asks IsPlotToFile (which builds the PlotInfo) whether output goes to a
' file, checks the target file, waits for any running plot and then drives the engine's begin/end
' calls. The module-wide IsActivated flag, set by Activate, must be true before NewPlotSettings
' returns settings or RunPlot plots. RunPlot reports its steps and the failures it checks as lines
' in a caller-supplied list and returns False for those failures.
Imports System.Collections.Specialized
Imports Teigha.DatabaseServices
Imports Bricscad.PlottingServices
Imports Teigha.Geometry
Imports App.Strings

Public Module Plot

    'Security, each user has to input password
    Friend IsActivated As Boolean
    'user input password for Activation code
    Public Sub Activate(ByVal Password As String)
        ' Only a match sets the flag; nothing in this module resets it to False, so one successful
        ' call unlocks NewPlotSettings and RunPlot for the rest of the session.
        If Password = StringTable.CachedText00() Then IsActivated = True
    End Sub

    ''' <summary>
    ''' Reports whether a database uses named plot styles; with no database, or the current one, the
    ''' answer comes from a system variable, otherwise from the database's own PlotStyleMode.
    ''' </summary>
    Public Function IsSTB(Optional ByVal db As Database = Nothing) As Boolean
        If db = Nothing OrElse db = Commons1.ThisDatabase() Then
            Try
                ' Any failure reading or converting the system variable yields False, so callers
                ' treat an unreadable state as not STB.
                Return Bricscad.ApplicationServices.Application.GetSystemVariable(StringTable.CachedText01()).ToString <> StringTable.CachedText02()
            Catch
                Return False
            End Try
        Else
            ' PlotStyleMode is True for color-dependent plot styles, so its negation means named
            ' plot styles.
            Return Not db.PlotStyleMode
        End If
    End Function
    ''' <summary>
    ''' Filters the validator's style sheet list by file suffix: a name is kept when "ends with the
    ''' suffix" equals the stb flag, so stb False returns every sheet without that suffix and stb
    ''' True only those with it.
    ''' </summary>
    Public Function GetPlotStyleNames(Optional ByVal stb As Boolean = False) As String()
        Dim vali As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim FileList As New List(Of String)
        For Each item As String In vali.GetPlotStyleSheetList
            ' ToUpper makes the suffix test case-insensitive, so the suffix in the string table
            ' must be upper case for any match.
            If item.ToUpper.EndsWith(StringTable.CachedText03()) = stb Then FileList.Add(item)
        Next
        Return FileList.ToArray
    End Function
    Public Function PlotIsInProcess() As Boolean
        Return PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting
    End Function
    ''' <summary>
    ''' Collects every named page setup from the plot settings dictionary and, unless nolayouts is
    ''' set, the settings of every layout, and returns model-space entries first followed by
    ''' paper-space entries, each group in dictionary order.
    ''' </summary>
    Public Function GetPlotSettings(ByVal db As Database,
                                    Optional ByVal nolayouts As Boolean = False,
                                    Optional ByVal nocopy As Boolean = False,
                                    Optional ByVal tran As Transaction = Nothing) As List(Of PlotSettings)

        Dim Collection As New List(Of PlotSettings)
        Dim CollectionPlotSets As New List(Of PlotSettings)
        ' A missing database gives an empty list rather than an exception.
        If db = Nothing Then Return Collection

        Dim ownTran As Boolean = False
        ' When the caller supplies no transaction one is opened here and disposed in the Finally
        ' block, which is why copies must be returned in that case.
        If tran = Nothing Then
            tran = Commons1.NewTrans(db)
            ownTran = True
        End If
        Dim Cdrwg As AcadDrawing = New AcadDrawing(db, tran)
        'Collections For Listing or READING values -- WRITING NOT ALLOWED !
        Dim vali As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim Entry As DBDictionaryEntry
        Dim PlotSet As PlotSettings
        Dim CopySet As PlotSettings
        Dim Layout As Layout
        Try
            For Each Entry In CType(tran.GetObject(Cdrwg.Database.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary)
                PlotSet = tran.GetObject(Entry.Value, OpenMode.ForRead)
                ' With nocopy, the returned objects are the ones opened in the caller's tran. A tran
                ' created here is disposed before returning, so copies are returned then.
                If nocopy = True AndAlso ownTran = False Then
                    CopySet = PlotSet
                Else
                    ' The copy is a new object created with the source's model type, so later
                    ' changes to it do not touch the page setup stored in the drawing.
                    CopySet = New PlotSettings(PlotSet.ModelType)
                    CopySet.CopyFrom(PlotSet)
                End If
                If CopySet.ModelType Then
                    Collection.Add(CopySet)
                Else
                    CollectionPlotSets.Add(CopySet)
                End If
            Next


            If nolayouts = False Then
                For Each Entry In Cdrwg.Layouts(OpenMode.ForRead)
                    Layout = tran.GetObject(Entry.Value, OpenMode.ForRead)
                    If nocopy = True AndAlso ownTran = False Then
                        PlotSet = Layout
                    Else
                        PlotSet = New PlotSettings(Layout.ModelType)
                        PlotSet.CopyFrom(Layout)
                        ' Layout copies are renamed by wrapping the layout name in two table
                        ' strings, which keeps them distinguishable from page setups of the same
                        ' name.
                        PlotSet.PlotSettingsName = StringTable.CachedText04() & Layout.LayoutName & StringTable.CachedText05()
                    End If
                    If PlotSet.ModelType Then
                        Collection.Add(PlotSet)
                    Else
                        CollectionPlotSets.Add(PlotSet)
                    End If
                Next
            End If
        Catch
            ' The rethrow passes the original exception on, after Finally has disposed a
            ' transaction opened here.
            Throw
        Finally
            If ownTran = True Then tran.Dispose()
        End Try

        ' Paper-space entries are appended after all model-space entries, so with both kinds
        ' present the model ones always come first.
        Collection.AddRange(CollectionPlotSets)

        Return Collection

    End Function
    ''' <summary>
    ''' Builds a new settings object seeded from an existing layout of the requested space and
    ''' optionally switched to another plotter; returns Nothing until Activate has succeeded.
    ''' </summary>
    Public Function NewPlotSettings(ByVal modeltype As Boolean, Optional ByVal db As Database = Nothing, Optional ByVal Plotter As String = Nothing) As PlotSettings
        If IsActivated = False Then Return Nothing
        If db = Nothing Then db = Commons1.ThisDatabase()
        ' Get the current document and database, and start a transaction
        Dim acTrans As Transaction = Commons1.NewTrans(db)
        Dim Cdrwg As AcadDrawing = New AcadDrawing(db, acTrans)
        ' The transaction is disposed on return; psCopy is created with New and this code does not
        ' add it to the database, so it stays usable afterwards.
        Using acTrans
            Dim psCopy As PlotSettings = New PlotSettings(modeltype)
            Dim lo As Layout = Nothing
            If modeltype Then
                lo = acTrans.GetObject(Cdrwg.ModelSpace(OpenMode.ForRead).LayoutId, OpenMode.ForRead)
            Else
                Dim Entry As DBDictionaryEntry
                ' For paper space the first non-model layout in dictionary order is the template;
                ' if none exists, lo keeps the last layout visited.
                For Each Entry In Cdrwg.Layouts(OpenMode.ForRead)
                    lo = acTrans.GetObject(Entry.Value, OpenMode.ForRead)
                    If lo.ModelType = False Then Exit For
                Next
            End If
            psCopy.CopyFrom(lo)
            If Plotter IsNot Nothing Then
                Try
                    ' Passing Nothing as media lets the validator keep or choose the paper for the
                    ' new device.
                    PlotSettingsValidator.Current.SetPlotConfigurationName(psCopy, Plotter, Nothing)
                Catch ex As System.Exception
                    ' A plotter that cannot be set is only reported on the command line; the copy
                    ' keeps the configuration from the template layout, which is the name printed
                    ' here.
                    Commons1.ThisEditor().WriteMessage(StringTable.CachedText06() & psCopy.PlotConfigurationName & StringTable.CachedText07() & ex.Message)
                End Try
            End If
            Return psCopy
        End Using
    End Function
    ''' <summary>
    ''' Returns the canonical media name of the allowed paper on PlotterName whose size is closest
    ''' to ps's paper in either orientation, ps's own media if it is already allowed, or Nothing if
    ''' no paper is close enough.
    ''' </summary>
    Public Function FindSimilarPapersizes(ByVal ps As PlotSettings,
                                         ByVal PlotterName As String, Optional ByVal logthis As Boolean = True) As String
        ' 1. Pruefen ob ps in Liste der erlaubten PSizes
        ' 2. Anhand ps.PlotPaperSize ein passendes aus der erlaubten Liste suchen
        ' 3. ps.PapelSize aendern
        Dim pstyvali As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim psCopy As PlotSettings
        Try
            ' A temporary settings object for the target plotter is used as a probe, so ps itself
            ' is never changed here.
            psCopy = Plot.NewPlotSettings(ps.ModelType, Nothing, PlotterName)
        Catch ex As System.Exception
            Throw New System.Exception(StringTable.CachedText08() & PlotterName & StringTable.CachedText09() & ex.Message)
        End Try
        Dim nearest As String = Nothing

        ' RefreshLists must run before the media list is read, otherwise the list can still
        ' describe the previous device.
        pstyvali.RefreshLists(psCopy)
        ' get a StringCollection containing the canonical names of the allowed 
        Dim AllowedCanonicalMediaNames As StringCollection
        'media names for the current plot configuration
        AllowedCanonicalMediaNames = pstyvali.GetCanonicalMediaNameList(psCopy)
        If AllowedCanonicalMediaNames.Contains(ps.CanonicalMediaName) Then
            Return ps.CanonicalMediaName
        End If
        Dim matchresult As Double = -1
        Dim matchtmp As Double = 0
        Dim scale As Double = 0
        ' The threshold is a quarter of the paper diagonal: for 297 x 210 the diagonal is about
        ' 363.7, so only candidates within about 90.9 qualify.
        scale = ps.PlotPaperSize.GetDistanceTo(New Point2d(0, 0))
        For Each MN As String In AllowedCanonicalMediaNames
            Try
                pstyvali.SetCanonicalMediaName(psCopy, MN)
                ' Each candidate is compared with ps's size as given and with X and Y swapped;
                ' against 297 x 210, a 279.4 x 215.9 sheet differs by about 18.6 and qualifies,
                ' while 210 x 297 matches the swapped size exactly with distance 0.
                matchtmp = Math.Min(psCopy.PlotPaperSize.GetDistanceTo(ps.PlotPaperSize),
                                    psCopy.PlotPaperSize.GetDistanceTo(New Point2d(ps.PlotPaperSize.Y, ps.PlotPaperSize.X)))
                ' The first qualifying candidate sets matchresult, since -1 marks "none yet";
                ' later ones replace it only when strictly closer, so on a tie the earlier name in
                ' the list wins.
                If matchtmp < scale / 4 Then
                    If matchresult < 0 Then
                        matchresult = matchtmp
                        nearest = MN
                    ElseIf matchresult > matchtmp Then
                        matchresult = matchtmp
                        nearest = MN
                    End If
                End If
            Catch
            End Try
            ' A practically exact match (under 0.001) ends the search early, as no later candidate
            ' can be closer.
            If matchresult >= 0 AndAlso matchresult < 0.001 Then Exit For
        Next
        Return nearest
    End Function


    ''' <summary>
    ''' Two module-level string maps; GetPapersizes_ClearSaveData resets both by replacing them with
    ''' new empty dictionaries.
    ''' </summary>
    Private GPCache_LocalPaperSizes As New Dictionary(Of String, String)
    Private GPCache_LocalPlotstyles As New Dictionary(Of String, String)
    Public Sub GetPapersizes_ClearSaveData()
        GPCache_LocalPaperSizes = New Dictionary(Of String, String)
        GPCache_LocalPlotstyles = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Returns the canonical name unchanged; RunPlot and GetPapersizes call it wherever a display
    ''' name for a media is needed.
    ''' </summary>
    Public Function GetPapersizeLocale(ByVal medianame As String, ByVal ps As Teigha.DatabaseServices.PlotSettings) As String
        Return medianame
    End Function
    ''' <summary>
    ''' Returns the given name unchanged; ApplyAlts passes an alternative paper name through it
    ''' before setting the canonical media name.
    ''' </summary>
    Public Function GetPapersizeMediaName(ByVal localname As String, ByVal ps As Teigha.DatabaseServices.PlotSettings) As String
        Return localname
    End Function
    ''' <summary>
    ''' Lists the canonical media names of a plotter and, through the ByRef argument, a parallel
    ''' list of display names at the same indices; the caller's list is replaced by a new one.
    ''' </summary>
    Public Function GetPapersizes(ByVal PlotterName As String,
                                  ByRef localPaperSizes As List(Of String)) As List(Of String)
        ' Without a current database no probe settings can be built, so the call fails at once.
        If Commons1.ThisDatabase() = Nothing Then Throw New System.Exception(StringTable.CachedText10())
        ' A paper-space probe is built for the plotter; when activation has not succeeded
        ' NewPlotSettings returns Nothing, and the validator calls below then receive Nothing.
        Dim ps As PlotSettings = Plot.NewPlotSettings(False, Nothing,
                                                      PlotterName)
        Dim result As New List(Of String)
        Dim Validat As PlotSettingsValidator = PlotSettingsValidator.Current
        Try
            Validat.RefreshLists(ps)
            Dim PaperSizes As StringCollection = Validat.GetCanonicalMediaNameList(ps)
            localPaperSizes = New List(Of String)
            Dim i As Integer = 0
            localPaperSizes.Clear()
            For Each mn As String In PaperSizes
                result.Add(mn)
                localPaperSizes.Add(Plot.GetPapersizeLocale(mn, ps))
                i += 1
            Next
            Return result
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Only the plotter name of ps is used; its media, scale and other settings have no effect on
    ''' the list.
    ''' </summary>
    Public Function GetPapersizes(ByVal ps As PlotSettings,
                                 ByRef localPaperSizes As List(Of String)) As List(Of String)
        Return Plot.GetPapersizes(ps.PlotConfigurationName, localPaperSizes)
    End Function

    ''' <summary>
    ''' Rotates the plot by 90 degrees when the window area and the paper have different
    ''' orientations, otherwise sets 0 degrees.
    ''' </summary>
    Public Sub SetAutoOrientation(ByVal ps As PlotSettings)
        Dim PSV As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim cliprect As Extents2d = ps.PlotWindowArea
        Dim length As Double = cliprect.MaxPoint.Y - cliprect.MinPoint.Y
        Dim width As Double = cliprect.MaxPoint.X - cliprect.MinPoint.X

        ' A square window counts as landscape because of >=; a window 400 wide and 200 high on 210
        ' x 297 paper gives True against False, so Degrees090 is set.
        Dim rotateFlag As Boolean = (width >= length)
        Dim sizeFlag As Boolean = (ps.PlotPaperSize.X > ps.PlotPaperSize.Y)
        If ((rotateFlag <> sizeFlag)) Then
            PSV.SetPlotRotation(ps, PlotRotation.Degrees090)
        Else
            PSV.SetPlotRotation(ps, PlotRotation.Degrees000)
        End If

    End Sub
    ''' <summary>
    ''' Treats the paper as portrait when X &lt; Y and inverts that for 90 or 270 degree rotation;
    ''' 210 x 297 rotated 90 degrees therefore reports landscape (False).
    ''' </summary>
    Public Function OriPortrait(ByVal PlotSettings As PlotSettings) As Boolean
        Dim result As Boolean = PlotSettings.PlotPaperSize.X < PlotSettings.PlotPaperSize.Y
        If PlotSettings.PlotRotation = PlotRotation.Degrees090 OrElse
            PlotSettings.PlotRotation = PlotRotation.Degrees270 Then
            result = Not result
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds a new settings object that starts as a copy of starterPs, keeping its model type, and
    ''' takes device, media, style sheet and optionally plot area and scale from sourcePs.
    ''' </summary>
    Public Function ClonePlotsetting(ByVal sourcePs As PlotSettings,
                                     ByVal starterPs As PlotSettings,
                                     Optional ByVal includePlotWhere As Boolean = False,
                                     Optional ByVal includePlotScales As Boolean = True) As PlotSettings
        ' A transaction from Commons1.NewTrans is open while the properties are copied and is
        ' disposed when the function returns.
        Using Commons1.NewTrans(Nothing)
            Dim resultPs As New PlotSettings(starterPs.ModelType)
            Dim starter_mt As Boolean = starterPs.ModelType
            Dim source_mt As Boolean = sourcePs.ModelType
            resultPs.CopyFrom(starterPs)
            Dim PSV As PlotSettingsValidator = PlotSettingsValidator.Current
            resultPs.PlotSettingsName = sourcePs.PlotSettingsName
            Try
                ' The device and media are set together and first, because changing the device
                ' resets what the validator allows for the media and every later setting.
                PSV.SetPlotConfigurationName(resultPs, sourcePs.PlotConfigurationName, sourcePs.CanonicalMediaName)
            Catch
                ' Failing to set device and media, or the style sheet below, aborts the clone with
                ' a message naming the values; most later groups swallow their errors so the
                ' remaining properties are still copied.
                Throw New System.Exception(StringTable.CachedText11() & sourcePs.PlotConfigurationName & StringTable.CachedText12() & sourcePs.CanonicalMediaName)
            End Try
            resultPs.PlotPlotStyles = sourcePs.PlotPlotStyles
            Try
                PSV.SetCurrentStyleSheet(resultPs, sourcePs.CurrentStyleSheet)
            Catch
                Throw New System.Exception(StringTable.CachedText13() & sourcePs.CurrentStyleSheet)
            End Try
            If includePlotWhere = True Then
                ' The window area is applied before the plot type, since a window plot type needs
                ' a window.
                PSV.SetPlotWindowArea(resultPs, sourcePs.PlotWindowArea)
                Try
                    PSV.SetPlotType(resultPs, sourcePs.PlotType)
                Catch

                End Try
            End If
            If includePlotScales = True Then
                PSV.SetUseStandardScale(resultPs, sourcePs.UseStandardScale)
                ' The scale type is set first; a ScaleToFit source has no fixed ratio to copy, so
                ' StdScale is skipped for it.
                If resultPs.UseStandardScale Then
                    PSV.SetStdScaleType(resultPs, sourcePs.StdScaleType)
                    If sourcePs.StdScaleType <> StdScaleType.ScaleToFit Then
                        Try
                            PSV.SetStdScale(resultPs, sourcePs.StdScale)
                        Catch

                        End Try
                    End If
                Else
                    ' Without a standard scale the source's custom ratio is copied instead.
                    PSV.SetCustomPrintScale(resultPs, sourcePs.CustomPrintScale)
                End If

            End If
            Try
                ' Each Try block is an independent group: a failure inside one skips the rest of
                ' that group only.
                PSV.SetPlotCentered(resultPs, sourcePs.PlotCentered)
                PSV.SetPlotOrigin(resultPs, sourcePs.PlotOrigin)
            Catch

            End Try
            Try
                PSV.SetPlotPaperUnits(resultPs, sourcePs.PlotPaperUnits)
                PSV.SetPlotRotation(resultPs, sourcePs.PlotRotation)
                PSV.SetPlotViewName(resultPs, sourcePs.PlotViewName)
            Catch

            End Try
            Try
                resultPs.DrawViewportsFirst = sourcePs.DrawViewportsFirst
                resultPs.PlotViewportBorders = sourcePs.PlotViewportBorders
                resultPs.PlotHidden = sourcePs.PlotHidden
            Catch

            End Try
            Try
                resultPs.PrintLineweights = sourcePs.PrintLineweights
                resultPs.ScaleLineweights = sourcePs.ScaleLineweights
            Catch

            End Try
            Try
                resultPs.ShadePlot = sourcePs.ShadePlot
                resultPs.ShadePlotResLevel = sourcePs.ShadePlotResLevel
                resultPs.ShadePlotCustomDpi = sourcePs.ShadePlotCustomDpi
            Catch

            End Try
            Return resultPs
        End Using
    End Function
    ''' <summary>
    ''' Convenience overload that discards the PlotInfo and uses its own transaction.
    ''' </summary>
    Public Function IsPlotToFile(ByVal ps As PlotSettings) As Boolean
        Dim pi As PlotInfo = Nothing
        Return IsPlotToFile(ps, pi, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Decides whether the plotter writes to a file and returns, through pi, the validated
    ''' PlotInfo; the caller owns that PlotInfo and must dispose it, as RunPlot does.
    ''' </summary>
    Public Function IsPlotToFile(ByVal ps As PlotSettings, ByRef pi As PlotInfo,
                                 Optional ByVal cTran As Transaction = Nothing,
                                 Optional ByVal PlotResultsColl As List(Of String) = Nothing) As Boolean
        Dim cTrani As Transaction
        ' A transaction opened here is disposed on every exit below, while a caller's transaction
        ' is left open.
        If cTran = Nothing Then
            cTrani = Commons1.NewTrans(Nothing)
        Else
            cTrani = cTran
        End If
        ' The current layout name is compared with the model layout's name from the string table
        ' to tell whether model space is active.
        Dim layo_mt As Boolean = (LayoutManager.Current.CurrentLayout = StringTable.CachedText14())
        Dim psCopy As PlotSettings
        ' Settings whose space differs from the active layout are rebuilt for the active space;
        ' only the local reference changes, the caller's object is untouched.
        If layo_mt <> ps.ModelType Then
            psCopy = Plot.NewPlotSettings(layo_mt, Nothing, ps.PlotConfigurationName)
            ps = Plot.ClonePlotsetting(ps, psCopy, False, True)
        End If
        Try
            pi = Plot_GetPlotInfo(ps, cTrani, Nothing, PlotResultsColl)
        Catch
            If cTran = Nothing Then cTrani.Dispose()
            Throw
        End Try
        Dim piconf As PlotConfig = pi.ValidatedConfig
        ' When validation fails the settings are rebuilt a second time, now including window area
        ' and plot type, and validated again without the results list.
        If pi.IsValidated = False Then
            psCopy = Plot.NewPlotSettings(layo_mt, Nothing, ps.PlotConfigurationName)
            ps = Plot.ClonePlotsetting(ps, psCopy, True, True)
            pi = Plot_GetPlotInfo(ps, cTrani, Nothing, Nothing)
            piconf = pi.ValidatedConfig
        End If

        ''Wenn die Eigenschft Ausgabe in Datei angeklickt ist...
        If piconf.PlotToFileCapability = PlotToFileCapability.MustPlotToFile Then
            If cTran = Nothing Then cTrani.Dispose()
            Return True
        End If

        Dim dn As String = StringTable.CachedText15()
        Dim pn As String = StringTable.CachedText15()
        ' Reading the port or device name may fail; then the table default assigned above is kept.
        Try
            pn = piconf.PortName
        Catch
        End Try
        Try
            dn = piconf.DeviceName
        Catch
        End Try
        ' Otherwise output counts as a file when the port name contains one marker string or the
        ' device name another, both compared upper-cased.
        If pn IsNot Nothing Then
            If (pn.ToUpper.Contains(StringTable.CachedText16()) OrElse (dn.ToUpper.Contains(StringTable.CachedText17()))) Then
                If cTran = Nothing Then cTrani.Dispose()
                Return True
            End If
        End If
        If cTran = Nothing Then cTrani.Dispose()
        Return False
    End Function
    ''' <summary>
    ''' Waits in steps of 100 ms while another plot runs; after more than 30000 steps, at least 3000
    ''' seconds, it returns False.
    ''' </summary>
    Private Function PlotIsNotBusy() As Boolean
        If PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting Then
            Commons1.ThisEditor().WriteMessage(StringTable.CachedText18())
            Dim iw As Long = 0
            While PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting
                System.Threading.Thread.Sleep(100)
                iw += 1
                If iw > 30000 Then
                    Return False
                End If
            End While
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the path cannot be opened for writing; an existing file is opened in
    ''' append mode, which leaves its content intact.
    ''' </summary>
    Public Function FileIsNotForWrite(ByVal filepath As String) As Boolean
        If System.IO.File.Exists(filepath) Then
            Try
                Dim fs As New System.IO.FileStream(filepath, IO.FileMode.Append, IO.FileAccess.Write)
                fs.Close()
                fs.Dispose()
                Return False
            Catch
                Return True
            End Try

        Else
            Try
                ' A missing file is created here, so a file of length 0 exists afterwards; RunPlot
                ' relies on that length to detect a plot that wrote nothing.
                Dim fs As New System.IO.FileStream(filepath, IO.FileMode.Create)
                fs.Close()
                fs.Dispose()
                Return False
            Catch
                Return True
            End Try
        End If
    End Function

    ''' <summary>
    ''' Plots one sheet with the given settings, returning True on success; outputfilePath is
    ''' extended with a driver-dependent suffix for file output and set to Nothing when output does
    ''' not go to a file.
    ''' </summary>
    Public Function RunPlot(ByVal ps As PlotSettings, ByRef outputfilePath As String,
                                    ByVal tran As Transaction,
                                    Optional ByVal PlotResultsColl As List(Of String) = Nothing,
                                    Optional ByVal hidden As Boolean = False,
                                    Optional ByVal copies As Integer = 1) As Boolean
        Dim layo_mt As Boolean = (Teigha.DatabaseServices.LayoutManager.Current.CurrentLayout = StringTable.CachedText14())

        ' Settings for the other space are replaced by a clone built for the active layout, so the
        ' engine always plots the active space.
        If layo_mt <> ps.ModelType Then
            ps = ClonePlotsetting(ps, NewPlotSettings(layo_mt, Nothing, ps.PlotConfigurationName), False, True)
        End If

        ' The activation check comes after the clone, so an unactivated call returns False before
        ' any PlotInfo is created or needs disposing.
        If IsActivated = False Then Return False
        ' Without a caller's list the messages go to a local list that is discarded.
        If PlotResultsColl Is Nothing Then PlotResultsColl = New List(Of String)
        ' 1. Get most similar valid Papersize
        RunPlot_CorrectAltPapersize(ps)
        '3. Plottyp
        Dim pi As PlotInfo = Nothing
        ' This also builds the validated PlotInfo, which every later return path disposes.
        Dim isFile As Boolean = Plot.IsPlotToFile(ps, pi, tran, Nothing)
        PlotResultsColl.Add(StringTable.CachedText19() & ps.PlotConfigurationName.ToString)
        PlotResultsColl.Add(StringTable.CachedText20() & GetPapersizeLocale(ps.CanonicalMediaName, ps))
        PlotResultsColl.Add(StringTable.CachedText21() & ps.PlotPaperSize.ToString)
        PlotResultsColl.Add(StringTable.CachedText22() & ps.CurrentStyleSheet.ToString)
        If isFile = True Then
            ' File output is always written as a single copy.
            copies = 1
            Dim ddir As String = IO.Path.GetDirectoryName(outputfilePath)
            If IO.Directory.Exists(ddir) = False Then
                PlotResultsColl.Add(StringTable.CachedText23() & ddir)
                pi.Dispose()
                Return False
            End If
            ' The suffix is added before the write test so the test applies to the final file
            ' name.
            SetOutPath(ps, outputfilePath, pi)
            PlotResultsColl.Add(StringTable.CachedText24() & outputfilePath)
            If FileIsNotForWrite(outputfilePath) Then
                PlotResultsColl.Add(StringTable.CachedText25())
                pi.Dispose()
                Return False
            End If
        Else
            outputfilePath = Nothing
        End If
        If PlotIsNotBusy() = False Then
            PlotResultsColl.Add(StringTable.CachedText26())
            PlotResultsColl.Add(StringTable.CachedText27())
            pi.Dispose()
            Return False
        End If
        ' The state is checked again after waiting, and only a free engine is used.
        If PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting Then
            Using engine As PlotEngine = PlotFactory.CreatePublishEngine()
                If hidden = True Then
                    ' The hidden path shows no dialog. An error while generating graphics is
                    ' reported as in the dialog path, the page and document are still ended, and
                    ' the plot fails.
                    engine.BeginPlot(Nothing, Nothing)
                    ' The drawing's file name is passed as the document name for the job.
                    engine.BeginDocument(pi, Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase.Filename, Nothing, copies, isFile, outputfilePath)
                    Dim page As New PlotPageInfo
                    engine.BeginPage(page, pi, True, Nothing)
                    Dim CloseEngine As Boolean = False
                    Try
                        engine.BeginGenerateGraphics(Nothing)
                        engine.EndGenerateGraphics(Nothing)
                    Catch E As System.Exception
                        PlotResultsColl.Add(StringTable.CachedText33() & E.Message & StringTable.CachedText34())
                        CloseEngine = True
                    End Try
                    Try
                        engine.EndPage(Nothing)
                        engine.EndDocument(Nothing)
                    Catch
                    End Try
                    engine.EndPlot(Nothing)
                    If CloseEngine = True Then
                        pi.Dispose()
                        Return False
                    End If
                Else
                    ' The dialog's texts and both progress ranges (0 to 100) are set before
                    ' BeginPlot receives it.
                    Using CPD As New PlotProgressDialog(False, 1, True)
                        CPD.PlotMsgString(PlotMessageIndex.DialogTitle) = StringTable.CachedText28()
                        CPD.PlotMsgString(PlotMessageIndex.CancelJobButtonMessage) = StringTable.CachedText29()
                        CPD.PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage) = StringTable.CachedText30()

                        CPD.PlotMsgString(PlotMessageIndex.SheetSetProgressCaption) = StringTable.CachedText31()

                        CPD.PlotMsgString(PlotMessageIndex.SheetProgressCaption) = StringTable.CachedText32()
                        CPD.LowerPlotProgressRange = 0
                        CPD.UpperPlotProgressRange = 100
                        CPD.PlotProgressPos = 0
                        CPD.OnBeginPlot()
                        CPD.IsVisible = True
                        engine.BeginPlot(CPD, Nothing)
                        engine.BeginDocument(pi, Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase.Filename, Nothing, copies, isFile, outputfilePath)

                        CPD.OnBeginSheet()
                        CPD.LowerSheetProgressRange = 0
                        CPD.UpperSheetProgressRange = 100
                        CPD.SheetProgressPos = 0
                        Dim PageInfo As New PlotPageInfo
                        engine.BeginPage(PageInfo, pi, True, Nothing)
                        Dim CloseEngine As Boolean = False
                        Try
                            engine.BeginGenerateGraphics(Nothing)
                            engine.EndGenerateGraphics(Nothing)
                        Catch E As System.Exception
                            PlotResultsColl.Add(StringTable.CachedText33() & E.Message & StringTable.CachedText34())
                            CloseEngine = True
                        Finally
                            Try
                                engine.EndPage(Nothing)
                            Catch
                            End Try
                            Try
                                engine.EndDocument(Nothing)
                            Catch
                            End Try
                            Try
                                engine.EndPlot(Nothing)
                            Catch
                            End Try
                            ' Tell the progress dialog that the document has completed plotting.
                            CPD.SheetProgressPos = 100
                            CPD.OnEndSheet()
                            CPD.PlotProgressPos = 100
                            CPD.OnEndPlot()

                        End Try
                        If CloseEngine = True Then
                            pi.Dispose()
                            Return False
                        End If
                    End Using
                End If
            End Using
            ' A file still of length 0 after plotting, as FileIsNotForWrite may have created it,
            ' means the engine produced no output.
            If isFile AndAlso (New System.IO.FileInfo(outputfilePath).Length = 0) Then
                PlotResultsColl.Add(StringTable.CachedText35())
                pi.Dispose()
                Return False
            End If
            PlotResultsColl.Add(StringTable.CachedText36())

            pi.Dispose()
            Return True
        Else
            PlotResultsColl.Add(StringTable.CachedText37())
            pi.Dispose()
            Return False
        End If


    End Function
    ''' <summary>
    ''' Moves ps to the closest allowed paper of its own plotter and returns False when no such
    ''' paper is found, leaving the media as it was.
    ''' </summary>
    Private Function RunPlot_CorrectAltPapersize(ByVal ps As PlotSettings) As Boolean
        Dim pstyvali As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim Altsize As String = Plot.FindSimilarPapersizes(ps, ps.PlotConfigurationName, True)
        If Altsize Is Nothing OrElse Altsize = StringTable.CachedText15() Then Return False
        ' The validator is called only when the media actually changes.
        If Altsize <> ps.CanonicalMediaName Then
            pstyvali.SetCanonicalMediaName(ps, Altsize)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds a PlotInfo for the given settings and validates it; with no layout name the current
    ''' layout is used.
    ''' </summary>
    Private Function Plot_GetPlotInfo(ByVal PlotSet As PlotSettings,
         ByVal cTran As Transaction, ByVal Layoutname As String,
                                      Optional ByVal PlotResultsColl As List(Of String) = Nothing) As PlotInfo
        Dim PlotInfo As New PlotInfo()
        Dim ActLay As String = Layoutname
        If Layoutname Is Nothing Then ActLay = LayoutManager.Current.CurrentLayout
        Dim CWDB As Database = Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase
        Dim LayoutD As DBDictionary = cTran.GetObject(CWDB.LayoutDictionaryId, OpenMode.ForRead)
        Dim Currentlayout As ObjectId = LayoutD(ActLay)
        ' Model settings always target the model layout, whatever layout is current.
        If PlotSet.ModelType = True Then
            PlotInfo.Layout = LayoutD(StringTable.CachedText14())
        Else
            ' Paper settings while model space is current use the first other layout in dictionary
            ' order, since the model layout cannot take paper-space settings.
            If Currentlayout = LayoutD(StringTable.CachedText14()) Then
                For Each item As DBDictionaryEntry In LayoutD
                    If item.Value <> Currentlayout Then
                        PlotInfo.Layout = item.Value
                        Exit For
                    End If
                Next
            Else
                PlotInfo.Layout = Currentlayout
            End If
        End If

        ' With media matching enabled the validator may replace unsupported media by a matching
        ' one instead of failing.
        Dim PlotInfoVali As New PlotInfoValidator With {
            .MediaMatchingPolicy = MatchingPolicy.MatchEnabled
        }

        ' The settings act as overrides on the chosen layout, so the layout's own stored settings
        ' stay unchanged.
        PlotInfo.OverrideSettings = PlotSet
        PlotInfoVali.Validate(PlotInfo)
        Return PlotInfo
    End Function
    Private Sub SetOutPath(ByVal ps As PlotSettings,
                              ByRef outp As String, Optional ByVal pi As PlotInfo = Nothing)
        ' pi.ValidatedConfig is read here, so callers pass the validated PlotInfo; device and
        ' driver names are joined and upper-cased so one test covers both.
        Dim outputname As String = ps.PlotConfigurationName & StringTable.CachedText38() & pi.ValidatedConfig.DriverName
        outputname = outputname.ToUpper
        ' The checks run in order and only the first matching marker appends its suffix; with no
        ' match the path is left unchanged.
        If outputname.Contains(StringTable.CachedText39()) Then
            outp = outp & StringTable.CachedText40()
            Exit Sub
        ElseIf outputname.Contains(StringTable.CachedText17()) Then
            outp = outp & StringTable.CachedText41()
            Exit Sub
        ElseIf outputname.Contains(StringTable.CachedText42()) Then
            outp = outp & StringTable.CachedText43()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Merges the PDF files into one document in the given order, page by page; a file that cannot
    ''' be opened is skipped and the rest are still saved to outputfilePath.
    ''' </summary>
    Private Sub CombinePDFS(ByVal files() As String, ByVal outputfilePath As String)
        Dim doc As New PdfSharp.Pdf.PdfDocument
        Using doc
            For Each filei As String In files
                Try
                    ' Import mode is needed so the pages can be added to another document.
                    Dim inputDocument As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(filei, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                    Using inputDocument
                        Dim count As Integer = inputDocument.PageCount
                        For index As Integer = 0 To count - 1
                            Dim page As PdfSharp.Pdf.PdfPage = inputDocument.Pages(index)
                            doc.AddPage(page)
                        Next

                    End Using
                Catch
                End Try
            Next
            doc.Save(outputfilePath)
        End Using

    End Sub
    ''' <summary>
    ''' Changes ps in place to an alternative plotter, paper size and/or plot style table, then
    ''' restores the paper units and adjusts the rotation so the drawing keeps its orientation.
    ''' </summary>
    Public Sub ApplyAlts(ByVal ps As PlotSettings,
                            Optional ByVal AltPlotterName As String = Nothing,
                            Optional ByVal AltPapersize As String = Nothing,
                            Optional ByVal AltCtb As String = Nothing)
        Dim layo_mt As Boolean = (LayoutManager.Current.CurrentLayout =
                                  StringTable.CachedText14())
        Dim ps_mt As Boolean = ps.ModelType
        Dim PlotSetValida As PlotSettingsValidator = PlotSettingsValidator.Current

        ' The old values are captured first because the device change below resets units and paper
        ' size.
        Dim olddevicename As String = ps.PlotConfigurationName
        Dim oldmedianame As String = ps.CanonicalMediaName
        Dim oldunits As PlotPaperUnit = ps.PlotPaperUnits
        Dim oldPapersize As Point2d = ps.PlotPaperSize
        Try

            ' ps may be a database object opened for read; the upgrade is attempted and a failure,
            ' for example on an object outside the database, is ignored.
            If ps.IsWriteEnabled = False Then ps.UpgradeOpen()
        Catch

        End Try
        Try
            If String.IsNullOrEmpty(AltPlotterName) = False Then
                olddevicename = AltPlotterName
                If String.IsNullOrEmpty(AltPapersize) = True Then
                    ' Without an explicit paper the nearest allowed paper on the new plotter is
                    ' used; this may be Nothing, leaving the choice to the validator.
                    oldmedianame = Plot.FindSimilarPapersizes(ps, olddevicename, True)
                    PlotSetValida.SetPlotConfigurationName(ps, olddevicename, oldmedianame)
                Else
                    oldmedianame = AltPapersize
                    PlotSetValida.SetPlotConfigurationName(ps, olddevicename, oldmedianame)
                End If
            End If

            Dim ctbs As StringCollection = PlotSetValida.GetPlotStyleSheetList()
            Dim hadctb As String = ps.CurrentStyleSheet
            Dim nactb As Boolean = ctbs.Contains(hadctb)
            If String.IsNullOrEmpty(AltCtb) = False Then
                Try
                    PlotSetValida.SetCurrentStyleSheet(ps, AltCtb)
                Catch
                    Throw
                End Try

            End If
            ' An explicit paper is set again after the style sheet, mapped through
            ' GetPapersizeMediaName first.
            If String.IsNullOrEmpty(AltPapersize) = False Then
                oldmedianame = AltPapersize
                oldmedianame = GetPapersizeMediaName(oldmedianame, ps)
                PlotSetValida.SetCanonicalMediaName(ps, oldmedianame)
            End If

            Try
                ' The old units are restored because a new device or paper can change them.
                PlotSetValida.SetPlotPaperUnits(ps, oldunits)
            Catch

            End Try

            ' When the paper's orientation changed, the rotation moves to the neighbouring enum
            ' value: 0 becomes 90 and 180 becomes 270, and 90 or 270 move back; old 297 x 210 at 0
            ' degrees with new 210 x 297 gives 90 degrees.
            If (ps.PlotPaperSize.X > ps.PlotPaperSize.Y) <>
                                           (oldPapersize.X > oldPapersize.Y) Then
                If ps.PlotRotation = PlotRotation.Degrees000 OrElse ps.PlotRotation = PlotRotation.Degrees180 Then
                    PlotSetValida.SetPlotRotation(ps, CType(ps.PlotRotation + 1, Teigha.DatabaseServices.PlotRotation))
                Else
                    PlotSetValida.SetPlotRotation(ps, CType(ps.PlotRotation - 1, Teigha.DatabaseServices.PlotRotation))
                End If
            End If
        Catch EX As System.Exception
            ' Any failure in the sequence is rethrown as a new exception whose message starts with
            ' a table string followed by the original message.
            Throw New System.Exception(StringTable.CachedText44() & EX.Message)
        End Try

    End Sub
End Module
