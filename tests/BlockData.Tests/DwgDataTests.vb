Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex
Imports FENROTOR.AutoCAD.Attribute.Spreadsheet
Imports StringTables
Imports Xunit

''' <summary>
''' Tests that loading a drawing into DwgData finds the references of blocks matched by name
''' patterns, with their attributes and insertion point, and that Apply writes edited values back
''' into the file. Each test writes its drawing as JSON into a per-instance temp folder, loads it
''' through DwgData's shared cache, edits AttData values and applies. It then clears the cache and
''' loads again, so the assertions read what reached the file rather than the cached objects. The
''' constructor sets the licence flags and subscribes to DwgData.Log; Dispose undoes both, clears
''' the cache and deletes the folder, so every test starts from an empty cache.
''' </summary>
Public Class DwgDataTests
    Implements IDisposable

    ''' <summary>
    ''' A unique folder per test instance keeps the drawings of separate tests apart; Dispose
    ''' deletes it with its contents.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "blockdata_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Holds every text raised through DwgData.Log during the test; tests search it for message
    ''' prefixes.
    ''' </summary>
    Private ReadOnly mLog As New List(Of String)

    Public Sub New()
        ' The state a passed licence check leaves.
        dgvAttributesSpreadsheet.DBPRO_LICENCED = True
        dgvAttributesSpreadsheet.be = True
        dgvAttributesSpreadsheet.TableLayoutDone = True
        Directory.CreateDirectory(mDir)
        ' Log is reached through the type, so it is a shared event: Dispose must remove this
        ' handler, or later tests would keep adding to this instance's list.
        AddHandler DwgData.Log, AddressOf OnLog
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler DwgData.Log, AddressOf OnLog
        ' LoadDrawing returns the cached DwgData for a path it already loaded, so without Clear
        ' the next test could get stale objects.
        DwgData.Clear()
        Directory.Delete(mDir, True)
    End Sub

    Private Sub OnLog(text As String, critical As Boolean)
        mLog.Add(text)
    End Sub

    ''' <summary>
    ''' Builds one block reference's JSON at insertion point (x,20,0), each attribute given as
    ''' "TAG=text", e.g. Ref("LOGO", 0, "NAME=Firm") gives position [0,20,0] and one attribute NAME
    ''' with text Firm.
    ''' </summary>
    Private Shared Function Ref(block As String, x As Double, ParamArray atts As String()) As String
        Return "{""type"":""BlockReference"",""block"":""" & block & """,""position"":[" & x & ",20,0],""attributes"":[" &
            String.Join(",", atts.Select(Function(a) "{""tag"":""" & a.Split("="c)(0) & """,""text"":""" & a.Split("="c)(1) & """}")) & "]}"
    End Function

    ''' <summary>
    ''' A-102 is listed before A-101, while tabOrder and x put A-101 first. TB-A1 has two attribute
    ''' definitions tagged NOTE and a FILE attribute whose text is a field code. LOGO sits in model
    ''' space.
    ''' </summary>
    Private Function Drawing() As String
        Dim p As String = Path.Combine(mDir, "sheets.dwg")
        File.WriteAllText(p, "{""blocks"":[" &
            "{""name"":""TB-A3"",""attdefs"":[{""tag"":""NUMBER"",""prompt"":""Sheet number""},{""tag"":""TITLE"",""prompt"":""Title""}]}," &
            "{""name"":""TB-A1"",""attdefs"":[{""tag"":""NOTE""},{""tag"":""NOTE""},{""tag"":""FILE""}]}," &
            "{""name"":""LOGO"",""attdefs"":[{""tag"":""NAME""}]}]," &
            """layouts"":[{""name"":""Model"",""tabOrder"":0,""entities"":[" & Ref("LOGO", 0, "NAME=Firm") & "]}," &
            "{""name"":""A-102"",""tabOrder"":2,""entities"":[" & Ref("TB-A3", 30, "NUMBER=A-102", "TITLE=Sections") & "]}," &
            "{""name"":""A-101"",""tabOrder"":1,""entities"":[" & Ref("TB-A3", 10, "NUMBER=A-101", "TITLE=Plans") & "]}," &
            "{""name"":""B-201"",""tabOrder"":3,""entities"":[" & Ref("TB-A1", 50, "NOTE=first", "NOTE=second", "FILE=%<\\AcVar Filename>%") & "]}]}")
        Return p
    End Function

    ''' <summary>On layer TB, which is locked: A-101's title block and the logo; A-102's title block on layer 0.</summary>
    Private Function LockedDrawing() As String
        Dim p As String = Path.Combine(mDir, "locked.dwg")
        ' Prefixes "layer":"TB" to the entity by replacing its opening {"type", which Ref writes
        ' once per reference, so only the reference itself moves to layer TB.
        Dim onTB As Func(Of String, String) = Function(e) e.Replace("{""type""", "{""layer"":""TB"",""type""")
        File.WriteAllText(p, "{""layers"":[{""name"":""TB"",""locked"":true}],""blocks"":[" &
            "{""name"":""TB-A3"",""attdefs"":[{""tag"":""NUMBER""},{""tag"":""TITLE""}]},{""name"":""LOGO"",""attdefs"":[{""tag"":""NAME""}]}]," &
            """layouts"":[{""name"":""A-101"",""tabOrder"":1,""entities"":[" & onTB(Ref("TB-A3", 10, "NUMBER=A-101", "TITLE=Plans")) & "," & onTB(Ref("LOGO", 0, "NAME=Firm")) & "]}," &
            "{""name"":""A-102"",""tabOrder"":2,""entities"":[" & Ref("TB-A3", 30, "NUMBER=A-102", "TITLE=Sections") & "]}]}")
        Return p
    End Function

    ''' <summary>
    ''' First throws when no attribute has the tag; with two matching tags it returns the first.
    ''' </summary>
    Private Shared Function Att(b As BrefData, tag As String) As AttData
        Return b.attDatas.First(Function(a) a.tag = tag)
    End Function

    Private Shared Function Refs(d As DwgData, block As String) As List(Of BrefData)
        Return d.BdefDataCollection(block).BrefDatas
    End Function

    <Fact>
    Public Sub LoadDrawing_ReadsTitleBlocks_AndApplyWritesEditsIntoTheFile()
        Dim p As String = Drawing()
        ' Only TB-A3 is asked for, so LOGO's definition is read but stays unmatched.
        Dim d As DwgData = DwgData.LoadDrawing(p, {"TB-A3"})

        Assert.False(d.errorOpen)
        Assert.True(d.BdefDataCollection("TB-A3").matched)
        Assert.False(d.BdefDataCollection("LOGO").matched)
        Dim tbs As List(Of BrefData) = Refs(d, "TB-A3")
        Assert.Equal({"(A-101)", "(A-102)"}, tbs.Select(Function(b) b.layout))
        ' Three lookup-string tags come before the drawing's own tags; the first of them carries
        ' position X, 10 from Ref's x.
        Assert.Equal({StringTable.LookupString99, StringTable.LookupString98, StringTable.LookupString97, "NUMBER", "TITLE"},
                     tbs(0).attDatas.Select(Function(a) a.tag))
        Assert.Equal("Sheet number", Att(tbs(0), "NUMBER").prompt)
        Assert.Equal("A-101", Att(tbs(0), "NUMBER").Value)
        Assert.Equal("10", Att(tbs(0), StringTable.LookupString99).Value)
        Assert.True(Att(tbs(0), StringTable.LookupString99).IsPositionOrDynProp)

        Att(tbs(0), "TITLE").SetValue("Ground floor plan", Nothing)
        ' Setting that pseudo-attribute to "15" moves the reference, which the reload sees as
        ' Position.X = 15.
        Att(tbs(0), StringTable.LookupString99).SetValue("15", Nothing)
        Dim errMsg As String = ""
        d.Apply(False, errMsg)
        Assert.Equal("", errMsg)
        Assert.Contains("Ground floor plan", File.ReadAllText(p))

        DwgData.Clear()
        tbs = Refs(DwgData.LoadDrawing(p, {"TB-A3"}), "TB-A3")
        Assert.Equal("Ground floor plan", Att(tbs(0), "TITLE").Value)
        Assert.Equal(15.0, tbs(0).Position.X)
        ' A-102's reference was not edited and keeps its value.
        Assert.Equal("Sections", Att(tbs(1), "TITLE").Value)
    End Sub

    <Fact>
    Public Sub BlockNames_EveryPatternMatches_AndRepeatLoadTakesTheWildcard()
        ' Every matching pattern counts: TB-A? also matches TB-A1, while TB-A3 is matched by both
        ' patterns.
        Dim d As DwgData = DwgData.LoadDrawing(Drawing(), {"TB-A3", "TB-A?"})
        Assert.True(d.BdefDataCollection("TB-A3").matched)
        Assert.True(d.BdefDataCollection("TB-A1").matched)
        Assert.False(d.BdefDataCollection("LOGO").matched)
        Assert.Single(Refs(d, "TB-A1"))

        ' A repeat load of the same drawing matches by effective name; the wildcard marker makes it a "contains".
        Assert.Same(d, DwgData.LoadDrawing(d.dwgPath, {"LOGO*"}))
        ' The repeat load replaces the match set: LOGO becomes matched and TB-A3 no longer is.
        Assert.True(d.BdefDataCollection("LOGO").matched)
        Assert.False(d.BdefDataCollection("TB-A3").matched)
        Assert.Equal("Firm", Att(Refs(d, "LOGO")(0), "NAME").Value)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Apply_TwoAttributesWithOneTag_BlankAndRestorePassRuns(fixBlocks As Boolean)
        Dim p As String = Drawing()
        Dim b As BrefData = Refs(DwgData.LoadDrawing(p, {"TB-A1"}), "TB-A1")(0)
        ' Of the two NOTE attributes, the second has a TagFull that differs from the plain tag,
        ' which is how the two are told apart.
        Dim second As AttData = b.attDatas.Where(Function(a) a.tag = "NOTE").Last()
        Assert.NotEqual("NOTE", second.TagFull)
        second.SetValue("changed", Nothing)
        b.parent.parent.Apply(False, "", fixBlocks)
        Assert.DoesNotContain(mLog, Function(m) m.StartsWith(StringTable.LookupString120))

        DwgData.Clear()
        b = Refs(DwgData.LoadDrawing(p, {"TB-A1"}), "TB-A1")(0)
        ' Only the second NOTE changed; the first keeps its text.
        Assert.Equal({"first", "changed"}, b.attDatas.Where(Function(a) a.tag = "NOTE").Select(Function(a) a.Value))
    End Sub

    <Theory>
    <InlineData(False, False)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub Apply_TitleBlockOnALockedLayer_EditsAreWrittenAndTheLayerStaysLocked(attsync As Boolean, fixBlocks As Boolean)
        Dim p As String = LockedDrawing()
        Dim tbs As List(Of BrefData) = Refs(DwgData.LoadDrawing(p, {"TB-A3"}), "TB-A3")
        ' One reference lies on locked layer TB, the other on layer 0.
        Assert.Equal(2, tbs.Count)
        For Each b As BrefData In tbs
            ' With attsync the edits go into the synced list instead of the reference's own list;
            ' both paths must write the same values.
            Dim atts As List(Of AttData) = If(attsync, b.attDatasSynced, b.attDatas)
            atts.First(Function(a) a.tag = StringTable.LookupString99).SetValue("15", Nothing)
            atts.First(Function(a) a.tag = "TITLE").SetValue("Title of " & b.layout, Nothing)
        Next
        Dim errMsg As String = ""
        tbs(0).parent.parent.Apply(attsync, errMsg, fixBlocks)
        Assert.Equal("", errMsg)
        Assert.DoesNotContain(mLog, Function(m) m.StartsWith(StringTable.LookupString118) OrElse m.StartsWith(StringTable.LookupString120))

        DwgData.Clear()
        tbs = Refs(DwgData.LoadDrawing(p, {"TB-A3"}), "TB-A3")
        Assert.Equal({15.0, 15.0}, tbs.Select(Function(b) b.Position.X))
        ' Skip(3) drops the three pseudo-attributes, leaving NUMBER and TITLE for each reference.
        Assert.Equal({"A-101", "Title of (A-101)", "A-102", "Title of (A-102)"},
                     tbs.SelectMany(Function(b) b.attDatas.Skip(3).Select(Function(a) a.Value)))
        ' Apply has to leave layer TB locked in the saved file.
        Assert.Contains("""locked"": true", File.ReadAllText(p))
    End Sub

    <Fact>
    Public Sub Apply_ReuseDrawingAlreadyDisposed_TheFileOpenedInsteadIsSaved()
        Dim p As String = Drawing()
        ' The database is read and then disposed, so reuseDwg holds a disposed database and
        ' LoadDrawing must open the file itself; the edit must still reach the file.
        Dim db As New Database(False, True)
        db.ReadDwgFile(p, FileOpenMode.OpenForReadAndAllShare, False, "")
        Dim closed As New AcadDrawing(db, Nothing)
        db.Dispose()
        Dim d As DwgData = DwgData.LoadDrawing(p, {"TB-A3"}, reuseDwg:=closed)
        Att(Refs(d, "TB-A3")(0), "TITLE").SetValue("Ground floor plan", Nothing)
        Dim errMsg As String = ""
        d.Apply(False, errMsg)
        Assert.Equal("", errMsg)
        Assert.Contains("Ground floor plan", File.ReadAllText(p))
    End Sub

    <Fact>
    Public Sub AllMatchedBdefNames_SkipsDrawingsThatFailedToOpenOrAreOnlyRegistered()
        DwgData.LoadDrawing(Drawing(), {"TB-A?"})
        ' A missing file is reported through errorOpen, not an exception.
        Assert.True(DwgData.LoadDrawing(Path.Combine(mDir, "missing.dwg"), {"TB-A3"}).errorOpen)
        ' Loading with no block names only registers the path, which adds no matched names.
        DwgData.LoadDrawing(Path.Combine(mDir, "later.dwg"), Nothing)
        ' Only the first drawing contributes names, both from its TB-A? pattern.
        Assert.Equal({"TB-A1", "TB-A3"}, DwgData.AllMatchedBdefNames().OrderBy(Function(n) n))
        Dim tags As List(Of String) = Nothing, prompts As List(Of String) = Nothing
        DwgData.GetColumnNames(tags, prompts, False)
        Assert.Contains("TITLE", tags)
    End Sub

    <Fact>
    Public Sub FieldCheck_ReadsTheAttributesOwnText()
        Dim b As BrefData = Refs(DwgData.LoadDrawing(Drawing(), {"TB-A1"}), "TB-A1")(0)
        Dim fileAtt As AttData = Att(b, "FILE")
        ' FILE's text is a field code, so hasFields is true; NOTE holds plain text.
        Assert.True(fileAtt.hasFields)
        Assert.False(Att(b, "NOTE").hasFields)

        ' Replacing the text with plain text drops the field: after Apply hasFields is false and
        ' no edited MText code is kept.
        fileAtt.SetValue("plain", Nothing)
        b.parent.parent.Apply(False, "")
        Assert.Equal("plain", fileAtt.Value)
        Assert.False(fileAtt.hasFields)
        Assert.Null(fileAtt.editedmtextcode)
    End Sub
End Class
