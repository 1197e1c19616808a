' Stores publish settings as an "ssp" document whose whole content is a clsRunData object, read
' from and written to JSON. DocSSPControls sends editor loading to frmDSTPublish, and
' LoadDocumentToEditor copies the stored settings into the form's controls while the freeze flag
' holds off event-driven refreshes. The rest of the form lists the properties of a selected sheet,
' layout or dsd sheet as name/value pairs and turns them into PDF file names. ShowProperties_Get
' is the single source of those pairs. ShowProperties displays them, and pGenFileNameFromFormula
' substitutes them into a bracketed formula. pGenFileName_CheckInvalid then normalizes the name
' and validates it against pOutputPath. AutoCAD document events keep NoAcadDocMode current, and
' that setting enables or disables the plot-stamp controls.
#Region "Imports"

Imports Acd = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AutoCAD_SheetSet
Imports BrimeBex.AutoCAD_Select
Imports Microsoft.VisualBasic.FileIO
Imports FENROTOR.AutoCAD.Attribute.Spreadsheet
Imports System.IO
Imports FENROTOR.AutoCAD
Imports _7cadAppForm
Imports System.Windows.Forms
Imports System.ComponentModel

#End Region

#Region "SSP Documents"
Friend Class DocSSPs
    Inherits Document0s(Of DocSSP)

    Public Sub New()
        ' Documents in this collection use the "ssp" file extension.
        MyBase.New(True, {"ssp"}, False)
    End Sub

    ''' <summary>
    ''' The lock and parent arguments are ignored. Each new document is owned by this collection.
    ''' </summary>
    Protected Overrides Function NewDoc0(filepath As String, parent As Document0s(Of DocSSP), Optional lock As Boolean = False) As DocSSP
        Return New DocSSP(filepath, Me)
    End Function
    ''' <summary>
    ''' Shadows the base property so callers get a DocSSP without casting.
    ''' </summary>
    Public Shadows Property ActiveDocument As DocSSP
        Get
            Return MyBase.ActiveDocument
        End Get
        Set(value As DocSSP)
            MyBase.ActiveDocument = value
        End Set
    End Property
End Class

Friend Class DocSSP
    Inherits Document0

    Public Data As clsRunData
    Public Sub New(docPath As String, docs As DocSSPs)
        MyBase.New(docPath, docs, False)
        ' Data has no initializer, so any value assigned during MyBase.New survives. This check
        ' supplies an empty clsRunData only when nothing was assigned.
        If Data Is Nothing Then Data = New clsRunData
    End Sub

    Protected Overrides Function Read(docPath As String) As Boolean
        ' Replaces Data with the object deserialized from the file. The function returns True
        ' whatever was read.
        Data = clsRun2Core.JsonSerialize_New(GetType(clsRunData), docPath, Nothing)
        Return True
    End Function

    Protected Overrides Function Write(newfilelocation As String) As Boolean
        ' Formatting.None writes compact JSON with no indentation.
        clsRun2Core.JsonSerialize_ToFile(Data, GetType(clsRunData), newfilelocation, Newtonsoft.Json.Formatting.None)
        Return True
    End Function
End Class

