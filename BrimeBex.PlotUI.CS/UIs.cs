using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Forms;

namespace BrimeBex
{
    /// <summary>
    /// ComboBox UI components that display PlotSettings.
    /// PlotInfo (Lable): displays the selected PlotSetting information.
    /// comboPageSetups: displays all the plotsettings in a dwg
    /// comboPlotters: displays all the plotters on a database machine
    /// comboPaperSizes: displays all the possible papersize of selectedplotter 
    /// comboCtbs: displays all the ctb or stb files
    /// </summary>

    #region
    // Indentifier   ComboBox                        Data source                     Displaying 
    // cbPageSetups  ComboBox                        db PlotSettings                 name
    // cbPlotters    ComboBox                        PlotSettingsValidator machine   plottername
    // cbPaperSizes  ComboBox                        cbPlotters.SelectedItem         displayLocalSize
    // cbCtbs        ComboBox no local/canonical     pdmp.GetPlotStyleNames          stylename in file
    // PlotInfo      list info of selected plotsetting    
    // call LoadDatabase(db) to load initial values into ComboBoxes
    // call SelectedPlotSetting() to retrieve PlotSetting from selected ComboBoxes
    // leaves Paper Unit and orientation untouched

    #endregion
    /// <summary>
    /// SelectedPlotSetting(bool ApplyAlternatives = false);  //ApplyAlternatives applies alterative settings: 
    /// support selection of a plotter/ Paper size/ ctbs from comboplotter ctbs papersize
    /// </summary>
    /// <remarks></remarks>
    public partial class PlotSettingUI : IDisposable
    {
        public ComboBox cbPageSetups;
        // to display Layout information
        System.Windows.Forms.Label plotInfo;
        public ComboBox cbPlotters;
        int comboPlottersstoredindex;
        // the ctb or stb 
        public ComboBox cbCtbs;
        // the list of selectable paper sizes for the plotter
        public ComboBox cbPaperSizes;
        public List<PlotSettings> mPlots = null;
        public StringCollection plotternames = null;
        public bool NoLayoutAsPlotSettings = false;

        public delegate void GetPapersizes_Event(String PlotterName, ref List<string> localPaperSizes, ref List<string> Papersizes);
        public event GetPapersizes_Event GetPaperSizes;

        public delegate void ComboPapersItemsChanged();
        public event ComboPapersItemsChanged ComboPaperSizesNewlyPopulated;

        bool m_disposed;
        bool m_stbList;

        public bool PageSetupForModel = true;
        public bool PageSetupForLayout = true;
        public static string defaultTopValue = null;
        private string UI_topvalue_Plotter = null;
        private string UI_topvalue_Papersize = null;
        private string UI_topvalue_Ctb = null;
        private string UI_topvalue_PageSetup = null;

        public List<string> validStyleNameWildcards;
        public List<string> validPaperSizeWildcards;
        public List<string> validPlotterNameWildcards;
        public bool drop_pc3_in_plottername = false;
        public bool drop_ctb_in_stylename = false;

        /// <summary>
        /// Create a UI for plotsetting editing.
        /// </summary>
        /// <param name="icbPageSetup">null then compoment is created</param>
        /// <param name="iPlotInfo">null then compoment is created</param>
        /// <param name="icbStyles">null then compoment is created</param>
        /// <param name="icbPapers">null then compoment is created</param>
        /// <param name="icbPlotters">null then compoment is created</param>
        public PlotSettingUI(ComboBox icbPageSetup, Label iPlotInfo, ComboBox icbStyles, ComboBox icbPapers, ComboBox icbPlotters = null)
        {
            this.cbPageSetups = icbPageSetup;
            this.plotInfo = iPlotInfo;
            this.cbCtbs = icbStyles;
            this.cbPaperSizes = icbPapers;
            this.cbPlotters = icbPlotters;
            if (cbCtbs == null) cbCtbs = new ComboBox();
            if (cbPageSetups == null) cbPageSetups = new ComboBox();
            if (cbPaperSizes == null) cbPaperSizes = new ComboBox();
            if (cbPlotters == null) cbPlotters = new ComboBox();
            if (plotInfo == null) plotInfo = new Label();
            cbPaperSizes.DropDownStyle = ComboBoxStyle.DropDownList;
            cbPlotters.DropDownStyle = ComboBoxStyle.DropDownList;
            cbCtbs.DropDownStyle = ComboBoxStyle.DropDownList;
            cbPageSetups.DropDownStyle = ComboBoxStyle.DropDownList;
            cbPageSetups.SelectedIndexChanged += cbPageSetups_SelectedIndexChanged;
            cbPaperSizes.SelectedIndexChanged += cbPaperSizes_SelectedIndexChanged;
            cbPlotters.SelectedIndexChanged += cbPlotters_SelectedIndexChanged;
            cbCtbs.SelectedIndexChanged += cbCtbs_SelectedIndexChanged;

            try
            {
                SetSTB_CTB(false);
            }
            catch { };
        }

