' Builds the publish form's startup state and turns the tree's checked items into plot jobs. Load
' wires the selection tree, plot-setting controls, output folders and event handlers, then fills
' any blank combo boxes with their first entry. GetCheckedSheets and GetCheckedSheets2 walk the
' tree's items in order and group the checked ones by drawing path. Both give every output a file
' name that is unique across the whole batch. GetCheckedSheets2 also works out the layout, title
' block, merged PDF name and subfolder for each sheet. The output-folder and page-setup combos
' keep fixed entries at the top and recent paths below them, and a freeze flag is raised while
' their items change.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO

Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports BrimeBex.AutoCAD_Select

Partial Public Class frmDSTPublish
    Inherits System.Windows.Forms.Form

    Private Sub frmDSTPublish_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '************** moved from form_load 
        If Me.DesignMode Then Return
        AddHandlersToAutoCADDocs()

        lbDesc.Text = ""
        lbDescPageSetups.Text = ""

        chMergePDF.Visible = True
        cmdPlotStamp.Visible = False
        chPublishInBackground.Visible = True
        cmdOpen.Image =  Toolbox.Icons.GetIcon(Toolbox.Icons.IconName.Open)
        cmdActivate.Visible = Not Not PELREDEX_License.Licensed(False, False, True) <> "13A5W354SF874WER354A341G3D241G3"

        ' The tree picks layouts with multi-select and no duplicates. It must exist before the
        ' sheet set lookup and the handler registrations below, which all go through
        ' treeviewAcadSelect.
        Dim selectOpts = New AutoCAD_Select.SelectDwgObjectOptions
        selectOpts.MultiSelect = True
        selectOpts.ObjectTypeName = "Layout"
        selectOpts.ObjectImageKey = "Sheet"
        selectOpts.ObjectNameWildCard = ""
        selectOpts.NoEmptyFolder = True
        selectOpts.NoDuplication = True
        selectOpts.OpenDrawingLater = True
        treeviewAcadSelect = New AutoCAD_Select.AutoCADSelectTreeView(trvDST, selectOpts)

        '===== Image "Titleblock" does not exist in ImageList of Tree ======
        If Not trvDST.ImageList.Images.ContainsKey("Titleblock") Then
            ' The Titleblock image is added only when the tree's image list lacks it, so a
            ' repeated load does not add a second key.
            trvDST.ImageList.Images.Add("Titleblock", BrimeBex.Resources.ResourceImages.Image14())
        End If

        'add plot environments
        PlotUI = New PlotSettingUI(cbPageSetup, lbPlotterDesc, cbCTB, cbPapersize, cbPlotters)

        'Add Sheet Set's Output Folder to Output List
        Try
            ' SheetSets(0) throws when no sheet set is loaded; the empty Catch then skips adding
            ' the sheet set's output folder.
            Dim sset = treeviewAcadSelect.SheetSets(0)
            If sset.OutputFolderPath <> "" Then
                pAddOutputFolder(sset.OutputFolderPath)
            End If
        Catch
        End Try

        AddHandler DrawingFile.GetCustomDrawingObjects, AddressOf DrawingFileGetCustomDrawingObjects


        Initialize_DocSSPs()

        AddHandler cbDwgForPageSetup.SelectedIndexChanged, AddressOf cbDwgForPageSetup_SelectedIndexChanged

        AddHandler treeviewAcadSelect.DragDropped, AddressOf DragDropped
        AddHandler treeviewAcadSelect.DrawingObjectAdded, AddressOf DrawingObjectAdded
        AddHandler treeviewAcadSelect.SheetSetAdded, AddressOf SheetSetShown
        AddHandler treeviewAcadSelect.DSDSetAdded, AddressOf DSDSetShown

        AddHandler DrawingFile.DrawingDataIsGoingToClose, AddressOf DrawingDatabaseIsGoingToClose
        
        Toolbox.MessageBoxX.Title = ThisAssemblyInfo().ProductName 

        ' Runs after the combos are filled, so each combo still without a selection falls back to
        ' its first entry.
        SetupFieldsIfBlank()

        UpdateLoadLispCmdText()

        '--------- Read settings after set up the textbox and combobox
        chStartUp.Checked = My.Settings.StartUpNewSession

        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ResumeLayout()

    End Sub

    Private Sub ShowCurrentSheetSet()
        'In case there isn't any sheet set. We will add an sheet set of current drawing
        Dim thefile = AutoCAD_Select.Commons.GetAssociatedSheetSetPath(Commons1.ThisDatabase(), Nothing)
        ' An empty path means the active drawing has no sheet set, and nothing is shown. A path
        ' that no longer exists only produces a message.
        If thefile <> "" Then
            If File.Exists(thefile) Then
                Try
                    ' Controls are enabled only when ShowSheetSet reports True. A read error is
                    ' reported with the file name and leaves the tree unchanged.
                    If treeviewAcadSelect.ShowSheetSet(thefile, "", True) Then
                        pEnableControlsUponFilesAdded()
                    End If
                Catch ex As Exception
                    Commons.MessageBoxShow("Error when reading Sheet Set file: " & ex.Message & vbCrLf & "File name: " & thefile)
                End Try
            Else
                Commons.MessageBoxShow("Can't find current drawing's Sheet Set: " & thefile)
            End If
        End If
    End Sub
    Private Sub SetupFieldsIfBlank()
        ' Index 0 of the output folder combo is the current drawing folder entry, and index 0 of
        ' the page setup drawing combo is the current drawing. Both are the defaults.
        If cbOutputFolder.SelectedIndex < 0 Then cbOutputFolder.SelectedIndex = 0
        If cbPlotters.SelectedIndex = -1 Then cbPlotters.SelectedIndex = 0
        If cbPapersize.SelectedIndex = -1 Then cbPapersize.SelectedIndex = 0
        If cbCTB.SelectedIndex = -1 Then cbCTB.SelectedIndex = 0
        If cbDwgForPageSetup.SelectedIndex < 0 Then cbDwgForPageSetup.SelectedIndex = 0
        If cbPageSetup.SelectedIndex < 0 Then cbPageSetup.SelectedIndex = 0

    End Sub

    Private Sub pUpdate_cbPageSetups()
        '++++++++++++ LOAD PAGESETUPS +++++++++++++
        Dim db As Database = Nothing
        If DebugThisFlag Then DebugThis("Loading PageSetup #1")
        ' Index 0 stands for the active drawing; any other selection is a drawing path, which is
        ' opened as a hidden database.
        If cbDwgForPageSetup.SelectedIndex = 0 Then
            db = Commons1.ThisDatabase()
            ' With no active database the status label says so and the page setups are left as
            ' they were.
            If db Is Nothing Then
                lbDescPageSetups.Text = "No drawing found"
                Exit Sub
            Else
                lbDescPageSetups.Text = ""
            End If
        Else
            Dim dwgPath As String = cbDwgForPageSetup.Text

            Try
                db = Commons1.OpenDwgAsHiddenDatabase(dwgPath, Nothing)
            Catch ex As Exception
                Commons.MessageBoxShow("Can not open drawing: " & cbDwgForPageSetup.Text)
                ' Loading Nothing empties the plot setting controls, so page setups from a
                ' previous drawing do not stay on screen after a failed open.
                PlotUI.LoadDatabase(Nothing)
                Exit Sub
            End Try
        End If
        If DebugThisFlag Then DebugThis("Loading PageSetup #2")
        PlotUI.LoadDatabase(db)
        ' A count of one or less means no plot style table was found. Plot.IsSTB decides whether
        ' the message names STB or CTB tables.
        If PlotUI.cbCtbs.Items.Count <= 1 Then
            If Plot.IsSTB(db) Then
                Commons.MessageBoxShow("No STB Plot Style Table found. Please check files in following path(s):" & vbCrLf & "Options >>> Printer Support File Path >>> Plot Style Table Search Path.")
            Else
                Commons.MessageBoxShow("No CTB Plot Style Table found. Please check files in following path(s):" & vbCrLf & "Options >>> Printer Support File Path >>> Plot Style Table Search Path.")
            End If

        End If
        If DebugThisFlag Then DebugThis("Loading PageSetup #3: done")
    End Sub

    Private Sub cmdBrowseDwg_Click(sender As Object, e As EventArgs) Handles cmdBrowsePageSetupsDwg.Click

        Dim filechosen As OpenFileDialog
        filechosen = New OpenFileDialog
        ' Templates are allowed as well as drawings, since both can hold page setups.
        filechosen.Filter = "Dwg File|*.dwg;*.dwt"
        filechosen.RestoreDirectory = True
        filechosen.Title = "Select a drawing for page setups"

        If filechosen.ShowDialog() = DialogResult.OK Then
            cbDwgForPageSetup_Add(filechosen.FileName)
        End If

    End Sub

    Private Sub cbDwgForPageSetup_Add(filepath As String)
        Dim oldfreeze As Boolean = freeze
        ' The old freeze value is restored afterwards, not False, so a call made while an outer
        ' caller already froze the form keeps it frozen.
        freeze = True
        If filepath = "" Then
            ' An empty path selects the current drawing entry.
            cbDwgForPageSetup.SelectedIndex = 0
        Else
            ' Removing any existing copy before inserting at index 1 keeps the list free of
            ' duplicates. The newest drawing sits just below the fixed current-drawing entry, e.g.
            ' browsing B and then A gives [current, A, B].
            If cbDwgForPageSetup.Items.Contains(filepath) Then
                cbDwgForPageSetup.Items.Remove(filepath)
            End If
            cbDwgForPageSetup.Items.Insert(1, filepath)
            cbDwgForPageSetup.Text = filepath
        End If
        freeze = oldfreeze
        ' Page setups are loaded once, explicitly, after freeze is restored.
        pUpdate_cbPageSetups()
        ' The drawing list is written back to settings and saved on every change, so it survives
        ' the session.
        SaveUIToText_DwgForPageSetup()
        My.Settings.Save()
    End Sub

    Private Sub cmdBrowseOutFolder_Click(sender As Object, e As EventArgs) Handles cmdBrowseOutFolder.Click

        Dim folder As String
        ' pOutputPath returns "1", "2" or "No Doc" for the fixed entries. None of these is an
        ' existing folder, so the dialog then opens without a start folder.
        folder = pOutputPath()

        Dim folderchosen As String
        If IO.Directory.Exists(folder) Then
            folderchosen = Toolbox.Commons1.OokiiBrowseFolder(folder, "", "", False)
        Else
            folderchosen = Toolbox.Commons1.OokiiBrowseFolder("", "", "", False)
        End If
        ' An empty result means the dialog was cancelled and the list is left unchanged.
        If folderchosen <> "" Then
            pAddOutputFolder(folderchosen)
            SaveUIToText_Outputfolder()
            My.Settings.Save()
        End If
    End Sub

    Private Sub cbOutputFolder_Fill()
        ' The three fixed entries are rebuilt only when fewer than three items exist, which also
        ' clears any partial list. With three or more items the list is assumed to already start
        ' with them.
        If cbOutputFolder.Items.Count < 3 Then
            cbOutputFolder.Items.Clear()
            cbOutputFolder.Items.Add("<Current Drawing Folder>")
            cbOutputFolder.Items.Add("<First Drawing Folder>")
            cbOutputFolder.Items.Add("<Same Folder As Drawing>")
        End If
    End Sub


    Private Sub pAddOutputFolder(folder As String)
        Dim oldfreeze As Boolean = freeze

        freeze = True 'quickly making it True so that if importproperties is invoked, cbOutputFolder_Fill will NOT make <custom folder> the selected index 
        cbOutputFolder_Fill()
        ' "0", "1" and "2" are the stored codes for the fixed entries and map straight back to
        ' their indexes. An empty value also selects the current drawing folder.
        If folder = "0" Or folder = "" Then
            cbOutputFolder.SelectedIndex = 0
        ElseIf folder = "1" Then
            cbOutputFolder.SelectedIndex = 1
        ElseIf folder = "2" Then
            cbOutputFolder.SelectedIndex = 2
        Else

            ' Custom folders go in at index 3, below the fixed entries. A folder already listed is
            ' moved up rather than repeated.
            If cbOutputFolder.Items.Contains(folder) Then
                cbOutputFolder.Items.Remove(folder)
            End If
            cbOutputFolder.Items.Insert(3, folder)

            '' Select Stored Folder
            cbOutputFolder.Text = folder
        End If

        ' The tooltip shows the full selected path, which may be wider than the combo box.
        tooltip.SetToolTip(cbOutputFolder, cbOutputFolder.Text)
        freeze = oldfreeze
    End Sub

    Private Sub chPreviewFilename_CheckedChanged(sender As Object, e As EventArgs) Handles chPreviewFilename.CheckedChanged
        ' When raised off the UI thread, the handler reruns itself through Invoke on the form's
        ' thread and returns. Only AutoCAD runtime exceptions from that call are swallowed.
        If chPreviewFilename.InvokeRequired Then
            Try
                Me.Invoke(Sub()
                              chPreviewFilename_CheckedChanged(Nothing, Nothing)
                          End Sub)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
            Exit Sub
        End If

        If treeviewAcadSelect.CountDrawings() = 0 Then Exit Sub
        trvDST.SuspendLayout()

        ' The formula is cached in upper case in cFormula before the node names are regenerated.
        cFormula = txFormula.Text.ToUpper

        ' Every node at every depth is visited, since sheets can sit under subsets and folders at
        ' any level.
        Dim nodeList As Collection = AllNodes(trvDST)

        Dim itemscount As Integer = 0
        For Each trNode As TreeNode In nodeList
            Dim sheet As AutoCAD_SheetSet.Sheet = TryCast(trNode.Tag, AutoCAD_SheetSet.Sheet)
            Dim dwgobj As DrawingObject = TryCast(trNode.Tag, DrawingObject)
            Dim dsdsheet As AutoCAD_SheetSet.dsdSheet = TryCast(trNode.Tag, AutoCAD_SheetSet.dsdSheet)
            Dim stop_checkfolder As Boolean = False
            ' Each of the three tag types shows its own title or name unless the preview box is
            ' checked. In that case the node shows the file name generated from the formula.
            trNode.ForeColor = Color.Black
            Dim genfilename As String

            If sheet IsNot Nothing Then

                trNode.Text = sheet.Title
                If chPreviewFilename.Checked Then
                    genfilename = pGenFileName(sheet, txFormula.Text, stop_checkfolder)
                    trNode.Text = genfilename
                End If
                itemscount += 1
            ElseIf dwgobj IsNot Nothing Then
                trNode.Text = dwgobj.Name
                If chPreviewFilename.Checked Then
                    genfilename = pGenFileName(dwgobj, txFormula.Text, stop_checkfolder)
                    trNode.Text = genfilename
                End If
                itemscount += 1
            ElseIf dsdsheet IsNot Nothing Then
                trNode.Text = dsdsheet.Name
                If chPreviewFilename.Checked Then
                    genfilename = pGenFileName(dsdsheet, txFormula.Text, stop_checkfolder)
                    trNode.Text = genfilename
                End If
                itemscount += 1
            End If
            ' pGenFileName sets stop_checkfolder to flag a node, and flagged nodes turn red; nodes
            ' with other tags stay black.
            If stop_checkfolder Then
                trNode.ForeColor = Color.Red
            Else
                trNode.ForeColor = Color.Black
            End If

        Next
        trvDST.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Collects nodes depth-first with each parent before its children. For roots A and D, where A
    ''' has child B and B has child C, the result is A, B, C, D.
    ''' </summary>
    Public Function AllNodes(trv As TreeView) As Collection
        Dim c As Collection = New Collection
        For Each trNode As TreeNode In trv.Nodes
            c.Add(trNode)
            AllNodes(trNode, c)
        Next
        Return c
    End Function

    '------------ Get all nodes under a parent node ---------------
    Private Function AllNodes(pnod As TreeNode, ByRef all As Collection) As Collection
        For Each trNode As TreeNode In pnod.Nodes
            all.Add(trNode)
            AllNodes(trNode, all)
        Next
        Return all
    End Function


    Private Sub trvDST_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles trvDST.AfterSelect

        ' The flag stays True while the selection is handled and is cleared on every exit path
        ' that gets past the empty-selection check.
        nodemouseclick_flag = True
        Dim selectedNode As TreeNode = trvDST.SelectedNode
        If selectedNode Is Nothing Then
            txProperties.Items.Clear()
            Exit Sub
        End If

        Dim adata As Object = Nothing
        adata = AutoCAD_Select.Commons.GetItemFromNode(selectedNode)

        txProperties.Items.Clear()

        ' A node with no item behind it is treated as a fatal state, and the form closes after the
        ' message.
        If adata Is Nothing Then
            If Commons1.ThisDatabase() Is Nothing Then
                Commons.MessageBoxShow("No document is active. Unknown error happens in sheet set object. The app can not continue.")
            Else
                Commons.MessageBoxShow("Unknown error happens in sheet set object. The app can not continue.")
            End If
            Me.Close()
            nodemouseclick_flag = False
            Exit Sub
        End If
        ShowProperties(adata)

        nodemouseclick_flag = False
    End Sub
    ''' <summary>
    ''' Returns a real folder only for index 0 or a custom entry. Index 1 and 2 return the codes "1"
    ''' and "2", the same codes pAddOutputFolder accepts.
    ''' </summary>
    Private Function pOutputPath() As String


        Dim outputfolder As String = cbOutputFolder.Text
        If cbOutputFolder.SelectedIndex = 0 Then 'CURRENT DRAWING's  Folder 
            Dim doc = Commons1.ThisDocument()
            ' "No Doc" is returned when no document is active. An unsaved drawing has no folder,
            ' so index 0 then gives an empty string.
            If doc Is Nothing Then
                Return "No Doc"
            End If

            If Not doc.IsNamedDrawing Then
                outputfolder = ""
            Else
                outputfolder = Path.GetDirectoryName(Commons1.ThisFileName(Nothing))
            End If
        ElseIf cbOutputFolder.SelectedIndex = 1 Then 'Same Folder As first Drawing
            Return "1"
        ElseIf cbOutputFolder.SelectedIndex = 2 Then 'Same Folder As each Drawing
            Return "2"
        End If
        Return outputfolder

    End Function

    Private Sub sheets_SelectionChanged() Handles treeviewAcadSelect.CheckedSelectionChanged
        '++++++++++++++++++ UPDATE NUMBER OF SHEETS SELECTED ++++++++++++++++++++++++++++

        Dim dwgs_ As List(Of KeyValuePair(Of String, List(Of Object))) = Nothing
        ' File names are not generated here, because this runs on every check change and only the
        ' counts are needed.
        Call GetCheckedSheets(dwgs_, True, Nothing)

        Dim sheets As Integer = 0
        ' Drawings are the number of distinct path keys; sheets are the total of all their lists.
        ' Two drawings holding 3 and 2 checked sheets give "5 sheet(s) selected | 2 dwg(s)".
        Dim drawings As Integer = dwgs_.Count

        For Each dwg In dwgs_
            sheets += dwg.Value.Count
        Next

        If sheets = 0 Then
            cmdPublish.Text = "  Publish - 0 sheets selected"
            firstDwgSelected = ""
            cmdPublish.Enabled = False
        Else
            cmdPublish.Enabled = True
            ' The first group comes from the first checked item in tree order, so firstDwgSelected
            ' is that item's drawing.
            firstDwgSelected = dwgs_.First.Key
            cmdPublish.Text = "  Publish: " & sheets.ToString & " sheet(s) selected" & " | " & drawings.ToString & " dwg(s)"
        End If

    End Sub

    ''' <summary>
    ''' Groups checked items by drawing path in order of first appearance. When orders is given,
    ''' each checked item is appended to it, including items whose path key is empty and so are left
    ''' out of every group.
    ''' </summary>
    Private Function GetCheckedSheets(ByRef dwgs As List(Of KeyValuePair(Of String, List(Of Object))),
                                      Optional noneedGenFileName As Boolean = True,
                                      Optional orders As List(Of Object) = Nothing)
        Dim dwgkeyvaluepair As KeyValuePair(Of String, List(Of Object))
        Dim currentliste As List(Of Object)
        Dim sheet As AutoCAD_SheetSet.Sheet
        Dim dwgobj As DrawingObject
        Dim dsdsheet As AutoCAD_SheetSet.dsdSheet

        Dim nod As TreeNode
        Dim key As String
        dwgs = New List(Of KeyValuePair(Of String, List(Of Object)))
        Dim allItems = treeviewAcadSelect.AllItems(False)
        Dim genfilename As String

        Dim cGenNames As List(Of String) = New List(Of String)
        For Each sheetFile As Object In allItems
            nod = Commons.GetNodeFromObject(sheetFile, trvDST.Nodes)
            If nod IsNot Nothing AndAlso nod.Checked Then
                sheet = TryCast(sheetFile, AutoCAD_SheetSet.Sheet)
                dwgobj = TryCast(sheetFile, DrawingObject)
                dsdsheet = TryCast(sheetFile, AutoCAD_SheetSet.dsdSheet)
                key = ""
                ' Sheets use their resolved drawing path, drawing objects use their parent's path
                ' and dsd sheets use their own path.
                If sheet IsNot Nothing Then
                    key = sheet.FoundFilePath(True)
                ElseIf dwgobj IsNot Nothing Then
                    key = dwgobj.Parent.Path
                ElseIf dsdsheet IsNot Nothing Then
                    key = dsdsheet.Path
                End If

                If orders IsNot Nothing Then
                    orders.Add(sheetFile)
                End If

                If key <> "" Then
                    '-------------- AS REQUIRES BY DICTIONARY TYPE --------
                    currentliste = Nothing
                    ' Keys are compared with case, so paths that differ only in letter case form
                    ' separate groups here.
                    For Each dwgkeyvaluepair In dwgs
                        If dwgkeyvaluepair.Key = key Then
                            currentliste = dwgkeyvaluepair.Value
                        End If
                    Next
                    If currentliste Is Nothing Then
                        currentliste = New List(Of Object)
                        dwgkeyvaluepair = New KeyValuePair(Of String, List(Of Object))(key, currentliste)
                        dwgs.Add(dwgkeyvaluepair)
                    End If
                    ' Generated names go into each item's Tag. cGenNames is shared across all
                    ' drawings, so names stay unique over the whole batch, not just within one
                    ' drawing.
                    If Not noneedGenFileName Then
                        Dim stop_checkfolder As Boolean = False
                        If sheet IsNot Nothing Then
                            genfilename = pGenFileName(sheet, txFormula.Text, stop_checkfolder)
                            genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                            sheet.Tag = genfilename
                        ElseIf dsdsheet IsNot Nothing Then
                            genfilename = pGenFileName(dsdsheet, txFormula.Text, stop_checkfolder)
                            genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                            dsdsheet.Tag = genfilename
                        ElseIf dwgobj IsNot Nothing Then
                            genfilename = pGenFileName(dwgobj, txFormula.Text, stop_checkfolder)
                            genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                            dwgobj.Tag = genfilename
                        End If
                    End If
                    currentliste.Add(sheetFile)
                End If
            End If
        Next
        Return dwgs
    End Function
    ''' <summary>
    ''' Builds one clsRun2Core per drawing, each holding plotSheet entries with layout, output name,
    ''' merged PDF name and subfolder, in tree order.
    ''' </summary>
    Private Function GetCheckedSheets2(ByRef dwgs As List(Of clsRun2Core))
        Dim nod As TreeNode
        Dim key As String
        dwgs = New List(Of clsRun2Core)

        Dim currentclsrun2core As clsRun2Core = Nothing
        Dim currentliste As List(Of plotSheet)
        Dim plfile As plotSheet
        Dim sheet As AutoCAD_SheetSet.Sheet
        Dim dwgobj As DrawingObject
        Dim dsdsheet As AutoCAD_SheetSet.dsdSheet

        Dim allItems = treeviewAcadSelect.AllItems(False)
        Dim genfilename As String

        Dim cGenNames As List(Of String) = New List(Of String)
        Dim sheetid As Integer = 0
        For Each sheetFile As Object In allItems
            nod = Commons.GetNodeFromObject(sheetFile, trvDST.Nodes)
            If nod Is Nothing OrElse nod.Checked = False Then Continue For
            sheet = TryCast(sheetFile, AutoCAD_SheetSet.Sheet)
            dwgobj = TryCast(sheetFile, DrawingObject)
            dsdsheet = TryCast(sheetFile, AutoCAD_SheetSet.dsdSheet)
            key = ""

            plfile = New plotSheet
            ' The ID is assigned before the empty-key check, so IDs follow tree order and items
            ' skipped for an empty key leave gaps.
            sheetid += 1
            plfile.ID = sheetid

            If sheet IsNot Nothing Then
                key = sheet.FoundFilePath(True)
            ElseIf dwgobj IsNot Nothing Then
                key = dwgobj.Parent.Path
            ElseIf dsdsheet IsNot Nothing Then
                key = dsdsheet.Path
            End If

            If key = "" Then Continue For

            '-------------- AS REQUIRES BY DICTIONARY TYPE --------
            currentliste = Nothing
            ' Paths are matched without case here. Exit For leaves currentclsrun2core on the
            ' matching entry, and the PDF name code below reads its drawingpath.
            For Each currentclsrun2core In dwgs
                If currentclsrun2core.drawingpath.ToLower = key.ToLower Then
                    currentliste = currentclsrun2core.sheets
                    Exit For
                Else
                    currentliste = Nothing
                End If
            Next
            ' With no match, a new entry is created and becomes currentclsrun2core, so that
            ' variable always refers to this item's drawing.
            If currentliste Is Nothing Then
                currentliste = New List(Of plotSheet)
                currentclsrun2core = New clsRun2Core
                dwgs.Add(currentclsrun2core)
                currentclsrun2core.drawingpath = key
                currentclsrun2core.sheets = currentliste
            End If

            genfilename = ""
            Dim stop_checkfolder As Boolean = False
            If sheet IsNot Nothing Then
                genfilename = pGenFileName(sheet, txFormula.Text, stop_checkfolder)
                genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                plfile.layoutname = sheet.LayoutName
                plfile.layoutnamehandle = sheet.LayoutHandle
            ElseIf dsdsheet IsNot Nothing Then
                genfilename = pGenFileName(dsdsheet, txFormula.Text, stop_checkfolder)
                genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                plfile.layoutname = dsdsheet.Name
            ElseIf dwgobj IsNot Nothing Then
                genfilename = pGenFileName(dwgobj, txFormula.Text, stop_checkfolder)
                genfilename = GenFileNamesCheckDuplicated(genfilename, cGenNames)
                plfile.layoutname = dwgobj.Name
                ' A title block object carries a name such as "Layout1 | TB-A". The text before
                ' the bar, trimmed, becomes the layout name, and the block reference's handle is
                ' kept. A bar at position 0 or no bar leaves the name whole.
                Dim ibar = plfile.layoutname.IndexOf("|")
                If dwgobj.Desc = "tb" AndAlso ibar > 0 Then
                    plfile.layoutname = plfile.layoutname.Substring(0, ibar).Trim
                    Dim bref As BrefData = TryCast(dwgobj.XTagObject, BrefData)
                    plfile.titleblockhandle = bref.handle.ToString
                End If
            End If
            plfile.outputfilename = genfilename

            ' When merging, one file name covers the whole job if op1PDF is set. Otherwise sheets
            ' are grouped by sheet set, by subset (sheet set when the sheet has no parent), or by
            ' drawing.
            If DocsControls.ActiveDocument.Data.mergePDF Then
                If DocsControls.ActiveDocument.Data.op1PDF Then
                    plfile.pdfDestination = DocsControls.ActiveDocument.Data.op1PDFName & ".pdf"
                Else
                    If dwgobj Is Nothing Then
                        If DocsControls.ActiveDocument.Data.groupSheetUnderSheetSet Then
                            If sheet IsNot Nothing Then
                                plfile.pdfDestination = sheet.Owner.Name & ".pdf"
                            ElseIf dsdsheet IsNot Nothing Then
                                plfile.pdfDestination = dsdsheet.Parent.Title & ".pdf"
                            End If
                        ElseIf DocsControls.ActiveDocument.Data.groupSheetUnderSubSet Then
                            If sheet IsNot Nothing Then
                                If sheet.Parent Is Nothing Then
                                    plfile.pdfDestination = sheet.Owner.Name & ".pdf"
                                Else
                                    plfile.pdfDestination = sheet.Parent.Name + ".pdf"
                                End If
                            ElseIf dsdsheet IsNot Nothing Then
                                plfile.pdfDestination = dsdsheet.Parent.Title & ".pdf"
                            End If
                        Else
                            plfile.pdfDestination = Path.GetFileNameWithoutExtension(currentclsrun2core.drawingpath) & ".pdf"
                        End If
                    Else
                        ' Drawing objects group by their containing folder or by drawing name. For
                        ' drawingpath "D:\Jobs\North\P1.dwg" this gives "North.pdf" or "P1.pdf".
                        If DocsControls.ActiveDocument.Data.groupLayoutUnderFolder Then
                            plfile.pdfDestination = Path.GetFileName(Path.GetDirectoryName(currentclsrun2core.drawingpath)) & ".pdf"
                        Else
                            plfile.pdfDestination = Path.GetFileNameWithoutExtension(currentclsrun2core.drawingpath) & ".pdf"
                        End If
                    End If
                End If
            Else
                ' Without merging, subfolders mirror the sheet set's subset path, the dsd set's
                ' title, or the folder tree under the root folder.
                If DocsControls.ActiveDocument.Data.createSubSetFolder Then
                    If sheet IsNot Nothing Then
                        plfile.subfolders = sheet.SubSetPath(True)
                    ElseIf dsdsheet IsNot Nothing Then
                        plfile.subfolders = dsdsheet.Parent.Title
                    ElseIf dwgobj.Parent.Parent_Root IsNot Nothing Then
                        Dim p0 = dwgobj.Parent.Parent_Root.Path
                        Dim p1 = dwgobj.Parent.Parent.Path
                        Try
                            ' For root "D:\Jobs" and folder "D:\Jobs\Tower\Level2", p1 becomes
                            ' "Tower\Level2" and the result is "Jobs\Tower\Level2". When the
                            ' folder is the root itself, Substring throws, p1 becomes "", and the
                            ' result is just "Jobs".
                            p1 = p1.Substring(p0.Length + 1)
                        Catch
                            p1 = ""
                        End Try
                        p0 = Path.GetFileName(p0)
                        If p1 = "" Then
                            plfile.subfolders = p0
                        Else
                            plfile.subfolders = p0 & Path.DirectorySeparatorChar & p1
                        End If
                    End If
                End If
            End If

            currentliste.Add(plfile)

        Next
        Return dwgs
    End Function
    ''' <summary>
    ''' Names are stored in upper case, so duplicates are found regardless of case, while the
    ''' returned name keeps its own case.
    ''' </summary>
    Private Function GenFileNamesCheckDuplicated(genfilename As String, genfilenames As List(Of String))
        If genfilenames.Contains(genfilename.ToUpper) Then
            Dim i As Integer = 0
            Dim newname As String
            ' Counts up from 1 until a free suffix is found. If the list holds "SHEET1" and
            ' "SHEET1 (1)", input "Sheet1" returns "Sheet1 (2)" and records "SHEET1 (2)".
            Do
                i += 1
                newname = genfilename & " (" & i.ToString & ")"
            Loop Until Not genfilenames.Contains(newname.ToUpper)
            genfilename = newname
        End If
        genfilenames.Add(genfilename.ToUpper)
        Return genfilename
    End Function

    Private Sub opAllInOne_CheckedChanged(sender As Object, e As EventArgs) Handles opCustom.CheckedChanged, opAllInOne.CheckedChanged
        ' The drawing and sheet set grouping options apply only to custom grouping. The single
        ' file name box applies only to all-in-one output.
        grDrawingsOptions.Enabled = opCustom.Checked
        grSheetSetOptions.Enabled = opCustom.Checked
        txAllInOneFileName.Enabled = opAllInOne.Checked
    End Sub

End Class
