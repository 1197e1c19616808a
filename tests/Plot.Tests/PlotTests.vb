Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports BrimeBex
Imports PdfSharp.Pdf.IO
Imports Xunit
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

' One class: the tests share the host's documents and Plot's activation flag, so they run one after another.
Public Class PlotTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, because xUnit builds a new instance per
    ''' test; the drawings and PDFs of one test therefore never meet another's, and Dispose deletes
    ''' the folder with its contents.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "plottest" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The drawing files are this JSON text, written under a .dwg name and opened by the host.
    ''' Model space, layout A-101 with its own Office Printer settings, one paper-space setup and
    ''' one model-space setup give every name and size expected below.
    ''' </summary>
    Private Const Sheets As String = "{""layouts"": [{""name"": ""Model"", ""tabOrder"": 0, ""modelType"": true}," &
        "{""name"": ""A-101"", ""tabOrder"": 1, ""plot"": {""device"": ""Office Printer.pc3"", ""media"": ""A4"", ""styleSheet"": ""acad.ctb""}}]," &
        """pageSetups"": [{""name"": ""PDF A3"", ""modelType"": false, ""device"": ""DWG To PDF.pc3""," &
        """media"": ""ISO_full_bleed_A3_(420.00_x_297.00_MM)"", ""styleSheet"": ""monochrome.ctb""}," &
        "{""name"": ""Model PDF"", ""modelType"": true, ""device"": ""DWG To PDF.pc3""," &
        """media"": ""ISO_full_bleed_A4_(297.00_x_210.00_MM)"", ""styleSheet"": ""monochrome.ctb""}]}"
    ''' <summary>
    ''' This is the same drawing with plotStyleMode 0 put in front of the layouts key. The replace
    ''' matches only the opening of Sheets, so nothing else changes.
    ''' </summary>
    Private Shared ReadOnly NamedStyles As String = Sheets.Replace("{""layouts""", "{""plotStyleMode"": 0, ""layouts""")

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' The flag is set in the constructor, so every test starts activated, since each test has
        ' its own instance.
        Plot._isActive = True ' the state a passed Plot.Activate leaves
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every document a test opened is discarded unsaved, so the next test starts with no
        ' drawings left open by this one.
        For Each d As Document In AcApp.DocumentManager
            d.CloseAndDiscard()
        Next
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Writes the text into this instance's folder and returns the full path. The text defaults to
    ''' Sheets, and the same file names are reused across tests because the folder differs.
    ''' </summary>
    Private Function WriteDrawing(name As String, Optional text As String = Sheets) As String
        Dim p As String = Path.Combine(dir, name)
        File.WriteAllText(p, text)
        Return p
    End Function

    ' Opens the drawing as the host does: it becomes the active document and the working database.
    Private Function OpenDrawing(name As String) As Database
        ' The second argument False opens the document for writing, not read-only, and the
        ' returned Database is what the tests hand to Plot.
        Return AcApp.DocumentManager.Open(WriteDrawing(name), False).Database
    End Function

    Private Shared Function Setup(db As Database, name As String) As PlotSettings
        ' Picks a setup by name from GetPlotSettings, which also returns the layouts as dashed
        ' copies such as -A-101-. First throws when the name is absent, which fails the test.
        Return Plot.GetPlotSettings(db).First(Function(p) p.PlotSettingsName = name)
    End Function

    Private Shared Function Media(device As String, mediaName As String) As PlotSettings
        ' A bare paper-space PlotSettings (False is not model type) gets its device and media only
        ' through the validator, so Plot's helpers are tested apart from any layout.
        Dim ps As New PlotSettings(False)
        PlotSettingsValidator.Current.SetPlotConfigurationName(ps, device, mediaName)
        Return ps
    End Function

    ' RunPlot of layout A-101: the setup as it is, or the layout's own printer settings with another plotter, paper and style.
    <Theory>
    <InlineData("PDF A3", Nothing, Nothing, Nothing, 420, 297)>
    <InlineData("-A-101-", "DWG To PDF.pc3", "ISO full bleed A3 (297.00 x 420.00 MM)", "Grayscale.ctb", 297, 420)>
    Public Sub RunPlot_WritesOnePagePdfOfThePaper(setupName As String, plotter As String, paper As String, ctb As String,
                                                  w As Double, h As Double)
        Dim db As Database = OpenDrawing("sheets.dwg")
        LayoutManager.Current.CurrentLayout = "A-101"
        Dim ps As PlotSettings = Setup(db, setupName)
        ' Only the second row swaps anything. It starts from the layout's Office Printer A4 and
        ' ends on portrait A3 PDF, given by its local name with spaces, hence 297 x 420 below.
        If plotter IsNot Nothing Then Plot.ApplyAlts(ps, plotter, paper, ctb)
        ' The path is given without an extension. RunPlot writes the path it used back into out,
        ' as the next check shows, where out ends in .PDF.
        Dim out As String = Path.Combine(dir, "A-101")
        Dim log As New List(Of String)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' The log is joined into the failure message, so a failed plot reports its steps.
            Assert.True(Plot.RunPlot(ps, out, tr, log), String.Join("|", log))
        End Using
        Assert.Equal(Path.Combine(dir, "A-101.PDF"), out)
        ' The log names the style table used: the setup's monochrome.ctb for the first row and the
        ' swapped-in Grayscale.ctb for the second. Its last entry, plotOK, marks success.
        Assert.Contains("StyleTable=" & If(ctb, "monochrome.ctb"), log)
        Assert.Equal("plotOK", log.Last())
        Assert.False(Plot.PlotIsInProcess())
        ' The PDF is opened for import only, to read the page count and size. Width and height in
        ' millimetres are compared to one decimal place, which checks orientation as well as size.
        Using pdf As PdfSharp.Pdf.PdfDocument = PdfReader.Open(out, PdfDocumentOpenMode.Import)
            Assert.Equal(1, pdf.PageCount)
            Assert.Equal(w, pdf.Pages(0).Width.Millimeter, 1)
            Assert.Equal(h, pdf.Pages(0).Height.Millimeter, 1)
        End Using
    End Sub

    <Fact>
    Public Sub RunPlot_MissingOutputFolder_Fails()
        Dim db As Database = OpenDrawing("sheets.dwg")
        LayoutManager.Current.CurrentLayout = "A-101"
        ' The folder "missing" does not exist. RunPlot must fail without creating it, and its last
        ' log line then starts with the ### marker.
        Dim out As String = Path.Combine(dir, "missing", "A-101")
        Dim log As New List(Of String)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Assert.False(Plot.RunPlot(Setup(db, "PDF A3"), out, tr, log))
        End Using
        Assert.StartsWith("### ", log.Last())
        Assert.False(Directory.Exists(Path.Combine(dir, "missing")))
    End Sub

    ' The active drawing with named plot styles (PSTYLEMODE 0) is STB; with colour-dependent ones it is not.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub IsSTB_ActiveDrawingWithNamedPlotStyles(named As Boolean)
        ' The row picks the drawing text, and IsSTB is asked both without an argument and with the
        ' database; here both refer to the one drawing just opened.
        Dim db As Database = AcApp.DocumentManager.Open(WriteDrawing("sheets.dwg", If(named, NamedStyles, Sheets)), False).Database
        Assert.Equal(named, Plot.IsSTB())
        Assert.Equal(named, Plot.IsSTB(db))
    End Sub

    <Fact>
    Public Sub GetPlotSettings_ModelFirst_LayoutsAsDashedCopies()
        Dim db As Database = OpenDrawing("sheets.dwg")
        ' Model-space setups come first, then the model layout copy, then paper-space setups and
        ' the copy of layout A-101. Each layout appears as its name between dashes.
        Assert.Equal({"Model PDF", "-Model-", "PDF A3", "-A-101-"}, Plot.GetPlotSettings(db).Select(Function(p) p.PlotSettingsName))
        ' With nolayouts the dashed layout copies drop out, leaving only the named paper-space
        ' setup.
        Assert.Equal({"PDF A3"}, Plot.GetPlotSettings(db, nolayouts:=True).Where(Function(p) Not p.ModelType).Select(Function(p) p.PlotSettingsName))
    End Sub

    <Fact>
    Public Sub GetPapersizes_CanonicalAndLocalNamesOfTheDevice()
        ' The opened drawing is not used further; opening it only gives the host an active drawing
        ' while papers are listed.
        OpenDrawing("sheets.dwg")
        Dim locals As List(Of String) = Nothing
        ' The call fills locals with the display names, index for index with the canonical list,
        ' so the two counts match.
        Dim canonical As List(Of String) = Plot.GetPapersizes("DWG To PDF.pc3", locals)
        Assert.Equal(canonical.Count, locals.Count)
        ' A canonical name maps to its local name by the shared index; for the PDF device the
        ' underscores become spaces.
        Assert.Equal("ISO full bleed A3 (420.00 x 297.00 MM)", locals(canonical.IndexOf("ISO_full_bleed_A3_(420.00_x_297.00_MM)")))
        ' For the printer the canonical names are plain: A4, A3, Letter.
        Assert.Equal({"A4", "A3", "Letter"}, Plot.GetPapersizes("Office Printer.pc3", locals))
    End Sub

    ' Same name on the device, the other orientation of the same size, the same size under another name, nothing within a quarter diagonal.
    <Theory>
    <InlineData("DWG To PDF.pc3", "ISO_full_bleed_A3_(420.00_x_297.00_MM)", "DWG To PDF.pc3", "ISO_full_bleed_A3_(420.00_x_297.00_MM)")>
    <InlineData("DWG To PDF.pc3", "ISO_full_bleed_A3_(420.00_x_297.00_MM)", "Office Printer.pc3", "A3")>
    <InlineData("Office Printer.pc3", "Letter", "DWG To PDF.pc3", "ANSI_A_(8.50_x_11.00_Inches)")>
    <InlineData("DWG To PDF.pc3", "ISO_full_bleed_A0_(1189.00_x_841.00_MM)", "Office Printer.pc3", Nothing)>
    Public Sub FindSimilarPapersizes_NearestMedia(device As String, mediaName As String, target As String, expected As String)
        ' The rows follow the comment above. The same device keeps the name, the printer's A3
        ' matches the PDF's landscape A3, ANSI A matches Letter, and A0 finds no printer paper, so
        ' the result is Nothing.
        Assert.Equal(expected, Plot.FindSimilarPapersizes(Media(device, mediaName), target))
    End Sub

    <Theory>
    <InlineData("DWG To PDF.pc3", True)>
    <InlineData("Office Printer.pc3", False)>
    Public Sub IsPlotToFile_PdfMustPlotToFile_PrinterPlotsToPort(device As String, expected As Boolean)
        ' Media is Nothing, so only the device can decide the answer.
        Assert.Equal(expected, Plot.IsPlotToFile(Media(device, Nothing)))
    End Sub

    ' A landscape window on portrait paper is turned a quarter; on landscape paper it stays. Either way it plots landscape.
    <Theory>
    <InlineData("Office Printer.pc3", "A4", PlotRotation.Degrees090)>
    <InlineData("DWG To PDF.pc3", "ISO_full_bleed_A4_(297.00_x_210.00_MM)", PlotRotation.Degrees000)>
    Public Sub SetAutoOrientation_TurnsWhenWindowAndPaperDiffer(device As String, paper As String, expected As PlotRotation)
        Dim ps As PlotSettings = Media(device, paper)
        ' The window is 400 x 200, twice as wide as high, so it is landscape.
        PlotSettingsValidator.Current.SetPlotWindowArea(ps, New Extents2d(New Point2d(0, 0), New Point2d(400, 200)))
        Plot.SetAutoOrientation(ps)
        ' Office Printer A4 is portrait paper, so the window gets a 90-degree turn. The PDF A4 is
        ' 297 x 210, already landscape, so it stays at 0.
        Assert.Equal(expected, ps.PlotRotation)
        Assert.False(Plot.OriPortrait(ps))
    End Sub

    ' The picker reads a drawing that is not the active one (a side database), the host's active drawing being another.
    <Fact>
    Public Sub PlotSettingUI_PickSetupThenPlotter_GivesSetupWithAlternatives()
        OpenDrawing("host.dwg")
        Dim setups As New ComboBox, styles As New ComboBox, papers As New ComboBox, plotters As New ComboBox, info As New Label
        Using ui As New PlotSettingUI(setups, info, styles, papers, plotters)
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            ' The list starts with the "As the current layout" entry, and a ------ line separates
            ' the model-space entries from the paper-space ones. Otherwise the order is that of
            ' GetPlotSettings.
            Assert.Equal({"As the current layout", "Model PDF", "-Model-", "------", "PDF A3", "-A-101-"}, setups.Items.Cast(Of String)())

            setups.SelectedItem = "PDF A3"
            ' Picking a setup fills the plotter, paper and style boxes from it. The paper shows
            ' its local name, and the label puts the three on separate lines.
            Assert.Equal("DWG To PDF.pc3", plotters.SelectedItem)
            Assert.Equal("ISO full bleed A3 (420.00 x 297.00 MM)", papers.SelectedItem)
            Assert.Equal("monochrome.ctb", styles.SelectedItem)
            Assert.Equal("Plotter: DWG To PDF.pc3" & Environment.NewLine & "Plotsetting paper size: ISO full bleed A3 (420.00 x 297.00 MM)" &
                         Environment.NewLine & "Style sheet: monochrome.ctb", info.Text)

            plotters.SelectedItem = "Office Printer.pc3"
            ' A new plotter reloads the paper list for that device behind an "As the printer"
            ' entry and selects the printer's match for the setup's A3.
            Assert.Equal({"As the printer", "A4", "A3", "Letter"}, papers.Items.Cast(Of String)())
            Assert.Equal("A3", papers.SelectedItem)
            styles.SelectedItem = "acad.ctb"

            Dim ps As PlotSettings = ui.SelectedPlotSetting(True)
            Assert.Equal({"Office Printer.pc3", "A3", "acad.ctb"}, {ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet})
            Assert.Equal(PlotRotation.Degrees090, ps.PlotRotation) ' landscape A3 setup onto portrait A3 paper
        End Using
    End Sub

    ' Plotter and style names shown without extensions: an STB drawing, then a CTB one; the picked plotter, its paper and style apply.
    <Fact>
    Public Sub PlotSettingUI_ExtensionsDropped_PickedPlotterAndStyleApply()
        OpenDrawing("host.dwg")
        Dim setups As New ComboBox, styles As New ComboBox, papers As New ComboBox, plotters As New ComboBox
        Using ui As New PlotSettingUI(setups, New Label, styles, papers, plotters)
            ' Both flags are set before LoadDrawing, so the lists are filled with the suffixes
            ' already dropped.
            ui.drop_pc3_in_plottername = True
            ui.drop_ctb_in_stylename = True
            Assert.True(ui.LoadDrawing(WriteDrawing("named.dwg", NamedStyles)))
            ' The style list is rebuilt on each load: the named-styles drawing gives two entries,
            ' the colour-dependent one three.
            Assert.Equal({"As the last saved style", "acad", "monochrome"}, styles.Items.Cast(Of String)())
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            Assert.Equal({"As the last saved style", "monochrome", "acad", "Grayscale"}, styles.Items.Cast(Of String)())

            setups.SelectedItem = "PDF A3"
            Assert.Equal("DWG To PDF", plotters.SelectedItem)
            plotters.SelectedItem = "Office Printer"
            Assert.Equal("A3", papers.SelectedItem)
            styles.SelectedItem = "acad"
            ' The boxes hold short names, yet the returned setting carries the full file names
            ' Office Printer.pc3 and acad.ctb.
            Dim ps As PlotSettings = ui.SelectedPlotSetting(True)
            Assert.Equal({"Office Printer.pc3", "A3", "acad.ctb"}, {ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet})
        End Using
    End Sub

    ' A drawing open in the host is read through its document, which is unlocked again afterwards.
    <Fact>
    Public Sub PlotSettingUI_LoadDrawingOpenInHost_UnlocksTheDocument()
        ' The drawing is opened as a host document first, and LoadDrawing is given that document's
        ' name.
        Dim doc As Document = AcApp.DocumentManager.Open(WriteDrawing("sheets.dwg"), False)
        Using ui As New PlotSettingUI(New ComboBox, New Label, New ComboBox, New ComboBox, New ComboBox)
            Assert.True(ui.LoadDrawing(doc.Name))
        End Using
        ' The lock mode is read after the picker has been disposed.
        Assert.Equal(DocumentLockMode.NotLocked, doc.LockMode())
    End Sub

    <Fact>
    Public Sub PlotSettingUI2_PlotterAsTopValue_IsSelected()
        OpenDrawing("host.dwg")
        Dim plotters As New ComboBox
        Using ui As New PlotSettingUI2(New ComboBox, New Label, New ComboBox, New ComboBox, plotters)
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            ' The value becomes the bracketed first item of the box, while the plain entry is what
            ' gets selected.
            ui.TopValueUpdateFromSelection("Office Printer.pc3", plotters)
            Assert.Equal("[Office Printer.pc3]", plotters.Items(0))
            Assert.Equal("Office Printer.pc3", plotters.SelectedItem)
        End Using
    End Sub

    ' Turned to the other orientation, a setup at 180 degrees goes to 270, as one at 0 goes to 90.
    <Fact>
    Public Sub PlotSettingUI2_OtherOrientation_HalfTurnBecomesThreeQuarters()
        OpenDrawing("host.dwg")
        Dim setups As New ComboBox
        Using ui As New PlotSettingUI2(setups, New Label, New ComboBox, New ComboBox, New ComboBox)
            ' The replace adds rotation 2 to the PDF A3 setup only; 2 is Degrees180 in
            ' PlotRotation.
            Assert.True(ui.LoadDrawing(WriteDrawing("turned.dwg", Sheets.Replace("""PDF A3"",", """PDF A3"", ""rotation"": 2,"))))
            setups.SelectedItem = "PDF A3"
            ' The PDF A3 setup is landscape, so asking for portrait turns it a further quarter:
            ' 180 + 90 = 270.
            ui.OriPortrait = True
            Assert.Equal(PlotRotation.Degrees270, ui.SelectedPlotSetting(True).PlotRotation)
        End Using
    End Sub
End Class
