Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports NorsaFen
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The background publishing chain: the engine (003) in the console, the batch program (002), the resolvers.
''' Runs begin behind the activation check: BrimeBex.Plot is set active as a passed Plot.Activate leaves it.
''' A console started as a separate process runs the engine unactivated (it refuses to plot), so the PDFs
''' the program merges are made first by the same engine in the in-process console.
''' </summary>
Public Class BatchTests
    Implements IDisposable

    Private ReadOnly mStartDir As String = Environment.CurrentDirectory
    Private ReadOnly mDir As String
    Private ReadOnly mAppFolder As String

    Public Sub New()
        mDir = Path.Combine(Path.GetTempPath(), "batchtests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(mDir)
        ' Mono gives "" for CommonDocuments: the app folder is relative to the working directory.
        Environment.CurrentDirectory = mDir
        mAppFolder = Path.GetFullPath(clsRun2Core.GetAppFolderPath())
        Directory.CreateDirectory(mAppFolder)
        BrimeBex.Plot._isActive = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = mStartDir
        Directory.Delete(mDir, True)
    End Sub

    Private Function InputJson() As String
        Return Path.Combine(mAppFolder, CStr(clsRun2Core.inputjsonfilepath))
    End Function

    ''' <summary>A drawing with page setup "PDF A3" and paper-space layouts; a layout given as "NAME|x2,y2" holds a title block (0,0)-(x2,y2).</summary>
    Private Function Dwg(name As String, ParamArray layouts As String()) As String
        Dim lays As New JArray(New JObject From {{"name", "Model"}, {"modelType", True}})
        Dim plot = New JObject From {{"device", "DWG To PDF.pc3"}, {"media", "ISO_full_bleed_A3_(420.00_x_297.00_MM)"}, {"styleSheet", "monochrome.ctb"}}
        For Each l In layouts
            Dim parts = l.Split("|"c)
            Dim ents As New JArray
            If parts.Length > 1 Then
                Dim xy = parts(1).Split(","c)
                ents.Add(New JObject From {{"type", "BlockReference"}, {"handle", "40"}, {"block", "TB"}, {"layer", "0"},
                    {"position", New JArray(0, 0, 0)}, {"extents", New JArray(0, 0, CDbl(xy(0)), CDbl(xy(1)))}})
            End If
            lays.Add(New JObject From {{"name", parts(0)}, {"plot", plot.DeepClone()}, {"entities", ents}})
        Next
        Dim ps = CType(plot.DeepClone(), JObject)
        ps("name") = "PDF A3"
        ps("modelType") = False
        Dim o As New JObject From {{"layouts", lays}, {"pageSetups", New JArray(ps)},
            {"blocks", New JArray(New JObject From {{"name", "TB"}})}}
        Dim p = Path.Combine(mDir, name)
        File.WriteAllText(p, o.ToString())
        Return p
    End Function

    Private Function Job(drawing As String, ParamArray sheets As plotSheet()) As clsRun2Core
        Return New clsRun2Core With {.drawingpath = drawing, .sheets = sheets.ToList(),
            .accoreconsole = Path.Combine(Path.GetDirectoryName(GetType(AcCoreConsole.HostConsole).Assembly.Location), "accoreconsole.exe")}
    End Function

    Private Function Sheet(id As Integer, layout As String, Optional destination As String = Nothing, Optional titleblock As String = Nothing) As plotSheet
        Return New plotSheet With {.ID = id, .layoutname = layout, .outputfilename = layout,
            .outputfolder = Path.Combine(mDir, "out"), .pdfDestination = destination, .titleblockhandle = titleblock}
    End Function

    ''' <summary>accoreconsole /i drawing /s script, in-process, on the job written to input.json; the job read back.</summary>
    Private Function RunEngine(work As clsRun2Core) As clsRun2Core
        work.Save2File(InputJson())
        Dim script = Path.Combine(mDir, "engine.scr")
        Dim dll = GetType(clsRun2Core).Assembly.Location.Replace("\", "/")
        File.WriteAllText(script, "secureload 0" & vbCrLf & "(command ""._netload"" """ & dll & """)" & vbCrLf & "accoreJTBBATCHPUBLISH" & vbCrLf)
        Dim output As New StringWriter
        Assert.Equal(0, AcCoreConsole.HostConsole.Run({"/i", work.drawingpath, "/s", script}, TextReader.Null, output))
        Return CType(clsRun2Core.FromFile(InputJson()), clsRun2Core)
    End Function

    ''' <summary>The program as started: its window runs the batch; the log it shows modally at the end is closed.</summary>
    Private Sub RunProgram(jobs As List(Of clsRun2Core))
        clsRun2Core.JsonSerialize_ToFile(jobs, GetType(List(Of clsRun2Core)), Path.Combine(mAppFolder, CStr(clsRun2Core.inputjson_all_filepath)))
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            Application.Run(New BatchPublishing.frmMain)
        End Using
    End Sub

    Private Function ReadResults() As JArray
        Return JArray.Parse(File.ReadAllText(Path.Combine(mAppFolder, CStr(clsRun2Core.outputjson_all_filepath))))
    End Function

    <Fact>
    Public Sub Engine_PlotsTheSheetsOfInputJson_AndWritesTheResultsBack()
        Dim a = Dwg("a.dwg", "A-101", "A-102")

        Dim result = RunEngine(Job(a, Sheet(1, "A-101"), Sheet(2, "A-102")))

        Assert.True(result.done)
        Assert.Null(result.errMsg)
        For Each s In result.sheets
            Assert.Equal(Path.Combine(mDir, "out", s.layoutname & ".PDF"), s.outputresult)
            Assert.Null(s.errMsg)
            Assert.Contains("Plotter=DWG To PDF.pc3", s.logs)
            Using pdf = PdfReader.Open(s.outputresult, PdfDocumentOpenMode.Import)
                Assert.Equal(1, pdf.PageCount)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Engine_TitleBlockWindow_DoesNotCarryOverToTheNextSheetOfTheSamePageSetup()
        Dim a = Dwg("a.dwg", "A-101|297,420", "A-102")
        Dim work = Job(a, Sheet(1, "A-101", titleblock:="40"), Sheet(2, "A-102"))
        work.PageSetupDrawing = Dwg("setups.dwg")
        work.PageSetup = "pdf a3"

        Dim result = RunEngine(work)

        Assert.True(result.done)
        Using portrait = PdfReader.Open(result.sheets(0).outputresult, PdfDocumentOpenMode.Import),
              landscape = PdfReader.Open(result.sheets(1).outputresult, PdfDocumentOpenMode.Import)
            Assert.True(portrait.Pages(0).Height.Millimeter > portrait.Pages(0).Width.Millimeter)
            Assert.True(landscape.Pages(0).Width.Millimeter > landscape.Pages(0).Height.Millimeter)
        End Using
    End Sub

    <Fact>
    Public Sub Engine_FailedOverrideOrLayout_IsLogged_AndTheOtherSheetsPlot()
        Dim a = Dwg("a.dwg", "A-101")
        Dim work = Job(a, Sheet(1, "Z-999"), Sheet(2, "A-101"))
        work.PageSetupDrawing = Dwg("setups.dwg")
        work.PageSetup = "PDF A3"
        work.AltPaperSize = "No such paper"

        Dim result = RunEngine(work)

        Assert.True(result.done)
        Assert.StartsWith(Resources.StringTable.GetString10(), result.errMsg_PageSetup)
        Assert.Equal(Resources.StringTable.GetString13(), result.sheets(0).errMsg)
        Assert.Contains(Resources.StringTable.GetString15() & "Z-999", result.sheets(0).logs)
        Assert.True(File.Exists(result.sheets(1).outputresult))
    End Sub

    ''' <summary>
    ''' The console as a separate process: the engine in it answers every sheet but refuses to plot (activation),
    ''' a missing drawing gets no answer; the batch goes on and writes every drawing's result.
    ''' </summary>
    <Fact>
    Public Sub Program_RunsTheConsolePerDrawing_LogsAFailedDrawing_WritesResults_RemovesTheLock()
        Dim a = Dwg("a.dwg", "A-101", "A-102")
        Dim b = Dwg("b.dwg", "B-201")

        RunProgram(New List(Of clsRun2Core) From {Job(a, Sheet(1, "A-101"), Sheet(2, "A-102")),
            Job(Path.Combine(mDir, "missing.dwg"), Sheet(3, "X-1")), Job(b, Sheet(4, "B-201"))})

        Dim results = ReadResults()
        For Each s In {results(0)("sheets")(0), results(0)("sheets")(1), results(2)("sheets")(0)}
            Assert.Equal(Resources.StringTable.GetString13(), CStr(s("errMsg")))
            Assert.Equal(Path.Combine(mDir, "out", CStr(s("layoutname"))), CStr(s("outputresult")))
        Next
        Assert.Equal(Localization.StringTable.GetString49(), CStr(results(1)("errMsg")))
        Assert.False(File.Exists(Path.Combine(mAppFolder, CStr(clsRun2Core.inputjson_all_filepath))))
    End Sub

    ''' <summary>The sheets' PDFs made by the engine in-process; the jobs then name a console that leaves input.json as the engine wrote it.</summary>
    <Fact>
    Public Sub Program_MergesPerDestinationInIdOrderWithBookmarks()
        Dim a = Dwg("a.dwg", "A-101", "A-102")
        Dim b = Dwg("b.dwg", "B-201")
        ' "set" has no extension (sheet-set grouping): every sheet of it must still join set.pdf.
        Dim jobs As New List(Of clsRun2Core) From {
            RunEngine(Job(a, Sheet(3, "A-101", "set"), Sheet(2, "A-102", "other.pdf"))),
            RunEngine(Job(b, Sheet(1, "B-201", "set")))}
        jobs.ForEach(Sub(j) j.accoreconsole = "/bin/true")

        RunProgram(jobs)

        Using merged = PdfReader.Open(Path.Combine(mDir, "out", "set.pdf"), PdfDocumentOpenMode.ReadOnly),
              other = PdfReader.Open(Path.Combine(mDir, "out", "other.pdf"), PdfDocumentOpenMode.Import)
            Assert.Equal({"B-201", "A-101"}, merged.Outlines.Select(Function(o) o.Title).ToArray())
            Assert.Equal(1, other.PageCount)
        End Using
        Assert.False(File.Exists(jobs(0).sheets(0).outputresult))
        Assert.Equal(jobs(1).sheets(0).outputresult, CStr(ReadResults()(1)("sheets")(0)("outputresult")))
    End Sub

    ''' <summary>A merged file that cannot be saved (a folder holds its name): the sheets' PDFs stay.</summary>
    <Fact>
    Public Sub Program_MergeThatCannotBeSaved_KeepsTheSheetPdfs()
        Dim a = Dwg("a.dwg", "A-101", "A-102")
        Dim jobs As New List(Of clsRun2Core) From {RunEngine(Job(a, Sheet(1, "A-101", "set"), Sheet(2, "A-102", "set")))}
        jobs(0).accoreconsole = "/bin/true"
        Directory.CreateDirectory(Path.Combine(mDir, "out", "set.pdf"))

        RunProgram(jobs)

        Assert.All(jobs(0).sheets, Sub(s) Assert.True(File.Exists(s.outputresult)))
    End Sub

    Public Shared Iterator Function Resolvers() As IEnumerable(Of Object())
        For Each simpleName In {False, True}
            Yield {"002", Localization.StringTable.GetString71(), simpleName}
            Yield {"003", Resources.StringTable.GetString43(), simpleName}
        Next
    End Function

    ''' <summary>A DLL that is not beside the program is loaded from a folder the resolver's list file names, asked for by full or by simple name.</summary>
    <Theory>
    <MemberData(NameOf(Resolvers))>
    Public Sub Resolver_LoadsAReferencedDllFromAListedFolder(part As String, listFileName As String, simpleName As Boolean)
        Dim name = "batchprobe" & part & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim folder = Path.Combine(mDir, "lib" & part)
        Directory.CreateDirectory(folder)
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(name), AssemblyBuilderAccess.Save, folder)
        ab.DefineDynamicModule(name, name & ".dll").DefineType(name & ".Probe", TypeAttributes.Public).CreateType()
        ab.Save(name & ".dll")
        Dim exeFolder = Path.GetDirectoryName(If(part = "002", GetType(BatchPublishing.frmMain), GetType(clsRun2Core)).Assembly.Location)
        Dim listFile = Path.Combine(exeFolder, listFileName)
        File.WriteAllText(listFile, folder.ToLower() & vbCrLf)
        Try
            If part = "002" Then
                ObraNia.LoadSharedDlls.Patch(AppDomain.CurrentDomain, GetType(BatchPublishing.frmMain).Assembly)
            Else
                Call New ExtensionApplication().Initialize()
            End If

            Dim loaded = Assembly.Load(If(simpleName, name, name & ", Version=0.0.0.0, Culture=neutral, PublicKeyToken=null"))

            Assert.Equal(Path.Combine(folder, name & ".dll"), loaded.Location)
        Finally
            File.Delete(listFile)
        End Try
    End Sub

End Class