Friend Class DocSSPControls
    Inherits Document0Controls(Of DocSSP)

    Public Form As frmDSTPublish
    Public Sub New(docs As DocSSPs, F As frmDSTPublish)

        MyBase.New(docs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' AutoSave is off, so the document is written only when a save is requested.
        AutoSave = False
        Form = F
    End Sub

    Public Overrides Sub LoadEditorToDocument(Optional doc As DocSSP = Nothing)
        ' The doc argument is ignored; the collection's active document is always the one loaded.
        Form.LoadEditorToDocument(mDocument0s.ActiveDocument)
    End Sub

    Public Overrides Sub LoadDocumentToEditor(Optional doc As DocSSP = Nothing)
        Form.LoadDocumentToEditor(mDocument0s.ActiveDocument)
    End Sub
End Class
#End Region

Partial Public Class frmDSTPublish
    Inherits System.Windows.Forms.Form

#Region "Controls"
#End Region

#Region "Startup - Properties - Shutdown"

    ''' <summary>
    ''' With Nothing, resets the title, clears the file tree and reloads the UI from text. Otherwise
    ''' copies every stored setting into the controls.
    ''' </summary>
    Friend Sub LoadDocumentToEditor(Optional doc As DocSSP = Nothing)

        If doc Is Nothing Then

            Me.Text = StartUp_Class_1.ThisAssemblyInfo.ProductName
            treeviewAcadSelect.Clear()
            LoadUIFromText()
            Return
        End If

        With doc.Data

            ' ShowProperties and the document event handlers check freeze and do nothing while it
            ' is True. This stops control changes during loading from triggering refreshes.
            freeze = True

            ' The title uses the active document's path, not the doc parameter.
            Me.Text = StartUp_Class_1.ThisAssemblyInfo.ProductName & " | " & DocsControls.ActiveDocument.FilePath

            'Plot settings
            Try
                ' Plot settings are wrapped in a Try so that a failure shows a message and the
                ' remaining settings still load.
                cbDwgForPageSetup_Add(.PageSetupDrawing)

                cbPageSetup.Text = .PageSetup
                cbPlotters.Text = .AltPlotter
                cbCTB.Text = .AltPlotStyle
                cbPapersize.Text = .AltPaperSize

            Catch ex As System.Exception
                Toolbox.MessageBoxX.Show("Error loading Plot Settings: " & ex.Message, False, False, False)
            End Try

            pAddOutputFolder(.OutputFolder)
            chCreateSubsetFolder.Checked = .createSubSetFolder
            chMergePDF.Checked = .mergePDF

            opAllInOne.Checked = .op1PDF
            txAllInOneFileName.Text = .op1PDFName
            opCustom.Checked = Not (opAllInOne.Checked)

            opSheetsInShSet.Checked = .groupSheetUnderSheetSet
            opSheetsInSubSet.Checked = .groupSheetUnderSubSet
            opSheetsInShSet.Checked = .groupSheetUnderSheetSet
            ' The drawing-name option is checked only when neither subset nor sheet-set grouping
            ' was stored. For example, both False gives opSheetsInDwgName = True.
            opSheetsInDwgName.Checked = Not (opSheetsInSubSet.Checked Or .groupSheetUnderSheetSet)

            opLayoutsInFolderName.Checked = .groupLayoutUnderFolder
            opLayoutsInDwgName.Checked = Not (opLayoutsInFolderName.Checked)

            'title block and stamp
            chPlotStamp.Checked = .plotStamp
            chPublishInBackground.Checked = .PlotInBackGround
            chPlotTitleBlock.Checked = .PlotTitleBlocks

            txTitleBlockName.Text = .TitleBlockName
            txFormula.Text = .FilenameFormula
            mLispFilePath = .lispfilepath
            UpdateLoadLispCmdText()

            freeze = True
            ' The file tree is restored last, and controls are enabled from its contents before
            ' freeze is released.
            treeviewAcadSelect.FromString(.treeviewFileList, "")
            pEnableControlsUponFilesAdded()
            freeze = False

        End With
    End Sub

#End Region
#Region "Document Handlers"
    ''' <summary>
    ''' Each AddHandler must be matched by a RemoveHandler with the same AddressOf. Otherwise the
    ''' AutoCAD document manager keeps calling this form.
    ''' </summary>
    Private Sub AddHandlersToAutoCADDocs()

        AddHandler Acd.DocumentManager.DocumentBecameCurrent, AddressOf DocumentBecameCurrent
        AddHandler Acd.DocumentManager.DocumentDestroyed, AddressOf DocumentDestroyed

    End Sub

    Private Sub RemoveHandlersToAutoCADDocs()

        RemoveHandler Acd.DocumentManager.DocumentBecameCurrent, AddressOf DocumentBecameCurrent
        RemoveHandler Acd.DocumentManager.DocumentDestroyed, AddressOf DocumentDestroyed

    End Sub

    Private Sub DocumentDestroyed(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)
        ' Recomputes whether any drawing remains after one is closed. Page setups are reloaded
        ' only when the first entry of cbDwgForPageSetup is selected and no drawing is open.
        NoAcadDocMode = ThisDocument() Is Nothing

        If freeze = False Then
            If cbDwgForPageSetup.SelectedIndex = 0 AndAlso NoAcadDocMode Then
                pUpdate_cbPageSetups()
            End If
        End If
    End Sub

    Private Sub DocumentBecameCurrent(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        ' Takes the new state from the event's document rather than querying AutoCAD.
        NoAcadDocMode = e.Document Is Nothing

        If freeze = False Then
            If cbDwgForPageSetup.SelectedIndex = 0 Then
                pUpdate_cbPageSetups()
            End If
        End If
    End Sub
    Private Sub DwgActivate(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)

    End Sub

    Private Sub DwgClosed(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)

    End Sub


    Private Sub DwgActivationChage(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentActivationChangedEventArgs)

    End Sub

#End Region


#Region "Startup - Properties - Shutdown"

    Private Sub frmDSTPublish_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    End Sub

    Private Sub frmDSTPublish_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub

#End Region
#Region "Properties"

    Public Property NoAcadDocMode As Boolean
        Get
            Return mNoAcadDocMode
        End Get
        Set(value As Boolean)
            ' The plot-stamp controls and tooltips are updated only when the value actually
            ' changes.
            If mNoAcadDocMode = value Then
                Exit Property
            Else
                chPlotStamp.Enabled = Not (value)
                If chPlotStamp.Enabled Then
                    ToolTip1.SetToolTip(chPlotStamp, "")
                Else
                    ' The button copies the checkbox's enabled state and tooltip, so the two
                    ' controls always agree.
                    ToolTip1.SetToolTip(chPlotStamp, "Need to open at least one drawing in AutoCAD to run the PlotStamp script")
                End If

                cmdPlotStamp.Enabled = chPlotStamp.Enabled
                ToolTip1.SetToolTip(cmdPlotStamp, ToolTip1.GetToolTip(chPlotStamp))
            End If
            mNoAcadDocMode = value
        End Set
    End Property

#End Region
#Region "Fields Formulas"

    ''' <summary>
    ''' Builds the field list for the formula box from fixed uppercase names plus the date formats.
    ''' On the first call, saved formulas come from My.Settings. Later calls take over the previous
    ''' box's saved list and dispose that box. Any exception is swallowed, which leaves fieldbox as
    ''' it was.
    ''' </summary>
    Private Sub pInitFieldsMenu()

        Try
            Dim properties As New List(Of String),
                savedtexts As New List(Of String)

            ' These names match ShowProperties_Get keys after ToUpper, for example "Sheet Number"
            ' becomes "SHEET NUMBER". SUBSET/FOLDER is filled from either the Subset or the Folder
            ' key.
            properties.AddRange({
                "SHEET SET",
                "SUBSET/FOLDER",
                "PROJECT NUMBER",
                "PROJECT NAME",
                "PROJECT PHASE",
                "PROJECT MILESTONE",
                "DRAWING NAME",
                "LAYOUT",
                "SHEET NUMBER",
                "SHEET TITLE",
                "DESCRIPTION",
                "REVISION NUMBER",
                "REVISION DATE",
                "PURPOSE",
                "CATEGORY"
               })

            If fieldbox Is Nothing Then
                savedtexts = New List(Of String)
                ' The emptiness check avoids adding a single empty entry, which splitting an empty
                ' string would produce.
                If My.Settings.SavedFormulas <> "" Then
                    savedtexts.AddRange(My.Settings.SavedFormulas.Split({vbCrLf}, StringSplitOptions.None))
                End If
            Else
                savedtexts = fieldbox.mSavedTexts
                fieldbox.Dispose()
            End If

            properties.AddRange(dateformats)

            fieldbox = New Toolbox.FieldTextBox(txFormula, cmnuFormula, properties, savedtexts, False)

        Catch ex As System.Exception

        End Try

    End Sub


    ''' <summary>
    ''' Empty names and bracketed headings such as "[Date fields]" count as separators.
    ''' </summary>
    Private Function ShowProperties_FieldIsSeparator(propname As String) As Boolean
        If propname = "" OrElse (propname.StartsWith("[") AndAlso propname.EndsWith("]")) Then Return True
        Return False
    End Function

    Private Sub ShowProperties(propname As String, value As String)


        Dim item As ListViewItem = Me.txProperties.Items.Add(propname)

        lblPropertyGridOverlay.Visible = False

        ' Separator rows get no value subitem. The hover and click hit-tests rely on that single
        ' subitem to ignore them.
        If ShowProperties_FieldIsSeparator(propname) Then
            item.BackColor = Color.Yellow
            Exit Sub
        End If

        If value Is Nothing Then
            value = ""
        End If

        item.SubItems.Add(value)

        item.Font = New Font(item.Font.FontFamily, item.Font.Size, FontStyle.Underline)
        item.SubItems(0).ForeColor = Color.ForestGreen
        item.SubItems(1).ForeColor = Color.Black
        ' Without this, WinForms applies the item's style to every subitem and the separate
        ' colours would be lost.
        item.UseItemStyleForSubItems = False

        'add to Field Formula so it'll be highlighted
        If Not (fieldbox Is Nothing) Then
            ' Registers the name with the formula box so uses of it are highlighted.
            fieldbox.AddFieldWildcardIfNotExist(propname)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole list from ShowProperties_Get. It does nothing while freeze is set.
    ''' </summary>
    Private Sub ShowProperties(item As Object)

        If freeze = True Then Exit Sub
        Me.txProperties.FullRowSelect = True
        Dim values As New List(Of KeyValuePair(Of String, String))

        values = ShowProperties_Get(item)

        Me.txProperties.Items.Clear()
        For Each pv As KeyValuePair(Of String, String) In values
            ShowProperties(pv.Key, pv.Value)
        Next

        'updating formula field so all use fields will be underlined
        If Not (fieldbox Is Nothing) Then
            fieldbox.UpdateTextChanged()
        End If

    End Sub
    ''' <summary>
    ''' Returns property name/value pairs for a Sheet, a DrawingObject or a dsdSheet. An item of
    ''' any other type yields only the date fields. pGenFileNameFromFormula uses these names as [NAME]
    ''' placeholders.
    ''' </summary>
    Private Function ShowProperties_Get(item As Object) As List(Of KeyValuePair(Of String, String))
        Dim res As New List(Of KeyValuePair(Of String, String))

        Dim sh As Sheet = TryCast(item, Sheet),
            dwgObject As DrawingObject = TryCast(item, DrawingObject),
            dsdsh As dsdSheet = TryCast(item, dsdSheet)

        If sh IsNot Nothing Then

            Dim Owner_sh As SubSet = sh.Parent,
                ownerSet As SheetSet = sh.Owner

            ' A subset with no parent is treated as the sheet set's root, so the Subset value
            ' becomes empty.
            If Owner_sh.Parent Is Nothing Then Owner_sh = Nothing

            res.Add(New KeyValuePair(Of String, String)("Sheet Set", sh.Owner.Name))
            res.Add(New KeyValuePair(Of String, String)("Subset", IIf(Owner_sh Is Nothing, "", sh.Parent.Name)))
            res.Add(New KeyValuePair(Of String, String)("Drawing", sh.FoundFilePath(True)))
            res.Add(New KeyValuePair(Of String, String)("Drawing Name", Path.GetFileNameWithoutExtension(sh.FoundFilePath(True))))
            res.Add(New KeyValuePair(Of String, String)("Layout", sh.LayoutName))
            ' Entries with an empty key are separators. pGenFileNameFromFormula skips them.
            res.Add(New KeyValuePair(Of String, String)("", Nothing))


            res.Add(New KeyValuePair(Of String, String)("Project Number", ownerSet.ProjectNumber))
            res.Add(New KeyValuePair(Of String, String)("Project Name", ownerSet.ProjectName))
            res.Add(New KeyValuePair(Of String, String)("Project Phase", ownerSet.ProjectPhase))
            res.Add(New KeyValuePair(Of String, String)("Project Milestone", ownerSet.ProjectMilestone))
            res.Add(New KeyValuePair(Of String, String)("", Nothing))

            res.Add(New KeyValuePair(Of String, String)("Sheet Title", sh.Title))
            res.Add(New KeyValuePair(Of String, String)("Sheet Number", sh.Number))
            res.Add(New KeyValuePair(Of String, String)("Description", sh.Description))
            res.Add(New KeyValuePair(Of String, String)("Revision Number", sh.Revision))
            res.Add(New KeyValuePair(Of String, String)("Revision Date", sh.RevisionDate))
            res.Add(New KeyValuePair(Of String, String)("Purpose", sh.Purpose))
            res.Add(New KeyValuePair(Of String, String)("Category", sh.Category))

            ' Only a list of BrefData is accepted here, unlike the DrawingObject branch, which
            ' also wraps a single BrefData.
            Dim founds = TryCast(sh.XTagObject, List(Of BrefData))
            ShowTitleblockAttributes(founds, res)
            res.Add(New KeyValuePair(Of String, String)("[Sheet Custom Properties]", Nothing))
            For Each v In sh.SheetCustomProps.Values
                res.Add(New KeyValuePair(Of String, String)(v.propName, v.propValue))
            Next
            res.Add(New KeyValuePair(Of String, String)("[Sheet Set Custom Properties]", Nothing))
            For Each v In ownerSet.SheetSetCustomProps.Values
                res.Add(New KeyValuePair(Of String, String)(v.propName, v.propValue))
            Next

        ElseIf dwgObject IsNot Nothing Then

            Dim folderName As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(dwgObject.Parent.Path))

            res.Add(New KeyValuePair(Of String, String)("Drawing", dwgObject.Parent.Path))
            res.Add(New KeyValuePair(Of String, String)("Drawing Name", Path.GetFileNameWithoutExtension(dwgObject.Parent.Path)))
            res.Add(New KeyValuePair(Of String, String)("Folder", folderName))

            Dim titleblockname As String = ""
            Dim layoutname As String = pGetLayoutName(dwgObject, titleblockname)
            res.Add(New KeyValuePair(Of String, String)("Layout", layoutname))


            Dim founds = TryCast(dwgObject.XTagObject, List(Of BrefData))
            If founds Is Nothing Then
                Dim found = TryCast(dwgObject.XTagObject, BrefData)
                If Not (found Is Nothing) Then
                    founds = New List(Of BrefData)
                    founds.Add(found)
                End If
            End If


            ShowTitleblockAttributes(founds, res)

        ElseIf dsdsh IsNot Nothing Then
            Dim folderName As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(dsdsh.Path))

            res.Add(New KeyValuePair(Of String, String)("Drawing", dsdsh.Path))
            res.Add(New KeyValuePair(Of String, String)("Drawing Name", Path.GetFileNameWithoutExtension(dsdsh.Path)))
            res.Add(New KeyValuePair(Of String, String)("Folder", folderName))
            res.Add(New KeyValuePair(Of String, String)("Layout", dsdsh.Name))

            Dim founds = TryCast(dsdsh.XTagObject, List(Of BrefData))
            ShowTitleblockAttributes(founds, res)
        End If

        ' Date fields are added for every item, including unsupported types. The key is the format
        ' string and the value is today's date formatted with it.
        res.Add(New KeyValuePair(Of String, String)("[Date fields]", Nothing))
        Dim todayDate As Date = Date.Today
        For Each fmt As String In dateformats
            res.Add(New KeyValuePair(Of String, String)(fmt, todayDate.ToString(fmt)))
        Next
        Return res
    End Function


    ''' <summary>
    ''' Only the first block reference is listed. Position and dynamic-property attributes are left
    ''' out.
    ''' </summary>
    Private Sub ShowTitleblockAttributes(founds As List(Of BrefData), res As List(Of KeyValuePair(Of String, String)))
        If founds Is Nothing OrElse founds.Count = 0 Then Exit Sub

        Dim found As BrefData = founds(0)

        res.Add(New KeyValuePair(Of String, String)("", Nothing))

        res.Add(New KeyValuePair(Of String, String)("[Title block attributes]", Nothing))

        For Each att As AttData In found
            If att.IsPositionOrDynProp Then Continue For
            res.Add(New KeyValuePair(Of String, String)(att.TagFull(), att.Value))
        Next


    End Sub


    ''' <summary>
    ''' For a Sheet, the layout found in mDwg wins, with the stored LayoutName as fallback. For a
    ''' DrawingObject whose Desc is "tb", Name holds "layout | title block" split at the first "|".
    ''' For example, "A1 | Frame" gives "A1" and sets titleblockname to "Frame". In other cases
    ''' titleblockname is left unchanged.
    ''' </summary>
    Public Shared Function pGetLayoutName(ByVal sheet As Object, ByRef titleblockname As String, Optional mDwg As AcadDrawing = Nothing) As String

        Dim layoutname As String = "",
            sh As Sheet = TryCast(sheet, Sheet),
            dsdsh As dsdSheet = TryCast(sheet, dsdSheet),
            drawinglayout As DrawingObject = TryCast(sheet, DrawingObject)

        If sh IsNot Nothing Then

            If mDwg IsNot Nothing Then
                Commons.FindLayout(sh, mDwg)
                layoutname = sh.FoundLayoutName
            End If

            If layoutname = "" Then layoutname = sh.LayoutName

        ElseIf dsdsh IsNot Nothing Then
            layoutname = dsdsh.Name
        ElseIf drawinglayout IsNot Nothing Then
            layoutname = drawinglayout.Name
            Dim splitter = layoutname.IndexOf("|")
            If drawinglayout.Desc = "tb" Then
                titleblockname = layoutname.Substring(splitter + 1).Trim
                layoutname = layoutname.Substring(0, splitter).Trim
            End If
        End If

        Return layoutname
    End Function
    ''' <summary>
    ''' With an empty formula the name is "drawing - layout". For example, Parent.Name "Plan.dwg"
    ''' with layout "A1" gives "Plan - A1".
    ''' </summary>
    Private Function pGenFileName(dwglayout As DrawingObject, fvalue As String, ByRef invalidfilename As Boolean) As String

        Dim dwgname As String = Path.GetFileNameWithoutExtension(dwglayout.Parent.Name)
        Dim layoutname As String, titleblockname As String = ""

        layoutname = pGetLayoutName(dwglayout, titleblockname)

        If fvalue = "" Then
            fvalue = dwgname & " - " & layoutname
            pGenFileName_CheckInvalid(fvalue, invalidfilename)
        Else
            fvalue = pGenFileNameFromFormula(dwglayout, fvalue, invalidfilename)
        End If

        Return fvalue
    End Function

    ''' <summary>
    ''' Uppercases only the text between "[" and "]", so "[Sheet Number] rev" becomes "[SHEET
    ''' NUMBER] rev". An unclosed "[" uppercases the rest of the string.
    ''' </summary>
    Private Function pGenFileNameFieldsToUpper(fvalue As String)
        Dim res As String = "",
            isField As Boolean

        For Each ch As Char In fvalue.ToArray
            If isField Then
                res &= ch.ToString.ToUpper
            Else
                res &= ch
            End If

            If ch = "[" Then
                isField = True
            ElseIf ch = "]" Then
                isField = False
            End If
        Next

        Return res
    End Function

    Private Function pGenFileName(dsdsh As dsdSheet, fvalue As String, ByRef invalidfilename As Boolean) As String

        Dim dwgname As String = Path.GetFileNameWithoutExtension(dsdsh.DrawingName)

        If fvalue = "" Then
            fvalue = dwgname & " - " & dsdsh.Name
            pGenFileName_CheckInvalid(fvalue, invalidfilename)
        Else
            fvalue = pGenFileNameFromFormula(dsdsh, fvalue, invalidfilename)
        End If

        Return fvalue
    End Function

    ''' <summary>
    ''' With an empty formula the name is "Number - Title", or just the title when there is no
    ''' number. For example, "A-101" and "Plan" give "A-101 - Plan".
    ''' </summary>
    Private Function pGenFileName(sh As Sheet, fvalue As String, ByRef invalidfilename As Boolean) As String

        If fvalue = "" Then
            If sh.Number = "" Then
                fvalue = sh.Title
            Else
                fvalue = sh.Number & " - " & sh.Title
            End If
            pGenFileName_CheckInvalid(fvalue, invalidfilename)
        Else
            fvalue = pGenFileNameFromFormula(sh, fvalue, invalidfilename)
        End If

        Return fvalue
    End Function

    ''' <summary>
    ''' Because fields are uppercased first, the uppercase replacement does most of the work.
    ''' Placeholders with no matching key stay in the text. For example, "[sheet number]_[layout]"
    ''' becomes "A-101_A1".
    ''' </summary>
    Private Function pGenFileNameFromFormula(item As Object, fvalue As String, ByRef invalidfilename As Boolean) As String

        fvalue = pGenFileNameFieldsToUpper(fvalue)

        'create file name
        Dim pvs As List(Of KeyValuePair(Of String, String)) = ShowProperties_Get(item)

        For Each pv As KeyValuePair(Of String, String) In pvs
            If ShowProperties_FieldIsSeparator(pv.Key) Then Continue For
            fvalue = fvalue.Replace("[" & pv.Key & "]", pv.Value)
            If pv.Key = "Subset" Or pv.Key = "Folder" Then
                fvalue = fvalue.Replace("[SUBSET/FOLDER]", pv.Value)
            Else
                fvalue = fvalue.Replace("[" & pv.Key.ToUpper & "]", pv.Value)
            End If

        Next
        pGenFileName_CheckInvalid(fvalue, invalidfilename)
        Return fvalue
    End Function

    ''' <summary>
    ''' Collapses runs of spaces and turns slashes into hyphens so field values cannot create
    ''' subfolders. For example, "A-101  Plan 1/2" becomes "A-101 Plan 1-2". Validity is then judged
    ''' on the full path inside pOutputPath with ".pdf" added, and the normalized name is passed
    ''' back through fvalue.
    ''' </summary>
    Private Sub pGenFileName_CheckInvalid(ByRef fvalue As String, ByRef invalidfilename As Boolean)
        While fvalue.IndexOf("  ", 0) >= 0
            fvalue = fvalue.Replace("  ", " ")
        End While
        fvalue = fvalue.Replace("/", "-")
        fvalue = fvalue.Replace("\", "-")

        Dim fullfilename As String = IO.Path.Combine(pOutputPath, fvalue & ".pdf")

        invalidfilename = Not (CheckValidFileName(fullfilename))
    End Sub


    Private Sub txProperties_Click(sender As Object, e As EventArgs) Handles txProperties.Click
        ' The Hand cursor is set by MouseMove only over a property-name cell, so clicks elsewhere
        ' insert nothing.
        If Me.txProperties.Cursor = Cursors.Hand Then
            Dim ProperItem As ListViewItem = txPropertiesMouseClickToFieldName()
            If Not (ProperItem Is Nothing) Then
                Dim propername As String = ProperItem.Text

                fieldbox.InsertFieldToTextBox(propername, True)

            End If
        End If
    End Sub

    Private Sub txProperties_MouseMove(sender As Object, e As MouseEventArgs) Handles txProperties.MouseMove
        Dim ProperItem As ListViewItem = txPropertiesMouseClickToFieldName()

        If ProperItem Is Nothing Then
            Me.txProperties.Cursor = Cursors.Default
            Exit Sub
        End If

        ' Requiring two subitems excludes separator rows, which carry only a name.
        If ProperItem.Text <> "" AndAlso ProperItem.SubItems.Count = 2 Then
            Me.txProperties.Cursor = Cursors.Hand
        Else
            Me.txProperties.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' In WinForms the first subitem's bounds span the whole row. Excluding the second column's
    ''' bounds therefore leaves only the name column as a hit.
    ''' </summary>
    Private Function txPropertiesMouseClickToFieldName() As ListViewItem

        Dim Pos As Point = txProperties.PointToClient(System.Windows.Forms.Cursor.Position)

        For Each ProperItem As ListViewItem In txProperties.Items
            If Not (ProperItem.SubItems.Count >= 2) Then Continue For
            If Not (ProperItem.Bounds.Contains(Pos)) Then Continue For
            If Not (ProperItem.SubItems(0).Bounds.Contains(Pos)) Then Continue For
            If ProperItem.SubItems(1).Bounds.Contains(Pos) Then Continue For

            Return ProperItem
        Next

        Return Nothing
    End Function

#End Region

End Class
