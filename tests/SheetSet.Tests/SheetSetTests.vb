Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports AutoCAD_SheetSet
Imports Xunit
Imports RS = ResourceStrings
Imports TC = AutoCAD_SheetSet.TagConstants

' One class: the tests share SheetSet's activation flag, so they must not run in parallel.
Public Class SheetSetTests
    Implements IDisposable

    ''' <summary>
    ''' Every test gets its own folder named with a fresh GUID, because xUnit builds a new instance
    ''' of the class for each test; Dispose deletes that folder afterwards.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "sstest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dwgA As String = Path.Combine(dir, "A.dwg")

    ''' <summary>
    ''' This runs before every test. SheetSet only builds its tree while the flag is set:
    ''' ActivationGateRefusesWrongCode shows that with the flag off, Root and AllItems stay Nothing.
    ''' That test clears the flag, and the next test's constructor sets it again.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        SheetSet.IsActivated = True ' the state a passed SheetSet.Activate leaves
    End Sub

    ''' <summary>
    ''' The recursive delete removes everything a test wrote, including the .xml, the .dst and the
    ''' extra file Save leaves beside the .dst.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' Sheet set XML written with the tables' own names.
    Private Shared Function G(name As String, value As String) As XElement
        ' The element's name attribute carries the key and its text carries the value. For
        ' example, G(TC.NodeValue_Name, "Plan") holds one sheet's title.
        Return New XElement(TC.NodeName_Generic, New XAttribute(TC.AttributeName_Name, name), value)
    End Function

    ''' <summary>
    ''' Same key/value shape as G, but with RS.k_ as the element and RS.L as the attribute. It is
    ''' used for the project fields, the output folder, the callout and selection-set entries and
    ''' the sheet's layout reference.
    ''' </summary>
    Private Shared Function P(name As String, value As String) As XElement
        Return New XElement(RS.k_, New XAttribute(RS.L, name), value)
    End Function

    ''' <summary>
    ''' SetXml gives Client the flag "0" and Checker the flag TC.FlagValue_CustomPropHidden.
    ''' LoadsSheetSetFromDst then finds Client among SheetCustomProps and Checker among
    ''' SheetSetCustomProps, so the flag decides which list a property lands in.
    ''' </summary>
    Private Shared Function Prop(name As String, flags As String, value As String) As XElement
        Return New XElement(TC.NodeName_CustomProp, New XAttribute(TC.AttributeName_Name, name),
                            G(TC.NodeValue_Flags, flags), G(TC.NodeValue_Value, value))
    End Function

    ''' <summary>
    ''' The layout reference repeats the sheet number as its RS.ah value, which is why LayoutName
    ''' reads back equal to Number. "1F" comes back as LayoutHandle and dwg comes back as FilePath.
    ''' </summary>
    Private Shared Function Sht(handle As String, title As String, number As String, dwg As String) As XElement
        Return New XElement(TC.NodeName_Sheet, New XAttribute(TC.AttributeName_Handle, handle),
            G(TC.NodeValue_Name, title), G(TC.NodeValue_SheetNumber, number),
            New XElement(TC.KeyNode_SubSetProps, New XAttribute(RS.L, TC.NodeVal_LayoutFileReference),
                         P(RS.ah, number), P(RS.Bf_, "1F"), P(RS.BG, dwg)))
    End Function

    ''' <summary>
    ''' items may be sheets, nested subsets or plain generic nodes such as the do-not-plot flag.
    ''' </summary>
    Private Shared Function SubSt(handle As String, title As String, ParamArray items() As XElement) As XElement
        Return New XElement(TC.NodeName_SubSet, New XAttribute(TC.AttributeName_Handle, handle),
                            G(TC.nodeValue_SubSetSet_Name, title), items)
    End Function

    ''' <summary>
    ''' The root node has handle "0" and fixed content: project "Tower", number "P-01", name "Set",
    ''' two custom properties, the output folder dir/out, one callout drawing and one selection set.
    ''' The selection set names subset handle "ss1". The caller's items follow after these.
    ''' </summary>
    Private Function SetXml(ParamArray items() As XElement) As XElement
        Return New XElement(RS.K, New XAttribute(TC.AttributeName_Handle, "0"),
            P(RS.M, "Tower"), P(RS.m_, "P-01"), G(TC.nodeValue_SubSetSet_Name, "Set"),
            New XElement(TC.KeyNode_CustomProps, Prop("Client", "0", "ACME"), Prop("Checker", TC.FlagValue_CustomPropHidden, "JB")),
            New XElement(RS.n_, New XElement(RS.O, P(RS.BG, Path.Combine(dir, "out")))),
            New XElement(RS.p_, New XElement(RS.Q, P(RS.ah, "Callout"), P(RS.BG, Path.Combine(dir, "callout.dwg")))),
            New XElement(RS.o_, New XElement(RS.P, P(RS.ah, "Sel"), New XElement(RS.Be, P(RS.BF, "ss1")))),
            items)
    End Function

    ''' <summary>
    ''' Subset "ss1" (Arch) holds sheet s1 in A.dwg with do-not-plot false, and sheet s2 sits
    ''' directly under the root in B.dwg. Neither drawing is created on disk.
    ''' </summary>
    Private Function MakeSet() As XElement
        Return SetXml(SubSt("ss1", "Arch", G(TC.NodeValue_SubSetDoNotPlot, TC.attrValue_False), Sht("s1", "Plan", "A-101", dwgA)),
                      Sht("s2", "Site", "A-001", Path.Combine(dir, "B.dwg")))
    End Function

    ''' <summary>
    ''' XMLtoDST returns an error message instead of throwing. An empty string means success; any
    ''' other text fails the assertion and shows that text.
    ''' </summary>
    Private Function WriteDst(x As XElement) As String
        Dim xml As String = Path.Combine(dir, "set.xml"), dst As String = Path.Combine(dir, "set.dst")
        File.WriteAllText(xml, x.ToString())
        Assert.Equal("", DSTvsXML.XMLtoDST(xml, dst))
        Return dst
    End Function

    ''' <summary>
    ''' Tests that must inspect what the constructor writes back into the nodes build the SheetSet
    ''' from this document instead of from a file.
    ''' </summary>
    Private Shared Function ToDoc(x As XElement) As XmlDocument
        Dim d As New XmlDocument
        d.LoadXml(x.ToString())
        Return d
    End Function

    <Fact>
    Public Sub LoadsSheetSetFromDst()
        Dim ss As New SheetSet(WriteDst(MakeSet()))
        Assert.Equal({"Set", "Tower", "P-01", Path.Combine(dir, "out")}, {ss.Name, ss.ProjectName, ss.ProjectNumber, ss.OutputFolderPath})
        Dim arch As SubSet = ss.Root.SubSets.Single()
        Dim s1 As Sheet = arch.Sheets.Single()
        Assert.Equal("Arch", arch.Title)
        Assert.Equal({"Plan", "A-101", "A-101", "1F", dwgA}, {s1.Title, s1.Number, s1.LayoutName, s1.LayoutHandle, s1.FilePath})
        Assert.Same(arch, s1.Parent)
        Assert.Equal("Site", ss.Root.Sheets.Single().Title)
        ' The counts include sheets at every level: one inside Arch and one under the root.
        Assert.Equal(2, ss.SheetsCount())
        Assert.Equal(1, ss.SubSetsCount())
        Assert.Equal("ACME", ss.SheetCustomProps("Client").propValue)
        Assert.Equal("JB", ss.SheetSetCustomProps("Checker").propValue)
        Assert.Equal("Callout", ss.Callouts.Single().Name)
        Assert.Equal("Sel", ss.SelSets.Single().Name)
        ' The selection set stores only the subset handle "ss1". AllSelectedSheets resolves it to
        ' that subset's sheets, so it yields the very object loaded as s1.
        Assert.Same(s1, ss.SelSets.Single().AllSelectedSheets().Single())
    End Sub

    <Fact>
    Public Sub ShowsSheetSetOnTreeView()
        Dim ss As New SheetSet(WriteDst(MakeSet()))
        Using tv As New TreeView
            SheetSet.ShowOnTreeView(ss, tv)
            Dim top As TreeNode = tv.Nodes.Cast(Of TreeNode).Single()
            Dim arch As SubSet = ss.Root.SubSets(0)
            Assert.Same(ss, top.Tag)
            ' Under the top node, subsets and root-level sheets appear in document order: the Arch
            ' subset first, then the Site sheet.
            Assert.Equal({"Arch", "Site"}, top.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Same(arch, top.Nodes(0).Tag)
            Assert.Same(arch.Sheets(0), top.Nodes(0).Nodes(0).Tag)
            Assert.Same(ss.Root.Sheets(0), top.Nodes(1).Tag)
            For Each n As TreeNode In {top, top.Nodes(0), top.Nodes(0).Nodes(0)}
                ' Each image key must exist in the image list that ShowOnTreeView attaches to the
                ' tree.
                Assert.True(tv.ImageList.Images.ContainsKey(n.ImageKey), n.ImageKey)
            Next
            Assert.NotEqual(top.Nodes(0).ImageKey, top.Nodes(1).ImageKey)
        End Using
    End Sub

    <Fact>
    Public Sub SavesEditsAndReadsThemBack()
        Dim dst As String = WriteDst(MakeSet())
        Dim ss As New SheetSet(dst)
        ss.ProjectName = "Tower B"
        ss.Root.SubSets(0).Sheets(0).Title = "Plan L1"
        ss.Root.SubSets(0).Sheets(0).Revision = "C"
        ss.Root.SubSets(0).DoNotPlot = True
        ss.SheetCustomProps("Client").propValue = "Globex"
        ' When Save returns False, merrMsg holds the reason, and it is passed here as the
        ' assertion's message.
        Assert.True(ss.Save(), ss.merrMsg)
        Assert.True(File.Exists(dst & RS.V))
        ' A fresh SheetSet read from the same path proves the edits reached the file, not just the
        ' objects in memory.
        Dim back As New SheetSet(dst)
        Dim s1 As Sheet = back.Root.SubSets(0).Sheets(0)
        Assert.Equal({"Tower B", "Plan L1", "C", "Globex"}, {back.ProjectName, s1.Title, s1.Revision, back.SheetCustomProps("Client").propValue})
        ' A field that was not edited must survive the save unchanged.
        Assert.Equal(dwgA, s1.FilePath)
        Assert.True(back.Root.SubSets(0).DoNotPlot)
    End Sub

    <Fact>
    Public Sub ReMapsPathsWithFindReplace()
        Dim ss As New SheetSet(WriteDst(MakeSet()))
        Dim log As New List(Of String)
        ' Every path containing dir has that text replaced, so dir/A.dwg becomes /srv/new/A.dwg.
        ' Callout paths are rewritten too.
        ss.ReMap(log, False, dir, "/srv/new")
        Assert.Equal("/srv/new/A.dwg", ss.Root.SubSets(0).Sheets(0).FilePath)
        Assert.Equal("/srv/new/callout.dwg", ss.Callouts(0).FilePath)
        ' The log lists each old path followed by its new one, so the entry right after dwgA is
        ' its replacement.
        Dim i As Integer = log.IndexOf(dwgA)
        Assert.Equal("/srv/new/A.dwg", log(i + 1))
    End Sub

    <Fact>
    Public Sub ReadsDsdAndShowsItOnTreeView()
        Dim f As String = Path.Combine(dir, "list.dsd"), eq As String = RS.EqualSign
        ' L1 and L2 point at A.dwg and a.dwg, which differ only in case. L3 points at B.dwg, and
        ' the target type follows the subsets marker.
        File.WriteAllLines(f, {RS.ProjectsMarker & "1", RS.DwgNameKey & eq & dwgA, RS.NewNameKey & eq & "L1",
                               RS.ProjectsMarker & "2", RS.DwgNameKey & eq & Path.Combine(dir, "a.dwg"), RS.NewNameKey & eq & "L2",
                               RS.ProjectsMarker & "3", RS.DwgNameKey & eq & Path.Combine(dir, "B.dwg"), RS.NewNameKey & eq & "L3",
                               RS.SubSetsMarker, RS.TargetTypeKey & eq & "6"})
        Dim d As New dsdSet(f)
        Assert.Equal(6, d.TargetType)
        ' Entries group by drawing name regardless of case, keeping the first spelling. L1 and L2
        ' both fall under "A", leaving two keys.
        Assert.Equal({"A", "B"}, d.Drawings.Keys)
        Assert.Equal({"L1", "L2"}, d.Drawings("A").Select(Function(s) s.Name))
        Assert.Equal(dwgA, d.Drawings("A")(0).Path)
        Using tv As New TreeView
            dsdSet.ShowOnTreeView(d, tv)
            Dim top As TreeNode = tv.Nodes(0)
            Assert.Same(d, top.Tag)
            ' One child node per drawing, in key order, with one grandchild per entry; each node's
            ' Tag is the object it shows.
            Assert.Same(d.Drawings("B"), top.Nodes(1).Tag)
            Assert.Same(d.Drawings("B")(0), top.Nodes(1).Nodes(0).Tag)
            Assert.True(tv.ImageList.Images.ContainsKey(top.ImageKey))
            Assert.True(tv.ImageList.Images.ContainsKey(top.Nodes(1).Nodes(0).ImageKey))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsBetweenDstAndXml()
        Dim xml As String = Path.Combine(dir, "a.xml"), dst As String = Path.Combine(dir, "a.dst"), back As String = Path.Combine(dir, "b.xml")
        ' The non-ASCII letter checks that the round trip reproduces the file byte for byte.
        File.WriteAllText(xml, "<K>Plan Ä</K>")
        Assert.Equal("", DSTvsXML.XMLtoDST(xml, dst))
        Assert.Equal(208, File.ReadAllBytes(dst)(0)) ' "<" substituted
        ' The conversion leaves no temporary or extra files in the folder.
        Assert.Equal({"a.dst", "a.xml"}, Directory.GetFiles(dir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(p) p))
        Assert.Equal("", DSTvsXML.DSTtoXML(dst, back))
        Assert.Equal(File.ReadAllBytes(xml), File.ReadAllBytes(back))
        ' errors are reported, not thrown
        Assert.NotEqual("", DSTvsXML.DSTtoXML(dst, dst))
        ' The failed conversion of a file onto itself must leave the source in place.
        Assert.True(File.Exists(dst))
        File.Delete(xml)
        ' ConvertDST writes the XML beside the .dst under the same base name. The a.xml deleted
        ' above therefore reappears and must match the earlier round trip.
        Assert.True(DSTvsXML.ConvertDST(dst))
        Assert.Equal(File.ReadAllBytes(back), File.ReadAllBytes(xml)) ' beside the .dst; its lock file removed
        Assert.False(File.Exists(Path.Combine(dir, "a.midialock")))
        Dim msg As String = Nothing
        ' For a missing file, ConvertDST returns False and sets its ByRef argument to a message
        ' naming the file.
        Assert.False(DSTvsXML.ConvertDST(Path.Combine(dir, "missing.dst"), msg))
        Assert.Contains("missing.dst", msg)
    End Sub

    <Fact>
    Public Sub ConvertsRelativeAndAbsolutePaths()
        ' backslash paths, as the tool writes them (MONO_IOMAP=all maps them)
        Dim root As String = dir.Replace("/", "\")
        Directory.CreateDirectory(Path.Combine(dir, "r"))
        Directory.CreateDirectory(Path.Combine(dir, "q"))
        File.WriteAllText(Path.Combine(dir, "q", "x.dwg"), "")
        ' A drive-letter path and a rooted folder count as absolute; a path with no root counts as
        ' relative.
        Assert.False(FilePathTool.PathIsRelative("C:\p\q\x.dwg"))
        Assert.False(FilePathTool.PathIsRelative(root))
        Assert.True(FilePathTool.PathIsRelative("q\x.dwg"))
        ' A file under the base folder gets a ".\" prefix. A file under the base's parent gets
        ' "..\", as in the next case.
        Assert.Equal(".\q\x.dwg", FilePathTool.FixPath2Relative(root & "\q\x.dwg", root))
        Assert.Equal("..\q\x.dwg", FilePathTool.FixPath2Relative(root & "\q\x.dwg", root & "\r"))
        ' When the base names a file, its folder C:\p\r serves as the base, giving the same result
        ' as passing the folder.
        Assert.Equal("..\q\x.dwg", FilePathTool.FixPath2Relative("C:\p\q\x.dwg", "C:\p\r\A.dwg"))
        ' A path that is already relative comes back unchanged.
        Assert.Equal("q\x.dwg", FilePathTool.FixPath2Relative("q\x.dwg", root))
        Assert.Equal(root & "\q\x.dwg", FilePathTool.FixRelativePath2Abs(".\q\x.dwg", root))
        ' FixPath2Abs resolves "..\" against the base, and the result must name the file created
        ' above.
        Assert.True(File.Exists(FilePathTool.FixPath2Abs("..\q\x.dwg", root & "\r")))
    End Sub

    <Fact>
    Public Sub SheetOnUnreachableShareKeepsItsSavedPath()
        ' the search for the file climbs the saved path to its top and ends there
        Dim ss As New SheetSet(WriteDst(SetXml(Sht("s1", "Plan", "A-101", "\\srv\share\A.dwg"))))
        ' Running on a task with a 20-second wait makes a hung search on the unreachable share
        ' fail the test instead of blocking the run.
        Dim found = Task.Run(Function() ss.Root.Sheets(0).FoundFilePath())
        Assert.True(found.Wait(20000))
        Assert.Equal("\\srv\share\A.dwg", found.Result)
    End Sub

    <Fact>
    Public Sub ActivationGateRefusesWrongCode()
        ' This clears the flag that every test shares. The next test's constructor sets it again.
        SheetSet.IsActivated = False
        SheetSet.Activate("not the activation code", "Title")
        Assert.False(SheetSet.IsActivated)
        ' With the flag off, the constructor builds nothing, leaving Root and AllItems as Nothing
        ' instead of throwing.
        Dim ss As New SheetSet(ToDoc(MakeSet()))
        Assert.Null(ss.Root)
        Assert.Null(ss.AllItems)
    End Sub

    <Fact>
    Public Sub DuplicateHandles()
        ' a sheet whose handle is taken gets a new one, written back to its node
        Dim doc As XmlDocument = ToDoc(SetXml(Sht("s1", "One", "1", dwgA), Sht("s1", "Two", "2", dwgA)))
        Dim ss As New SheetSet(doc)
        Dim two As Sheet = ss.Root.Sheets(1)
        ' AllItems is keyed by handle, so the renamed sheet must be reachable under its new key.
        Assert.StartsWith(TC.attrPreFixFauxHandle, two.Handle)
        Assert.Same(two, ss.AllItems(two.Handle))
        ' The change lands in the caller's XmlDocument, on the second sheet node under the root.
        Assert.Equal(two.Handle, doc.DocumentElement.SelectNodes(TC.NodeName_Sheet)(1).Attributes(TC.AttributeName_Handle).Value)
        ' a subset whose handle is taken stops the load
        Assert.Throws(Of ArgumentException)(Function() New SheetSet(ToDoc(SetXml(SubSt("x", "A"), SubSt("x", "B")))))
    End Sub
End Class
