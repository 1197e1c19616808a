Imports System.IO
Imports System.Reflection
Imports BrimeBex
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Xunit
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The foreground Publish (clsRun) as a user runs it: from the plug-in's form in the console, Publish is clicked.
' Each test names its files with its own tag (formula "<tag>[LAYOUT]", output folder "out<tag>"); lists show them without it.
Public Class PublishTests
    Inherits PluginConsoleTest

    ''' <summary>
    ''' Every test in the class writes under this one folder; Files() scans it recursively and keeps
    ''' only paths containing the current Tag, so files left by other tests never reach an
    ''' assertion.
    ''' </summary>
    Private Shared ReadOnly Dir As String = NewFolder("publishtests")
    ''' <summary>
    ''' B sits one level down in "sub", so the rules "each drawing's own folder" and "the first
    ''' drawing's folder" give different output paths for A and B.
    ''' </summary>
    Private Shared ReadOnly DwgA As String = Path.Combine(Dir, "A.dwg"), DwgB As String = Path.Combine(Dir, "sub", "B.dwg")
    Private Shared ReadOnly DwgC As String = Path.Combine(Dir, "bad", "C.dwg"), Dsd As String = Path.Combine(Dir, "list.dsd")
    ''' <summary>
    ''' The first 8 of the 32 hex digits of a fresh GUID. It is an instance field and xUnit builds a
    ''' new class instance for each test, so each test gets its own tag, for example "1a2b3c4d".
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Per-test output folder, for example Dir\out1a2b3c4d; Files() strips the tag, so its contents
    ''' are listed as "out/...".
    ''' </summary>
    Private ReadOnly Out As String = Path.Combine(Dir, "out" & Tag)

    ''' <summary>
    ''' Runs once for the class. The "sub" and "bad" folders are made first because
    ''' File.WriteAllText does not create missing directories for B.dwg and C.dwg.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "sub"))
        Directory.CreateDirectory(Path.Combine(Dir, "bad"))
        ' The dst path is embedded in A's JSON, so its backslashes are doubled for JSON escaping:
        ' C:\t\set.dst becomes C:\\t\\set.dst.
        Dim dst = Path.Combine(Dir, "set.dst"), xml = Path.Combine(Dir, "set.xml"), pdf = "DWG To PDF.pc3"
        ' A: A-101 holds a portrait title block on landscape A3; B: A4; C: C-101 names a plotter the host lacks
        File.WriteAllText(DwgA, Dwg("A", pdf, "A3_(420.00_x_297.00_MM)", """dictionaries"": { ""ReadString53"": { ""ReadString54"": [ [1, """ & dst.Replace("\", "\\") & """] ] } }, "))
        File.WriteAllText(DwgB, Dwg("B", pdf, "A4_(297.00_x_210.00_MM)", ""))
        ' Dwg swaps the device for DWG To PDF on the second layout only, so C-101 gets the missing
        ' plotter and C-102 still plots; the failing-sheet test expects only out/C-102.PDF.
        File.WriteAllText(DwgC, Dwg("C", "Gone.pc3", "A4_(297.00_x_210.00_MM)", ""))
        ' sheet set "Set": subset Arch (A-101, A-102), subset Str (B-101); DSD list of B's two layouts
        File.WriteAllText(xml, "<K AttributeName_Handle=""0"">" & G("nodeValue_SubSetSet_Name", "Set") & "<n_><O><k_ L=""BG"">" & Dir & "</k_></O></n_>" &
            SubSet("Arch", Sheet("A", 1) & Sheet("A", 2)) & SubSet("Str", Sheet("B", 1)) & "</K>")
        ' The assertion expects an empty string back. Anything else throws inside the shared
        ' constructor, and then every test in the class fails.
        Assert.Equal("", AutoCAD_SheetSet.DSTvsXML.XMLtoDST(xml, dst))
        ' Two DSD entries for B's two layouts, followed by the subsets marker and TARGE=6; the
        ' background-job test expects both entries to merge into list.pdf.
        File.WriteAllLines(Dsd, {"CPROJECTSMARKER1", "DWGN=" & DwgB, "NEWNAME=B-101", "CPROJECTSMARKER2", "DWGN=" & DwgB, "NEWNAME=B-102", "CSUBSETSMARKER", "TARGE=6"})
        ' Used as the LISP file in the LISP tests; it only sets the FILEDIA system variable to 0.
        File.WriteAllText(Path.Combine(Dir, "prep.lsp"), "(setvar ""FILEDIA"" 0)")
        LoadBehindTheChecks(DwgA)
    End Sub

    ''' <summary>
    ''' Creates the tagged output folder before each test, so a test can put a blocker file or an
    ''' All.pdf folder in it before Publish runs.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Out)
    End Sub

    ''' <summary>
    ''' The subset's handle attribute is its name, and its name node carries the same name, so Node
    ''' paths such as "Set/Arch" match on it.
    ''' </summary>
    Private Shared Function SubSet(name As String, sheets As String) As String
        Return "<NodeName_SubSet AttributeName_Handle=""" & name & """>" & G("nodeValue_SubSetSet_Name", name) & sheets & "</NodeName_SubSet>"
    End Function

    ''' <summary>
    ''' For ("A", 1) this gives handle "A1", name "Plan A1", sheet number and layout "A-101", with
    ''' the file reference on DwgA. Any d other than "A" points to DwgB, so ("B", 1) is B-101 in
    ''' B.dwg.
    ''' </summary>
    Private Shared Function Sheet(d As String, i As Integer) As String
        Return "<NodeName_Sheet AttributeName_Handle=""" & d & i & """>" & G("NodeValue_Name", "Plan " & d & i) & G("NodeValue_SheetNumber", d & "-10" & i) &
            "<KeyNode_SubSetProps L=""NodeVal_LayoutFileReference""><k_ L=""ah"">" & d & "-10" & i & "</k_><k_ L=""BG"">" & If(d = "A", DwgA, DwgB) & "</k_></KeyNode_SubSetProps></NodeName_Sheet>"
    End Function

    ''' <summary>Two layouts plotting to the device on ISO full-bleed paper; the first holds the title block TB-A3.</summary>
    Private Shared Function Dwg(n As String, device As String, media As String, extra As String) As String
        ' The media gets the prefix "ISO_full_bleed_": "A3_(420.00_x_297.00_MM)" becomes
        ' "ISO_full_bleed_A3_(420.00_x_297.00_MM)", which is the 420x297 page the tests read back.
        Dim plot = """plot"": { ""device"": """ & device & """, ""media"": ""ISO_full_bleed_" & media & """, ""styleSheet"": ""monochrome.ctb"" }"
        ' Layouts are Model, n-101 and n-102. n-101 holds a TB-A3 reference whose NUMBER attribute
        ' is n-101, with extents from 10,10 to 200,287 (190 wide, 277 high, so portrait). n-102 is
        ' empty and always plots to DWG To PDF.
        Return "{ " & extra & """blocks"": [ { ""name"": ""TB-A3"", ""attdefs"": [ { ""tag"": ""NUMBER"" } ] } ], ""layouts"": [ { ""name"": ""Model"", ""entities"": [] }," &
            "{ ""name"": """ & n & "-101"", " & plot & ", ""entities"": [ { ""type"": ""BlockReference"", ""block"": ""TB-A3"", ""position"": [10,10,0], ""extents"": [10,10,200,287], ""attributes"": [ { ""tag"": ""NUMBER"", ""text"": """ & n & "-101"" } ] } ] }," &
            "{ ""name"": """ & n & "-102"", " & plot.Replace(device, "DWG To PDF.pc3") & ", ""entities"": [ ] } ] }"
    End Function

    ''' <summary>
    ''' Walks the path from the tree's root nodes. Each segment takes the first child whose text
    ''' matches exactly, and First throws when none does, which fails the test. An empty path
    ''' returns Nothing.
    ''' </summary>
    Private Function Node(ParamArray path As String()) As TreeNode
        Dim nodes As TreeNodeCollection = C("trvDST").Nodes, n As TreeNode = Nothing
        For Each p In path
            n = nodes.Cast(Of TreeNode)().First(Function(x) x.Text = p)
            nodes = n.Nodes
        Next
        Return n
    End Function

    ''' <summary>Adds drawings, folders and DSD lists to the tree, as the Add menu does after its dialog.</summary>
    Private Sub Add(ParamArray paths As String())
        UI(Sub()
               For Each p In paths
                   ' Existing folders are tested first and then the .dsd extension; any other path
                   ' goes to ShowDwg, even one that does not exist.
                   If Directory.Exists(p) Then
                       ' Only .dwg files are taken from a folder, so the folder node for Dir\sub
                       ' shows B alone.
                       C("treeviewAcadSelect").ShowFolder(p, filter:={".dwg"})
                   ElseIf p.EndsWith(".dsd") Then
                       C("treeviewAcadSelect").ShowDsdSet(p)
                   Else
                       C("treeviewAcadSelect").ShowDwg(p)
                   End If
               Next
               ' Runs once, after the whole batch has been added rather than after each path.
               C("pEnableControlsUponFilesAdded")
           End Sub)
    End Sub

    ''' <summary>Checks the tree nodes, sets the formula and the options and clicks Publish (not in the background).</summary>
    Private Sub Publish(options As Action, ParamArray nodes As String())
        UI(Sub()
               ' Background publishing is switched off first, so the run happens in the foreground
               ' before the next lines of the test read its results.
               C("chPublishInBackground").Checked = False
               ' With tag 1a2b3c4d, layout A-101 becomes the file 1a2b3c4dA-101.PDF, which Files()
               ' lists as A-101.PDF.
               C("txFormula").Text = Tag & "[LAYOUT]"
               options()
               ' Expanding comes before checking because Node can only find layout and subset
               ' nodes once the drawings are loaded.
               C("tsmExpandAll").PerformClick() ' loads the drawings
               For Each n In nodes
                   ' A node path such as "Set/Arch" is split into the segments "Set" and "Arch".
                   Node(n.Split("/"c)).Checked = True
               Next
               C("cmdPublish").PerformClick()
           End Sub)
    End Sub

    ''' <summary>The log of the last run: each task with its status and text.</summary>
    Private Shared Function Log() As String
        Const flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' Reads the form's private shared mLogs through reflection, so it sees the log of
        ' whichever run was last.
        Dim logs = GetType(frmDSTPublish).GetField("mLogs", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim items = CType(GetType(Toolbox.LogTexts).GetField("mItems", flags).GetValue(logs), IEnumerable).Cast(Of Object)()
        ' Each entry is formatted as "Name [Status]", a line feed, then its content, for example
        ' "A.dwg [Done]". Status is read late-bound, while Name and Content are private and read
        ' through reflection.
        Return String.Join(vbLf, items.Select(Function(i) GetType(Toolbox.LogText).GetField("Name", flags).GetValue(i) & " [" & i.Status & "]" & vbLf &
                                                           GetType(Toolbox.LogText).GetProperty("Content", flags).GetValue(i)))
    End Function

    ''' <summary>This test's files under the test folder, without its tag, "/"-separated.</summary>
    Private Function Files() As String()
        ' Strips Dir and its separator, removes the tag and turns separators into "/", so
        ' Dir\out1a2b3c4d\1a2b3c4dA-101.PDF becomes "out/A-101.PDF". The ordinal sort keeps the
        ' lists stable for the array comparisons.
        Return Directory.GetFiles(Dir, "*", SearchOption.AllDirectories).Where(Function(x) x.Contains(Tag)).
            Select(Function(x) x.Substring(Dir.Length + 1).Replace(Tag, "").Replace(Path.DirectorySeparatorChar, "/"c)).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>A PDF of the output folder read back: page count, page sizes in mm, then its bookmarks.</summary>
    Private Function Pdf(file As String) As String
        ' Looks only at the top level of Out and matches the file name with the tag removed;
        ' Single fails on zero matches or on several.
        Dim found = Directory.GetFiles(Out).Single(Function(x) Path.GetFileName(x).Replace(Tag, "") = file)
        Using d = PdfReader.Open(found, PdfDocumentOpenMode.ReadOnly)
            ' Page sizes are rounded to whole millimetres and bookmark titles follow the "|". So
            ' "1: 420x297|" means one landscape A3 page and no bookmarks.
            Return d.PageCount & ": " & String.Join(",", d.Pages.Cast(Of PdfPage)().Select(Function(p) CInt(p.Width.Millimeter) & "x" & CInt(p.Height.Millimeter))) &
                "|" & String.Join(",", d.Outlines.Select(Function(o) o.Title.Replace(Tag, "")))
        End Using
    End Function

    <Fact>
    Public Sub PublishesCheckedLayoutsOfTwoDrawingsToTheChosenFolderNamedByTheFormula()
        Start(DwgA)
        Add(DwgA, DwgB)
        ' Checking the drawing nodes A and B publishes both layouts of each, which gives the four
        ' files below.
        Publish(Sub() C("pAddOutputFolder", Out), "A", "B")
        Assert.Equal({"out/A-101.PDF", "out/A-102.PDF", "out/B-101.PDF", "out/B-102.PDF"}, Files())
        Assert.Equal("1: 420x297|", Pdf("A-101.PDF"))
        Assert.Equal("1: 297x210|", Pdf("B-102.PDF"))
        Dim text = Log()
        For Each l In {"A-101", "A-102", "B-101", "B-102"}
            ' The exact log block for each layout, with CRLF line ends and the tagged file name.
            Assert.Contains("Plot layout: " & l & vbCrLf & vbCrLf & "Publish to file  : " & Tag & l & vbCrLf, text)
        Next
        ' Splitting on "plotOK" gives one more part than there are occurrences, so 4 means one
        ' success per layout.
        Assert.Equal(4, text.Split({"plotOK"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("A.dwg [Done]", text)
        Assert.Contains("B.dwg [Done]", text)
        Assert.Equal({DwgA}, Acad.DocumentManager.Select(Function(d) d.Name)) ' B was opened for the run and closed
        Assert.Equal(2S, Acad.GetSystemVariable("BACKGROUNDPLOT")) ' 0 for the run, then restored
        Assert.True(UI(Function() f.Visible))
    End Sub

    ''' <summary>
    ''' The folder value goes straight to pAddOutputFolder, except for "subsets", which uses Out and
    ''' also turns on subset folders.
    ''' </summary>
    <Theory>
    <InlineData("2", "A,sub/B", "A-101.PDF,A-102.PDF,sub/B-101.PDF,sub/B-102.PDF")> ' each drawing's own folder
    <InlineData("1", "A,sub/B", "sub/A-101.PDF,sub/A-102.PDF,sub/B-101.PDF,sub/B-102.PDF")> ' the first drawing's folder (folders come first)
    <InlineData("subsets", "Set/Arch,sub", "out/Set/Arch/A-101.PDF,out/Set/Arch/A-102.PDF,out/sub/B-101.PDF,out/sub/B-102.PDF")>
    Public Sub OutputFolderRules(folder As String, nodes As String, expected As String)
        Start(DwgA)
        ' Adds Dir\sub as a folder node named "sub". The first two rows have no "out/" because
        ' those files land beside the drawings, under Dir itself or under Dir\sub.
        Add(DwgA, Path.GetDirectoryName(DwgB))
        Publish(Sub()
                    C("pAddOutputFolder", If(folder = "subsets", Out, folder))
                    C("chCreateSubsetFolder").Checked = folder = "subsets"
                End Sub, nodes.Split(","c))
        Assert.Equal(expected.Split(","c), Files())
    End Sub

    ''' <summary>
    ''' Rows read "file=pages: sizes|bookmarks". In the first row, Set gives A-101, A-102 and B-101
    ''' and node B adds B-101 and B-102, so there are five pages and the repeated B-101 is
    ''' bookmarked "B-101 (1)".
    ''' </summary>
    <Theory>
    <InlineData("opAllInOne", "Set,B", "All.pdf=5: 420x297,420x297,297x210,297x210,297x210|A-101,A-102,B-101,B-101 (1),B-102")>
    <InlineData("opSheetsInShSet", "Set", "Set.pdf=3: 420x297,420x297,297x210|A-101,A-102,B-101")>
    <InlineData("opSheetsInSubSet", "Set", "Arch.pdf=2: 420x297,420x297|A-101,A-102;Str.pdf=1: 297x210|")>
    <InlineData("opSheetsInDwgName", "Set", "A.pdf=2: 420x297,420x297|A-101,A-102;B.pdf=1: 297x210|")>
    <InlineData("opLayoutsInFolderName", "A,B", "publishtests.pdf=2: 420x297,420x297|A-101,A-102;sub.pdf=2: 297x210,297x210|B-101,B-102")>
    Public Sub MergesThePlottedSheetsAsTheMergeOptionsSayAndRemovesTheSingleOnes(opt As String, nodes As String, expected As String)
        Start(DwgA)
        Add(DwgA, DwgB)
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    C("chMergePDF").Checked = True
                    ' opAllInOne is set directly; every other option first sets opCustom and then
                    ' the specific option on the next line.
                    C(If(opt = "opAllInOne", opt, "opCustom")).Checked = True
                    C(opt).Checked = True
                    C("txAllInOneFileName").Text = "All"
                End Sub, nodes.Split(","c))
        ' Substring(4) drops "out/". Because Files() must list only the merged files, the
        ' assertion also proves that the single PDFs were deleted.
        Assert.Equal(expected, String.Join(";", Files().Select(Function(x) x.Substring(4) & "=" & Pdf(x.Substring(4)))))
    End Sub

    <Fact>
    Public Sub TitleBlockModePlotsTheWindowOfTheTitleBlock()
        Start(DwgA)
        Add(DwgA)
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    ' The wildcard TB* matches the block TB-A3.
                    C("txTitleBlockName").Text = "TB*"
                    ' Simulates pressing Enter (character 13) in the title-block box by calling
                    ' its KeyPress handler with that key.
                    C("txTitleBlockName_KeyPress", C("txTitleBlockName"), New KeyPressEventArgs(ChrW(13)))
                    C("chPlotTitleBlock").Checked = True
                End Sub, "A")
        Assert.Contains("Plot a titleblock: TB-A3", Log())
        ' the portrait title block on landscape A3 turns the sheet: the window was plotted, fitted
        Assert.Equal("1: 297x420|", Pdf(Files().Single().Substring(4)))
    End Sub

    <Fact>
    Public Sub WithALispFileTheRunGoesDrawingByDrawingThroughTheCommand()
        Start(DwgA)
        Add(DwgA, DwgB)
        Dim lsp = Path.Combine(Dir, "prep.lsp")
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    ' Puts the LISP file path straight into the form's private field instead of
                    ' going through a file dialog.
                    GetType(frmDSTPublish).GetField("mLispFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, lsp)
                End Sub, "A", "B")
        ' With a LISP file the run ends asynchronously, so the test waits until async_clsRun is
        ' cleared before reading the output.
        WaitFor(Function() md_Commands.async_clsRun Is Nothing)
        ' Keeps the echoed "Command: " lines, drops that 9-character prefix and skips the first
        ' three commands, which come before the run.
        Dim cmds = Output.ToString().Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Command: ")).Select(Function(l) l.Substring(9)).Skip(3)
        Dim load = "(load """ & lsp & """)"
        ' The LISP file is loaded before each drawing's publish commands: once before A's two and
        ' once before B's three.
        Assert.Equal({load, "JTBBATCHPUBLISH", "JTBBATCHPUBLISH", load, "JTBBATCHPUBLISH", "JTBBATCHPUBLISH", "JTBBATCHPUBLISH"}, cmds)
        Assert.Equal({"out/A-101.PDF", "out/A-102.PDF", "out/B-101.PDF", "out/B-102.PDF"}, Files())
        Assert.Contains("B.dwg [Done]", Log())
        Assert.True(UI(Function() f.Visible))
        Assert.Equal({DwgA}, Acad.DocumentManager.Select(Function(d) d.Name))
    End Sub

    ''' <summary>
    ''' In the second row an empty file named Arch sits where the subset folder out/Set/Arch would
    ''' be made. Both Arch sheets fail, Str's B-101 still lands in out/Set/Str, and the blocker file
    ''' itself shows up in Files().
    ''' </summary>
    <Theory>
    <InlineData("C", "", "out/C-102.PDF", "C.dwg [1 error(s) occured.]", "Plottername not found! (Gone.pc3)")> ' a plotter the host refuses
    <InlineData("Set", "Set/Arch", "out/Set/Arch,out/Set/Str/B-101.PDF", "A.dwg [2 error(s) occured.]", "B.dwg [Done]")> ' a folder that can't be made
    Public Sub AFailingSheetIsLoggedAndTheRestGoOn(node As String, blocker As String, expected As String, status As String, logged As String)
        Start(DwgA)
        Add(DwgC)
        If blocker <> "" Then
            ' Creates out/Set so that the blocker file can be written inside it.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Out, blocker)))
            File.WriteAllText(Path.Combine(Out, blocker), "")
        End If
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    ' Subset folders are on only in the blocker row.
                    C("chCreateSubsetFolder").Checked = blocker <> ""
                End Sub, node)
        Assert.Equal(expected.Split(","c), Files())
        Dim text = Log()
        Assert.Contains(status, text)
        Assert.Contains(logged, text)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)> ' with a LISP file: nothing is loaded into the drawing that stays active
    Public Sub ADrawingThatFailsToOpenPlotsNothingAndTheActiveDrawingStaysOpen(lisp As Boolean)
        Start(DwgA)
        Dim gone = Path.Combine(Dir, "gone" & Tag & ".dwg")
        ' The copy has A's layouts, so the tree shows sheets for a drawing that will no longer
        ' exist at publish time.
        File.Copy(DwgA, gone) ' A's layouts
        Add(gone)
        ' Expands while the file still exists, so its layouts load into the tree before the file
        ' is deleted.
        UI(Sub() C("tsmExpandAll").PerformClick())
        File.Delete(gone)
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    If lisp Then GetType(frmDSTPublish).GetField("mLispFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, Path.Combine(Dir, "prep.lsp"))
                End Sub, "gone" & Tag)
        WaitFor(Function() md_Commands.async_clsRun Is Nothing)
        ' No PDF is written for the missing drawing, and the one error is logged against it.
        Assert.Empty(Files())
        Assert.Contains("gone.dwg [1 error(s) occured.]", Log().Replace(Tag, ""))
        ' Holds for both rows: with a LISP file, no load command reaches the drawing that stays
        ' open.
        Assert.DoesNotContain("(load ", Output.ToString())
        Assert.Equal({DwgA}, Acad.DocumentManager.Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub AMergedFileThatCantBeSavedKeepsTheSheetsAndIsLoggedAsAnError()
        Start(DwgA)
        Add(DwgA)
        ' A folder named All.pdf occupies the merged file's path, so saving the merged PDF fails.
        Directory.CreateDirectory(Path.Combine(Out, "All.pdf")) ' a folder in the merged file's place
        Publish(Sub()
                    C("pAddOutputFolder", Out)
                    C("chMergePDF").Checked = True
                    C("opAllInOne").Checked = True
                    C("txAllInOneFileName").Text = "All"
                End Sub, "A")
        ' The single sheets are kept because the merge failed; the All.pdf folder is not a file,
        ' so Files() leaves it out.
        Assert.Equal({"out/A-101.PDF", "out/A-102.PDF"}, Files())
        Dim text = Log()
        Assert.Contains("Merging PDF files [Error]", text)
        Assert.Contains("Can't save pdf: " & Path.Combine(Out, "All.pdf"), text)
    End Sub

    ''' <summary>
    ''' Does not click Publish. It builds the background job list from the checked DSD node and
    ''' inspects where each sheet's PDF would be merged.
    ''' </summary>
    <Fact>
    Public Sub InTheBackgroundJobADsdSheetGroupedBySheetSetGetsAPdfMergeTarget()
        Start(DwgA)
        Add(Dsd)
        UI(Sub()
               Node("list").Checked = True
               C("chMergePDF").Checked = True
               C("opCustom").Checked = True
               C("opSheetsInShSet").Checked = True
               C("LoadEditorToDocument", C("DocsControls").ActiveDocument)
               ' jobs(0) starts as Nothing and is read back after GetCheckedSheets2 as the job
               ' list.
               Dim jobs As Object() = {Nothing}
               C("GetCheckedSheets2", jobs)
               ' Both DSD sheets, grouped by sheet set, get list.pdf, the DSD file's name, as
               ' their merge target.
               Assert.Equal({"list.pdf", "list.pdf"}, CType(jobs(0), List(Of clsRun2Core)).SelectMany(Function(j) j.sheets).Select(Function(s) s.pdfDestination))
           End Sub)
    End Sub

End Class