        public void SetSTB_CTB(bool stbflag)
        {
            if (cbCtbs.Items.Count >= 2)
            {
                if (m_stbList == stbflag) return;
            }
            string[] ctbs = Plot.GetPlotStyleNames(stbflag);
            cbCtbs.Items.Clear();
            set_UI_topvalue_Ctb();
            foreach (String s in ctbs)
            {
                if (SelectableStylename_Check(s))
                {
                    if (s.Contains(Text_Dot) && drop_ctb_in_stylename)
                        cbCtbs.Items.Add(s.Substring(0, s.IndexOf(Text_Dot)));
                    else
                        cbCtbs.Items.Add(s);
                }
            }
            m_stbList = stbflag;
            cbCtbs.SelectedIndex = 0;
        }


        /// <summary>
        /// Opens dwg as hidden database if exists
        /// else leaves everything untouched
        /// </summary>
        /// <param name="dwgpath"></param>
        public bool LoadDrawing(String dwgpath)
        {
            if (Disposed) throw new Exception(Extension_Disposed);
            if (dwgpath == Extension_Result_Undefined)
            {
                mPlots = new List<PlotSettings>();
                FillComboBoxes();
                return false;
            }
            Document doc = null;
            Database OtherDatabase_IndependentInstance;
            try
            {
                OtherDatabase_IndependentInstance = Commons1.OpenDwgAsHiddenDatabase(dwgpath, ref doc);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show($"{Extension_ErrorLoading}{dwgpath}{Environment.NewLine}{Extension_ErrorMessage}{ex.Message}", Extension_RetryOpenDWG);
                LoadDatabase(null);
                return false;
            }

            DocumentLock docLock = null;
            if (doc != null)
                docLock = doc.LockDocument();

            try
            {
                LoadDatabase(OtherDatabase_IndependentInstance);
            }
            catch (Exception ex)
            {
                if (doc != null)
                    docLock.Dispose();
                System.Windows.Forms.MessageBox.Show($"{Extension_ErrorAddingToPageSetupCombo}{ex.Message}");
                return false;
            }
            if (doc != null)
                docLock.Dispose();
            return true;
        }

        /// <summary>
        /// Loads the Page setups from a database.
        /// </summary>
        /// <param name="db">If null than all styles are set to empty</param>
        public void LoadDatabase(Database db)
        {
            if (Disposed) throw new Exception(Extension_Disposed);

            if (db == null)
            {
                mPlots = new List<PlotSettings>();
                FillComboBoxes();
                return;
            }
            // page setups are not machine specific therefor do not need to taken from PlotSettings. Only from the database.
            bool STBmode = false;
            STBmode = Plot.IsSTB(db);
            //update stylename combo if necessary
            SetSTB_CTB(STBmode);

            mPlots = Plot.GetPlotSettings(db, NoLayoutAsPlotSettings, false, null);
            FillComboBoxes();
        }

        /// <summary>
        /// Recompiles the combo box entries
        /// </summary>
        public void UpdateModelTypeChanged()
        {
            FillComboBoxes();
        }




