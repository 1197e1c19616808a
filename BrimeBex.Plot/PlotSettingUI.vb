' Binds Windows Forms combo boxes for page setups, plotters, paper sizes and plot styles, plus an
' info label, to the plot settings of an AutoCAD drawing, and writes the user's choices back onto
' a PlotSettings copy. LoadDrawing or LoadDatabase fill mPlots and the style list, then
' Update_PlotPageSetup rebuilds the page setup and plotter lists. The selection handlers cascade:
' picking a page setup selects its plotter, paper and style, and a plotter change refills the
' paper list. Every list holds a default entry at index 0, which the code treats as "no override".
' SelectedPlotSetting copies the chosen setup, ApplyAlts applies the overrides through
' PlotSettingsValidator, and PlotSettingUI2 adds an orientation correction. Option Compare Text
' makes the file's =, <> and Like string tests case-insensitive.
Option Compare Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Windows.Forms

''' <summary>
''' The class attaches handlers to the controls it is given and detaches them in Dispose; the
''' controls stay owned by the caller.
''' </summary>
Public Class PlotSettingUI 
    Implements IDisposable

    Public cbPageSetups As ComboBox
    Private lblPlotInfo As Label
    Public cbPlotters As ComboBox
    ''' <summary>
    ''' Plotter index seen last, so the plotter handler can skip events that leave it unchanged, and
    ''' so PopulatePaperSizes can find the previous plotter and carry its paper size over.
    ''' </summary>
    Private PreviousPlotterSelectedIndex As Integer
    Public cbCtbs As ComboBox
    Public cbPaperSizes As ComboBox
    ''' <summary>
    ''' Page setups read from the loaded database; it stays Nothing until LoadDrawing or
    ''' LoadDatabase runs, and a failed or empty load sets it to an empty list.
    ''' </summary>
    Public mPlots As List(Of PlotSettings)
    ''' <summary>
    ''' Raw device names from the validator, with any ".pc3" extension kept; the code checks it to
    ''' decide whether a shown name needs ".pc3" put back.
    ''' </summary>
    Public plotternames As Specialized.StringCollection
    Public NoLayoutAsPlotSettings As Boolean

    ''' <summary>
    ''' These two flags choose which setups Update_PlotPageSetup lists; a change takes effect on the
    ''' next rebuild, for example through UpdateModelTypeChanged.
    ''' </summary>
    Public PageSetupForModel As Boolean = True
    Public PageSetupForLayout As Boolean = True

    Dim _disposed As Boolean
    ''' <summary>
    ''' The stbflag the style list was last built for; ApplyAlts uses it to map a shortened name
    ''' back to a file name.
    ''' </summary>
    Dim _stbList As Boolean
    ''' <summary>
    ''' Any control passed as Nothing is replaced by a private one that is never shown, so the rest
    ''' of the class needs no null checks.
    ''' </summary>
    Public Sub New(ByVal icbPageSetup As ComboBox, ByVal iPlotInfo As Label, ByVal icbStyles As ComboBox, ByVal icbPapers As ComboBox, Optional ByVal icbPlotters As ComboBox = Nothing)
        cbPageSetups = icbPageSetup
        lblPlotInfo = iPlotInfo
        cbCtbs = icbStyles
        cbPaperSizes = icbPapers
        cbPlotters = icbPlotters

        If cbCtbs Is Nothing Then cbCtbs = New ComboBox()
        If cbPageSetups Is Nothing Then cbPageSetups = New ComboBox()
        If cbPaperSizes Is Nothing Then cbPaperSizes = New ComboBox()
        If cbPlotters Is Nothing Then cbPlotters = New ComboBox()
        If lblPlotInfo Is Nothing Then lblPlotInfo = New Label()

        ' DropDownList allows only listed items, so a selection is always a real entry or the
        ' index-0 default.
        cbPaperSizes.DropDownStyle = ComboBoxStyle.DropDownList
        cbPlotters.DropDownStyle = ComboBoxStyle.DropDownList
        cbCtbs.DropDownStyle = ComboBoxStyle.DropDownList
        cbPageSetups.DropDownStyle = ComboBoxStyle.DropDownList

        ' The handlers are overridable, so any subclass override is what runs.
        AddHandler cbPageSetups.SelectedIndexChanged, AddressOf cbPageSetups_SelectedIndexChanged
        AddHandler cbPaperSizes.SelectedIndexChanged, AddressOf cbPaperSizes_SelectedIndexChanged
        AddHandler cbPlotters.SelectedIndexChanged, AddressOf cbPlotters_SelectedIndexChanged 
        AddHandler cbCtbs.SelectedIndexChanged, AddressOf cbCtbs_SelectedIndexChanged 

        ' An initial color-style list; if it fails, the style list stays empty until a drawing is
        ' loaded.
        Try
            SetSTB_CTB(False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Item 1 is the first real style name, because item 0 is the default entry. If the list
    ''' already holds the requested kind, it is not rebuilt.
    ''' </summary>
    Public Sub SetSTB_CTB(ByVal stbflag As Boolean)
        ' A list holding only the default entry is always rebuilt; the skip applies only when at
        ' least one style is listed.
        If cbCtbs.Items.Count >= 2 Then
            If _stbList = stbflag Then Exit Sub
        End If

        Dim sa() As String = Plot.GetPlotStyleNames(stbflag)
        cbCtbs.Items.Clear()

        ' The default entry goes in first so that index 0 always means "keep the saved style".
        AddeddefaultTopValueMenu_cbCtbs()

        For Each s In sa
            If validStyleNameOK(s) Then
                ' With drop_ctb_in_stylename, "monochrome.ctb" is shown as "monochrome". The cut
                ' is at the first dot, so "a.b.ctb" is shown as "a".
                If s.Contains(".") AndAlso drop_ctb_in_stylename Then
                    cbCtbs.Items.Add(s.Substring(0, s.IndexOf(".")))
                Else
                    cbCtbs.Items.Add(s)
                End If
            End If
        Next
        _stbList = stbflag
        cbCtbs.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Loads DWG into Layoutview, can be open by another program. 
    ''' </summary>
    ''' <param name="dwgpath">dwg path</param>
    ''' <returns>true if load success</returns>
    ''' <remarks></remarks>
    Public Function LoadDrawing(ByVal dwgpath As String) As Boolean
        ' Dispose sets this flag and detaches the change handlers. After it, the public entry points
        ' throw instead of touching the controls.
        If _disposed Then Throw New Exception("Class already DISPOSED")
        ' Under VB string comparison a Nothing path also equals "", so both clear the lists
        ' without opening any file.
        If dwgpath = "" Then
            mPlots = New List(Of PlotSettings)
            Update_PlotPageSetup()
            Return True
        End If

        Dim doc As Document = Nothing
        Dim adb As Database
        Try
            ' The document comes back through the ByRef argument; when it is set, the document is
            ' locked while the database is read.
            adb = Commons1.OpenDwgAsHiddenDatabase(dwgpath, doc)
        Catch ex As Exception
            MessageBox.Show("Not able to open drawing file: " & dwgpath & Environment.NewLine & "ERROR: " & ex.Message, "Not able to open drawing file!")
            ' After a failed open the lists are reset to their empty state, the same as for an
            ' empty path.
            LoadDatabase(Nothing)
            Return False
        End Try

        Dim dlock As DocumentLock = Nothing
        ' The lock covers only LoadDatabase and is released on both the success and the failure
        ' path.
        If Not doc Is Nothing Then dlock = doc.LockDocument

        Try
            LoadDatabase(adb)
        Catch ex As Exception
            If Not doc Is Nothing Then dlock.Dispose()
            MessageBox.Show("Error reading database.." & ex.Message)
            Return False
        End Try
        If Not doc Is Nothing Then dlock.Dispose()
        Return True
    End Function

    Public Sub LoadDatabase(ByVal db As Database)
        If _disposed Then Throw New Exception("Class already DISPOSED")
        If db Is Nothing Then
            mPlots = New List(Of PlotSettings)
            Update_PlotPageSetup()
            Exit Sub
        End If

        ' The style list follows the drawing's style kind. SetSTB_CTB rebuilds it only when the
        ' kind changes, so an unchanged kind keeps the user's style selection.
        Dim stb As Boolean = False
        stb = Plot.IsSTB(db)
        SetSTB_CTB(stb)

        mPlots = Plot.GetPlotSettings(db, NoLayoutAsPlotSettings, False, Nothing)
        Update_PlotPageSetup()

    End Sub

    ''' <summary>
    ''' Call this after changing PageSetupForModel or PageSetupForLayout; the page setup list is
    ''' rebuilt and the plotter list is kept.
    ''' </summary>
    Public Sub UpdateModelTypeChanged()
        Update_PlotPageSetup()
    End Sub

    ''' <summary>
    ''' List order is default, model setups, separator, layout setups. With two model setups and one
    ''' layout setup, index 0 is the default, 1–2 are model, 3 is "------" and 4 is the layout
    ''' setup. The separator appears whenever both flags are set and mPlots is not empty, even when
    ''' one group is empty.
    ''' </summary>
    Private Sub Update_PlotPageSetup(Optional ByVal keep_plotter As Boolean = True)
        cbPageSetups.Items.Clear()
        AddeddefaultTopValueMenu_cbPageSetups()
        ' Index 0 is selected first so the label and handlers start from "no setup" while items
        ' are added.
        cbPageSetups.SelectedIndex = 0
        lblPlotInfo.Text = "---"

        If Not (mPlots Is Nothing) Then

            If PageSetupForModel Then
                For Each ps As PlotSettings In mPlots
                    If ps.ModelType Then
                        cbPageSetups.Items.Add(ps.PlotSettingsName)
                    End If
                Next
            End If

            If PageSetupForModel And PageSetupForLayout Then
                If mPlots.Count > 0 Then
                    cbPageSetups.Items.Add("------")
                End If
            End If

            If PageSetupForLayout Then
                For Each ps As PlotSettings In mPlots
                    If Not ps.ModelType Then
                        cbPageSetups.Items.Add(ps.PlotSettingsName)
                    End If
                Next
            End If
        End If

        ' The plotter list is built only on the first call, or when keep_plotter is False.
        If Not keep_plotter OrElse cbPlotters.Items.Count <= 0 Then
            Dim ppv As PlotSettingsValidator = PlotSettingsValidator.Current

            cbPlotters.Items.Clear()
            Try
                ' If the device list cannot be read, plotternames keeps its earlier value.
                plotternames = ppv.GetPlotDeviceList
            Catch
            End Try
            AddeddefaultTopValueMenu_cbPlotters()
            For Each s As String In plotternames
                Dim temp As String = s
                ' validPlotterNameOK takes the name ByRef and may strip ".pc3", so temp ends up
                ' holding the name to show.
                If validPlotterNameOK(temp) Then
                    cbPlotters.Items.Add(temp)
                End If
            Next
            ' Recording the index after the rebuild means the next plotter event compares against
            ' the fresh list.
            PreviousPlotterSelectedIndex = cbPlotters.SelectedIndex
        End If

        ' Selecting index 0 again after the list is filled refreshes the label and paper sizes
        ' through the call below.
        cbPageSetups.SelectedIndex = 0

        Update_PlotInfo_And_PlotPaperSize()
    End Sub

    ''' <summary>
    ''' The separator cannot stay selected: the selection moves to the item below it, which raises
    ''' this handler again. The Try absorbs exceptions from an empty selection, an item shorter than
    ''' five characters, or a separator with nothing below it.
    ''' </summary>
    Protected Overridable Sub cbPageSetups_SelectedIndexChanged(sender As Object, e As EventArgs)
        Try
            If cbPageSetups.SelectedItem.ToString.Substring(0, 5) = "-----" Then
                cbPageSetups.SelectedIndex += 1
            End If
        Catch
        End Try

        Update_PlotInfo_And_PlotPaperSize()
    End Sub

    Protected Overridable Sub cbPlotters_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' PopulatePaperSizes reads PreviousPlotterSelectedIndex as the old plotter, so the index
        ' must be updated only after it returns.
        If PreviousPlotterSelectedIndex = cbPlotters.SelectedIndex Then Exit Sub
        PopulatePaperSizes()
        PreviousPlotterSelectedIndex = cbPlotters.SelectedIndex
    End Sub

    ''' <summary>
    ''' Finds the selected setup by name (first match, case-insensitive), fills the label and
    ''' selects the matching plotter, paper and style in the other lists.
    ''' </summary>
    Private Sub Update_PlotInfo_And_PlotPaperSize()
        lblPlotInfo.Text = "---"
        If cbPageSetups.SelectedIndex > 0 Then 'page_setup_selected
            Dim selectedPS As PlotSettings = Nothing
            For Each ps As PlotSettings In mPlots
                If ps.PlotSettingsName = cbPageSetups.SelectedItem.ToString Then
                    selectedPS = ps
                    Exit For
                End If
            Next
            ' Reached when the selected text matches no setup in mPlots.
            If selectedPS Is Nothing Then
                lblPlotInfo.Text = "No plot setting is selected"
                Exit Sub
            End If

            lblPlotInfo.Text = "Plotter: " & selectedPS.PlotConfigurationName & Environment.NewLine

            Dim plotter As String = selectedPS.PlotConfigurationName
            ' The ".pc3" is stripped so the name matches the names shown in cbPlotters.
            If drop_pc3_in_plottername AndAlso plotter.ToLower.EndsWith(".pc3") Then plotter = plotter.Substring(0, plotter.Length - 4)

            Try
                ' Selecting the plotter raises cbPlotters_SelectedIndexChanged, which refills
                ' cbPaperSizes; the paper lookup below depends on that refill having happened.
                SelectComboString(cbPlotters, plotter)
            Catch
            End Try

            ' The code treats "---" from GetPapersizeLocale as "no display name for this media".
            Dim papersize As String = Plot.GetPapersizeLocale(selectedPS.CanonicalMediaName, selectedPS)

            ' If the plotter is not listed, the list falls back to the default entry; that index
            ' change also rebuilds the paper list through the handler.
            If cbPlotters.SelectedItem Is Nothing OrElse cbPlotters.SelectedItem.ToString <> plotter Then
                lblPlotInfo.Text &= " Missing plotter! " & Environment.NewLine
                cbPlotters.SelectedIndex = 0
                If papersize <> "---" Then lblPlotInfo.Text &= "Plotsetting paper size: " & papersize & Environment.NewLine
            Else
                If papersize = "---" Then
                    lblPlotInfo.Text &= "Paper: " & selectedPS.CanonicalMediaName & Environment.NewLine
                Else

                    SelectComboString(cbPaperSizes, papersize)

                    If cbPaperSizes.SelectedItem Is Nothing OrElse cbPaperSizes.SelectedItem.ToString.ToUpper <> papersize.ToUpper Then
                        'Paper size missing, show a Similar paper.

                        Dim similar As String = Plot.FindSimilarPapersizes(selectedPS, selectedPS.PlotConfigurationName, True)
                        lblPlotInfo.Text &= "Plotsetting paper size: " & papersize & Environment.NewLine

                        ' FindSimilarPapersizes returns a canonical media name, or "---" or
                        ' Nothing when none fits; a match is turned into its display name before
                        ' it is selected.
                        If similar = "---" OrElse similar Is Nothing Then
                            lblPlotInfo.Text &= "No similar size available" & Environment.NewLine
                        Else
                            lblPlotInfo.Text &= "Similar size is [SELECTED!]" & Environment.NewLine
                            SelectComboString(cbPaperSizes, Plot.GetPapersizeLocale(similar, selectedPS))
                        End If
                    Else
                        lblPlotInfo.Text &= "Plotsetting paper size: " & papersize & Environment.NewLine
                    End If
                    ' SelectComboString changes nothing when it finds no match, so trying the full
                    ' name and then the shortened one selects whichever form the list holds. The
                    ' style is only selected when the plotter was found and the paper has a
                    ' display name.
                    SelectComboString(cbCtbs, selectedPS.CurrentStyleSheet)
                    Dim stylesheetname As String = selectedPS.CurrentStyleSheet
                    If stylesheetname.Contains(".") AndAlso drop_ctb_in_stylename Then
                        stylesheetname = stylesheetname.Substring(0, stylesheetname.IndexOf("."))
                    End If
                    SelectComboString(cbCtbs, stylesheetname)
                End If
            End If
            lblPlotInfo.Text &= "Style sheet: " & selectedPS.CurrentStyleSheet

        End If

        ' Synchronizing the index here stops later programmatic selections from being taken as a
        ' user change of plotter.
        PreviousPlotterSelectedIndex = cbPlotters.SelectedIndex

    End Sub

    Public Delegate Sub ComboPapersItemsChanged()
    ''' <summary>
    ''' A handler may fill localPaperSizes with the display names for PlotterName; if it leaves the
    ''' list Nothing, PopulatePaperSizes asks Plot.GetPapersizes.
    ''' </summary>
    Public Delegate Sub GetPapersizes_Event(ByVal PlotterName As String, ByRef localPaperSizes As List(Of String), ByRef Papersizes As List(Of String))

    Public Event GetPaperSizes As GetPapersizes_Event
    ''' <summary>
    ''' Raised after the paper list is filled and index 0 selected, but before the previous paper
    ''' size is matched on the new plotter.
    ''' </summary>
    Public Event ComboPaperSizesNewlyPopulated As ComboPapersItemsChanged

    ''' <summary>
    ''' Refills the paper list for the selected plotter and, where it can, selects the size on the
    ''' new plotter closest to the one chosen on the previous plotter.
    ''' </summary>
    Private Sub PopulatePaperSizes()

        Dim PreviousPaperSize As String = "---"

        ' The old display name is saved before Clear, because the list is rebuilt from scratch.
        If cbPaperSizes.SelectedIndex > 0 Then PreviousPaperSize = cbPaperSizes.SelectedItem.ToString

        cbPaperSizes.Items.Clear()

        If cbPlotters.SelectedItem Is Nothing Then Exit Sub
        Dim pname As String = cbPlotters.SelectedItem.ToString

        ' Puts back a stripped extension; for example "DWG To PDF" becomes "DWG To PDF.pc3" when
        ' only the extended form is in the raw device list.
        If drop_pc3_in_plottername AndAlso Not plotternames.Contains(pname) Then
            pname &= ".pc3"
        End If

        ' The default entry at index 0 goes on only if its text is itself a known device name.
        If cbPlotters.SelectedIndex > 0 OrElse plotternames.Contains(pname) Then
            Dim locals As List(Of String) = Nothing
            Dim papers As List(Of String) = Nothing
            Try
                RaiseEvent GetPaperSizes(pname, locals, papers)
                If locals Is Nothing Then Plot.GetPapersizes(pname, locals)

                ' Turned back on because AddExceptionPapersize disables the list after a failure.
                cbPaperSizes.Enabled = True

                AddeddefaultTopValueMenu_cbPapers()

                For Each ps As String In locals
                    If validPapersizeOK(ps) Then
                        cbPaperSizes.Items.Add(ps)
                    End If
                Next

                cbPaperSizes.SelectedIndex = 0

                RaiseEvent ComboPaperSizesNewlyPopulated()

                'Actions cbPaperSizes is newly populated
                'if a previous paper size is specified then we try to find the papersize to match the canoicalmedianame

                If PreviousPlotterSelectedIndex > 0 And PreviousPaperSize <> "---" Then
                    Dim selected As PlotSettings = Nothing
                    ' The old plotter's name, read by the index the handler has not yet
                    ' overwritten.
                    Dim previousplotter As String = cbPlotters.Items(PreviousPlotterSelectedIndex).ToString
                    If drop_pc3_in_plottername AndAlso Not plotternames.Contains(previousplotter) Then previousplotter &= ".pc3"
                    Dim pv As PlotSettingsValidator = PlotSettingsValidator.Current
                    Dim similar As String = "---"
                    Try

                        'change canonincalmedianame to an allowable papersize of current plotter
                        selected = Plot.NewPlotSettings(False, Nothing, previousplotter)
                        ' The previous display name is turned into a canonical media name under
                        ' the previous plotter, then matched to the closest size on the new
                        ' plotter. Any failure leaves similar at "---", so nothing is reselected.
                        PreviousPaperSize = Plot.GetPapersizeMediaName(PreviousPaperSize, selected)

                        pv.SetCanonicalMediaName(selected, PreviousPaperSize)
                        'get similar papersize for the current plotter
                        similar = Plot.FindSimilarPapersizes(selected, pname, True)
                    Catch

                    End Try

                    Try
                        If similar <> "---" Then

                            'display that similar paper size is available
                            Dim newps As PlotSettings = Plot.NewPlotSettings(False, Nothing, Nothing)
                            ' A fresh setting bound to the new plotter is needed to turn the
                            ' canonical name into that plotter's display name.
                            pv.SetPlotConfigurationName(newps, pname, Nothing)
                            similar = Plot.GetPapersizeLocale(similar, newps)

                            SelectComboString(cbPaperSizes, similar)
                        End If

                    Catch Ex As Exception
                        AddExceptionPapersize(Ex)
                    End Try
                Else
                    cbPaperSizes.SelectedIndex = 0
                End If

            Catch Ex As Exception
                AddExceptionPapersize(Ex)
            End Try
        Else
            'Both Paper are not supported

            AddeddefaultTopValueMenu_cbPapers()

            cbPaperSizes.SelectedIndex = 0

        End If
    End Sub

    ''' <summary>
    ''' The error text becomes the only item, at index 0, so ApplyAlts treats it as "no paper
    ''' override"; the next successful fill turns the list back on.
    ''' </summary>
    Private Sub AddExceptionPapersize(ByVal Ex As Exception)
        cbPaperSizes.Items.Clear()
        cbPaperSizes.Items.Add("Failed to retrieve supported paper sizes: " & Ex.Message)
        cbPaperSizes.SelectedIndex = 0
        cbPaperSizes.Enabled = False
    End Sub


    ''' <summary>
    ''' Writes the on-screen overrides onto ps in this order: plotter, style, paper, units,
    ''' rotation. Units and the original paper size are captured first, so the units can be restored
    ''' and the orientation compared at the end.
    ''' </summary>
    Public Overridable Sub ApplyAlts(ByVal ps As PlotSettings)
        If _disposed Then Throw New Exception("Class already DISPOSED")
        Dim pv As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim plotter As String = ps.PlotConfigurationName
        Dim MediaName As String = ps.CanonicalMediaName
        Dim uu As PlotPaperUnit = ps.PlotPaperUnits
        Dim oriPaperSize As Point2d = ps.PlotPaperSize

        Try
            ' A failure here is ignored, and the validator calls below go ahead anyway.
            ps.UpgradeOpen()
        Catch
        End Try

        Try

            If cbPlotters.SelectedIndex > 0 Then
                plotter = cbPlotters.SelectedItem.ToString
                If drop_pc3_in_plottername AndAlso Not plotternames.Contains(plotter) Then plotter &= ".pc3"
                ' With the default paper entry, the size on the new plotter closest to the setup's
                ' current media is chosen. Otherwise the plotter is set with no media, and the
                ' chosen paper is applied further down.
                If cbPaperSizes.SelectedIndex = 0 Then 'as printer
                    MediaName = Plot.FindSimilarPapersizes(ps, plotter, True)
                    pv.SetPlotConfigurationName(ps, plotter, MediaName)
                Else
                    pv.SetPlotConfigurationName(ps, plotter, Nothing)
                    MediaName = ps.CanonicalMediaName
                End If
            Else
                'Current Plotter is not in SupportedDeviceList
                If Not cbPlotters.Items.Contains(ps.PlotConfigurationName) Then
                    'Keeps original plotter and paper name 
                End If
            End If

            If cbCtbs.SelectedIndex > 0 Then
                ' When extensions are dropped, the lookup below throws if no listed file starts
                ' with this name, and the outer Catch rethrows the error.
                Dim style As String = cbCtbs.SelectedItem.ToString
                ' A name shown without its extension is looked up in the list of the shown kind.
                If drop_ctb_in_stylename Then style = Plot.GetPlotStyleNames(_stbList).First(Function(n) n.Split("."c)(0) = style)
                pv.SetCurrentStyleSheet(ps, style)
            End If

            If cbPaperSizes.SelectedIndex <> 0 Then

                MediaName = cbPaperSizes.SelectedItem.ToString
                ' Display name converted back to the canonical media name that the validator
                ' expects.
                MediaName = Plot.GetPapersizeMediaName(MediaName, ps)

                pv.SetCanonicalMediaName(ps, MediaName)
            End If

            Try
                ' Units are restored to the setup's original units; a failure leaves whatever
                ' units the new plotter or paper set.
                pv.SetPlotPaperUnits(ps, uu)
            Catch
            End Try

            ' Example: the original is 297×210 (X > Y) and the new paper is 210×297, so the tests
            ' differ and the rotation is turned a quarter turn to keep the drawing's orientation
            ' on the sheet.
            If (ps.PlotPaperSize.X > ps.PlotPaperSize.Y) <> (oriPaperSize.X > oriPaperSize.Y) Then
                'vertical and horizntal have been changed


                If ps.PlotRotation = PlotRotation.Degrees000 OrElse ps.PlotRotation = PlotRotation.Degrees180 Then
                    ' Stepping the enum by one turns Degrees000 into Degrees090 and Degrees180
                    ' into Degrees270; the Else branch turns Degrees090 into Degrees000 and
                    ' Degrees270 into Degrees180.
                    pv.SetPlotRotation(ps, ps.PlotRotation + 1)
                Else
                    pv.SetPlotRotation(ps, ps.PlotRotation - 1)
                End If

            End If

        Catch ex As Exception
            ' The new exception keeps only the original message, prefixed; the original is not
            ' attached as InnerException.
            Throw New Exception("PlotSettingUI. ApplyAlts fail" & ex.Message)
        End Try
    End Sub


    Public Function SelectedPlotSettingDescription() As String
        Dim ps As PlotSettings = Nothing
        Try
            ' The description reflects the setup after the on-screen overrides are applied, not
            ' the saved one.
            ps = SelectedPlotSetting(True)
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
        If ps Is Nothing Then Return "No plot setting is selected"

        Dim o As String = "Plotter: " & ps.PlotConfigurationName & Environment.NewLine
        o &= "Plot Paper Size: " & ps.CanonicalMediaName & Environment.NewLine
        o &= "Style sheet: " & ps.CurrentStyleSheet & Environment.NewLine
        o &= "STB_CTB" & Environment.NewLine

        Try
            o &= "Plot To File: " & Plot.IsPlotToFile(ps).ToString & Environment.NewLine
        Catch ex As Exception
            o &= "Plot To File: " & ex.Message & Environment.NewLine
        End Try

        o &= "ModelType: " & ps.ModelType.ToString & Environment.NewLine
        Return o
    End Function

    ''' <summary>
    ''' Returns a new PlotSettings built against the active database and copied from the matching
    ''' entry, so ApplyAlts changes ps and never the entries in mPlots.
    ''' </summary>
    Public Function SelectedPlotSetting(Optional ByVal ApplyAlternatives As Boolean = False) As PlotSettings

        Dim psname As String = cbPageSetups.SelectedItem.ToString
        ' The default entry gives Nothing; a name that matches no setup falls through to Nothing
        ' at the end.
        If cbPageSetups.SelectedIndex = 0 Then Return Nothing

        Dim db As Database = Commons1.ThisDatabase()
        For Each ops As PlotSettings In mPlots
            'Selected Plot settings
            If ops.PlotSettingsName = psname Then
                Dim ps As PlotSettings = Plot.NewPlotSettings(ops.ModelType, db, Nothing)
                ps.CopyFrom(ops)
                If ApplyAlternatives Then
                    ApplyAlts(ps)
                    Return ps
                Else
                    Return ps
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Sub LoadFromText()

    End Sub

    Public Function SaveToText() As String
        Return ""
    End Function

    Public ReadOnly Property Disposed() As Boolean
        Get
            Return _disposed
        End Get
    End Property
    ''' <summary>
    ''' Only sets the flag and detaches the handlers; the controls are left alive. A second call has
    ''' no further effect, because RemoveHandler on an already detached handler does nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        _disposed = True
        RemoveHandler cbPageSetups.SelectedIndexChanged, AddressOf cbPageSetups_SelectedIndexChanged
        RemoveHandler cbPaperSizes.SelectedIndexChanged, AddressOf cbPaperSizes_SelectedIndexChanged
        RemoveHandler cbPlotters.SelectedIndexChanged, AddressOf cbPlotters_SelectedIndexChanged
        RemoveHandler cbCtbs.SelectedIndexChanged, AddressOf cbCtbs_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' The search starts at 1, so the default entry is never matched. The match is case-insensitive
    ''' under Option Compare Text, and a miss leaves the current selection unchanged. Setting the
    ''' index raises that combo's handler.
    ''' </summary>
    Private Sub SelectComboString(ByVal combo As ComboBox, ByVal s As String)
        For i As Integer = 1 To combo.Items.Count - 1
            If combo.Items(i).ToString = s Then
                combo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' When set, each of these texts takes precedence over defaultTopValue and the built-in default
    ''' texts.
    ''' </summary>
    Private _defAddPlotterMenu As String
    Private _defAddPapersizeMenu As String
    Private _defAddPageSetupMenu As String
    Private _defAddStylesMenu As String

    Private Sub AddeddefaultTopValueMenu_cbPlotters()
        If _defAddPlotterMenu IsNot Nothing Then cbPlotters.Items.Add(_defAddPlotterMenu) : Exit Sub
        If defaultTopValue Is Nothing Then cbPlotters.Items.Add("As the last saved Plotter") : Exit Sub
        cbPlotters.Items.Add(defaultTopValue)
    End Sub
    Private Sub AddeddefaultTopValueMenu_cbPageSetups()
        If _defAddPageSetupMenu IsNot Nothing Then cbPageSetups.Items.Add(_defAddPageSetupMenu) : Exit Sub
        If defaultTopValue Is Nothing Then cbPageSetups.Items.Add("As the current layout") : Exit Sub
        cbPageSetups.Items.Add(defaultTopValue)
    End Sub
    Private Sub AddeddefaultTopValueMenu_cbPapers()
        If _defAddPapersizeMenu IsNot Nothing Then cbPaperSizes.Items.Add(_defAddPapersizeMenu) : Exit Sub
        If defaultTopValue Is Nothing Then cbPaperSizes.Items.Add("As the printer") : Exit Sub
        cbPaperSizes.Items.Add(defaultTopValue)
    End Sub
    Private Sub AddeddefaultTopValueMenu_cbCtbs()
        If _defAddStylesMenu IsNot Nothing Then cbCtbs.Items.Add(_defAddStylesMenu) : Exit Sub
        If defaultTopValue Is Nothing Then cbCtbs.Items.Add("As the last saved style") : Exit Sub
        cbCtbs.Items.Add(defaultTopValue)
    End Sub


    'Dont change to any other value.... unless you know what you are doing
    Public Shared defaultTopValue As String

    ''' <summary>
    ''' Like patterns such as "*.ctb" that a name must match. Nothing accepts every name, and an
    ''' empty list rejects every name.
    ''' </summary>
    Public validStyleNameWildcards As List(Of String)
    Public validPaperSizeWildcards As List(Of String)
    Public validPlotterNameWildcards As List(Of String)
    Public drop_pc3_in_plottername As Boolean
    Public drop_ctb_in_stylename As Boolean


    ''' <summary>
    ''' The pattern test runs on the full name before ".pc3" is removed, so a pattern such as
    ''' "*.pc3" still matches.
    ''' </summary>
    Private Function validPlotterNameOK(ByRef name As String) As Boolean
        Dim r As Boolean = isCustomerAllowable(name, validPlotterNameWildcards)
        If drop_pc3_in_plottername AndAlso name.ToLower.EndsWith(".pc3") Then name = name.Substring(0, name.Length - 4)
        Return r
    End Function

    Private Function validStyleNameOK(ByVal stylesheet As String) As Boolean
        Return isCustomerAllowable(stylesheet, validStyleNameWildcards)
    End Function

    Private Function validPapersizeOK(ByVal papername As String) As Boolean
        Return isCustomerAllowable(papername, validPaperSizeWildcards)
    End Function

    ''' <summary>
    ''' For example, criteria {"DWG*"} accepts "dwg to pdf.pc3", because Like compares text
    ''' case-insensitively here.
    ''' </summary>
    Private Function isCustomerAllowable(ByVal teststring As String, ByVal criterilist As List(Of String)) As Boolean
        If criterilist Is Nothing Then Return True
        For Each criteria As String In criterilist
            If teststring Like criteria Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Empty hooks; selecting a style or paper has no effect until a subclass overrides them.
    ''' </summary>
    Protected Overridable Sub cbCtbs_SelectedIndexChanged(sender As Object, e As EventArgs)
    End Sub
    Protected Overridable Sub cbPaperSizes_SelectedIndexChanged(sender As Object, e As EventArgs)
    End Sub
End Class

''' <summary>
''' Adds an orientation correction to ApplyAlts and a helper that relabels a list's top entry with
''' the value currently in use.
''' </summary>
Public Class PlotSettingUI2
    Inherits PlotSettingUI

    ''' <summary>
    ''' Nothing disables the orientation correction; True or False is the orientation the result
    ''' must have.
    ''' </summary>
    Public OriPortrait As Boolean?
    Public NumberOfCopies As Integer = 1

    Public Sub New(ByVal icbPageSetup As ComboBox, ByVal iPlotInfo As Label, ByVal icbStyles As ComboBox, ByVal icbPapers As ComboBox, Optional ByVal icbPlotters As ComboBox = Nothing)
        MyBase.New(icbPageSetup, iPlotInfo, icbStyles, icbPapers, icbPlotters)
    End Sub

    ''' <summary>
    ''' Replaces the index-0 text with the value in brackets, for example "Plotter A" becomes
    ''' "[Plotter A]", unless it equals defaultTopValue. For cbPlotters it also selects the real
    ''' entry with the unbracketed name, which raises the plotter handler and refills paper sizes.
    ''' </summary>
    Public Sub TopValueUpdateFromSelection(ByVal selectedvalue As String, combo As ComboBox)
        If selectedvalue Is Nothing Then selectedvalue = PlotSettingUI.defaultTopValue
        Dim plottername As String = selectedvalue
        If Not selectedvalue Is Nothing Then
            If combo.Items.Count > 0 Then
                If selectedvalue <> PlotSettingUI.defaultTopValue Then selectedvalue = "[" & selectedvalue & "]"

                If combo.Items(0).ToString <> selectedvalue Then combo.Items(0) = selectedvalue
            End If
        End If
        If combo Is cbPlotters Then
            If Not selectedvalue Is Nothing Then
                If combo.Items.Count > 0 Then
                    For i As Integer = 1 To combo.Items.Count - 1
                        If combo.Items(i).ToString = plottername Then
                            combo.SelectedIndex = i
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End If
    End Sub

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


    ''' <summary>
    ''' The base overrides run first, including the base rotation step; this method then compares
    ''' the result with OriPortrait and turns it a quarter turn if the orientation does not match.
    ''' </summary>
    Public Overrides Sub ApplyAlts(ByVal ps As PlotSettings)
        MyBase.ApplyAlts(ps)

        If Not OriPortrait Is Nothing Then
            Dim pv As PlotSettingsValidator = PlotSettingsValidator.Current
            Dim plotter As String = ps.PlotConfigurationName
            Dim MediaName As String = ps.CanonicalMediaName
            Dim uu As PlotPaperUnit = ps.PlotPaperUnits
            Dim pr As PlotRotation = ps.PlotRotation
            Dim oriPaperSize As Point2d = ps.PlotPaperSize

            Dim isPortrait As Boolean = Plot.OriPortrait(ps)

            If isPortrait <> OriPortrait.Value Then
                ' When the orientation differs, 0 becomes 90, 90 becomes 0, 180 becomes 270, and
                ' 270 becomes 180.
                Select Case pr
                    Case PlotRotation.Degrees000
                        pv.SetPlotRotation(ps, PlotRotation.Degrees090)
                    Case PlotRotation.Degrees090
                        pv.SetPlotRotation(ps, PlotRotation.Degrees000)
                    Case PlotRotation.Degrees180
                        pv.SetPlotRotation(ps, PlotRotation.Degrees270)
                    Case PlotRotation.Degrees270
                        pv.SetPlotRotation(ps, PlotRotation.Degrees180)
                End Select
            End If
        End If
    End Sub


End Class
