' Binds four WinForms combo boxes and an info label to the page setups of a BricsCAD drawing: page
' setups, plotters, plot styles and paper sizes, each list with a placeholder entry at index 0.
' LoadDrawing or LoadDatabase fills mPlots and the style list, and LoadPlotSettings rebuilds the
' page setup and plotter lists. Choosing a page setup pushes its plotter, paper and style into the
' other combos; selecting a plotter rebuilds the paper list through the plotter change handler.
' ApplyAlts writes the user's choices into a PlotSettings copy from SelectedPlotSetting, and
' PlotSettingUI2 adds an optional forced orientation. Option Compare Text makes every =, <> and
' Like string test here case-insensitive.
Option Compare Text
Imports System.Collections.Specialized
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports App.Strings

''' <summary>
''' Works only through the combos passed in, reacting to their SelectedIndexChanged events until
''' Dispose detaches the handlers.
''' </summary>
Public Class PlotSettingUI
    Implements IDisposable
    Public cbPageSetups As ComboBox
    Dim lblPlotInfo As Label

    Public cbPlotters As ComboBox
    ''' <summary>
    ''' Plotter index recorded after each programmatic fill or selection, so the plotter handler can
    ''' skip repeated events and cbPaperSizesPopulate can still read the plotter chosen before the
    ''' change.
    ''' </summary>
    Dim prevPlotterSelectedIndex As Integer
    Public cbCtbs As ComboBox
    ''' <summary>
    ''' Kind of style list currently in cbCtbs; SetSTB_CTB compares against it to avoid reloading,
    ''' and ApplyAlts uses it to find the full style name again.
    ''' </summary>
    Dim ctbsStbFlag As Boolean
    Public cbPaperSizes As ComboBox
    ''' <summary>
    ''' Page setups read from the current drawing; the page setup combo shows their names and
    ''' SelectedPlotSetting copies from them.
    ''' </summary>
    Public mPlots As List(Of PlotSettings)
    ''' <summary>
    ''' Full device names from the validator; used to tell whether a shown plotter name had its
    ''' suffix removed.
    ''' </summary>
    Public plotternames As StringCollection
    Public NoLayoutAsPlotSettings As Boolean
    Public Event GetPaperSizes As GetPapersizes_Event
    Public Event ComboPaperSizesNewlyPopulated As ComboPapersItemsChanged
    Dim disposedValue As Boolean
    ''' <summary>
    ''' Shared by every instance: when set, it replaces the built-in placeholder text in all four
    ''' combos.
    ''' </summary>
    Public Shared defaultTopValue As String
    Dim TitlePlotterList As String
    Dim TitlePaperSizeList As String
    Dim TitleCtbList As String
    Dim TitleNonePageSetupList As String
    ''' <summary>
    ''' A list left as Nothing lets every item through; an empty list lets none through.
    ''' </summary>
    Public validStyleNameWildcards As List(Of String)
    Public validPaperSizeWildcards As List(Of String)
    Public validPlotterNameWildcards As List(Of String)
    ''' <summary>
    ''' When set, plotter names ending in CachedText56 are shown without their last four characters
    ''' and the suffix is added back before any lookup.
    ''' </summary>
    Public drop_pc3_in_plottername As Boolean
    Public drop_ctb_in_stylename As Boolean
    ''' <summary>
    ''' Both flags are read by LoadPlotSettings; call UpdateModelTypeChanged after changing them.
    ''' </summary>
    Public PageSetupForModel As Boolean = True
    Public PageSetupForLayout As Boolean = True

    ''' <summary>
    ''' Any control passed as Nothing is replaced by a private, unseen one, so the rest of the class
    ''' never tests for Nothing.
    ''' </summary>
    Sub New(ByVal icbPageSetup As ComboBox, iPlotInfo As Label, icbStyles As ComboBox, icbPapers As ComboBox, Optional ByVal icbPlotters As ComboBox = Nothing)
        cbPageSetups = icbPageSetup
        lblPlotInfo = iPlotInfo
        cbCtbs = icbStyles
        cbPaperSizes = icbPapers
        cbPlotters = icbPlotters
        If cbCtbs Is Nothing Then
            cbCtbs = New ComboBox
        End If
        If cbPageSetups Is Nothing Then
            cbPageSetups = New ComboBox
        End If
        If cbPaperSizes Is Nothing Then
            cbPaperSizes = New ComboBox
        End If
        If cbPlotters Is Nothing Then
            cbPlotters = New ComboBox
        End If
        If lblPlotInfo Is Nothing Then
            lblPlotInfo = New Label
        End If
        ' DropDownList stops typed text, so every selection is a real list item or the
        ' placeholder.
        cbPaperSizes.DropDownStyle = ComboBoxStyle.DropDownList
        cbPlotters.DropDownStyle = ComboBoxStyle.DropDownList
        cbCtbs.DropDownStyle = ComboBoxStyle.DropDownList
        cbPageSetups.DropDownStyle = ComboBoxStyle.DropDownList

        AddHandler cbPageSetups.SelectedIndexChanged, AddressOf cbPageSetups_SelectedIndexChanged
        AddHandler cbPaperSizes.SelectedIndexChanged, AddressOf cbPaperSizes_SelectedIndexChanged
        AddHandler cbPlotters.SelectedIndexChanged, AddressOf cbPlotters_SelectedIndexChanged
        AddHandler cbCtbs.SelectedIndexChanged, AddressOf cbCtbs_SelectedIndexChanged
        Try
            ' Starts with the non-STB style list; a failure is ignored and leaves the style combo
            ' as it was.
            SetSTB_CTB(False)
        Catch

        End Try
    End Sub

    'Setup Ctbs depending if Stb style or not
    Public Sub SetSTB_CTB(ByVal stbflag As Boolean)
        ' Item 0 is the placeholder, so with two items or more a style list is loaded, of the kind
        ' ctbsStbFlag records (the names shown may have lost their suffix). With fewer than two
        ' items the list is always rebuilt.
        If cbCtbs.Items.Count >= 2 Then
            If ctbsStbFlag = stbflag Then
                'style type unchanged so exit sub
                Exit Sub
            End If
        End If
        Dim styleNames() As String
        ' Fetched before clearing, so a throw from GetPlotStyleNames leaves the old list in place.
        styleNames = Plot.GetPlotStyleNames(stbflag)
        cbCtbs.Items.Clear()
        SubGetDefaultTopLabelStyle()
        For Each s As String In styleNames
            If ThisPlotStyleIsValid(s) Then
                ' Keeps only the text before the first occurrence of the CachedText46 marker;
                ' ApplyAlts recovers the full name by matching this prefix.
                If s.Contains(StringTable.CachedText46()) AndAlso drop_ctb_in_stylename Then
                    cbCtbs.Items.Add(s.Substring(0, s.IndexOf(StringTable.CachedText46())))
                Else
                    cbCtbs.Items.Add(s)
                End If
            End If
        Next
        ctbsStbFlag = stbflag
        ' Resets the style choice to the placeholder after every rebuild.
        cbCtbs.SelectedIndex = 0
    End Sub
    'Set the PageSetups settings for the UI given the DWG file
    Public Function LoadDrawing(ByVal dwgpath As String) As Boolean
        If Disposed Then
            Throw New Exception(StringTable.CachedText47())
        End If
        ' A path equal to this sentinel text clears the page setup list instead of opening a file.
        If dwgpath = StringTable.CachedText15() Then
            mPlots = New List(Of PlotSettings)
            LoadPlotSettings()
        Else
            Dim LockDoc As Bricscad.ApplicationServices.DocumentLock
            Dim newDocument As Bricscad.ApplicationServices.Document = Nothing, rDB As Teigha.DatabaseServices.Database
            Try
                ' The drawing is opened hidden; on failure the error is shown and the UI is reset
                ' to an empty page setup list.
                rDB = Commons1.OpenDwgAsHiddenDatabase(dwgpath, newDocument)
            Catch ex As Exception
                MessageBox.Show(StringTable.CachedText48() & dwgpath & Environment.NewLine &
                                StringTable.CachedText49() & ex.Message, StringTable.CachedText50())
                LoadDatabase(Nothing)
                Return False
            End Try
            LockDoc = Nothing
            If newDocument IsNot Nothing Then
                ' The document stays locked while settings are read and the lock is released on
                ' both the failure and the success paths.
                LockDoc = newDocument.LockDocument
            End If

            Try
                LoadDatabase(rDB)
            Catch ex As Exception
                If newDocument IsNot Nothing Then LockDoc.Dispose()
                MessageBox.Show(StringTable.CachedText51() & ex.Message)
                Return False
            End Try
            If newDocument IsNot Nothing Then LockDoc.Dispose()
        End If
        Return True
    End Function

    'set the contained PageSetups against the contents of the provided database
    Public Sub LoadDatabase(ByVal db As Teigha.DatabaseServices.Database)
        If Disposed Then
            Throw New Exception(StringTable.CachedText47())
        End If
        Dim IsSTB As Boolean
        If db Is Nothing Then
            mPlots = New List(Of PlotSettings)
            LoadPlotSettings()
            Exit Sub
        End If
        IsSTB = False
        ' The kind of style table in the drawing decides which style list is loaded, before the
        ' page setups are read.
        IsSTB = Plot.IsSTB(db)
        SetSTB_CTB(IsSTB)
        mPlots = Plot.GetPlotSettings(db, NoLayoutAsPlotSettings, False, Nothing)

        LoadPlotSettings()
    End Sub

    ''' <summary>
    ''' Rebuilds the page setup list from the mPlots already loaded, without rereading the drawing;
    ''' the plotter list is kept because it is not empty.
    ''' </summary>
    Public Sub UpdateModelTypeChanged()
        LoadPlotSettings()
    End Sub

    'set the PageSetups settings for the UI.  Requires mPlots be set already in the object
    Private Sub LoadPlotSettings(Optional ByVal reloadOtherSettings As Boolean = True)
        ' Clearing and selecting the placeholder fires the page setup handler, which only resets
        ' the info label at index 0.
        cbPageSetups.Items.Clear()
        SubGetPageSetupDefault()
        cbPageSetups.SelectedIndex = 0
        lblPlotInfo.Text = StringTable.CachedText15()
        If Not mPlots Is Nothing Then
            If PageSetupForModel Then
                For Each item As PlotSettings In mPlots
                    If item.ModelType Then
                        cbPageSetups.Items.Add(item.PlotSettingsName)
                    End If
                Next
            End If
            ' A divider entry is placed between model and layout setups only when both kinds are
            ' shown and at least one setup exists.
            If PageSetupForModel And PageSetupForLayout AndAlso mPlots.Count > 0 Then
                cbPageSetups.Items.Add(StringTable.CachedText52())
            End If
            If PageSetupForLayout Then
                For Each item As PlotSettings In mPlots
                    If Not item.ModelType Then
                        cbPageSetups.Items.Add(item.PlotSettingsName)
                    End If
                Next
            End If
        End If
        ' The plotter list is rebuilt only on request (False) or when it is empty, so the default
        ' call keeps the user's plotter list.
        If Not reloadOtherSettings OrElse cbPlotters.Items.Count <= 0 Then
            Dim psv As PlotSettingsValidator
            psv = PlotSettingsValidator.Current

            cbPlotters.Items.Clear()
            Try
                ' If the device list cannot be read the previous plotternames value is kept.
                plotternames = psv.GetPlotDeviceList
            Catch
            End Try
            SubGetDefaultTopValue()

            For Each plotter As String In plotternames
                Dim pl As String = plotter
                ' ThisPlotterIsValid takes the name ByRef, tests the full name against the
                ' wildcards and then may shorten pl, so the shortened name is what gets added.
                If ThisPlotterIsValid(pl) Then
                    cbPlotters.Items.Add(pl)
                End If
            Next
            ' Items.Clear resets the selection, so this records -1 until a plotter is chosen.
            prevPlotterSelectedIndex = cbPlotters.SelectedIndex

        End If
        cbPageSetups.SelectedIndex = 0
        PopulateFieldsFromPageSetup()
    End Sub

    Protected Overridable Sub cbPageSetups_SelectedIndexChanged(sender As Object, e As EventArgs)
        'To trap for the Absence of a selected PageSetup
        Try
            ' An entry whose first five characters match CachedText53 is never left selected:
            ' selection moves to the next entry, raising this handler again. The Try also absorbs
            ' text shorter than five characters and moving past the last entry.
            If cbPageSetups.SelectedItem.ToString.Substring(0, 5) = StringTable.CachedText53() Then
                cbPageSetups.SelectedIndex += 1
            End If
        Catch
        End Try
        PopulateFieldsFromPageSetup()
    End Sub

    Protected Overridable Sub cbPlotters_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Skips events that do not really change the plotter, such as reselecting the one
        ' PopulateFieldsFromPageSetup already chose.
        If prevPlotterSelectedIndex = cbPlotters.SelectedIndex Then
            Exit Sub
        End If
        cbPaperSizesPopulate()
        ' Updated only after the paper list is rebuilt, because cbPaperSizesPopulate reads the old
        ' index.
        prevPlotterSelectedIndex = cbPlotters.SelectedIndex
    End Sub

    Private Sub PopulateFieldsFromPageSetup()
        Dim pageSetup As PlotSettings
        lblPlotInfo.Text = StringTable.CachedText15()

        ' Index 0 is the placeholder, so only a real page setup fills the other combos.
        If cbPageSetups.SelectedIndex > 0 Then
            pageSetup = Nothing
            ' The first page setup with the selected name is used; with duplicate names the later
            ' ones cannot be reached.
            For Each ps As PlotSettings In mPlots
                If ps.PlotSettingsName = cbPageSetups.SelectedItem.ToString Then
                    pageSetup = ps
                    Exit For
                End If
            Next
            If pageSetup Is Nothing Then
                lblPlotInfo.Text = StringTable.CachedText54()
                Exit Sub
            End If
            lblPlotInfo.Text = StringTable.CachedText55() &
                pageSetup.PlotConfigurationName & Environment.NewLine
            Dim plotter As String = pageSetup.PlotConfigurationName
            If drop_pc3_in_plottername AndAlso plotter.ToLower.EndsWith(StringTable.CachedText56()) Then
                ' Removes four characters so the name matches the shortened plotter entries.
                plotter = plotter.Substring(0, plotter.Length - 4)
            End If
            Try
                ' Selecting the plotter raises the plotter handler, which rebuilds cbPaperSizes
                ' for it before the paper size is looked up below.
                SelectComboEntry(cbPlotters, plotter)
            Catch
            End Try
            Dim papersize As String = Plot.GetPapersizeLocale(pageSetup.CanonicalMediaName, pageSetup)
            ' SelectComboEntry leaves the selection unchanged when the name is missing, so
            ' comparing the text shows whether the plotter was found.
            If cbPlotters.SelectedItem Is Nothing OrElse cbPlotters.SelectedItem.ToString <> plotter Then
                lblPlotInfo.Text &= StringTable.CachedText57() & Environment.NewLine
                ' Falls back to the placeholder plotter and only reports the paper size in the
                ' label.
                cbPlotters.SelectedIndex = 0
                If papersize <> StringTable.CachedText15() Then
                    lblPlotInfo.Text &= StringTable.CachedText58() & papersize & Environment.NewLine
                End If
            Else
                If papersize = StringTable.CachedText15() Then
                    lblPlotInfo.Text &= StringTable.CachedText59() & pageSetup.CanonicalMediaName & Environment.NewLine
                Else
                    SelectComboEntry(cbPaperSizes, papersize)
                    ' When the exact paper is not listed for this plotter, a similar paper is
                    ' searched for and selected instead, with the label saying so.
                    If cbPaperSizes.SelectedItem Is Nothing OrElse cbPaperSizes.SelectedItem.ToString.ToUpper <> papersize.ToUpper Then
                        Dim similar As String
                        similar = Plot.FindSimilarPapersizes(pageSetup, pageSetup.PlotConfigurationName, True)
                        lblPlotInfo.Text &= StringTable.CachedText58() & papersize & Environment.NewLine
                        If similar = StringTable.CachedText15() OrElse similar Is Nothing Then
                            lblPlotInfo.Text &= StringTable.CachedText60() & Environment.NewLine
                        Else
                            lblPlotInfo.Text &= StringTable.CachedText61() & Environment.NewLine
                            SelectComboEntry(cbPaperSizes, Plot.GetPapersizeLocale(similar, pageSetup))
                        End If
                    Else
                        lblPlotInfo.Text &= StringTable.CachedText58() & papersize & Environment.NewLine
                    End If
                    ' Tries the full style name first, then the name cut at the marker, so the
                    ' entry is found whether or not names are shortened.
                    SelectComboEntry(cbCtbs, pageSetup.CurrentStyleSheet)
                    Dim styleName As String = pageSetup.CurrentStyleSheet
                    If styleName.Contains(StringTable.CachedText46()) AndAlso drop_ctb_in_stylename Then
                        styleName = styleName.Substring(0, styleName.IndexOf(StringTable.CachedText46()))
                    End If
                    SelectComboEntry(cbCtbs, styleName)
                End If
            End If
            lblPlotInfo.Text &= StringTable.CachedText62() & pageSetup.CurrentStyleSheet

        End If
        ' Keeps the handler's memory in step with the plotter chosen here.
        prevPlotterSelectedIndex = cbPlotters.SelectedIndex
    End Sub

    Private Sub cbPaperSizesPopulate()
        ' The old paper name is saved before Clear so it can be carried over to the new plotter.
        Dim oldPapersize As String = StringTable.CachedText15()
        If cbPaperSizes.SelectedIndex > 0 Then
            oldPapersize = cbPaperSizes.SelectedItem.ToString
        End If
        cbPaperSizes.Items.Clear()
        If cbPlotters.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim currPlotter As String = cbPlotters.SelectedItem.ToString
        ' A shown name that is not a device name was shortened, so the suffix is added back to get
        ' the device name.
        If drop_pc3_in_plottername AndAlso Not plotternames.Contains(currPlotter) Then
            currPlotter = currPlotter & StringTable.CachedText56()
        End If
        ' Proceeds for a real plotter, or for the placeholder when its text is itself a device
        ' name.
        If cbPlotters.SelectedIndex > 0 OrElse plotternames.Contains(currPlotter) Then
            Dim locpapersizes, papersizes As List(Of String)
            locpapersizes = Nothing
            papersizes = Nothing
            Try
                'here we collect papersize
                RaiseEvent GetPaperSizes(currPlotter, locpapersizes, papersizes)
                If locpapersizes Is Nothing Then
                    Plot.GetPapersizes(currPlotter, locpapersizes)
                End If
                cbPaperSizes.Enabled = True

                SubGetDefaulttoplabelpapersize()
                For Each paper As String In locpapersizes
                    If ThisPapersizeIsValid(paper) Then
                        cbPaperSizes.Items.Add(paper)
                    End If
                Next
                cbPaperSizes.SelectedIndex = 0
                RaiseEvent ComboPaperSizesNewlyPopulated()
                ' Carries the earlier paper over only when a real plotter was chosen before and a
                ' real paper was selected. A settings object for the old plotter is given that
                ' paper, then the most similar paper of the new plotter is found and selected by
                ' its localized name.
                If prevPlotterSelectedIndex > 0 And oldPapersize <> StringTable.CachedText15() Then
                    Dim oldps, newps As PlotSettings
                    oldps = Nothing
                    newps = Nothing
                    ' prevPlotterSelectedIndex still holds the earlier plotter here, since the
                    ' handler updates it only after this method returns.
                    Dim previousPlotter As String = cbPlotters.Items(prevPlotterSelectedIndex).ToString
                    If drop_pc3_in_plottername AndAlso Not plotternames.Contains(previousPlotter) Then previousPlotter &= StringTable.CachedText56()
                    Dim brxpsv = PlotSettingsValidator.Current
                    Dim similar As String = StringTable.CachedText15()

                    ' A failure here leaves similar at CachedText15, so the next block selects
                    ' nothing and the placeholder stays.
                    Try
                        oldps = Plot.NewPlotSettings(False, Nothing, previousPlotter)
                        oldPapersize = Plot.GetPapersizeMediaName(oldPapersize, oldps) 'to find canonical name
                        brxpsv.SetCanonicalMediaName(oldps, oldPapersize) 'to change settings
                        similar = Plot.FindSimilarPapersizes(oldps, currPlotter, True)
                    Catch
                    End Try
                    Try
                        If similar <> StringTable.CachedText15() Then
                            newps = Plot.NewPlotSettings(False, Nothing, Nothing)
                            brxpsv.SetPlotConfigurationName(newps, currPlotter, Nothing)
                            similar = Plot.GetPapersizeLocale(similar, newps)
                            SelectComboEntry(cbPaperSizes, similar)
                        End If

                    Catch ex As Exception
                        LogSizesError(ex)
                    End Try

                Else
                    cbPaperSizes.SelectedIndex = 0
                End If
            Catch exc As Exception
                LogSizesError(exc)
            End Try
        Else
            SubGetDefaulttoplabelpapersize()
            cbPaperSizes.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Replaces the paper list with one disabled entry carrying the error text, so the failure is
    ''' visible in place of the sizes.
    ''' </summary>
    Private Sub LogSizesError(ByVal e As Exception)

        cbPaperSizes.Items.Clear()
        cbPaperSizes.Items.Add(StringTable.CachedText63() & e.Message)
        cbPaperSizes.SelectedIndex = 0
        cbPaperSizes.Enabled = False
    End Sub

    'Apply any PlotSettings alterations
    Public Overridable Sub ApplyAlts(ByVal ps As PlotSettings)
        If Disposed Then
            Throw New Exception(StringTable.CachedText47())
        End If
        Dim isLayout As Boolean = LayoutManager.Current.CurrentLayout = StringTable.CachedText14()
        Dim isModel As Boolean = ps.ModelType

        Dim PSV As PlotSettingsValidator
        PSV = PlotSettingsValidator.Current
        Dim plotter, papersize As String
        ' Plotter, paper, units and paper size are captured before any change; units are reapplied
        ' and the size is used for the orientation check below.
        plotter = ps.PlotConfigurationName
        papersize = ps.CanonicalMediaName
        Dim unit As PlotPaperUnit
        unit = ps.PlotPaperUnits
        Dim psize As Point2d = ps.PlotPaperSize


        Try
            ' A failure to open for write is ignored and the edits are still attempted.
            ps.UpgradeOpen()
        Catch
        End Try

        Try
            If cbPlotters.SelectedIndex > 0 Then
                plotter = cbPlotters.SelectedItem.ToString
                If drop_pc3_in_plottername AndAlso Not plotternames.Contains(plotter) Then plotter &= StringTable.CachedText56()
                ' With no paper chosen, the paper of ps closest to one the new plotter offers is
                ' found and set together with the plotter.
                If cbPaperSizes.SelectedIndex = 0 Then
                    papersize = Plot.FindSimilarPapersizes(ps, plotter, True)
                    PSV.SetPlotConfigurationName(ps, plotter, papersize)
                Else
                    papersize = cbPaperSizes.SelectedItem.ToString
                    PSV.SetPlotConfigurationName(ps, plotter, papersize)
                End If
            Else
                If Not cbPlotters.Items.Contains(ps.PlotConfigurationName) Then
                End If
            End If
            If cbCtbs.SelectedIndex > 0 Then
                Dim styleName As String = cbCtbs.SelectedItem.ToString
                ' A name shown without its suffix is looked up in the list of the shown kind.
                If drop_ctb_in_stylename Then styleName = Plot.GetPlotStyleNames(ctbsStbFlag).First(Function(n) n.Split(CChar(StringTable.CachedText46()))(0) = styleName)
                PSV.SetCurrentStyleSheet(ps, styleName)
            End If
            If cbPaperSizes.SelectedIndex <> 0 Then
                papersize = cbPaperSizes.SelectedItem.ToString
                ' The combo shows localized names, so the canonical media name is looked up before
                ' setting it.
                papersize = Plot.GetPapersizeMediaName(papersize, ps) 'this method to find canonical name
                PSV.SetCanonicalMediaName(ps, papersize)
            End If
            Try
                PSV.SetPlotPaperUnits(ps, unit)
            Catch
            End Try
            ' If the new paper's orientation differs from the original, the rotation turns a
            ' quarter step: for example a 297 x 210 sheet replaced by 210 x 297 turns Degrees000
            ' into Degrees090 and Degrees270 into Degrees180.
            If ((ps.PlotPaperSize.X > ps.PlotPaperSize.Y) <> (psize.X > psize.Y)) Then
                If ps.PlotRotation = PlotRotation.Degrees000 Or ps.PlotRotation = PlotRotation.Degrees180 Then
                    PSV.SetPlotRotation(ps, CType(ps.PlotRotation + 1, PlotRotation))
                Else
                    PSV.SetPlotRotation(ps, CType(ps.PlotRotation - 1, PlotRotation))
                End If
            End If
        Catch ex As Exception
            Throw New Exception(StringTable.CachedText44() & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the selected page setup after the user's alterations have been applied; errors
    ''' come back as text instead of being thrown.
    ''' </summary>
    Public Function SelectedPlotSettingDescription() As String
        Dim pageSetup As PlotSettings
        Try
            pageSetup = SelectedPlotSetting(True)
        Catch ex As Exception
            Return StringTable.CachedText49() & ex.Message
        End Try
        If pageSetup Is Nothing Then
            Return StringTable.CachedText64()
        End If
        Dim ret As String
        ret = StringTable.CachedText55() &
            pageSetup.PlotConfigurationName & Environment.NewLine
        ret &= StringTable.CachedText65() & pageSetup.CanonicalMediaName & Environment.NewLine
        ret &= StringTable.CachedText66() & pageSetup.CurrentStyleSheet & Environment.NewLine
        ret &= StringTable.CachedText67() & Environment.NewLine
        Try
            ret &= StringTable.CachedText68() & Plot.IsPlotToFile(pageSetup).ToString & Environment.NewLine
        Catch ex As Exception
            ret &= StringTable.CachedText68() & ex.Message & Environment.NewLine
        End Try
        ret &= StringTable.CachedText69() & pageSetup.ModelType.ToString & Environment.NewLine
        Return ret
    End Function
    ''' <summary>
    ''' Returns a fresh copy bound to the current database, so alterations never touch the objects
    ''' held in mPlots; the placeholder or an unknown name gives Nothing.
    ''' </summary>
    Public Function SelectedPlotSetting(Optional ByVal ApplyAlternatives As Boolean = False) As PlotSettings
        Dim selectedItem As String
        Dim thisDb As Teigha.DatabaseServices.Database
        selectedItem = cbPageSetups.SelectedItem.ToString
        If cbPageSetups.SelectedIndex = 0 Then
            Return Nothing
        End If
        thisDb = Commons1.ThisDatabase()
        For Each ps As PlotSettings In mPlots
            If ps.PlotSettingsName = selectedItem Then
                Dim nps As PlotSettings
                nps = Plot.NewPlotSettings(ps.ModelType, thisDb, Nothing)
                nps.CopyFrom(ps)
                If ApplyAlternatives Then
                    ApplyAlts(nps)
                    Return nps
                End If
                Return nps
            End If
        Next
        Return Nothing
    End Function
    Public Sub LoadFromText()

    End Sub
    Public Function SaveToText() As String

        Return StringTable.CachedText15()
    End Function
    Public ReadOnly Property Disposed() As Boolean
        Get
            Return disposedValue
        End Get
    End Property


    ''' <summary>
    ''' Sets the flag checked by LoadDrawing, LoadDatabase and ApplyAlts, and detaches the change
    ''' handlers from the combos.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        disposedValue = True
        RemoveHandler cbPageSetups.SelectedIndexChanged, AddressOf cbPageSetups_SelectedIndexChanged
        RemoveHandler cbPaperSizes.SelectedIndexChanged, AddressOf cbPaperSizes_SelectedIndexChanged
        RemoveHandler cbPlotters.SelectedIndexChanged, AddressOf cbPlotters_SelectedIndexChanged
        RemoveHandler cbCtbs.SelectedIndexChanged, AddressOf cbCtbs_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Searches from index 1 so the placeholder is never matched; the first match is selected,
    ''' raising that combo's handler, and no match leaves the selection as it was.
    ''' </summary>
    Private Sub SelectComboEntry(ByVal combo As ComboBox, ByVal text As String)
        For i As Integer = 1 To combo.Items.Count - 1
            If combo.Items(i).ToString = text Then
                combo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each placeholder helper prefers its own title field, then the shared defaultTopValue, then
    ''' built-in text.
    ''' </summary>
    Private Sub SubGetDefaultTopValue()
        If TitlePlotterList IsNot Nothing Then
            cbPlotters.Items.Add(TitlePlotterList)
        Else
            If defaultTopValue Is Nothing Then
                cbPlotters.Items.Add(StringTable.CachedText70())
            Else
                cbPlotters.Items.Add(defaultTopValue)
            End If
        End If
    End Sub
    Private Sub SubGetPageSetupDefault()
        If TitleNonePageSetupList IsNot Nothing Then
            cbPageSetups.Items.Add(TitleNonePageSetupList)
        Else
            If defaultTopValue Is Nothing Then
                cbPageSetups.Items.Add(StringTable.CachedText71())
            Else
                cbPageSetups.Items.Add(defaultTopValue)
            End If
        End If
    End Sub

    Private Sub SubGetDefaulttoplabelpapersize()
        If TitlePaperSizeList IsNot Nothing Then
            cbPaperSizes.Items.Add(TitlePaperSizeList)
        Else
            If defaultTopValue Is Nothing Then
                cbPaperSizes.Items.Add(StringTable.CachedText72())
            Else
                cbPaperSizes.Items.Add(defaultTopValue)
            End If
        End If
    End Sub

    Private Sub SubGetDefaultTopLabelStyle()
        If TitleCtbList IsNot Nothing Then
            cbCtbs.Items.Add(TitleCtbList)
        Else
            If defaultTopValue Is Nothing Then
                cbCtbs.Items.Add(StringTable.CachedText73())
            Else
                cbCtbs.Items.Add(defaultTopValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests the full name against the wildcards first, then may shorten the caller's string,
    ''' because the argument is ByRef.
    ''' </summary>
    Private Function ThisPlotterIsValid(ByRef plotter As String) As Boolean
        Dim result As Boolean
        result = MatchItemToWildcards(plotter, validPlotterNameWildcards)
        If drop_pc3_in_plottername AndAlso plotter.ToLower.EndsWith(StringTable.CachedText56()) Then
            plotter = plotter.Substring(0, plotter.Length - 4)
        End If
        Return result
    End Function

    Private Function ThisPlotStyleIsValid(ByVal style As String) As Boolean
        Return MatchItemToWildcards(style, validStyleNameWildcards)
    End Function
    Private Function ThisPapersizeIsValid(ByVal papersize As String) As Boolean
        Return MatchItemToWildcards(papersize, validPaperSizeWildcards)
    End Function

    Private Function MatchItemToWildcards(ByVal itemText As String, ByVal matchList As List(Of String)) As Boolean
        If matchList Is Nothing Then
            Return True
        End If

        For Each wildcard As String In matchList


            ' Like uses text comparison here, so "A3 Plotter" Like "a3*" is True.
            If itemText Like wildcard Then
                Return True
            End If
        Next
        Return False
    End Function

    Protected Overridable Sub cbCtbs_SelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub

    Protected Overridable Sub cbPaperSizes_SelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub

    Public Delegate Sub ComboPapersItemsChanged()
    Public Delegate Sub GetPapersizes_Event(PlotterName As String, ByRef localPaperSizes As List(Of String), ByRef Papersizes As List(Of String))

End Class
Public Class PlotSettingUI2
    Inherits PlotSettingUI
    ''' <summary>
    ''' When it has a value, ApplyAlts forces portrait (True) or landscape (False) after the base
    ''' changes.
    ''' </summary>
    Public OriPortrait As Nullable(Of Boolean)
    Public NumberOfCopies As Integer = 1
    Sub New(ByVal icbPageSetup As ComboBox, iPlotInfo As Label, icbStyles As ComboBox, icbPapers As ComboBox, Optional ByVal icbPlotters As ComboBox = Nothing)
        MyBase.New(icbPageSetup, iPlotInfo, icbStyles, icbPapers, icbPlotters)
    End Sub


    ''' <summary>
    ''' Rewrites the placeholder text of combo to show selectedvalue between CachedText04 and
    ''' CachedText05, or plain defaultTopValue when none is given. For the plotter combo it also
    ''' selects the entry with that exact name.
    ''' </summary>
    Public Sub TopValueUpdateFromSelection(ByVal selectedvalue As String, ByVal combo As ComboBox)
        If selectedvalue Is Nothing Then
            selectedvalue = defaultTopValue
        End If
        Dim plottername As String = selectedvalue
        If selectedvalue IsNot Nothing AndAlso combo.Items.Count > 0 Then
            If selectedvalue <> defaultTopValue Then
                selectedvalue = StringTable.CachedText04() & selectedvalue & StringTable.CachedText05()
            End If
            If combo.Items(0).ToString <> selectedvalue Then
                combo.Items(0) = selectedvalue
            End If
        End If
        If combo Is cbPlotters AndAlso selectedvalue IsNot Nothing AndAlso combo.Items.Count > 0 Then
            For i As Integer = 1 To combo.Items.Count - 1
                If combo.Items(i).ToString = plottername Then
                    combo.SelectedIndex = i
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' These four overrides forward to the base handlers unchanged.
    ''' </summary>
    Protected Overrides Sub cbPageSetups_SelectedIndexChanged(sender As Object, e As EventArgs)
        MyBase.cbPageSetups_SelectedIndexChanged(sender, e)
    End Sub

    Protected Overrides Sub cbPlotters_SelectedIndexChanged(sender As Object, e As EventArgs)
        MyBase.cbPlotters_SelectedIndexChanged(sender, e)
    End Sub

    Protected Overrides Sub cbCtbs_SelectedIndexChanged(sender As Object, e As EventArgs)
        MyBase.cbCtbs_SelectedIndexChanged(sender, e)
    End Sub
    Protected Overrides Sub cbPaperSizes_SelectedIndexChanged(sender As Object, e As EventArgs)
        MyBase.cbPaperSizes_SelectedIndexChanged(sender, e)
    End Sub
    Public Overrides Sub ApplyAlts(ByVal ps As PlotSettings)
        MyBase.ApplyAlts(ps)
        If OriPortrait.HasValue Then
            Dim PSV As PlotSettingsValidator
            PSV = PlotSettingsValidator.Current
            Dim plotter, papersize As String
            plotter = ps.PlotConfigurationName
            papersize = ps.CanonicalMediaName
            Dim unit As PlotPaperUnit
            unit = ps.PlotPaperUnits
            Dim rotation As PlotRotation = ps.PlotRotation
            Dim psize As Point2d = ps.PlotPaperSize
            ' When the orientation differs from the requested one, the rotation swaps within each
            ' pair: 0 and 90, 180 and 270.
            If (Plot.OriPortrait(ps) <> OriPortrait.Value) Then
                Select Case rotation
                    Case PlotRotation.Degrees000
                        PSV.SetPlotRotation(ps, PlotRotation.Degrees090)
                    Case PlotRotation.Degrees090
                        PSV.SetPlotRotation(ps, PlotRotation.Degrees000)
                    Case PlotRotation.Degrees180
                        PSV.SetPlotRotation(ps, PlotRotation.Degrees270)
                    Case PlotRotation.Degrees270
                        PSV.SetPlotRotation(ps, PlotRotation.Degrees180)
                End Select
                Exit Sub
            End If
        End If
    End Sub
End Class
