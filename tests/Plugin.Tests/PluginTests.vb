Imports System.IO
Imports System.Reflection
Imports BrimeBex
Imports Xunit
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test drives frmDSTPublish through its tree, menus and boxes, and checks what the form shows
''' and what reaches the host.
''' </summary>
Public Class PluginTests
    Inherits PluginConsoleTest

    ''' <summary>
    ''' One folder with four drawings, a sheet set and a sheet list is built once, in the shared
    ''' constructor, for all tests. The tests run one at a time, as the assembly attribute above
    ''' requires.
    ''' </summary>
    Private Shared ReadOnly Dir As String = NewFolder("plugintests")
    ''' <summary>
    ''' B sits in the sub folder, which one test adds as a folder.
    ''' </summary>
    Private Shared ReadOnly DwgA As String = Path.Combine(Dir, "A.dwg"), DwgB As String = Path.Combine(Dir, "sub", "B.dwg")
    Private Shared ReadOnly DwgC As String = Path.Combine(Dir, "C.dwg"), DwgD As String = Path.Combine(Dir, "D.dwg")
    Private Shared ReadOnly Dst As String = Path.Combine(Dir, "set.dst"), Dsd As String = Path.Combine(Dir, "list.dsd")

    Shared Sub New()
        ' Creating sub also creates Dir itself.
        Directory.CreateDirectory(Path.Combine(Dir, "sub"))
        ' Only A gets this dictionary entry, which holds the path of set.dst and makes the sheet
        ' set open with A. Backslashes are doubled to keep the path valid inside the JSON string.
        Dim assoc = """dictionaries"": { ""ReadString53"": { ""ReadString54"": [ [1, """ & Dst.Replace("\", "\\") & """] ] } }, "
        File.WriteAllText(DwgA, Dwg("A", assoc))
        ' B, C and D carry no dictionary entry; their layouts are named after the file, such as
        ' B-101 and B-102.
        For Each d In {DwgB, DwgC, DwgD}
            File.WriteAllText(d, Dwg(Path.GetFileNameWithoutExtension(d), ""))
        Next
        Dim xml = Path.Combine(Dir, "set.xml")
        ' The XML describes a sheet set named Set with an output folder Dir\out and a subset Arch.
        ' The subset's one sheet, Plan, numbered A-101, refers to layout A-101 of A.dwg.
        File.WriteAllText(xml, "<K AttributeName_Handle=""0""><k_ L=""M"">Tower</k_><k_ L=""m_"">P-01</k_>" & G("nodeValue_SubSetSet_Name", "Set") &
            "<n_><O><k_ L=""BG"">" & Path.Combine(Dir, "out") & "</k_></O></n_><NodeName_SubSet AttributeName_Handle=""ss1"">" & G("nodeValue_SubSetSet_Name", "Arch") &
            "<NodeName_Sheet AttributeName_Handle=""s1"">" & G("NodeValue_Name", "Plan") & G("NodeValue_SheetNumber", "A-101") &
            "<KeyNode_SubSetProps L=""NodeVal_LayoutFileReference""><k_ L=""ah"">A-101</k_><k_ L=""Bf_"">1F</k_><k_ L=""BG"">" & DwgA & "</k_></KeyNode_SubSetProps></NodeName_Sheet></NodeName_SubSet></K>")
        ' An empty return is asserted; any text would fail the shared constructor, and with it
        ' every test.
        Assert.Equal("", AutoCAD_SheetSet.DSTvsXML.XMLtoDST(xml, Dst))
        ' The sheet list names B twice, as B-201 and B-202, which the first test counts as two
        ' sheets of B.
        File.WriteAllLines(Dsd, {"CPROJECTSMARKER1", "DWGN=" & DwgB, "NEWNAME=B-201", "CPROJECTSMARKER2", "DWGN=" & DwgB, "NEWNAME=B-202", "CSUBSETSMARKER", "TARGE=6"})
        LoadBehindTheChecks(DwgA)
    End Sub

    ' Two layouts; the first holds the title block TB-A3 whose NUMBER is the layout name.
    Private Shared Function Dwg(n As String, extra As String) As String
        ' extra is spliced in before the blocks key, so unless it is empty it must end with a
        ' comma and a space, as assoc does.
        Return "{ " & extra & """blocks"": [ { ""name"": ""TB-A3"", ""attdefs"": [ { ""tag"": ""NUMBER"", ""prompt"": ""Number"" } ] } ], ""layouts"": [ { ""name"": ""Model"", ""tabOrder"": 0, ""modelType"": true, ""entities"": [] }," &
            "{ ""name"": """ & n & "-101"", ""tabOrder"": 1, ""entities"": [ { ""type"": ""BlockReference"", ""block"": ""TB-A3"", ""layer"": ""0"", ""position"": [0,0,0], ""extents"": [0,0,420,297]," &
            """attributes"": [ { ""tag"": ""NUMBER"", ""text"": """ & n & "-101"" } ] } ] }, { ""name"": """ & n & "-102"", ""tabOrder"": 2, ""entities"": [] } ]," &
            """pageSetups"": [ { ""name"": ""PDF A3"", ""device"": ""DWG To PDF.pc3"", ""media"": ""ISO_full_bleed_A3_(420.00_x_297.00_MM)"", ""styleSheet"": ""monochrome.ctb"" } ] }"
    End Function

    ''' <summary>Clicks an item that opens a file dialog and picks the file in the dialog (a form under Mono).</summary>
    Private Sub ClickAndPick(item As ToolStripItem, file As String)
        ClickAndPick(Sub() item.PerformClick(), file)
    End Sub

    Private Sub ClickAndPick(click As Action, file As String)
        ' BeginInvoke posts the click to cmdCancel's thread and returns at once. The click opens a
        ' modal dialog, which would otherwise hold the test until the dialog closed.
        Dim ar = f.cmdCancel.BeginInvoke(click)
        ' The wait looks for a visible form whose type is named DialogForm, matched by type name
        ' rather than by type.
        Dim dlg = WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = "DialogForm" AndAlso x.Visible))
        UI(Sub()
               Dim all = AllControls(dlg)
               ' The path goes into the dialog's editable ComboBox of exactly that type, with
               ' subclasses excluded, and then Open or Save confirms it.
               all.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
               all.OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
           End Sub)
        ' EndInvoke returns once the click handler has finished, which happens after the dialog
        ' closes, so the caller sees the result of the pick.
        f.cmdCancel.EndInvoke(ar)
    End Sub

    ''' <summary>
    ''' Lists a control and all its descendants, depth first, with the root first.
    ''' </summary>
    Private Shared Function AllControls(c As Control) As List(Of Control)
        Dim res As New List(Of Control) From {c}
        For Each ch As Control In c.Controls
            res.AddRange(AllControls(ch))
        Next
        Return res
    End Function

    Private Function Roots() As String()
        Return UI(Function() f.trvDST.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
    End Function

    ''' <summary>
    ''' Walks the tree by node text, one level per argument, and First throws if a step is missing.
    ''' With no path it returns Nothing.
    ''' </summary>
    Private Function Node(ParamArray path As String()) As TreeNode
        Return UI(Function()
                      Dim nodes = f.trvDST.Nodes
                      Dim n As TreeNode = Nothing
                      For Each p In path
                          n = nodes.Cast(Of TreeNode)().First(Function(x) x.Text = p)
                          nodes = n.Nodes
                      Next
                      Return n
                  End Function)
    End Function

    Private Function AllNodes() As List(Of TreeNode)
        Return CType(f.AllNodes(f.trvDST), Collection).Cast(Of TreeNode)().ToList()
    End Function

    Private Sub Pick(n As TreeNode)
        UI(Sub() f.trvDST.SelectedNode = n)
    End Sub

    <Fact>
    Public Sub TreeAddsSheetSetDrawingsFolderDsdAndOpenDrawingsThenRemovesChecksCountsExpandsAndOpens()
        Start(DwgA)
        Pick(Node("Set"))
        UI(Sub() f.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.PerformClick())
        ' Removing the sheet set that opened with A empties the tree, so the roots below are
        ' counted from zero.
        Assert.Empty(Roots())
        ClickAndPick(f.tsmAddSheetSet, Dst)
        Assert.Equal(Path.Combine(Dir, "out"), UI(Function() f.cbOutputFolder.Text)) ' the sheet set's output folder
        UI(Sub() f.tsmAddCurrent.PerformClick())
        ClickAndPick(f.tsmAddDwgs, DwgC)
        UI(Sub()
               Acad.DocumentManager.Open(DwgD, False)
               f.tsmAddAllCurrentDwgs.PerformClick() ' A is listed already
               ' the folder dialog's path, as tsmAddFolder_Click passes it on
               Assert.True(CBool(CType(C("treeviewAcadSelect"), AutoCAD_Select.AutoCADSelectTreeView).ShowFolder(Path.Combine(Dir, "sub"), filter:={".dwg", ".dxf"})))
               C("pEnableControlsUponFilesAdded")
           End Sub)
        ClickAndPick(f.tsmAddDsd, Dsd)
        ' The roots follow the order of adding: the sheet set, current drawing A, C from the
        ' dialog, D as an open drawing, the sub folder, and the sheet list under its file name.
        Assert.Equal({"Set", "A", "C", "D", "sub", "list"}, Roots())
        Pick(Node("C"))
        UI(Sub() f.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.PerformClick())
        ' With C removed, five roots remain and nothing is checked yet.
        Assert.Equal(5, Roots().Length)
        Assert.Equal("  Publish - 0 sheets selected", UI(Function() f.cmdPublish.Text))
        UI(Sub() f.CheckUncheckALLToolStripMenuItem.PerformClick())
        ' Set: 1 sheet of A; A, D, B (folder): 2 layouts each; DSD: 2 sheets of B
        Assert.Equal("  Publish: 9 sheet(s) selected | 3 dwg(s)", UI(Function() f.cmdPublish.Text))
        Assert.True(UI(Function() f.cmdPublish.Enabled))
        UI(Sub() Node("D").Checked = False)
        ' Unchecking D takes off its two layouts and its drawing: 9 - 2 = 7 sheets and 3 - 1 = 2
        ' drawings.
        Assert.Equal("  Publish: 7 sheet(s) selected | 2 dwg(s)", UI(Function() f.cmdPublish.Text))
        UI(Sub() f.CheckUncheckALLToolStripMenuItem.PerformClick()) ' the first root is checked: unchecks all
        Assert.Equal("  Publish - 0 sheets selected", UI(Function() f.cmdPublish.Text))
        Assert.False(UI(Function() f.cmdPublish.Enabled))
        UI(Sub() f.tsmExpandAll.PerformClick())
        ' The joined paths are empty only when no node with children is left collapsed; on failure
        ' the message names the nodes that are.
        Assert.Equal("", UI(Function() String.Join(",", AllNodes().Where(Function(n) n.Nodes.Count > 0 AndAlso Not n.IsExpanded).Select(Function(n) n.FullPath))))
        UI(Sub() f.tsmCollapseAll.PerformClick())
        Assert.Equal("", UI(Function() String.Join(",", AllNodes().Where(Function(n) n.Nodes.Count > 0 AndAlso n.IsExpanded).Select(Function(n) n.FullPath))))
        Pick(Node("sub", "B", "B-102"))
        UI(Sub() f.OpenDrawingToolStripMenuItem.PerformClick())
        ' Opening the picked layout makes B's drawing the host's active document.
        Assert.Equal(DwgB, UI(Function() Acad.DocumentManager.MdiActiveDocument.Name))
    End Sub

    <Fact>
    Public Sub TitleBlocksFormulaPreviewAndPropertiesOfTheSelectedItem()
        ' The saved formula text holds two formulas separated by a line break; the second is
        ' picked from the menu later.
        Start(DwgA, savedFormula:="[SHEET NUMBER] [SHEET TITLE]" & vbCrLf & "[DRAWING NAME]")
        UI(Sub()
               f.tsmAddCurrent.PerformClick()
               f.tsmExpandAll.PerformClick() ' opens the drawings
               f.txTitleBlockName.Text = "TB*"
               ' The key-press handler gets character 13, Enter, which starts the search for
               ' blocks matching TB*.
               C("txTitleBlockName_KeyPress", f.txTitleBlockName, New KeyPressEventArgs(ChrW(13)))
               ' A-101 of A.dwg and its sheet in the set carry the title block, A-102 does not
               Assert.Equal("2 layouts with titleblocks found.", f.lbDesc.Text)
               f.trvDST.SelectedNode = Node("A", "A-101")
               ' Only the two-column items of the list are name/value pairs; they are gathered by
               ' name.
               Dim props = f.txProperties.Items.Cast(Of ListViewItem)().Where(Function(i) i.SubItems.Count = 2).ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
               Assert.Equal({DwgA, "A", "A-101", "A-101"}, {props("Drawing"), props("Drawing Name"), props("Layout"), props("NUMBER")})
               ' formula: a saved one, then a field from the formula menu
               Dim menu = f.cmnuFormula.Items.OfType(Of ToolStripMenuItem)()
               menu.First(Function(m) m.Text = "Saved formulas").DropDownItems(1).PerformClick()
               Assert.Equal("[DRAWING NAME]", f.txFormula.Text)
               ' The caret is moved to the end, so the separator and then the field are appended
               ' rather than put at the start.
               f.txFormula.Select(f.txFormula.TextLength, 0)
               f.txFormula.SelectedText = " - "
               menu.First(Function(m) m.Text = "Insert field").DropDownItems.Cast(Of ToolStripItem)().First(Function(m) m.Text = "LAYOUT").PerformClick()
               Assert.Equal("[DRAWING NAME] - [LAYOUT]", f.txFormula.Text)
               f.chPreviewFilename.Checked = True
               ' With the preview on, each layout node shows the formula's result: drawing name A,
               ' the separator, then the layout name.
               Assert.Equal({"A - A-101", "A - A-102"}, Node("A").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
               Assert.Equal("A - A-101", Node("Set", "Arch", "A - A-101").Text)
               Assert.True(AllNodes().All(Function(n) n.ForeColor <> Drawing.Color.Red))
           End Sub)
        UI(Sub()
               f.txFormula.Text = "[NUMBER]" ' typing re-previews after a pause
               Threading.Thread.Sleep(1500)
               Assert.NotNull(C("timer")) ' its tick waits for the form's thread, busy here
           End Sub)
        ' Once the block returns, the tick runs, and the first node shows A-101, the NUMBER of its
        ' title block.
        WaitFor(Function() UI(Function() Node("A").Nodes(0).Text) = "A-101")
        UI(Sub()
               ' A node whose layout lacks the field keeps the formula text as it is.
               Assert.Equal("[NUMBER]", Node("A").Nodes(1).Text) ' A-102 has no title block
               f.chPreviewFilename.Checked = False
               ' title-block mode lists the title blocks per layout
               f.chPlotTitleBlock.Checked = True
               ' Only A-101 holds a title block, so one node lists the layout and the block name
               ' joined by " | ".
               Assert.Equal({"A-101 | TB-A3"}, Node("A").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
               Assert.Equal("1 title block(s) found.", f.lbDesc.Text)
           End Sub)
    End Sub

    <Fact>
    Public Sub SessionSavedAsSspChangedAndOpenedAgain()
        Start(DwgA)
        UI(Sub()
               f.tsmAddCurrent.PerformClick()
               f.chMergePDF.Checked = True
               f.opAllInOne.Checked = True
               f.txAllInOneFileName.Text = "All"
               f.txFormula.Text = "[LAYOUT]"
           End Sub)
        ' A unique name keeps a run from opening a session left by an earlier one.
        Dim ssp = Path.Combine(Dir, "s" & Guid.NewGuid().ToString("N") & ".ssp")
        ClickAndPick(Sub() f.btnSaveAs.PerformClick(), ssp)
        Assert.Equal("BrimeBex | " & ssp, UI(Function() f.Text))
        ' The session file holds the formula as a JSON property.
        Assert.Contains("""FilenameFormula"":""[LAYOUT]""", File.ReadAllText(ssp))
        UI(Sub()
               f.chMergePDF.Checked = False
               f.txFormula.Text = "[SHEET TITLE]"
               ' The changes after saving are never saved, so reopening must bring back the saved
               ' values, not these.
               f.btnNew.PerformClick()
           End Sub)
        Assert.Equal({"Set"}, Roots()) ' the current drawing's sheet set, as a new session at start shows
        Assert.Equal("BrimeBex | ", UI(Function() f.Text))
        ClickAndPick(Sub() f.btnOpen.PerformClick(), ssp)
        ' Reopening adds A after the sheet set and restores the checkboxes, file name, formula and
        ' title.
        Assert.Equal({"Set", "A"}, Roots())
        Assert.Equal({"True", "True", "All", "[LAYOUT]", "BrimeBex | " & ssp},
                     UI(Function() {f.chMergePDF.Checked.ToString(), f.opAllInOne.Checked.ToString(), f.txAllInOneFileName.Text, f.txFormula.Text, f.Text}))
    End Sub

    <Fact>
    Public Sub PlotStampAndPdfShxGoToTheHostAndClosingKeepsTheSession()
        Start(DwgA)
        UI(Sub()
               f.chPDFSHX.Checked = False
               ' Each checkbox change goes straight to the host's PDFSHX variable, which reads
               ' back as a Short (0S, 1S).
               Assert.Equal(0S, Acad.GetSystemVariable("PDFSHX"))
               f.chPDFSHX.Checked = True
               Assert.Equal(1S, Acad.GetSystemVariable("PDFSHX"))
               f.chPlotStamp.Checked = True
               ' PerformClick does nothing on a hidden button, so the button is shown first.
               f.cmdPlotStamp.Visible = True
               f.cmdPlotStamp.PerformClick()
           End Sub)
        WaitFor(Function() Output.ToString().Contains("Plot stamp: ON")) ' -PLOTSTAMP ON, then PLOTSTAMP, run by the host
        UI(Sub()
               f.tsmAddCurrent.PerformClick()
               f.txFormula.Text = "[LAYOUT]"
               f.chStartUp.Checked = False
               ' Closing with start-up new session off must end the console run within 30 s.
               f.cmdCancel.PerformClick()
           End Sub)
        Assert.True(console.Join(30000))
        With Global.BrimeBex.My.MySettings.Default
            ' Reload rereads the saved settings, so the checks see what closing wrote rather than
            ' values held in memory.
            .Reload()
            Assert.False(.StartUpNewSession)
            Assert.Contains("txFormula=[LAYOUT]", .MainForm2Text)
        End With
        Start(DwgA, False)
        ' On restart the closed session's roots and formula are back, since StartUpNewSession is
        ' now off.
        Assert.Equal({"Set", "A"}, Roots())
        Assert.Equal("[LAYOUT]", UI(Function() f.txFormula.Text))
    End Sub

    <Fact>
    Public Sub FormOpensWithControlsIconsLastSettingsAndPageSetups()
        With Global.BrimeBex.My.MySettings.Default
            ' The settings are set before Start so the form reads them as it opens. Control values
            ' are name=value lines, and folders and drawings are lists ending in "|".
            .StartUpNewSession = True
            .MainForm2Text = "chMergePDF=True" & vbLf & "txAllInOneFileName=All sheets" & vbLf
            .OutputFolders = Dir & "|"
            .DrawingPathForPageSetup = DwgC & "|" & DwgB & "|"
            .SavedFormulas = ""
        End With
        Start(DwgA, False)
        UI(Sub()
               ' Reflection gathers every non-public instance property of frmDSTPublish whose type
               ' is a Control. Context menus are left out, since they do not sit among a form's
               ' child controls.
               Dim ctls = GetType(frmDSTPublish).GetProperties(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(p) GetType(Control).IsAssignableFrom(p.PropertyType) AndAlso Not GetType(ContextMenuStrip).IsAssignableFrom(p.PropertyType)).Select(Function(p) CType(p.GetValue(f), Control)).ToList()
               Assert.True(ctls.Count > 60)
               ' Every such control must be found in the form's control tree.
               Assert.All(ctls, Sub(c) Assert.Contains(c, AllControls(f)))
               Assert.NotNull(f.cmdOpen.Image)
               Assert.NotNull(f.btnNew.Image)
               Assert.NotNull(f.Icon)
               Assert.True(f.cmdActivate.Visible) ' the licence stand-in answers unlicensed
               Assert.False(f.cmdPlotStamp.Visible)
               Assert.Equal("BrimeBex | ", f.Text) ' a new, unsaved session
               Assert.True(f.chMergePDF.Checked)
               Assert.Equal("All sheets", f.txAllInOneFileName.Text)
               ' On failure the message lists the items and the saved folder setting, showing what
               ' was loaded.
               Assert.True(f.cbOutputFolder.Items.Count > 3, String.Join("|", f.cbOutputFolder.Items.Cast(Of Object)) & "#" & Global.BrimeBex.My.MySettings.Default.OutputFolders)
               ' Dir, the one saved output folder, is expected at index 3.
               Assert.Equal(Dir, f.cbOutputFolder.Items(3))
               ' saved page-setup drawings keep their order; the latest chosen is shown
               Assert.Equal({DwgC, DwgB}, {f.cbDwgForPageSetup.Items(1), f.cbDwgForPageSetup.Items(2)})
               Assert.Equal(DwgC, f.cbDwgForPageSetup.Text)
               Assert.Equal({"Set"}, f.trvDST.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text)) ' the current drawing's sheet set
               f.cbDwgForPageSetup.SelectedIndex = 0 ' page setups of the current drawing
               Assert.Contains("PDF A3", f.cbPageSetup.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
               Assert.Contains("DWG To PDF.pc3", f.cbPlotters.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
               Assert.Contains("monochrome.ctb", f.cbCTB.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
               f.cbPageSetup.SelectedItem = "PDF A3"
               f.cbPlotters.SelectedItem = "DWG To PDF.pc3"
               ' With PDF A3 and the PDF plotter chosen, some paper entry must mention A3.
               Assert.Contains(f.cbPapersize.Items.Cast(Of Object)(), Function(o) o.ToString().Contains("A3"))
               Assert.Contains("DWG To PDF.pc3", f.lbPlotterDesc.Text)
           End Sub)
    End Sub
End Class
