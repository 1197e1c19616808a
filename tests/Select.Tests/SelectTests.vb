Imports System.IO
Imports AcCoreConsole
Imports App.Text
Imports AutoCAD_SheetSet
Imports BrimeBex.AutoCAD_Select
Imports DrawingSelect
Imports Xunit
Imports RS = ResourceStrings
Imports TC = AutoCAD_SheetSet.TagConstants

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One class: the part keeps shared state (activation, drawing cache, the console's loaded plug-ins).
Public Class SelectTests
    Implements IDisposable

    ''' <summary>
    ''' A temp folder that is unique to each test through a fresh GUID; Dispose deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "seltest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dwgA, dwgB As String

    Public Sub New()
        ' Runs before each test, so tests do not depend on an activation step.
        Commons.IsActivated = True ' the state a passed Commons.Activate leaves
        SheetSet.IsActivated = True ' and a passed SheetSet.Activate
        ' The drawing cache is shared across tests, so it is emptied before each one.
        DrawingFile.ClearSavedDrawingFiles()
        ' A's layouts are written out of tab order (A-102 with tab 2 and handle 2F, A-101 with tab
        ' 1 and handle 1F). Tests expect "A-101,A-102", so listing follows tab order, and
        ' FindLayouts matches sheets by the handles 1F and 2F. The xref and anonymous blocks check
        ' the block filters.
        dwgA = Dwg("a.dwg", "{'layers':[{'name':'0'},{'name':'WALL'}],'blocks':[{'name':'TB-A3'},{'name':'XREF1','isXref':true},{'name':'*U1','isAnonymous':true}]," &
                   "'layouts':[{'name':'Model','modelType':true},{'name':'A-102','tabOrder':2,'handle':'2F'},{'name':'A-101','tabOrder':1,'handle':'1F'}]}")
        dwgB = Dwg("b.dwg", "{'layouts':[{'name':'B-201'}]}")
        ' bad.dwg is not valid content and is the drawing that fails to open; notes.txt checks
        ' that non-drawing files are not listed; sub\c.dwg checks subfolder handling.
        Dwg("bad.dwg", "not a drawing")
        Dwg("notes.txt", "x")
        Dwg(Path.Combine("sub", "c.dwg"), "{'layouts':[{'name':'C-301'}]}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes recursively, removing every file the test wrote, including the set.xml, set.dst
        ' and drawings made inside tests.
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Creates the parent folder and turns single quotes into double quotes, so
    ''' "{'layouts':[{'name':'B-201'}]}" is written as {"layouts":[{"name":"B-201"}]}. It returns
    ''' the full path, and writing again to the same name overwrites the file.
    ''' </summary>
    Private Function Dwg(name As String, json As String) As String
        Dim p = Path.Combine(dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, json.Replace("'", """"))
        Return p
    End Function

    ' Sheet set XML in the names of 011's tables, stored as .dst.
    Private Shared Function P(name As String, value As String) As XElement
        ' A property element named RS.k_, whose RS.L attribute holds the property name and whose
        ' text is the value.
        Return New XElement(RS.k_, New XAttribute(RS.L, name), value)
    End Function

    Private Shared Function G(name As String, value As String) As XElement
        ' A generic node whose name attribute says which value it carries.
        Return New XElement(TC.NodeName_Generic, New XAttribute(TC.AttributeName_Name, name), value)
    End Function

    ''' <summary>
    ''' The sheet number repeats the handle h. The layout reference carries h under RS.ah, the
    ''' layout handle under RS.Bf_ and the drawing path under RS.BG, which is what FindLayouts
    ''' resolves.
    ''' </summary>
    Private Shared Function Sht(h As String, title As String, dwg As String, layoutHandle As String) As XElement
        Return New XElement(TC.NodeName_Sheet, New XAttribute(TC.AttributeName_Handle, h), G(TC.NodeValue_Name, title), G(TC.NodeValue_SheetNumber, h),
            New XElement(TC.KeyNode_SubSetProps, New XAttribute(RS.L, TC.NodeVal_LayoutFileReference), P(RS.ah, h), P(RS.Bf_, layoutHandle), P(RS.BG, dwg)))
    End Function

    Private Shared Function SubSt(h As String, title As String, ParamArray sheets() As XElement) As XElement
        Return New XElement(TC.NodeName_SubSet, New XAttribute(TC.AttributeName_Handle, h), G(TC.nodeValue_SubSetSet_Name, title), sheets)
    End Function

    Private Function WriteDst(ParamArray items() As XElement) As String
        Dim xml = Path.Combine(dir, "set.xml"), dst = Path.Combine(dir, "set.dst")
        ' The root gets handle "0" and the name "Set". Each call writes the same set.xml and
        ' set.dst, so the last call wins.
        File.WriteAllText(xml, New XElement(RS.K, New XAttribute(TC.AttributeName_Handle, "0"), G(TC.nodeValue_SubSetSet_Name, "Set"), items).ToString())
        ' The conversion must return an empty string, otherwise the test fails here.
        Assert.Equal("", DSTvsXML.XMLtoDST(xml, dst))
        Return dst
    End Function

    ' The console as a user runs it, after netloading this part; returns what it printed.
    Private Shared Function RunConsole(args As String(), ParamArray lines() As String) As String
        Dim out As New StringWriter
        ' Netloads this part's own assembly first, so the l+ LISP functions exist before the
        ' test's lines run.
        Dim netload = "(command ""._netload"" """ & GetType(Commons).Assembly.Location & """)"
        ' The lines are joined with line feeds and fed as the console's input, and everything it
        ' prints is captured.
        HostConsole.Run(args, New StringReader(String.Join(vbLf, {netload}.Concat(lines))), out)
        Return out.ToString()
    End Function

    ' The printed result of each call of this part's LISP functions.
    Private Shared Function Results(out As String) As String()
        Dim lines = out.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        ' Takes the line after each "Command: (l+" echo as that call's result. The range stops one
        ' short of the end, so i + 1 is always in bounds, and a call on the last line has no
        ' result.
        Return Enumerable.Range(0, lines.Length - 1).Where(Function(i) lines(i).StartsWith("Command: (l+")).Select(Function(i) lines(i + 1)).ToArray()
    End Function

    ' Plays the user on each newly shown dialog of type T, once ready says its tree is filled.
    Private Shared Function Drive(Of T As Form)(ready As Func(Of T, Boolean), ParamArray acts() As Action(Of T)) As Timer
        ' Each 50 ms tick scans the open forms of type T. Each visible, not-yet-handled form that
        ' passes ready gets the next action, so the first dialog gets the first action and so on.
        ' Forms that appear after the actions run out are ignored, and the caller must dispose the
        ' returned timer.
        Dim seen As New HashSet(Of Form), n = 0
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f In Application.OpenForms.OfType(Of T)().ToList()
                                    ' A form that is not ready yet is not marked as seen, so later
                                    ' ticks keep trying it until its tree is filled.
                                    If n < acts.Length AndAlso f.Visible AndAlso Not seen.Contains(f) AndAlso ready(f) Then
                                        seen.Add(f)
                                        n += 1
                                        acts(n - 1)(f)
                                    End If
                                Next
                            End Sub
        tm.Start()
        Return tm
    End Function

    ''' <summary>
    ''' A depth-first, pre-order search that returns the first node whose text matches, or Nothing
    ''' if none does.
    ''' </summary>
    Private Shared Function Node(nodes As TreeNodeCollection, text As String) As TreeNode
        For Each nd As TreeNode In nodes
            If nd.Text = text Then Return nd
            Dim c = Node(nd.Nodes, text)
            If c IsNot Nothing Then Return c
        Next
        Return Nothing
    End Function

    Private Shared Function Names(f As DrawingFile) As String
        Return String.Join(",", f.DrawingObjects.Select(Function(o) o.Name))
    End Function

    <Fact>
    Public Sub LispGetAssociatedSheetSetPath_ReadsAndRewrites()
        ' set.dwg holds the dictionary entries named by StringResources.ReadString53 and
        ' ReadString54, with the groups [1, path] and [70, 3].
        Dim d = Dwg("set.dwg", "{'dictionaries':{'" & StringResources.ReadString53 & "':{'" & StringResources.ReadString54 & "':[[1,'/sets/old.dst'],[70,3]]}}}")
        ' The calls are read, set to the new path, read again, then QSAVE so the change reaches
        ' the file checked below.
        Dim out = RunConsole({"/i", d}, "(l+GetAssociatedSheetSetPath)", "(l+GetAssociatedSheetSetPath ""/sets/new.dst"")", "(l+GetAssociatedSheetSetPath)", "QSAVE")
        ' The setter call prints the old value; only the following read returns the new one.
        Assert.Equal({"""/sets/old.dst""", """/sets/old.dst""", """/sets/new.dst"""}, Results(out))
        Assert.Contains("/sets/new.dst", IO.File.ReadAllText(d))

        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        ' dwgB has no dictionary at all and gives "", while a dictionary without the xrecord gives
        ' Nothing; the two cases differ.
        Assert.Equal("", Commons.GetAssociatedSheetSetPath(BrimeBex.Commons1.OpenDwgAsHiddenDatabase(dwgB, doc))) ' no entry
        Dim noXrecord = Dwg("nox.dwg", "{'dictionaries':{'" & StringResources.ReadString53 & "':{}}}")
        Assert.Null(Commons.GetAssociatedSheetSetPath(BrimeBex.Commons1.OpenDwgAsHiddenDatabase(noXrecord, doc)))
    End Sub

    <Fact>
    Public Sub LispSelectDrawingObjects_OkCancelAndBadArguments()
        Dim listed As String = Nothing
        ' Three dialogs are driven in order: the first checks every child of a and clicks OK, the
        ' second dismisses, and the third selects B-201 alone and clicks OK. A dialog counts as
        ' ready once node "a" exists.
        Dim tm = Drive(Of DrawingSelectForm)(Function(f) Node(f.DrawingTree.Nodes, "a") IsNot Nothing,
            Sub(f)
                ' Sorted child texts of the first root node; "bad" is listed even though it cannot
                ' be read, and notes.txt is not.
                listed = String.Join(",", f.DrawingTree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).OrderBy(Function(s) s))
                Dim a = Node(f.DrawingTree.Nodes, "a")
                a.Expand()
                For Each nd As TreeNode In a.Nodes
                    nd.Checked = True
                Next
                f.ConfirmButton.PerformClick()
            End Sub,
            Sub(f) f.DismissButton.PerformClick(),
            Sub(f)
                Dim b = Node(f.DrawingTree.Nodes, "b")
                b.Expand()
                f.DrawingTree.SelectedNode = Node(b.Nodes, "B-201")
                f.ConfirmButton.PerformClick()
            End Sub)
        ' call1 runs twice, once answered by the OK dialog and once by the dismissed one, which
        ' prints nil. call3 passes "*" and nil, and its dialog returns the single selected B-201.
        Dim call1 = "(l+SelectDrawingObjects """ & dir & """ ""Layout"")"
        Dim call3 = "(l+SelectDrawingObjects """ & dir & """ ""Layout"" ""*"" nil)"
        Dim out = RunConsole({}, call1, call1, call3, "(l+SelectDrawingObjects)")
        tm.Dispose()
        Assert.Equal("a,b,bad,sub", listed)
        ' A result is the drawing path followed by its list of names. The call with no arguments
        ' prints StringResources.ReadString52 and then nil.
        Assert.Equal({"(""" & dwgA & """ (""A-101"" ""A-102""))", "nil", "(""" & dwgB & """ (""B-201""))", StringResources.ReadString52 & "nil"}, Results(out))
    End Sub

    <Fact>
    Public Sub SelectTreeView_ShowsChecksSavesRestoresAndRemoves()
        Dim dst = WriteDst(SubSt("ss1", "Arch", Sht("s1", "Plan", dwgA, "1F")))
        Dim dsd = Dwg("list.dsd", String.Join(vbLf, RS.ProjectsMarker, RS.DwgNameKey & "=" & dwgB, RS.NewNameKey & "=B-201", RS.SubSetsMarker, RS.TargetTypeKey & "=6"))
        Dim other = Dwg(Path.Combine("other", "d.dwg"), "{'layouts':[{'name':'D-1'}]}")
        Dim opts As New SelectDwgObjectOptions With {.MultiSelect = True, .ObjectTypeName = "Layout", .ObjectNameWildCard = "", .ObjectImageKey = "Sheet",
                                                     .OpenDrawingLater = True, .NoEmptyFolder = True, .NoSubFolder = True}
        Using f As New Form, f2 As New Form
            Dim tv As New TreeView With {.Parent = f}, tv2 As New TreeView With {.Parent = f2}
            Dim sel As New AutoCADSelectTreeView(tv, opts)
            Dim msg = ""
            ' AndAlso stops at the first failed Show, and msg from that failure becomes the
            ' assertion message.
            Assert.True(sel.ShowFolder(dir, msg) AndAlso sel.ShowDwg(other, msg) AndAlso sel.ShowSheetSet(dst, msg) AndAlso sel.ShowDsdSet(dsd, msg), msg)
            ' Showing the same folder a second time returns False.
            Assert.False(sel.ShowFolder(dir, msg))
            Dim a = Node(tv.Nodes, "a")
            a.Expand()
            ' Model is left out and the layouts come in tab order, although A-102 comes first in
            ' the JSON.
            Assert.Equal("A-101,A-102", String.Join(",", a.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
            Node(a.Nodes, "A-101").Checked = True
            ' Node returns the first B-201 in depth-first order.
            Node(tv.Nodes, "B-201").Checked = True
            Assert.Equal({"A-101", "B-201"}, sel.Result().Select(Function(o) CStr(o.Name)))

            Dim text = sel.ToString()
            Dim sel2 As New AutoCADSelectTreeView(tv2, opts)
            ' Rebuilds the selection on a second tree from the saved text; the same text and
            ' result show the round trip keeps both nodes and checks.
            sel2.FromString(text)
            Assert.Equal(text, sel2.ToString())
            Assert.Equal({"A-101", "B-201"}, sel2.Result().Select(Function(o) CStr(o.Name)))

            ' Removing a with True returns False, while removing d succeeds and leaves
            ' DrawingFiles empty and d's path out of the saved text.
            Assert.False(sel.Remove(a, True))
            Assert.True(sel.Remove(Node(tv.Nodes, "d")))
            Assert.Empty(sel.DrawingFiles)
            Assert.DoesNotContain(other, sel.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub SelectTreeView_CheckedDrawingOpensAtTheFirstTickAfterAPause()
        Dim opts As New SelectDwgObjectOptions With {.MultiSelect = True, .ObjectTypeName = "Layout", .ObjectNameWildCard = "", .OpenDrawingLater = True}
        Using f As New Form
            Dim tv As New TreeView With {.Parent = f}
            Dim sel As New AutoCADSelectTreeView(tv, opts)
            Assert.True(sel.ShowDwg(dwgB, , False))
            Dim b = Node(tv.Nodes, "b")
            b.Checked = True
            ' Blocks the UI thread past the timer's first tick, so that tick can only run once
            ' messages are pumped.
            Threading.Thread.Sleep(1100) ' busy past the timer's first tick
            Dim pumpUntil = Now.AddMilliseconds(300)
            ' Pumps messages for 300 ms, letting the overdue tick open the checked drawing.
            While Now < pumpUntil
                Application.DoEvents()
            End While
            ' The node's Tag holds its DrawingFile, whose DoneOpen shows the open happened.
            Assert.True(DirectCast(b.Tag, DrawingFile).DoneOpen)
        End Using
    End Sub

    <Fact>
    Public Sub SubfoldersKeepTheFilterAndCleanEmptiesTheTree()
        Dwg(Path.Combine("sub", "e.dxf"), "{'layouts':[{'name':'E-1'}]}")
        ' The filter {".dwg", ".dxf"} is passed down to subfolders, so sub lists both c and e.
        Dim folder As New DrawingFolder(dir, Nothing, "Layout", "", True, True, {".dwg", ".dxf"})
        Assert.Equal({"c", "e"}, folder.SubFolders.Single().DrawingFiles.Select(Function(x) x.Name).OrderBy(Function(s) s))
        Using tv As New TreeView
            Dim df As New DrawingFile(dwgB, Nothing, "Layout", "", False)
            ' Two controllers on the same file and tree leave a single root node, and it is the
            ' second controller's.
            Dim first As New DrawingTreeController(df, tv, Nothing, True), second As New DrawingTreeController(df, tv, Nothing, True)
            Assert.Same(second.GetRootNode, tv.Nodes.Cast(Of TreeNode).Single())
        End Using
    End Sub

    <Fact>
    Public Sub FindLayouts_SetsEachSheetsLayoutByHandle()
        ' s1 and s2 point at A's handles 1F and 2F; s3 points at handle 99, which B does not have.
        Dim ss As New SheetSet(WriteDst(SubSt("ss1", "Arch", Sht("s1", "Plan", dwgA, "1F"), Sht("s3", "Site", dwgB, "99")),
                                        SubSt("ss2", "Str", Sht("s2", "Frame", dwgA, "2F"))))
        Commons.FindLayouts(ss)
        ' Results come subset by subset, then sheet by sheet: s1, s3, s2. The unmatched handle
        ' gives an empty name.
        Assert.Equal({"A-101", "", "A-102"}, ss.Root.SubSets.SelectMany(Function(s) s.Sheets).Select(Function(s) s.FoundLayoutName))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub TwinDialog008_ReturnsTheSameSelectionShape(multiSelect As Boolean)
        Using f As New DrawingSelection.DrawingSelectionForm With {.Options = New SelectDwgObjectOptions With {
                .FolderPath = dir, .ObjectTypeName = "Layout", .ObjectNameWildCard = "", .MultiSelect = multiSelect, .NoSubFolder = True}}
            Dim tm = Drive(Of DrawingSelection.DrawingSelectionForm)(Function(x) Node(x.LayoutTree.Nodes, "A-102") IsNot Nothing,
                Sub(x)
                    Dim n = Node(x.LayoutTree.Nodes, "A-102")
                    ' With multiSelect the node is checked; otherwise it is only selected.
                    If multiSelect Then n.Checked = True Else x.LayoutTree.SelectedNode = n
                    x.OkButton.PerformClick()
                End Sub)
            ' ShowDialog blocks, and the timer from Drive presses OK once A-102 shows up in the
            ' tree.
            Assert.Equal(DialogResult.OK, f.ShowDialog())
            tm.Dispose()
            ' One entry per drawing: index 0 is the path and index 1 is the list of chosen names;
            ' both modes give the same shape.
            Dim sel = f.GetSelection().Single()
            Assert.Equal(dwgA, CStr(sel(0)))
            Assert.Equal({"A-102"}, CType(sel(1), List(Of String)))
        End Using
    End Sub

    <Theory>
    <InlineData("layout", "A-101,A-102")>
    <InlineData("ReadString60", "Model,A-101,A-102")>
    <InlineData("ReadString61", "TB-A3")>
    <InlineData("ReadString62", "XREF1")>
    <InlineData("ReadString63", "0,WALL")>
    <InlineData("ReadString64", "")>
    <InlineData("TitleBlock", "custom")>
    Public Sub ObjectTypeSelectsWhatIsListed(type As String, expected As String)
        ' Adds one object named "custom" to whatever list it gets; it is what the TitleBlock row
        ' expects.
        Dim custom As DrawingFile.GetCustomDrawingObjectsEventHandler = Sub(df As DrawingFile, ByRef objs As List(Of DrawingObject), ByRef err As String) objs.Add(New DrawingObject("custom", df))
        AddHandler DrawingFile.GetCustomDrawingObjects, custom
        Try
            Assert.Equal(expected, Names(New DrawingFile(dwgA, Nothing, type, "", False)))
        Finally
            ' The event is shared, so the handler is removed even when the assertion fails;
            ' otherwise it would leak into later tests.
            RemoveHandler DrawingFile.GetCustomDrawingObjects, custom
        End Try
    End Sub

    <Fact>
    Public Sub WildcardFiltersNamesIgnoringCase()
        ' The pattern "a-10[2]" matches A-102 although the case differs, and the bracket works as
        ' a character class.
        Dim f As New DrawingFile(dwgA, Nothing, "ReadString60", "a-10[2]", False)
        Assert.Equal("A-102", Names(f))
        ' Clearing the wildcard lists every object of this type, Model included.
        f.ObjectNameWildCard = ""
        Assert.Equal("A-101,A-102,Model", String.Join(",", f.DrawingObjects.Select(Function(o) o.Name).OrderBy(Function(s) s)))

        Dim folder As New DrawingFolder(dir, Nothing, "Layout", "b*", False, False)
        ' Files sort as a, b, bad. Only b has a name matching "b*", so a and the unreadable bad
        ' give "".
        Assert.Equal({"", "B-201", ""}, folder.DrawingFiles.OrderBy(Function(x) x.Name).Select(Function(x) Names(x)))
        ' Changing the folder's wildcard re-filters its existing files, so a now lists its
        ' layouts.
        folder.ObjectNameWildCard = "*"
        Assert.Equal({"A-101,A-102", "B-201", ""}, folder.DrawingFiles.OrderBy(Function(x) x.Name).Select(Function(x) Names(x)))
    End Sub

    <Fact>
    Public Sub DrawingCacheServesReopensUntilCleared()
        Dim p = Dwg("cache.dwg", "{'layouts':[{'name':'L1'}]}")
        Assert.Equal("L1", Names(New DrawingFile(p, Nothing, "Layout", "", False)))
        Dwg("cache.dwg", "{'layers':[{'name':'0'},{'name':'NEW'}],'layouts':[{'name':'L2'}]}")
        ' Same path and type, the type in another case: the cached result L1 is served although
        ' the file now holds L2.
        Assert.Equal("L1", Names(New DrawingFile(p, Nothing, "LAYOUT", "", False)))
        ' A type not read before sees the file as it is now, with the new NEW layer.
        Assert.Equal("0,NEW", Names(New DrawingFile(p, Nothing, "ReadString63", "", False)))
        ' Clearing by path drops the cached result, so the next read opens the file again and gets
        ' L2.
        DrawingFile.ClearSavedDrawingFiles(p)
        Assert.Equal("L2", Names(New DrawingFile(p, Nothing, "Layout", "", False)))
    End Sub

    <Fact>
    Public Sub DrawingThatFailsToOpenIsMarkedAndCached()
        Dim bad = Path.Combine(dir, "bad.dwg")
        Dim f As New DrawingFile(bad, Nothing, "Layout", "", False)
        Assert.NotEqual("", f.ErrorMessage)
        Assert.Empty(f.DrawingObjects)
        ' A second DrawingFile for the same path returns the same message, so the failure is
        ' cached as well.
        Assert.Equal(f.ErrorMessage, New DrawingFile(bad, Nothing, "Layout", "", False).ErrorMessage)
        Using tv As New TreeView
            Dim ctl As New DrawingTreeController(New DrawingFolder(dir, Nothing, "Layout", "", False, False), tv, Nothing)
            ' The node text is built as StringResources.ReadString69, then the error, then
            ' StringResources.ReadString70, then the file name, and the node is shown in red.
            Dim nd = Node(tv.Nodes, StringResources.ReadString69 & f.ErrorMessage & StringResources.ReadString70 & "bad")
            Assert.Equal(Drawing.Color.Red, nd.ForeColor)
            ' The failing drawing does not stop the folder from listing a with its two layouts.
            Assert.Equal(2, Node(tv.Nodes, "a").Nodes.Count)
        End Using
    End Sub
End Class