        /// <summary>
        /// Fills in the plotter and style info boxes.
        /// </summary>
        /// <param name="KeepPlotters">if true the plotters are only read when the plotter combo is empty</param>
        /// <remarks></remarks>
        void FillComboBoxes(bool KeepPlotters = true)
        {
            cbPageSetups.Items.Clear();
            set_UI_topvalue_PageSetup();
            cbPageSetups.SelectedIndex = 0;
            plotInfo.Text = Extension_Result_Undefined;
            if (mPlots != null)
            {
                // Read the PageSetups
                if (PageSetupForModel)
                {
                    foreach (PlotSettings ps in mPlots)
                        if (ps.ModelType == true) cbPageSetups.Items.Add(ps.PlotSettingsName);
                }

                if (PageSetupForModel & PageSetupForLayout)
                {
                    if (mPlots.Count > 0)
                        cbPageSetups.Items.Add(Extension_Seperator);
                }

                if (PageSetupForLayout)
                {
                    foreach (PlotSettings ps in mPlots)
                        if (ps.ModelType == false) cbPageSetups.Items.Add(ps.PlotSettingsName);
                }
            }

            // cbPlotters  plottername bound PlotConfiguration; 
            {
                if ((!KeepPlotters) || (cbPlotters.Items.Count <= 0))
                {
                    PlotSettingsValidator psv = PlotSettingsValidator.Current;
                    cbPlotters.Items.Clear();
                    try { plotternames = psv.GetPlotDeviceList(); } catch { };
                    set_UI_topvalue_Plotter();
                    foreach (String s in plotternames)
                    {
                        String shownitem;
                        shownitem = s;
                        if (SelectablePlotter_Check(ref shownitem))
                            cbPlotters.Items.Add(shownitem);
                    }
                    comboPlottersstoredindex = cbPlotters.SelectedIndex;
                }
            }

            cbPageSetups.SelectedIndex = 0;
            UpdatePlotSettingsDescription();

        }

        /// <summary>
        /// Avoids toggeling of plotter and selects +1 if item is in+1 is #
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <remarks></remarks>
        protected virtual void cbPageSetups_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            try
            {
                if ((cbPageSetups.SelectedItem != null) && (cbPageSetups.SelectedItem.ToString().Substring(0, 5) == Extension_LayoutListSeperator1))
                    //advance to next item if listseperator is selected
                    cbPageSetups.SelectedIndex += 1;
            }
            catch { }

            UpdatePlotSettingsDescription();
        }

