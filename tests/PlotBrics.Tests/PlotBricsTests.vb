Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex
Imports Xunit
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class PlotBricsTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "plotbrics" & Guid.NewGuid().ToString("N"))

    Private Const Sheets As String = "{""layouts"": [{""name"": ""Model"", ""tabOrder"": 0, ""modelType"": true}," &
        "{""name"": ""A-101"", ""tabOrder"": 1, ""plot"": {""device"": ""Office Printer.pc3"", ""media"": ""A4"", ""styleSheet"": ""acad.ctb"", ""rotation"": 2}}]," &
        """pageSetups"": [{""name"": ""PDF A3"", ""modelType"": false, ""device"": ""DWG To PDF.pc3""," &
        """media"": ""ISO_full_bleed_A3_(420.00_x_297.00_MM)"", ""styleSheet"": ""monochrome.ctb""}]}"

    Public Sub New()
        Directory.CreateDirectory(dir)
        Plot.IsActivated = True ' the state a passed Plot.Activate leaves
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d As Document In AcApp.DocumentManager
            d.CloseAndDiscard()
        Next
        Directory.Delete(dir, True)
    End Sub

    Private Function WriteDrawing(name As String, Optional plotStyleMode As Integer = 1) As String
        Dim p As String = Path.Combine(dir, name)
        File.WriteAllText(p, Sheets.Insert(1, """plotStyleMode"": " & plotStyleMode & ", "))
        Return p
    End Function

    ' The host's active drawing is another one; the picker reads the drawing as a side database.
    <Fact>
    Public Sub PlotSettingUI_PickSetupThenPlotter_GivesSetupWithAlternatives()
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), False)
        Dim setups As New ComboBox, styles As New ComboBox, papers As New ComboBox, plotters As New ComboBox, info As New Label
        Using ui As New PlotSettingUI(setups, info, styles, papers, plotters)
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            Assert.Equal(5, setups.Items.Count) ' top entry, the model layout, separator, PDF A3, layout A-101

            setups.SelectedItem = "PDF A3"
            Assert.Equal("DWG To PDF.pc3", plotters.SelectedItem)
            Assert.Equal("ISO_full_bleed_A3_(420.00_x_297.00_MM)", papers.SelectedItem)
            Assert.Equal("monochrome.ctb", styles.SelectedItem)
            Assert.Contains("DWG To PDF.pc3", info.Text)
            Assert.DoesNotContain("acad.stb", styles.Items.Cast(Of String)())

            plotters.SelectedItem = "Office Printer.pc3"
            Assert.Equal({"A4", "A3", "Letter"}, papers.Items.Cast(Of String)().Skip(1))
            Assert.Equal("A3", papers.SelectedItem)
            styles.SelectedItem = "acad.ctb"

            Dim ps As PlotSettings = ui.SelectedPlotSetting(True)
            Assert.Equal({"Office Printer.pc3", "A3", "acad.ctb"}, {ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet})
            Assert.Equal(PlotRotation.Degrees090, ps.PlotRotation)

            setups.SelectedIndex = 0 ' the top entry stays chosen: no setting
            Assert.Equal(0, setups.SelectedIndex)
            Assert.Null(ui.SelectedPlotSetting())
        End Using
    End Sub

    ' Names shown without suffix: a CTB drawing after an STB one lists CTB styles; the plotter picked gets a paper like the one before; both apply by full name.
    <Fact>
    Public Sub PlotSettingUI_SuffixesDropped_FullNamesApplied()
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), False)
        Dim setups As New ComboBox, styles As New ComboBox, papers As New ComboBox, plotters As New ComboBox, info As New Label
        Using ui As New PlotSettingUI(setups, info, styles, papers, plotters) With {.drop_pc3_in_plottername = True, .drop_ctb_in_stylename = True}
            Assert.True(ui.LoadDrawing(WriteDrawing("named.dwg", 0)))
            Assert.Equal({"acad", "monochrome"}, styles.Items.Cast(Of String)().Skip(1))
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            Assert.Equal({"monochrome", "acad", "Grayscale"}, styles.Items.Cast(Of String)().Skip(1))

            setups.SelectedItem = "PDF A3"
            Assert.Equal("DWG To PDF", plotters.SelectedItem)
            Assert.Equal("monochrome", styles.SelectedItem)
            plotters.SelectedItem = "Office Printer"
            Assert.Equal("A3", papers.SelectedItem)
            styles.SelectedItem = "acad"
            Dim ps As PlotSettings = ui.SelectedPlotSetting(True)
            Assert.Equal({"Office Printer.pc3", "A3", "acad.ctb"}, {ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet})
        End Using
    End Sub

    ' Layout A-101 plots A4 portrait turned 180 degrees: forced to landscape it turns to 270. A plotter named for the top row is selected.
    <Fact>
    Public Sub PlotSettingUI2_ForcedLandscape_TopValuePlotter()
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), False)
        Dim setups As New ComboBox, styles As New ComboBox, papers As New ComboBox, plotters As New ComboBox, info As New Label
        Using ui As New PlotSettingUI2(setups, info, styles, papers, plotters) With {.OriPortrait = False}
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")))
            setups.SelectedIndex = 4 ' layout A-101
            Assert.Equal("Office Printer.pc3", plotters.SelectedItem)
            Assert.Equal(PlotRotation.Degrees270, ui.SelectedPlotSetting(True).PlotRotation)

            ui.TopValueUpdateFromSelection("DWG To PDF.pc3", plotters)
            Assert.Equal("DWG To PDF.pc3", plotters.SelectedItem)
        End Using
    End Sub

    ' A4 portrait set to another plotter's landscape A4 is turned a quarter.
    <Fact>
    Public Sub ApplyAlts_PaperTurnsLandscape_PlotTurnsQuarter()
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), False)
        Dim ps As New PlotSettings(False)
        PlotSettingsValidator.Current.SetPlotConfigurationName(ps, "Office Printer.pc3", "A4")
        Plot.ApplyAlts(ps, "DWG To PDF.pc3", "ISO_full_bleed_A4_(297.00_x_210.00_MM)")
        Assert.Equal(PlotRotation.Degrees090, ps.PlotRotation)
    End Sub

    ' Layout A-101's paper is one its printer lacks, with nothing of a similar size: the plot goes ahead on the paper the host matches, and then ends.
    <Fact>
    Public Sub RunPlot_PaperNotOnPrinter_Plots()
        Dim p As String = WriteDrawing("sheets.dwg")
        File.WriteAllText(p, File.ReadAllText(p).Replace("""media"": ""A4""", """media"": ""ISO_full_bleed_A0_(1189.00_x_841.00_MM)"""))
        Dim db As Database = AcApp.DocumentManager.Open(p, False).Database
        LayoutManager.Current.CurrentLayout = "A-101"
        Dim ps As PlotSettings = Plot.GetPlotSettings(db).First(Function(s) s.PlotConfigurationName = "Office Printer.pc3")
        Dim log As New List(Of String)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Assert.True(Plot.RunPlot(ps, Path.Combine(dir, "A-101"), tr, log), String.Join("|", log))
        End Using
        Assert.False(Plot.PlotIsInProcess())
    End Sub
End Class
