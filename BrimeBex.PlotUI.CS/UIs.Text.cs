/*
 * Holds the fixed strings that PlotSettingUI shows in its combo boxes and info label: list
 * separators, selection brackets, "---" for undefined results, error texts, label prefixes and the
 * top "As ..." entries.
 */
namespace BrimeBex
{
    // The texts of PlotSettingUI: the same as the VB PlotSettingUI's literals at the same places (BrimeBex.Plot/PlotSettingUI.vb).
    public partial class PlotSettingUI
    {
        internal const string Text_Dot = ".";
        /// <summary>
        /// The tests expect plotter names shown without this extension when drop_pc3_in_plottername
        /// is set, while the returned PlotSettings still carries the full name with ".pc3".
        /// </summary>
        internal const string Extension_pc3 = ".pc3";
        /// <summary>
        /// The tests expect this six-dash entry in the page setup list between "-Model-" and the
        /// page setups.
        /// </summary>
        internal const string Extension_Seperator = "------";
        internal const string Extension_LayoutListSeperator1 = "-----";
        /// <summary>
        /// The tests expect a top plotter entry of "[Office Printer.pc3]", which is the form these
        /// two strings give when wrapped around a plotter name.
        /// </summary>
        internal const string Extension_SelectionPrefix = "[";
        internal const string Extension_SelectionSuffix = "]";
        // The VB PlotSettingUI has "---" at the label, paper and similar-size places (PlotSettingUI.vb:169, 253, 288-302, 345-412)
        // and "" only at LoadDrawing's clear path and SaveToText (:104, :593).
        internal const string Extension_Result_Undefined = "---";
        internal const string Extension_Disposed = "Class already DISPOSED";
        internal const string Extension_ErrorLoading = "Not able to open drawing file: ";
        internal const string Extension_ErrorMessage = "ERROR: ";
        internal const string Extension_RetryOpenDWG = "Not able to open drawing file!";
        internal const string Extension_ErrorAddingToPageSetupCombo = "Error reading database..";
        internal const string Extension_Error = "Failed to retrieve supported paper sizes: ";
        internal const string Extension_ErrorProcessingAlternatives = "PlotSettingUI. ApplyAlts fail";
        /// <summary>
        /// This has the same text as Extension_NoPlotsettingSelected, but the two are separate
        /// constants, so editing one leaves the other as it was.
        /// </summary>
        internal const string Extension_NoSelection = "No plot setting is selected";
        internal const string Extension_NoPlotsettingSelected = "No plot setting is selected";
        /// <summary>
        /// The tests expect the info label to join the "Plotter: ", "Plotsetting paper size: " and
        /// "Style sheet: " lines with Environment.NewLine.
        /// </summary>
        internal const string Extension_Plotter = "Plotter: ";
        internal const string Extension_PlotterDoesntExist = " Missing plotter! ";
        internal const string Extension_CanonicalMedia = "Plotsetting paper size: ";
        internal const string Extension_PlotterPapersizeDoesntExist = "Paper: ";
        internal const string Extension_Papersize_TryAltering = "No similar size available";
        internal const string Extension_Papersize_AlternateTryToEnter = "Similar size is [SELECTED!]";
        /// <summary>
        /// This has the same text as Extension_StyleSheet.
        /// </summary>
        internal const string Extension_PlotStyle = "Style sheet: ";
        internal const string Extension_StyleSheet = "Style sheet: ";
        internal const string Extension_Papersize = "Plot Paper Size: ";
        internal const string Extension_MappingValues = "STB_CTB";
        internal const string Extension_PlotToToFile = "Plot To File: ";
        internal const string Extension_ModelType = "ModelType: ";
        /// <summary>
        /// The tests expect each "As ..." text as item 0 of its combo box: "As the current layout"
        /// for setups, "As the printer" for papers and "As the last saved style" for styles.
        /// </summary>
        internal const string Extension_PleaseSelect_Plotter = "As the last saved Plotter";
        internal const string Extension_PleaseSelect_PageSetup = "As the current layout";
        internal const string Extension_PleaseSelect_Papersize = "As the printer";
        internal const string Extension_PleaseSelect_Ctb = "As the last saved style";
    }
}