        /// <summary>
        /// Updates labels and Paper Size entries to show location-controlling values
        /// </summary>
        /// <remarks></remarks>
        protected virtual void cbPlotters_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            if (comboPlottersstoredindex == cbPlotters.SelectedIndex) return;
            cbPaperSizes_Fill();
            comboPlottersstoredindex = cbPlotters.SelectedIndex;
        }

        /// <summary>
        /// Updates the plot description label to reflectusers choice of page setup name.
        /// be aware that plottername also depends on pc3 in or not filenames
        /// </summary>
        /// <remarks></remarks>
        private void UpdatePlotSettingsDescription()
        {
            this.plotInfo.Text = Extension_Result_Undefined;
            if (cbPageSetups.SelectedIndex > 0)
            {
                PlotSettings plot = null;
                foreach (PlotSettings ps in mPlots)
                {
                    if (ps.PlotSettingsName == cbPageSetups.SelectedItem.ToString())
                    {

                        plot = ps;
                        break;
                    }
                }

                if (plot == null)
                {
                    this.plotInfo.Text = Extension_NoSelection;
                    return;
                }

                this.plotInfo.Text = Extension_Plotter + plot.PlotConfigurationName + Environment.NewLine;

                // 1. Set the plotter name, and get the list of available local page sizes for that plotter
                String plottername = plot.PlotConfigurationName;

                if (drop_pc3_in_plottername && plottername.ToLower().EndsWith(Extension_pc3))
                    plottername = plottername.Substring(0, plottername.Length - 4);


                try
                {
                    InitialiseCboElement(cbPlotters, plottername);
                }
                catch { }

                // 2. Set the canonical Paper size in the combobox
                String papersize = Plot.GetPapersizeLocale(plot.CanonicalMediaName, plot);
                if ((cbPlotters.SelectedItem == null) || (cbPlotters.SelectedItem.ToString() != plottername))
                {
                    // 2.1 plotter not found
                    this.plotInfo.Text += Extension_PlotterDoesntExist + Environment.NewLine;
                    cbPlotters.SelectedIndex = 0;
                    if (papersize != Extension_Result_Undefined) this.plotInfo.Text += Extension_CanonicalMedia + papersize + Environment.NewLine;
                }
                else
                {
                    // 2.2 plotter found
                    if (papersize == Extension_Result_Undefined)
                    {
                        this.plotInfo.Text += Extension_PlotterPapersizeDoesntExist + plot.CanonicalMediaName + Environment.NewLine;
                    }
                    else
                    {
                        //2.3 plotter found, papersize locale found
                        InitialiseCboElement(cbPaperSizes, papersize);
                        // a plotter with that name exists, but its papersize name does not
                        if (cbPaperSizes.SelectedItem == null || cbPaperSizes.SelectedItem.ToString().ToUpper() != papersize.ToUpper())
                        {
                            string similar = null;
                            similar = Plot.FindSimilarPapersizes(plot, plot.PlotConfigurationName, true);
                            this.plotInfo.Text += Extension_CanonicalMedia + papersize + Environment.NewLine;
                            if ((similar == Extension_Result_Undefined) || (similar == null))
                            {
                                this.plotInfo.Text = this.plotInfo.Text + Extension_Papersize_TryAltering + Environment.NewLine;
                            }
                            else
                            {
                                this.plotInfo.Text += Extension_Papersize_AlternateTryToEnter + Environment.NewLine;
                                InitialiseCboElement(cbPaperSizes, Plot.GetPapersizeLocale(similar, plot));
                            }
                        }
                        else
                        {
                            this.plotInfo.Text += Extension_CanonicalMedia + papersize + Environment.NewLine;
                        }
                        // 3. Set stylename
                        InitialiseCboElement(cbCtbs, plot.CurrentStyleSheet);
                        String foundstylename = plot.CurrentStyleSheet;
                        if (foundstylename.Contains(Text_Dot) && drop_ctb_in_stylename)
                            foundstylename = foundstylename.Substring(0, foundstylename.IndexOf(Text_Dot));
                        InitialiseCboElement(cbCtbs, foundstylename);
                    }
                }
                // 4. Display the plot style name
                this.plotInfo.Text += Extension_PlotStyle + plot.CurrentStyleSheet;
            }
            //valid plotter is chosen now
            comboPlottersstoredindex = cbPlotters.SelectedIndex;
        }


        /// <summary>
        /// Fills combobox and eventually displays event-thrown custom local sizes
        /// </summary>
        /// <remarks></remarks>
        void cbPaperSizes_Fill()
        {
            string selectedvalue = Extension_Result_Undefined;
            if (cbPaperSizes.SelectedIndex > 0) selectedvalue = cbPaperSizes.SelectedItem.ToString();

            cbPaperSizes.Items.Clear();
            if (cbPlotters.SelectedItem == null)
            {
                return;
            }

            String selectedplotter = cbPlotters.SelectedItem.ToString();

            if (drop_pc3_in_plottername && !plotternames.Contains(selectedplotter))
                selectedplotter = selectedplotter + Extension_pc3;

            if ((cbPlotters.SelectedIndex > 0) || (plotternames.Contains(selectedplotter)))
            {
                //the plottername exists in windows and autocad internals

                List<string> locals = null;
                List<string> canonicals = null;
                try
                {

                    // an event that thorws user defined paperizes
                    if (GetPaperSizes != null)
                        GetPaperSizes(selectedplotter, ref locals, ref canonicals);

                    // if 'locals' is empty and events are not used or ignored, the standard papersize routine is run.
                    if (locals == null) Plot.GetPapersizes(selectedplotter, ref locals);

                    cbPaperSizes.Enabled = true;
                    set_UI_topvalue_Papersize();
                    foreach (String localpapersize in locals)
                    {
                        if (SelectablePapersize_Check(localpapersize))
                            cbPaperSizes.Items.Add(localpapersize);
                    }
                    cbPaperSizes.SelectedIndex = 0;
                    if (ComboPaperSizesNewlyPopulated != null)
                        ComboPaperSizesNewlyPopulated();

                    #region custom paper echo
                    // this part is intended to populate the new papersize with the matching papersize of the preset plotter
                    if (comboPlottersstoredindex > 0 & selectedvalue != Extension_Result_Undefined)
                    {

                        PlotSettings previousplotter_newCanonicalPlotter = null;
                        String previousplotter_validplottername = cbPlotters.Items[comboPlottersstoredindex].ToString();
                        if (drop_pc3_in_plottername && !plotternames.Contains(previousplotter_validplottername))
                            previousplotter_validplottername = previousplotter_validplottername + Extension_pc3;
                        PlotSettingsValidator PSV = PlotSettingsValidator.Current;

                        // selected paper size of new plotter
                        string new_similarpapersize = Extension_Result_Undefined;
                        try
                        {
                            // mimic old plotter
                            previousplotter_newCanonicalPlotter = Plot.NewPlotSettings(false, null, previousplotter_validplottername);
                            //change its canonical media name
                            selectedvalue = Plot.GetPapersizeMediaName(selectedvalue, previousplotter_newCanonicalPlotter);
                            PSV.SetCanonicalMediaName(previousplotter_newCanonicalPlotter, selectedvalue);
                            //get recommendation what its papersize should be
                            new_similarpapersize = Plot.FindSimilarPapersizes(previousplotter_newCanonicalPlotter, selectedplotter, true);
                        }
                        catch { };
                        try
                        {
                            if (new_similarpapersize != Extension_Result_Undefined)
                            {
                                PlotSettings plot2 = Plot.NewPlotSettings(false, null, null);
                                PSV.SetPlotConfigurationName(plot2, selectedplotter, null);
                                new_similarpapersize = Plot.GetPapersizeLocale(new_similarpapersize, plot2);
                                InitialiseCboElement(cbPaperSizes, new_similarpapersize);
                            }
                        }
                        catch (Exception ex)
                        {
                            this.TreatException(ex);
                        }
                    }
                    else
                    {
                        cbPaperSizes.SelectedIndex = 0;
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    TreatException(ex);
                }
            }
            else
            {
                set_UI_topvalue_Papersize();
                cbPaperSizes.SelectedIndex = 0;
            }
        }

        void TreatException(Exception ex)
        {
            cbPaperSizes.Items.Clear();
            cbPaperSizes.Items.Add(Extension_Error + ex.Message);
            cbPaperSizes.SelectedIndex = 0;
            cbPaperSizes.Enabled = false;
        }

        /// <summary>
        /// Applies the plotter, paper size and style selected in the combo boxes while the paper unit is kept
        /// and the rotation follows a changed paper orientation.
        /// Will overwrite Settings of Ps
        /// </summary>
        /// <param name="ps"></param>
        /// <remarks></remarks>
        public virtual void ApplyAlts(PlotSettings ps)
        {
            if (Disposed) throw new Exception(Extension_Disposed);

            PlotSettingsValidator PSV = PlotSettingsValidator.Current;
            String Plotter = ps.PlotConfigurationName;
            String Papersize = ps.CanonicalMediaName;
            PlotPaperUnit PaperUnit = ps.PlotPaperUnits;
            Point2d oriPaperSize = ps.PlotPaperSize;



            //This will fail if PS is handed over from DBObject
            try
            {
                ps.UpgradeOpen();
            }
            catch (Exception)
            {
            }

            try
            {
                //show an alternative way to setup plotter, papername and style
                //The custom value always triumphs from the left list
                //if a plotter is to be used
                if (cbPlotters.SelectedIndex > 0)
                {
                    Plotter = cbPlotters.SelectedItem.ToString();
                    if (drop_pc3_in_plottername && !plotternames.Contains(Plotter))
                        Plotter = Plotter + Extension_pc3;
                    //the next paper size
                    //maybe its not correct for the target printer!!
                    if (cbPaperSizes.SelectedIndex == 0)
                    {
                        Papersize = Plot.FindSimilarPapersizes(ps, Plotter, true);
                        PSV.SetPlotConfigurationName(ps, Plotter, Papersize);
                    }
                    else
                    {
                        //canonical
                        PSV.SetPlotConfigurationName(ps, Plotter, null);
                        Papersize = ps.CanonicalMediaName;
                    }
                }

                //if an alternative STB/CTB can be found
                if (cbCtbs.SelectedIndex > 0)
                {
                    //Is it acutally CTB/STB?
                    String stylename = cbCtbs.SelectedItem.ToString();
                    // a name shown without its extension is looked up in the list of the shown kind
                    if (drop_ctb_in_stylename)
                        stylename = Plot.GetPlotStyleNames(m_stbList).First(n => n.Split(Text_Dot[0])[0] == stylename);
                    PSV.SetCurrentStyleSheet(ps, stylename);
                }

                if (cbPaperSizes.SelectedIndex != 0)
                {
                    Papersize = cbPaperSizes.SelectedItem.ToString();
                    Papersize = Plot.GetPapersizeMediaName(Papersize, ps);
                    PSV.SetCanonicalMediaName(ps, Papersize);
                }


                try
                { PSV.SetPlotPaperUnits(ps, PaperUnit); } catch { };


                //If Pagessize has changed orientation, correct it
                //The ps.papersize values cant contain zero
                if ((ps.PlotPaperSize.X > ps.PlotPaperSize.Y) != (oriPaperSize.X > oriPaperSize.Y))
                {
                    if (ps.PlotRotation == PlotRotation.Degrees000 | ps.PlotRotation == PlotRotation.Degrees180)
                        PSV.SetPlotRotation(ps, ps.PlotRotation + 1);
                    else
                        PSV.SetPlotRotation(ps, ps.PlotRotation - 1);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(Extension_ErrorProcessingAlternatives + ex.Message);
            }
        }

        /// <summary>
        /// Returns a text description of the chosen PlotSetting.
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        public string SelectedPlotSettingDescription()
        {
            PlotSettings ps = null;
            try { ps = SelectedPlotSetting(true); }
            catch (Exception ex) { return Extension_ErrorMessage + ex.Message; }

            if (ps == null) return Extension_NoPlotsettingSelected;

            String TempString;

            TempString = Extension_Plotter + ps.PlotConfigurationName + Environment.NewLine;
            TempString = TempString + Extension_Papersize + ps.CanonicalMediaName + Environment.NewLine;
            TempString = TempString + Extension_StyleSheet + ps.CurrentStyleSheet + Environment.NewLine;
            TempString = TempString + Extension_MappingValues + Environment.NewLine;
            try
            {
                TempString = TempString + Extension_PlotToToFile + Plot.IsPlotToFile(ps).ToString() + Environment.NewLine;
            }
            catch (Exception e)
            {
                TempString = TempString + Extension_PlotToToFile + e.Message + Environment.NewLine;
            }
            TempString = TempString + Extension_ModelType + ps.ModelType.ToString() + Environment.NewLine;
            return TempString;
        }


        /// <summary>
        /// Returns the current PlotSetting. Identifier is case sensitive.
        /// </summary>
        /// <param name="ApplyAlternatives">Causes alternative setting of: plotter, style, papersize to take place</param>
        /// <returns></returns>
        /// <remarks></remarks>
        public PlotSettings SelectedPlotSetting(bool ApplyAlternatives = false)
        {
            String tarname = this.cbPageSetups.SelectedItem.ToString();
            if (cbPageSetups.SelectedIndex == 0) return null;
            Database tardb = Commons1.ThisDatabase();
            foreach (PlotSettings ps in mPlots)
            {
                if (ps.PlotSettingsName == tarname)
                {
                    PlotSettings newps = Plot.NewPlotSettings(ps.ModelType, tardb, null);
                    newps.CopyFrom(ps); //its GetPlotsettingname cant be used with other ways, neither from PlotSettingsValidator.set...
                    if (ApplyAlternatives)
                    {
                        this.ApplyAlts(newps);
                        return newps;
                    }
                    else
                        return newps;
                }
            }
            return null;
        }

        public void LoadFromText()
        {

        }
        public String SaveToText()
        {
            return Extension_Result_Undefined;
        }

        /// <summary>
        /// True once Dispose has been called
        /// </summary>
        public bool Disposed
        {
            get
            {
                return m_disposed;
            }
        }

        /// <summary>
        /// Prepares PlotSettingUI class for garbage collection
        /// </summary>
        /// <remarks></remarks>
        public void Dispose()
        {
            m_disposed = true;
            cbPageSetups.SelectedIndexChanged -= cbPageSetups_SelectedIndexChanged;
            cbPaperSizes.SelectedIndexChanged -= cbPaperSizes_SelectedIndexChanged;
            cbPlotters.SelectedIndexChanged -= cbPlotters_SelectedIndexChanged;
            cbCtbs.SelectedIndexChanged -= cbCtbs_SelectedIndexChanged;
        }

        private void InitialiseCboElement(ComboBox cb, String value)
        {
            for (int i = 1; i < cb.Items.Count; i++)
            {
                if (cb.Items[i].ToString() == value)
                {
                    cb.SelectedIndex = i;
                    break;
                }
            }
        }


        void set_UI_topvalue_Plotter()
        {
            if (UI_topvalue_Plotter != null)
            {
                cbPlotters.Items.Add(UI_topvalue_Plotter);
            }
            else
            {
                if (defaultTopValue == null)
                {
                    cbPlotters.Items.Add(Extension_PleaseSelect_Plotter);
                }
                else
                {
                    cbPlotters.Items.Add(defaultTopValue);
                }
            }
        }

        void set_UI_topvalue_PageSetup()
        {
            if (UI_topvalue_PageSetup != null)
            {
                cbPageSetups.Items.Add(UI_topvalue_PageSetup);
            }
            else
            {
                if (defaultTopValue == null)
                {
                    cbPageSetups.Items.Add(Extension_PleaseSelect_PageSetup);
                }
                else
                {
                    cbPageSetups.Items.Add(defaultTopValue);
                }
            }
        }


        void set_UI_topvalue_Papersize()
        {
            if (UI_topvalue_Papersize != null)
            {
                cbPaperSizes.Items.Add(UI_topvalue_Papersize);
            }
            else
            {
                if (defaultTopValue == null)
                {
                    cbPaperSizes.Items.Add(Extension_PleaseSelect_Papersize);
                }
                else
                {
                    cbPaperSizes.Items.Add(defaultTopValue);
                }
            }
        }

        void set_UI_topvalue_Ctb()
        {
            if (UI_topvalue_Ctb != null)
            {
                cbCtbs.Items.Add(UI_topvalue_Ctb);
            }
            else
            {
                if (defaultTopValue == null)
                {
                    cbCtbs.Items.Add(Extension_PleaseSelect_Ctb);
                }
                else
                {
                    cbCtbs.Items.Add(defaultTopValue);
                }
            }

        }

        bool SelectablePlotter_Check(ref String Name)
        {
            bool retval = wildcard_evaluation(Name, validPlotterNameWildcards);
            if (drop_pc3_in_plottername && Name.ToLower().EndsWith(Extension_pc3))
                Name = Name.Substring(0, Name.Length - 4);
            return retval;
        }

        bool SelectableStylename_Check(String Name)
        {
            return wildcard_evaluation(Name, validStyleNameWildcards);
        }

        bool SelectablePapersize_Check(String Name)
        {
            return wildcard_evaluation(Name, validPaperSizeWildcards);
        }

        bool wildcard_evaluation(String test, List<String> wildcards)
        {
            if (wildcards == null) return true;
            foreach (String s in wildcards)
            {
                if (Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(test, s, Microsoft.VisualBasic.CompareMethod.Text)) return true;
            }
            return false;
        }

        protected virtual void cbCtbs_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        protected virtual void cbPaperSizes_SelectedIndexChanged(object sender, EventArgs e)
        {
        }
    }


    /// <summary>
    /// To be used in applications where rotation is already specified
    /// </summary>

    public class PlotSettingUI2 : PlotSettingUI
    {
        /// <summary>
        /// Set true if portrait is desired. (uneqal true/false settings cause a change)
        /// </summary>
        public Nullable<bool> OriPortrait = null;
        public int NumberOfCopies = 1;

        /// <summary>
        /// Create a UI for plotsetting editing.
        /// </summary>
        /// <param name="icbPageSetup">null then compoment is created</param>
        /// <param name="iPlotInfo">null then compoment is created</param>
        /// <param name="icbStyles">null then compoment is created</param>
        /// <param name="icbPapers">null then compoment is created</param>
        /// <param name="icbPlotters">null then compoment is created</param>
        public PlotSettingUI2(ComboBox icbPageSetup, Label iPlotInfo, ComboBox icbStyles, ComboBox icbPapers, ComboBox icbPlotters = null) : base(icbPageSetup, iPlotInfo, icbStyles, icbPapers, icbPlotters)
        {
        }

        public void TopValueUpdateFromSelection(String selectedvalue, ComboBox combo)
        {

            if (selectedvalue == null) selectedvalue = defaultTopValue;
            String plottername = selectedvalue;
            if ((selectedvalue != null) && (combo.Items.Count > 0))
            {
                if (selectedvalue != defaultTopValue) selectedvalue = Extension_SelectionPrefix + selectedvalue + Extension_SelectionSuffix;

                if (combo.Items[0].ToString() != selectedvalue)
                {
                    combo.Items[0] = selectedvalue;
                }
            }
            if ((combo == cbPlotters) && (selectedvalue != null) && (combo.Items.Count > 0))
            {
                for (int i = 1; i < combo.Items.Count; i++)
                {
                    if (combo.Items[i].ToString() == plottername)
                    {
                        combo.SelectedIndex = i;
                        return;
                    }
                }
            }
        }

        protected override void cbPageSetups_SelectedIndexChanged(object sender, EventArgs e)
        {
            base.cbPageSetups_SelectedIndexChanged(sender, e);
        }

        protected override void cbPlotters_SelectedIndexChanged(object sender, EventArgs e)
        {
            base.cbPlotters_SelectedIndexChanged(sender, e);
        }

        protected override void cbCtbs_SelectedIndexChanged(object sender, EventArgs e)
        {
            base.cbCtbs_SelectedIndexChanged(sender, e);
        }

        protected override void cbPaperSizes_SelectedIndexChanged(object sender, EventArgs e)
        {
            base.cbPaperSizes_SelectedIndexChanged(sender, e);
        }

        /// <summary>
        /// Applies the alternative settings and then rotates the plot if its orientation differs from OriPortrait
        /// </summary>
        /// <param name="ps"></param>
        /// <remarks></remarks>
        public override void ApplyAlts(PlotSettings ps)
        {
            base.ApplyAlts(ps);
            #region modus according to original paperorientation
            if (OriPortrait != null)
            {
                PlotSettingsValidator PSV = PlotSettingsValidator.Current;
                PlotRotation rotation = ps.PlotRotation;

                // Specify a rotate that is dependent from Portrait mode and original paperorientation
                // Normal Portrait, BigHeight, Degrees000, MX, HY <-switch plus switch switch
                // Orig Portrait, BigHeight, Degrees090, HX, MY
                // Orig Landscape, BigWith, Degrees090, HX, MY
                // 0Normal Landscape, BigWith, Degrees270, MX, HY

                if (Plot.OriPortrait(ps) != OriPortrait.Value)
                {
                    switch (rotation)
                    {
                        case PlotRotation.Degrees000:
                            {
                                PSV.SetPlotRotation(ps, PlotRotation.Degrees090);
                                break;
                            }

                        case PlotRotation.Degrees090:
                            {
                                PSV.SetPlotRotation(ps, PlotRotation.Degrees000);
                                break;
                            }

                        case PlotRotation.Degrees180:
                            {
                                PSV.SetPlotRotation(ps, PlotRotation.Degrees270);
                                break;
                            }

                        case PlotRotation.Degrees270:
                            {
                                PSV.SetPlotRotation(ps, PlotRotation.Degrees180);
                                break;
                            }
                    }
                }
            }
            #endregion
        }
    }
}
