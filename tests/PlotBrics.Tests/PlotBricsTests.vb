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
        "{""name"": ""A-101"", ""tabOrder"": 1, ""plot"": {""device"": ""Office Printer.pc3"", ""media"": ""A4"", ""styleSheet"": ""acad.ctb""}}]," &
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

    Private Function WriteDrawing(name As String) As String
        Dim p As String = Path.Combine(dir, name)
        File.WriteAllText(p, Sheets)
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
End Class
