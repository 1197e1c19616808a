Imports System.IO
Imports System.Reflection
Imports AcCoreConsole
Imports BrimeBex
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf.IO
Imports Xunit
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The form's background Publish, the plug-in started in the console as a user starts it. The form writes the lock
''' file with one job per drawing and starts the program from its own folder; the program runs the console per drawing
''' as a separate process, where the engine's activations refuse (it answers each sheet without plotting), writes
''' results.json and removes the lock. Mono: the app folder is relative to the working directory the processes share.
''' </summary>
Public Class BackgroundTests
    Inherits PluginConsoleTest

    Private Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(frmDSTPublish).Assembly.Location)
    Private ReadOnly mStartDir As String = Environment.CurrentDirectory
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "bgtests", Guid.NewGuid().ToString("N"))
    Private ReadOnly mApp As String

    Shared Sub New()
        Toolbox.Commons1.suppressedUI = True
    End Sub

    Public Sub New()
        Directory.CreateDirectory(mDir)
        Environment.CurrentDirectory = mDir
        mApp = Path.GetFullPath(clsRun2Core.GetAppFolderPath())
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Environment.SetEnvironmentVariable("TMPDIR", Nothing)
        Environment.CurrentDirectory = mStartDir
        Directory.Delete(mDir, True)
    End Sub

    Private Function AppFile(name As String) As String
        Return Path.Combine(mApp, name)
    End Function

    ''' <summary>A drawing with two paper-space layouts N-101 and N-102 that plot to PDF.</summary>
    Private Function Dwg(n As String) As String
        Dim plot = "{ ""device"": ""DWG To PDF.pc3"", ""media"": ""ISO_full_bleed_A3_(420.00_x_297.00_MM)"", ""styleSheet"": ""monochrome.ctb"" }"
        Dim p = Path.Combine(mDir, n & ".dwg")
        File.WriteAllText(p, "{ ""layouts"": [ { ""name"": ""Model"", ""modelType"": true }, { ""name"": """ & n & "-101"", ""plot"": " & plot &
            " }, { ""name"": """ & n & "-102"", ""plot"": " & plot & " } ] }")
        Return p
    End Function

    ''' <summary>JTBBATCHPUBLISH in the console on drawing a, b opened too; both added and checked, merged per drawing, in the background, with a LISP file.</summary>
    Private Sub StartAndCheckAll(a As String, b As String)
        Start(a)
        Dim lsp = Path.Combine(mDir, "setup.lsp")
        File.WriteAllText(lsp, "(princ)")
        UI(Sub()
               GetType(frmDSTPublish).GetField("mLispFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, lsp)
               Acad.DocumentManager.Open(b, False)
               C("tsmAddAllCurrentDwgs").PerformClick()
               C("CheckUncheckALLToolStripMenuItem").PerformClick()
               C("txFormula").Text = "[LAYOUT]"
               C("cbOutputFolder").SelectedIndex = 2 ' each drawing's folder
               C("chMergePDF").Checked = True
               C("opCustom").Checked = True
               C("opLayoutsInDwgName").Checked = True
               C("chPublishInBackground").Checked = True
           End Sub)
    End Sub

    ''' <summary>The program, this process's child, waits at its log window for the user: it is ended by its id.</summary>
    Private Shared Sub EndProgram()
        For Each d In Directory.GetDirectories("/proc").Where(Function(x) Path.GetFileName(x).All(AddressOf Char.IsDigit))
            Try
                Dim stat = File.ReadAllText(d & "/stat")
                If stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1) = Process.GetCurrentProcess().Id.ToString() AndAlso
                        File.ReadAllText(d & "/cmdline").Contains(CStr(clsRun2Core.externalappname)) Then Process.GetProcessById(CInt(Path.GetFileName(d))).Kill()
            Catch ex As IOException
            End Try
        Next
    End Sub

    ''' <summary>accoreconsole /i drawing /s script in-process (behind the check): the engine plots the job; the job read back.</summary>
    Private Function Plotted(job As JToken) As JToken
        File.WriteAllText(AppFile("input.json"), job.ToString())
        File.WriteAllText("engine.scr", "(command ""._netload"" """ & Path.Combine(Bin, "FENROTOR Batch Publish 0.dll") & """)" & vbLf & "accoreJTBBATCHPUBLISH" & vbLf)
        HostConsole.Run({"/i", CStr(job("drawingpath")), "/s", "engine.scr"}, TextReader.Null, TextWriter.Null)
        Dim r = JObject.Parse(File.ReadAllText(AppFile("input.json")))
        r("accoreconsole") = "/bin/true" ' the program's console run then leaves input.json as the engine wrote it
        Return r
    End Function

    <Fact>
    Public Sub BackgroundPublish_ProgramFromThePluginFolderRunsTheConsolePerDrawing_WritesResults_RemovesTheLock()
        Dim a = Dwg("A"), b = Dwg("B")
        StartAndCheckAll(a, b)

        Environment.SetEnvironmentVariable("TMPDIR", mDir) ' where the consoles' text window logs go
        UI(Sub() C("cmdPublish").PerformClick())

        ' the program removes the lock, then writes results.json
        Dim jobs = WaitFor(Function() If(File.Exists(AppFile("backgroundprocess.json")), Nothing, JArray.Parse(File.ReadAllText(AppFile("results.json")))), 120)
        EndProgram()
        ' each drawing's console loads the LISP file, then runs the engine's command again
        For Each n In {"A", "B"}
            Dim log = File.ReadAllText(Directory.GetFiles(mDir, n & "_*.log").Single())
            Assert.Matches("Command: \(load ""[^""]+/setup.lsp""\)[^:]+Command: accoreJTBBATCHPUBLISH", log)
        Next
        ' its console script netloads the engine from the program's folder: the plug-in's
        Assert.Contains(Path.Combine(Bin, "FENROTOR Batch Publish 0.dll"), File.ReadAllText(AppFile(Localization.StringTable.GetString63())))
        Assert.Equal({a, b}, jobs.Select(Function(j) CStr(j("drawingpath"))))
        Dim sheets = jobs.SelectMany(Function(j) j("sheets")).ToList()
        Assert.Equal({"1 A-101 A.pdf", "2 A-102 A.pdf", "3 B-101 B.pdf", "4 B-102 B.pdf"},
                     sheets.Select(Function(s) $"{s("ID")} {s("outputfilename")} {s("pdfDestination")}"))
        For Each j In jobs
            Assert.Equal(Path.Combine(Bin, "accoreconsole.exe"), CStr(j("accoreconsole")))
            Assert.Equal(JTokenType.Null, j("errMsg").Type) ' the engine in the console answered
        Next
        ' unactivated there, it refused to plot each sheet
        Assert.All(sheets, Sub(s) Assert.Equal(Resources.StringTable.GetString13(), CStr(s("errMsg"))))

        ' The same jobs plotted by the engine in-process, behind its check (as a passed Plot.Activate leaves it), then merged by the program.
        CloseForm()
        GetType(Plot).GetField("_isActive", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
        File.WriteAllText(AppFile("backgroundprocess.json"), New JArray(jobs.Select(AddressOf Plotted)).ToString())
        Using closer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList().ForEach(Sub(x) x.Close())
            closer.Start()
            Application.Run(New BatchPublishing.frmMain)
        End Using
        For Each n In {"A", "B"}
            Using pdf = PdfReader.Open(Path.Combine(mDir, n & ".pdf"), PdfDocumentOpenMode.ReadOnly)
                Assert.Equal({n & "-101", n & "-102"}, pdf.Outlines.Select(Function(o) o.Title))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ConsoleRunOfADrawing_ScriptSetsSecureLoadNetloadsTheEngineAndRunsItsCommand()
        Dim a = Dwg("A")
        Dim job As New clsRun2Core With {.drawingpath = a, .sheets = New List(Of plotSheet)}
        job.Save2File(AppFile("input.json"))
        Environment.SetEnvironmentVariable("TMPDIR", mDir) ' where the console's text window log goes
        GetType(clsRun2).GetMethod("pRunDwg", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New clsRun2, {a, Path.Combine(Bin, "accoreconsole.exe")})
        Assert.Equal({"secureload 0", "logfileon", "(command ""._netload"" """ & Path.Combine(Bin, "FENROTOR Batch Publish 0.dll") & """)", "accoreJTBBATCHPUBLISH", "(getkword)"},
                     File.ReadAllLines(AppFile("script.scr")))
        Assert.True(CType(clsRun2Core.FromFile(AppFile("input.json")), clsRun2Core).done) ' the engine's command answered the job
    End Sub

    <Fact>
    Public Sub BackgroundPublish_WhileTheLockExists_IsRefusedWithAMessage()
        File.WriteAllText(AppFile("backgroundprocess.json"), "[]")
        StartAndCheckAll(Dwg("A"), Dwg("B"))

        Dim click = Pump().BeginInvoke(New Action(Sub() C("cmdPublish").PerformClick()))
        Dim box = WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso x.Visible))
        Dim text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        UI(Sub() box.Close())
        ' it then opens the app folder for the user: no program here opens folders (none under Xvfb)
        Dim ex = Record.Exception(Sub() Pump().EndInvoke(click))
        Assert.True(ex Is Nothing OrElse TypeOf ex.GetBaseException() Is ComponentModel.Win32Exception, ex?.ToString())

        Assert.Contains("Following file exists: " & Path.Combine(clsRun2Core.GetAppFolderPath(), "backgroundprocess.json"), text)
        Assert.Equal("[]", File.ReadAllText(AppFile("backgroundprocess.json")))
        Assert.False(File.Exists(AppFile("results.json")))
    End Sub
End Class
