/*
 * xUnit tests that drive PlotSettingUI and PlotSettingUI2 through real WinForms combo boxes and a
 * label. Each test opens a host document, writes the Sheets text or a variant of it into a second
 * .dwg file, and passes that file to LoadDrawing. It then sets SelectedItem on the combo boxes and
 * checks the cascaded selections and the PlotSettings returned by SelectedPlotSetting(true). The
 * constructor creates a per-instance temp folder and sets the Plot active flag through the plot006
 * alias. Dispose closes every document and deletes the folder.
 */
extern alias plot006;
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using BrimeBex;
using Xunit;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

public class PlotSettingUITests : IDisposable
{
    /// <summary>
    /// xUnit creates a new class instance for each test, and the "N" Guid format adds 32 hex digits
    /// with no hyphens, so each test gets its own folder.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "plotuics" + Guid.NewGuid().ToString("N"));

    /// <summary>
    /// Gives one model layout, one paper layout (A-101) with plot data, and one page setup (PDF
    /// A3). The tests expect layouts listed in dashes, as "-Model-" and "-A-101-", and underscores
    /// in the media name shown as spaces, as "ISO full bleed A3 (420.00 x 297.00 MM)".
    /// </summary>
    const string Sheets = @"{""layouts"": [{""name"": ""Model"", ""tabOrder"": 0, ""modelType"": true},
        {""name"": ""A-101"", ""tabOrder"": 1, ""plot"": {""device"": ""Office Printer.pc3"", ""media"": ""A4"", ""styleSheet"": ""acad.ctb""}}],
        ""pageSetups"": [{""name"": ""PDF A3"", ""modelType"": false, ""device"": ""DWG To PDF.pc3"",
        ""media"": ""ISO_full_bleed_A3_(420.00_x_297.00_MM)"", ""styleSheet"": ""monochrome.ctb""}]}";

    public PlotSettingUITests()
    {
        Directory.CreateDirectory(dir);
        plot006::BrimeBex.Plot._isActive = true; // the state a passed Plot.Activate leaves
    }

    public void Dispose()
    {
        // This runs before the folder delete, so documents opened from the folder are closed
        // without saving first.
        foreach (Document d in AcApp.DocumentManager) d.CloseAndDiscard();
        Directory.Delete(dir, true);
    }

    /// <summary>
    /// This returns the full path inside dir and overwrites any file of the same name; the text
    /// defaults to Sheets.
    /// </summary>
    string WriteDrawing(string name, string text = Sheets)
    {
        string p = Path.Combine(dir, name);
        File.WriteAllText(p, text);
        return p;
    }

    // The host's active drawing is another one; the picker reads the drawing as a side database.
    [Fact]
    public void PlotSettingUI_PickSetupThenPlotter_GivesSetupWithAlternatives()
    {
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), false);
        ComboBox setups = new ComboBox(), styles = new ComboBox(), papers = new ComboBox(), plotters = new ComboBox();
        Label info = new Label();
        using (var ui = new PlotSettingUI(setups, info, styles, papers, plotters))
        {
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")));
            Assert.Equal(new[] { "As the current layout", "-Model-", "------", "PDF A3", "-A-101-" }, setups.Items.Cast<string>());

            // Choosing the page setup is expected to fill the plotter, paper and style boxes from
            // that setup and to rewrite the info label.
            setups.SelectedItem = "PDF A3";
            Assert.Equal("DWG To PDF.pc3", plotters.SelectedItem);
            Assert.Equal("ISO full bleed A3 (420.00 x 297.00 MM)", papers.SelectedItem);
            Assert.Equal("monochrome.ctb", styles.SelectedItem);
            Assert.Equal("Plotter: DWG To PDF.pc3" + Environment.NewLine + "Plotsetting paper size: ISO full bleed A3 (420.00 x 297.00 MM)" +
                         Environment.NewLine + "Style sheet: monochrome.ctb", info.Text);

            // The new plotter's paper list replaces the old one under "As the printer". A3 is
            // expected to be picked as the match for the setup's 420 x 297 mm A3 paper.
            plotters.SelectedItem = "Office Printer.pc3";
            Assert.Equal(new[] { "As the printer", "A4", "A3", "Letter" }, papers.Items.Cast<string>());
            Assert.Equal("A3", papers.SelectedItem);
            styles.SelectedItem = "acad.ctb";

            PlotSettings ps = ui.SelectedPlotSetting(true);
            Assert.Equal(new[] { "Office Printer.pc3", "A3", "acad.ctb" }, new[] { ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet });
            Assert.Equal(PlotRotation.Degrees090, ps.PlotRotation);
        }
    }

    // Plotter and style names shown without extensions: an STB drawing, then a CTB one; the picked plotter, its paper and style apply.
    [Fact]
    public void PlotSettingUI_ExtensionsDropped_PickedPlotterAndStyleApply()
    {
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), false);
        ComboBox setups = new ComboBox(), styles = new ComboBox(), papers = new ComboBox(), plotters = new ComboBox();
        using (var ui = new PlotSettingUI(setups, new Label(), styles, papers, plotters))
        {
            ui.drop_pc3_in_plottername = true;
            ui.drop_ctb_in_stylename = true;
            // Inserting "plotStyleMode": 0 ahead of "layouts" makes the named-style drawing. Its
            // style list is acad and monochrome.
            Assert.True(ui.LoadDrawing(WriteDrawing("named.dwg", Sheets.Replace("{\"layouts\"", "{\"plotStyleMode\": 0, \"layouts\""))));
            Assert.Equal(new[] { "As the last saved style", "acad", "monochrome" }, styles.Items.Cast<string>());
            // Loading the second drawing is expected to replace the style list rather than append
            // to it.
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")));
            Assert.Equal(new[] { "As the last saved style", "monochrome", "acad", "Grayscale" }, styles.Items.Cast<string>());

            setups.SelectedItem = "PDF A3";
            Assert.Equal("DWG To PDF", plotters.SelectedItem);
            plotters.SelectedItem = "Office Printer";
            Assert.Equal("A3", papers.SelectedItem);
            styles.SelectedItem = "acad";
            PlotSettings ps = ui.SelectedPlotSetting(true);
            // Even with extensions hidden in the boxes, the returned settings carry the full
            // ".pc3" and ".ctb" names.
            Assert.Equal(new[] { "Office Printer.pc3", "A3", "acad.ctb" }, new[] { ps.PlotConfigurationName, ps.CanonicalMediaName, ps.CurrentStyleSheet });
        }
    }

    [Fact]
    public void PlotSettingUI2_PlotterAsTopValue_IsSelected()
    {
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), false);
        ComboBox plotters = new ComboBox();
        using (var ui = new PlotSettingUI2(new ComboBox(), new Label(), new ComboBox(), new ComboBox(), plotters))
        {
            Assert.True(ui.LoadDrawing(WriteDrawing("sheets.dwg")));
            // The value is expected to go in as item 0 wrapped in brackets, while the plain
            // plotter name stays the selected item.
            ui.TopValueUpdateFromSelection("Office Printer.pc3", plotters);
            Assert.Equal("[Office Printer.pc3]", plotters.Items[0]);
            Assert.Equal("Office Printer.pc3", plotters.SelectedItem);
        }
    }

    // Turned to the other orientation, a setup at 180 degrees goes to 270, as one at 0 goes to 90.
    [Fact]
    public void PlotSettingUI2_OtherOrientation_HalfTurnBecomesThreeQuarters()
    {
        AcApp.DocumentManager.Open(WriteDrawing("host.dwg"), false);
        ComboBox setups = new ComboBox();
        using (var ui = new PlotSettingUI2(setups, new Label(), new ComboBox(), new ComboBox(), new ComboBox()))
        {
            // The Replace target "\"PDF A3\"," occurs once in Sheets, so only the page setup gets
            // "rotation": 2.
            Assert.True(ui.LoadDrawing(WriteDrawing("turned.dwg", Sheets.Replace("\"PDF A3\",", "\"PDF A3\", \"rotation\": 2,"))));
            setups.SelectedItem = "PDF A3";
            ui.OriPortrait = true;
            Assert.Equal(PlotRotation.Degrees270, ui.SelectedPlotSetting(true).PlotRotation);
        }
    }
}
