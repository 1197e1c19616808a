Partial Class frmDSTPublish
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDSTPublish))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.trvDST = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cmnuTreeView = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CheckUncheckALLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDrawingFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDrawingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmExpandAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmCollapseAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbPageSetup = New System.Windows.Forms.ComboBox()
        Me.cbCTB = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbPapersize = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chPreviewFilename = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdPlotStamp = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cbPlotters = New System.Windows.Forms.ComboBox()
        Me.cbDwgForPageSetup = New System.Windows.Forms.ComboBox()
        Me.lbDescPageSetups = New System.Windows.Forms.Label()
        Me.cmdBrowsePageSetupsDwg = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chPlotStamp = New System.Windows.Forms.CheckBox()
        Me.lbPlotterDesc = New System.Windows.Forms.Label()
        Me.cmdLoadLisp = New System.Windows.Forms.Button()
        Me.chPublishInBackground = New System.Windows.Forms.CheckBox()
        Me.cmdBrowseOutFolder = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chCreateSubsetFolder = New System.Windows.Forms.CheckBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chStartUp = New System.Windows.Forms.CheckBox()
        Me.cmdOpen = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.lblPropertyGridOverlay = New System.Windows.Forms.Label()
        Me.txProperties = New System.Windows.Forms.ListView()
        Me.colFieldName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFieldValue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.txFormula = New System.Windows.Forms.RichTextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txTitleBlockName = New System.Windows.Forms.TextBox()
        Me.lbDesc = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chPlotTitleBlock = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmdPreLog = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnNew = New System.Windows.Forms.Button()
        Me.btnSaveAs = New System.Windows.Forms.Button()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.chPDFSHX = New System.Windows.Forms.CheckBox()
        Me.cmdActivate = New System.Windows.Forms.Button()
        Me.cmdOpenOutput = New System.Windows.Forms.Button()
        Me.cbOutputFolder = New System.Windows.Forms.ComboBox()
        Me.cmnuOpen = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmAddSheetSet = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddDwgs = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddDsd = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmAddCurrent = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddAllCurrentDwgs = New System.Windows.Forms.ToolStripMenuItem()
        Me.chMergePDF = New System.Windows.Forms.CheckBox()
        Me.cmdPublish = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.grMergePDF = New System.Windows.Forms.GroupBox()
        Me.txAllInOneFileName = New System.Windows.Forms.TextBox()
        Me.grDrawingsOptions = New System.Windows.Forms.GroupBox()
        Me.opLayoutsInFolderName = New System.Windows.Forms.RadioButton()
        Me.opLayoutsInDwgName = New System.Windows.Forms.RadioButton()
        Me.grSheetSetOptions = New System.Windows.Forms.GroupBox()
        Me.opSheetsInShSet = New System.Windows.Forms.RadioButton()
        Me.opSheetsInSubSet = New System.Windows.Forms.RadioButton()
        Me.opSheetsInDwgName = New System.Windows.Forms.RadioButton()
        Me.opCustom = New System.Windows.Forms.RadioButton()
        Me.opAllInOne = New System.Windows.Forms.RadioButton()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnCloseWithoutSave = New System.Windows.Forms.Button()
        Me.cmnuFormula = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuTreeView.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.cmnuOpen.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grMergePDF.SuspendLayout()
        Me.grDrawingsOptions.SuspendLayout()
        Me.grSheetSetOptions.SuspendLayout()
        Me.cmnuFormula.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(1328, 813)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(103, 42)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'trvDST
        '
        Me.trvDST.CheckBoxes = True
        Me.trvDST.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvDST.FullRowSelect = True
        Me.trvDST.HideSelection = False
        Me.trvDST.ImageIndex = 0
        Me.trvDST.ImageList = Me.ImageList1
        Me.trvDST.Location = New System.Drawing.Point(4, 53)
        Me.trvDST.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.trvDST.Name = "trvDST"
        Me.trvDST.SelectedImageIndex = 0
        Me.trvDST.ShowNodeToolTips = True
        Me.trvDST.Size = New System.Drawing.Size(389, 690)
        Me.trvDST.TabIndex = 1
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'cmnuTreeView
        '
        Me.cmnuTreeView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckUncheckALLToolStripMenuItem, Me.OpenDrawingFolderToolStripMenuItem, Me.OpenDrawingToolStripMenuItem, Me.ToolStripSeparator2, Me.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem, Me.ToolStripSeparator4, Me.tsmExpandAll, Me.tsmCollapseAll})
        Me.cmnuTreeView.Name = "cmnuOpenDSTFile"
        Me.cmnuTreeView.Size = New System.Drawing.Size(297, 148)
        '
        'CheckUncheckALLToolStripMenuItem
        '
        Me.CheckUncheckALLToolStripMenuItem.Name = "CheckUncheckALLToolStripMenuItem"
        Me.CheckUncheckALLToolStripMenuItem.Size = New System.Drawing.Size(296, 22)
        Me.CheckUncheckALLToolStripMenuItem.Text = "Check / Uncheck ALL"
        '
        'OpenDrawingFolderToolStripMenuItem
        '
        Me.OpenDrawingFolderToolStripMenuItem.Name = "OpenDrawingFolderToolStripMenuItem"
        Me.OpenDrawingFolderToolStripMenuItem.Size = New System.Drawing.Size(296, 22)
        Me.OpenDrawingFolderToolStripMenuItem.Text = "Open Selected Item's Folder in Explorer"
        '
        'OpenDrawingToolStripMenuItem
        '
        Me.OpenDrawingToolStripMenuItem.Name = "OpenDrawingToolStripMenuItem"
        Me.OpenDrawingToolStripMenuItem.Size = New System.Drawing.Size(296, 22)
        Me.OpenDrawingToolStripMenuItem.Text = "Open Selected Drawing"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(293, 6)
        '
        'RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem
        '
        Me.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Name = "RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem"
        Me.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Size = New System.Drawing.Size(296, 22)
        Me.RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Text = "Remove Selected Item (Primary item only)"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(293, 6)
        '
        'tsmExpandAll
        '
        Me.tsmExpandAll.Name = "tsmExpandAll"
        Me.tsmExpandAll.Size = New System.Drawing.Size(296, 22)
        Me.tsmExpandAll.Text = "Expand All"
        '
        'tsmCollapseAll
        '
        Me.tsmCollapseAll.Name = "tsmCollapseAll"
        Me.tsmCollapseAll.Size = New System.Drawing.Size(296, 22)
        Me.tsmCollapseAll.Text = "Collapse All"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 23)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(461, 82)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 58)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 15)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Page Setups"
        '
        'cbPageSetup
        '
        Me.cbPageSetup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPageSetup.FormattingEnabled = True
        Me.cbPageSetup.Location = New System.Drawing.Point(113, 55)
        Me.cbPageSetup.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbPageSetup.Name = "cbPageSetup"
        Me.cbPageSetup.Size = New System.Drawing.Size(401, 23)
        Me.cbPageSetup.TabIndex = 9
        '
        'cbCTB
        '
        Me.cbCTB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCTB.FormattingEnabled = True
        Me.cbCTB.Location = New System.Drawing.Point(115, 170)
        Me.cbCTB.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbCTB.Name = "cbCTB"
        Me.cbCTB.Size = New System.Drawing.Size(398, 23)
        Me.cbCTB.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.cbCTB, "Select an alternative CTB or STB plot style")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 175)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 15)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Alt. Plot Style"
        '
        'cbPapersize
        '
        Me.cbPapersize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPapersize.FormattingEnabled = True
        Me.cbPapersize.Location = New System.Drawing.Point(115, 200)
        Me.cbPapersize.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbPapersize.Name = "cbPapersize"
        Me.cbPapersize.Size = New System.Drawing.Size(398, 23)
        Me.cbPapersize.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.cbPapersize, "Select an alternative paper size")
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 204)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(81, 15)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Alt. Paper Size"
        '
        'chPreviewFilename
        '
        Me.chPreviewFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chPreviewFilename.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chPreviewFilename.Location = New System.Drawing.Point(14, 155)
        Me.chPreviewFilename.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chPreviewFilename.Name = "chPreviewFilename"
        Me.chPreviewFilename.Size = New System.Drawing.Size(451, 32)
        Me.chPreviewFilename.TabIndex = 6
        Me.chPreviewFilename.Text = "Preview Filename. Invalid output file name will display in red color"
        Me.chPreviewFilename.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cmdPlotStamp)
        Me.GroupBox1.Controls.Add(Me.cbPageSetup)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.cbCTB)
        Me.GroupBox1.Controls.Add(Me.cbPlotters)
        Me.GroupBox1.Controls.Add(Me.cbDwgForPageSetup)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cbPapersize)
        Me.GroupBox1.Controls.Add(Me.lbDescPageSetups)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cmdBrowsePageSetupsDwg)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.chPlotStamp)
        Me.GroupBox1.Controls.Add(Me.lbPlotterDesc)
        Me.GroupBox1.Location = New System.Drawing.Point(896, 14)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Size = New System.Drawing.Size(530, 231)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Plot Settings"
        '
        'cmdPlotStamp
        '
        Me.cmdPlotStamp.Location = New System.Drawing.Point(419, 104)
        Me.cmdPlotStamp.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdPlotStamp.Name = "cmdPlotStamp"
        Me.cmdPlotStamp.Size = New System.Drawing.Size(96, 30)
        Me.cmdPlotStamp.TabIndex = 26
        Me.cmdPlotStamp.Text = "Plot Stamp"
        Me.cmdPlotStamp.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 144)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(63, 15)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = "Alt. Plotter"
        '
        'cbPlotters
        '
        Me.cbPlotters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPlotters.FormattingEnabled = True
        Me.cbPlotters.Location = New System.Drawing.Point(115, 138)
        Me.cbPlotters.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbPlotters.Name = "cbPlotters"
        Me.cbPlotters.Size = New System.Drawing.Size(398, 23)
        Me.cbPlotters.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.cbPlotters, "Select an alternative Plotter")
        '
        'cbDwgForPageSetup
        '
        Me.cbDwgForPageSetup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDwgForPageSetup.FormattingEnabled = True
        Me.cbDwgForPageSetup.Items.AddRange(New Object() {"<Current Drawing>"})
        Me.cbDwgForPageSetup.Location = New System.Drawing.Point(196, 22)
        Me.cbDwgForPageSetup.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbDwgForPageSetup.Name = "cbDwgForPageSetup"
        Me.cbDwgForPageSetup.Size = New System.Drawing.Size(218, 23)
        Me.cbDwgForPageSetup.TabIndex = 7
        '
        'lbDescPageSetups
        '
        Me.lbDescPageSetups.AutoSize = True
        Me.lbDescPageSetups.ForeColor = System.Drawing.Color.Red
        Me.lbDescPageSetups.Location = New System.Drawing.Point(105, 103)
        Me.lbDescPageSetups.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbDescPageSetups.Name = "lbDescPageSetups"
        Me.lbDescPageSetups.Size = New System.Drawing.Size(16, 15)
        Me.lbDescPageSetups.TabIndex = 7
        Me.lbDescPageSetups.Text = "..."
        '
        'cmdBrowsePageSetupsDwg
        '
        Me.cmdBrowsePageSetupsDwg.Location = New System.Drawing.Point(421, 17)
        Me.cmdBrowsePageSetupsDwg.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdBrowsePageSetupsDwg.Name = "cmdBrowsePageSetupsDwg"
        Me.cmdBrowsePageSetupsDwg.Size = New System.Drawing.Size(96, 30)
        Me.cmdBrowsePageSetupsDwg.TabIndex = 8
        Me.cmdBrowsePageSetupsDwg.Text = "Browse"
        Me.cmdBrowsePageSetupsDwg.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 27)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(170, 15)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Get Page Setups from drawing:"
        '
        'chPlotStamp
        '
        Me.chPlotStamp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chPlotStamp.AutoSize = True
        Me.chPlotStamp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chPlotStamp.Location = New System.Drawing.Point(432, 83)
        Me.chPlotStamp.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chPlotStamp.Name = "chPlotStamp"
        Me.chPlotStamp.Size = New System.Drawing.Size(83, 19)
        Me.chPlotStamp.TabIndex = 25
        Me.chPlotStamp.Text = "Plot stamp"
        Me.chPlotStamp.UseVisualStyleBackColor = True
        '
        'lbPlotterDesc
        '
        Me.lbPlotterDesc.Location = New System.Drawing.Point(16, 83)
        Me.lbPlotterDesc.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbPlotterDesc.Name = "lbPlotterDesc"
        Me.lbPlotterDesc.Size = New System.Drawing.Size(498, 51)
        Me.lbPlotterDesc.TabIndex = 21
        Me.lbPlotterDesc.Text = "Plotter: "
        '
        'cmdLoadLisp
        '
        Me.cmdLoadLisp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdLoadLisp.Image = Global.BrimeBex.Resources.ResourceImages.Image02()
        Me.cmdLoadLisp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLoadLisp.Location = New System.Drawing.Point(892, 772)
        Me.cmdLoadLisp.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdLoadLisp.Name = "cmdLoadLisp"
        Me.cmdLoadLisp.Size = New System.Drawing.Size(303, 37)
        Me.cmdLoadLisp.TabIndex = 26
        Me.cmdLoadLisp.Text = "Load Lisp To Every Drawing Before Plot: None"
        Me.cmdLoadLisp.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLoadLisp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdLoadLisp.UseVisualStyleBackColor = True
        '
        'chPublishInBackground
        '
        Me.chPublishInBackground.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chPublishInBackground.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chPublishInBackground.Location = New System.Drawing.Point(1202, 771)
        Me.chPublishInBackground.Margin = New System.Windows.Forms.Padding(0)
        Me.chPublishInBackground.Name = "chPublishInBackground"
        Me.chPublishInBackground.Size = New System.Drawing.Size(223, 38)
        Me.chPublishInBackground.TabIndex = 25
        Me.chPublishInBackground.Text = "Process plotting in the background"
        Me.chPublishInBackground.UseVisualStyleBackColor = True
        '
        'cmdBrowseOutFolder
        '
        Me.cmdBrowseOutFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseOutFolder.Location = New System.Drawing.Point(429, 16)
        Me.cmdBrowseOutFolder.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdBrowseOutFolder.Name = "cmdBrowseOutFolder"
        Me.cmdBrowseOutFolder.Size = New System.Drawing.Size(88, 35)
        Me.cmdBrowseOutFolder.TabIndex = 16
        Me.cmdBrowseOutFolder.Text = "Browse"
        Me.cmdBrowseOutFolder.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 25)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(79, 15)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "Output folder"
        '
        'chCreateSubsetFolder
        '
        Me.chCreateSubsetFolder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chCreateSubsetFolder.Location = New System.Drawing.Point(15, 51)
        Me.chCreateSubsetFolder.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chCreateSubsetFolder.Name = "chCreateSubsetFolder"
        Me.chCreateSubsetFolder.Size = New System.Drawing.Size(352, 47)
        Me.chCreateSubsetFolder.TabIndex = 13
        Me.chCreateSubsetFolder.Text = "Create folders and subfolders base on the hierarchy of sheet set and/or drawing f" & _
            "older"
        Me.chCreateSubsetFolder.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.chCreateSubsetFolder.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 14)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox5)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GroupBox4)
        Me.SplitContainer1.Size = New System.Drawing.Size(877, 793)
        Me.SplitContainer1.SplitterDistance = 397
        Me.SplitContainer1.SplitterWidth = 5
        Me.SplitContainer1.TabIndex = 1
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chStartUp)
        Me.GroupBox5.Controls.Add(Me.trvDST)
        Me.GroupBox5.Controls.Add(Me.cmdOpen)
        Me.GroupBox5.Controls.Add(Me.PictureBox1)
        Me.GroupBox5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox5.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox5.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox5.Size = New System.Drawing.Size(397, 793)
        Me.GroupBox5.TabIndex = 28
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Sheet Sets, Drawings  and Dsd Files"
        '
        'chStartUp
        '
        Me.chStartUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chStartUp.AutoSize = True
        Me.chStartUp.Location = New System.Drawing.Point(13, 760)
        Me.chStartUp.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chStartUp.Name = "chStartUp"
        Me.chStartUp.Size = New System.Drawing.Size(281, 17)
        Me.chStartUp.TabIndex = 4
        Me.chStartUp.Text = "Start a new working session every time command runs"
        Me.ToolTip1.SetToolTip(Me.chStartUp, "Start a new working session every time command runs")
        Me.chStartUp.UseVisualStyleBackColor = True
        '
        'cmdOpen
        '
        Me.cmdOpen.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmdOpen.Image = Global.BrimeBex.Resources.ResourceImages.Image10()
        Me.cmdOpen.Location = New System.Drawing.Point(4, 16)
        Me.cmdOpen.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(389, 37)
        Me.cmdOpen.TabIndex = 2
        Me.cmdOpen.Text = "  Add Files or Folder - you can also drag-drop them in"
        Me.cmdOpen.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdOpen.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOpen.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PictureBox1.Location = New System.Drawing.Point(4, 743)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(389, 47)
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.lblPropertyGridOverlay)
        Me.GroupBox4.Controls.Add(Me.txProperties)
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Controls.Add(Me.txFormula)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.GroupBox3)
        Me.GroupBox4.Controls.Add(Me.chPreviewFilename)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox4.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox4.Size = New System.Drawing.Size(475, 793)
        Me.GroupBox4.TabIndex = 27
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Formula to compose output file name"
        '
        'lblPropertyGridOverlay
        '
        Me.lblPropertyGridOverlay.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPropertyGridOverlay.AutoSize = True
        Me.lblPropertyGridOverlay.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblPropertyGridOverlay.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPropertyGridOverlay.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblPropertyGridOverlay.Location = New System.Drawing.Point(68, 339)
        Me.lblPropertyGridOverlay.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPropertyGridOverlay.Name = "lblPropertyGridOverlay"
        Me.lblPropertyGridOverlay.Size = New System.Drawing.Size(233, 40)
        Me.lblPropertyGridOverlay.TabIndex = 31
        Me.lblPropertyGridOverlay.Text = "Select a drawing or layout in the" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "left list to see properties here."
        Me.lblPropertyGridOverlay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txProperties
        '
        Me.txProperties.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txProperties.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFieldName, Me.colFieldValue})
        Me.txProperties.GridLines = True
        Me.txProperties.LabelEdit = True
        Me.txProperties.Location = New System.Drawing.Point(10, 280)
        Me.txProperties.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txProperties.MinimumSize = New System.Drawing.Size(4, 115)
        Me.txProperties.MultiSelect = False
        Me.txProperties.Name = "txProperties"
        Me.txProperties.Size = New System.Drawing.Size(453, 244)
        Me.txProperties.TabIndex = 28
        Me.txProperties.UseCompatibleStateImageBehavior = False
        Me.txProperties.View = System.Windows.Forms.View.Details
        '
        'colFieldName
        '
        Me.colFieldName.Text = "Property (or field name)"
        Me.colFieldName.Width = 150
        '
        'colFieldValue
        '
        Me.colFieldValue.Text = "Value"
        Me.colFieldValue.Width = 200
        '
        'txFormula
        '
        Me.txFormula.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txFormula.DetectUrls = False
        Me.txFormula.Enabled = False
        Me.txFormula.Location = New System.Drawing.Point(10, 104)
        Me.txFormula.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txFormula.Multiline = False
        Me.txFormula.Name = "txFormula"
        Me.txFormula.Size = New System.Drawing.Size(453, 39)
        Me.txFormula.TabIndex = 5
        Me.txFormula.Text = ""
        Me.txFormula.WordWrap = False
        '
        'Label12
        '
        Me.Label12.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label12.Location = New System.Drawing.Point(10, 217)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(454, 60)
        Me.Label12.TabIndex = 5
        Me.Label12.Text = resources.GetString("Label12.Text")
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.txTitleBlockName)
        Me.GroupBox3.Controls.Add(Me.lbDesc)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.chPlotTitleBlock)
        Me.GroupBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(7, 633)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox3.Size = New System.Drawing.Size(465, 159)
        Me.GroupBox3.TabIndex = 27
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Title Blocks and Attributes"
        '
        'txTitleBlockName
        '
        Me.txTitleBlockName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txTitleBlockName.Location = New System.Drawing.Point(19, 48)
        Me.txTitleBlockName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txTitleBlockName.Name = "txTitleBlockName"
        Me.txTitleBlockName.Size = New System.Drawing.Size(423, 20)
        Me.txTitleBlockName.TabIndex = 14
        '
        'lbDesc
        '
        Me.lbDesc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbDesc.ForeColor = System.Drawing.Color.Red
        Me.lbDesc.Location = New System.Drawing.Point(16, 115)
        Me.lbDesc.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbDesc.Name = "lbDesc"
        Me.lbDesc.Size = New System.Drawing.Size(441, 35)
        Me.lbDesc.TabIndex = 5
        Me.lbDesc.Text = "..."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(13, 24)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(133, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Title Block Name Wildcard"
        '
        'chPlotTitleBlock
        '
        Me.chPlotTitleBlock.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chPlotTitleBlock.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chPlotTitleBlock.Location = New System.Drawing.Point(16, 78)
        Me.chPlotTitleBlock.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chPlotTitleBlock.Name = "chPlotTitleBlock"
        Me.chPlotTitleBlock.Size = New System.Drawing.Size(426, 36)
        Me.chPlotTitleBlock.TabIndex = 13
        Me.chPlotTitleBlock.Text = "If the selected drawing is not from a Sheet Set or a DSD file," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Plot all Title Bloc" & _
            "ks found in Model Space instead of Layouts" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.chPlotTitleBlock.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.chPlotTitleBlock.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(10, 192)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(171, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "Properties (fields) of selected sheet"
        '
        'cmdPreLog
        '
        Me.cmdPreLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPreLog.Location = New System.Drawing.Point(862, 813)
        Me.cmdPreLog.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdPreLog.Name = "cmdPreLog"
        Me.cmdPreLog.Size = New System.Drawing.Size(139, 42)
        Me.cmdPreLog.TabIndex = 3
        Me.cmdPreLog.Text = "See Previous Log"
        Me.cmdPreLog.UseVisualStyleBackColor = True
        '
        'btnNew
        '
        Me.btnNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNew.FlatAppearance.BorderSize = 0
        Me.btnNew.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNew.Image = Global.BrimeBex.Resources.ResourceImages.Image06()
        Me.btnNew.Location = New System.Drawing.Point(138, 818)
        Me.btnNew.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(33, 32)
        Me.btnNew.TabIndex = 4
        Me.btnNew.TabStop = False
        Me.ToolTip1.SetToolTip(Me.btnNew, "Start New Working Session")
        Me.btnNew.UseVisualStyleBackColor = True
        '
        'btnSaveAs
        '
        Me.btnSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAs.FlatAppearance.BorderSize = 0
        Me.btnSaveAs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveAs.Image = Global.BrimeBex.Resources.ResourceImages.Image13()
        Me.btnSaveAs.Location = New System.Drawing.Point(354, 818)
        Me.btnSaveAs.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(105, 32)
        Me.btnSaveAs.TabIndex = 4
        Me.btnSaveAs.TabStop = False
        Me.btnSaveAs.Text = "Save As"
        Me.btnSaveAs.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnSaveAs, "Save As")
        Me.btnSaveAs.UseVisualStyleBackColor = True
        '
        'btnOpen
        '
        Me.btnOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOpen.FlatAppearance.BorderSize = 0
        Me.btnOpen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOpen.Image = Global.BrimeBex.Resources.ResourceImages.Image09()
        Me.btnOpen.Location = New System.Drawing.Point(177, 818)
        Me.btnOpen.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(33, 32)
        Me.btnOpen.TabIndex = 4
        Me.btnOpen.TabStop = False
        Me.ToolTip1.SetToolTip(Me.btnOpen, "Open")
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSave.FlatAppearance.BorderSize = 0
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Image = Global.BrimeBex.Resources.ResourceImages.Image12()
        Me.btnSave.Location = New System.Drawing.Point(217, 818)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(127, 32)
        Me.btnSave.TabIndex = 4
        Me.btnSave.TabStop = False
        Me.btnSave.Text = " Save Changes"
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnSave, "Save")
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'chPDFSHX
        '
        Me.chPDFSHX.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chPDFSHX.AutoSize = True
        Me.chPDFSHX.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chPDFSHX.Location = New System.Drawing.Point(432, 65)
        Me.chPDFSHX.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chPDFSHX.Name = "chPDFSHX"
        Me.chPDFSHX.Size = New System.Drawing.Size(69, 19)
        Me.chPDFSHX.TabIndex = 27
        Me.chPDFSHX.Text = "PDFSHX"
        Me.ToolTip1.SetToolTip(Me.chPDFSHX, "Creates comments from text objects that use SHX fonts.")
        Me.chPDFSHX.UseVisualStyleBackColor = True
        '
        'cmdActivate
        '
        Me.cmdActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdActivate.Location = New System.Drawing.Point(723, 813)
        Me.cmdActivate.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdActivate.Name = "cmdActivate"
        Me.cmdActivate.Size = New System.Drawing.Size(128, 42)
        Me.cmdActivate.TabIndex = 4
        Me.cmdActivate.Text = "Activate"
        Me.cmdActivate.UseVisualStyleBackColor = True
        '
        'cmdOpenOutput
        '
        Me.cmdOpenOutput.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpenOutput.Location = New System.Drawing.Point(318, 16)
        Me.cmdOpenOutput.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdOpenOutput.Name = "cmdOpenOutput"
        Me.cmdOpenOutput.Size = New System.Drawing.Size(107, 35)
        Me.cmdOpenOutput.TabIndex = 14
        Me.cmdOpenOutput.Text = "Open folder"
        Me.cmdOpenOutput.UseVisualStyleBackColor = True
        '
        'cbOutputFolder
        '
        Me.cbOutputFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbOutputFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbOutputFolder.DropDownWidth = 350
        Me.cbOutputFolder.FormattingEnabled = True
        Me.cbOutputFolder.Items.AddRange(New Object() {"<Current Drawing Folder>"})
        Me.cbOutputFolder.Location = New System.Drawing.Point(108, 22)
        Me.cbOutputFolder.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbOutputFolder.Name = "cbOutputFolder"
        Me.cbOutputFolder.Size = New System.Drawing.Size(205, 23)
        Me.cbOutputFolder.TabIndex = 13
        '
        'cmnuOpen
        '
        Me.cmnuOpen.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmAddSheetSet, Me.tsmAddDwgs, Me.tsmAddFolder, Me.tsmAddDsd, Me.ToolStripSeparator1, Me.tsmAddCurrent, Me.tsmAddAllCurrentDwgs})
        Me.cmnuOpen.Name = "cmnuOpenDSTFile"
        Me.cmnuOpen.Size = New System.Drawing.Size(211, 142)
        '
        'tsmAddSheetSet
        '
        Me.tsmAddSheetSet.Name = "tsmAddSheetSet"
        Me.tsmAddSheetSet.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddSheetSet.Text = "Add Sheet Set"
        '
        'tsmAddDwgs
        '
        Me.tsmAddDwgs.Name = "tsmAddDwgs"
        Me.tsmAddDwgs.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddDwgs.Text = "Add Drawings"
        '
        'tsmAddFolder
        '
        Me.tsmAddFolder.Name = "tsmAddFolder"
        Me.tsmAddFolder.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddFolder.Text = "Add Folder Of Drawings"
        '
        'tsmAddDsd
        '
        Me.tsmAddDsd.Name = "tsmAddDsd"
        Me.tsmAddDsd.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddDsd.Text = "Add Dsd File"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(207, 6)
        '
        'tsmAddCurrent
        '
        Me.tsmAddCurrent.Name = "tsmAddCurrent"
        Me.tsmAddCurrent.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddCurrent.Text = "Add Current Drawing"
        '
        'tsmAddAllCurrentDwgs
        '
        Me.tsmAddAllCurrentDwgs.Name = "tsmAddAllCurrentDwgs"
        Me.tsmAddAllCurrentDwgs.Size = New System.Drawing.Size(210, 22)
        Me.tsmAddAllCurrentDwgs.Text = "Add All Opened Drawings"
        '
        'chMergePDF
        '
        Me.chMergePDF.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chMergePDF.Location = New System.Drawing.Point(15, 92)
        Me.chMergePDF.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chMergePDF.Name = "chMergePDF"
        Me.chMergePDF.Size = New System.Drawing.Size(299, 30)
        Me.chMergePDF.TabIndex = 25
        Me.chMergePDF.Text = "Plot to multi-sheet PDF files (if publish to PDF)"
        Me.chMergePDF.UseVisualStyleBackColor = True
        '
        'cmdPublish
        '
        Me.cmdPublish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPublish.Enabled = False
        Me.cmdPublish.Image = Global.BrimeBex.Resources.ResourceImages.Image01()
        Me.cmdPublish.Location = New System.Drawing.Point(1011, 813)
        Me.cmdPublish.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdPublish.Name = "cmdPublish"
        Me.cmdPublish.Size = New System.Drawing.Size(309, 42)
        Me.cmdPublish.TabIndex = 17
        Me.cmdPublish.Text = "   Publish selected sheets"
        Me.cmdPublish.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdPublish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPublish.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.chPDFSHX)
        Me.GroupBox2.Controls.Add(Me.chMergePDF)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.cmdBrowseOutFolder)
        Me.GroupBox2.Controls.Add(Me.cmdOpenOutput)
        Me.GroupBox2.Controls.Add(Me.cbOutputFolder)
        Me.GroupBox2.Controls.Add(Me.chCreateSubsetFolder)
        Me.GroupBox2.Controls.Add(Me.grMergePDF)
        Me.GroupBox2.Location = New System.Drawing.Point(896, 245)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox2.Size = New System.Drawing.Size(530, 288)
        Me.GroupBox2.TabIndex = 26
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Output If Plot To File"
        '
        'grMergePDF
        '
        Me.grMergePDF.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grMergePDF.Controls.Add(Me.txAllInOneFileName)
        Me.grMergePDF.Controls.Add(Me.grDrawingsOptions)
        Me.grMergePDF.Controls.Add(Me.grSheetSetOptions)
        Me.grMergePDF.Controls.Add(Me.opCustom)
        Me.grMergePDF.Controls.Add(Me.opAllInOne)
        Me.grMergePDF.Controls.Add(Me.Label11)
        Me.grMergePDF.Enabled = False
        Me.grMergePDF.Location = New System.Drawing.Point(7, 102)
        Me.grMergePDF.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grMergePDF.Name = "grMergePDF"
        Me.grMergePDF.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grMergePDF.Size = New System.Drawing.Size(514, 187)
        Me.grMergePDF.TabIndex = 26
        Me.grMergePDF.TabStop = False
        '
        'txAllInOneFileName
        '
        Me.txAllInOneFileName.Location = New System.Drawing.Point(176, 22)
        Me.txAllInOneFileName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txAllInOneFileName.Name = "txAllInOneFileName"
        Me.txAllInOneFileName.Size = New System.Drawing.Size(270, 23)
        Me.txAllInOneFileName.TabIndex = 0
        '
        'grDrawingsOptions
        '
        Me.grDrawingsOptions.Controls.Add(Me.opLayoutsInFolderName)
        Me.grDrawingsOptions.Controls.Add(Me.opLayoutsInDwgName)
        Me.grDrawingsOptions.Location = New System.Drawing.Point(243, 77)
        Me.grDrawingsOptions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grDrawingsOptions.Name = "grDrawingsOptions"
        Me.grDrawingsOptions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grDrawingsOptions.Size = New System.Drawing.Size(265, 104)
        Me.grDrawingsOptions.TabIndex = 5
        Me.grDrawingsOptions.TabStop = False
        Me.grDrawingsOptions.Text = "For sheets (layouts) in selected drawings"
        '
        'opLayoutsInFolderName
        '
        Me.opLayoutsInFolderName.AutoSize = True
        Me.opLayoutsInFolderName.Checked = True
        Me.opLayoutsInFolderName.Location = New System.Drawing.Point(19, 29)
        Me.opLayoutsInFolderName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opLayoutsInFolderName.Name = "opLayoutsInFolderName"
        Me.opLayoutsInFolderName.Size = New System.Drawing.Size(213, 19)
        Me.opLayoutsInFolderName.TabIndex = 3
        Me.opLayoutsInFolderName.TabStop = True
        Me.opLayoutsInFolderName.Text = "Group under drawing's folder name"
        Me.opLayoutsInFolderName.UseVisualStyleBackColor = True
        '
        'opLayoutsInDwgName
        '
        Me.opLayoutsInDwgName.AutoSize = True
        Me.opLayoutsInDwgName.Location = New System.Drawing.Point(19, 55)
        Me.opLayoutsInDwgName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opLayoutsInDwgName.Name = "opLayoutsInDwgName"
        Me.opLayoutsInDwgName.Size = New System.Drawing.Size(153, 19)
        Me.opLayoutsInDwgName.TabIndex = 3
        Me.opLayoutsInDwgName.Text = "Group by drawing name"
        Me.opLayoutsInDwgName.UseVisualStyleBackColor = True
        '
        'grSheetSetOptions
        '
        Me.grSheetSetOptions.Controls.Add(Me.opSheetsInShSet)
        Me.grSheetSetOptions.Controls.Add(Me.opSheetsInSubSet)
        Me.grSheetSetOptions.Controls.Add(Me.opSheetsInDwgName)
        Me.grSheetSetOptions.Location = New System.Drawing.Point(19, 77)
        Me.grSheetSetOptions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grSheetSetOptions.Name = "grSheetSetOptions"
        Me.grSheetSetOptions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grSheetSetOptions.Size = New System.Drawing.Size(217, 104)
        Me.grSheetSetOptions.TabIndex = 5
        Me.grSheetSetOptions.TabStop = False
        Me.grSheetSetOptions.Text = "For sheets in Sheet Set"
        '
        'opSheetsInShSet
        '
        Me.opSheetsInShSet.AutoSize = True
        Me.opSheetsInShSet.Checked = True
        Me.opSheetsInShSet.Location = New System.Drawing.Point(22, 29)
        Me.opSheetsInShSet.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opSheetsInShSet.Name = "opSheetsInShSet"
        Me.opSheetsInShSet.Size = New System.Drawing.Size(139, 19)
        Me.opSheetsInShSet.TabIndex = 3
        Me.opSheetsInShSet.TabStop = True
        Me.opSheetsInShSet.Text = "One PDF per SheetSet"
        Me.opSheetsInShSet.UseVisualStyleBackColor = True
        '
        'opSheetsInSubSet
        '
        Me.opSheetsInSubSet.AutoSize = True
        Me.opSheetsInSubSet.Location = New System.Drawing.Point(22, 55)
        Me.opSheetsInSubSet.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opSheetsInSubSet.Name = "opSheetsInSubSet"
        Me.opSheetsInSubSet.Size = New System.Drawing.Size(162, 19)
        Me.opSheetsInSubSet.TabIndex = 3
        Me.opSheetsInSubSet.Text = "Group under subset name"
        Me.opSheetsInSubSet.UseVisualStyleBackColor = True
        '
        'opSheetsInDwgName
        '
        Me.opSheetsInDwgName.AutoSize = True
        Me.opSheetsInDwgName.Location = New System.Drawing.Point(22, 82)
        Me.opSheetsInDwgName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opSheetsInDwgName.Name = "opSheetsInDwgName"
        Me.opSheetsInDwgName.Size = New System.Drawing.Size(153, 19)
        Me.opSheetsInDwgName.TabIndex = 3
        Me.opSheetsInDwgName.Text = "Group by drawing name"
        Me.opSheetsInDwgName.UseVisualStyleBackColor = True
        '
        'opCustom
        '
        Me.opCustom.AutoSize = True
        Me.opCustom.Location = New System.Drawing.Point(19, 50)
        Me.opCustom.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opCustom.Name = "opCustom"
        Me.opCustom.Size = New System.Drawing.Size(309, 19)
        Me.opCustom.TabIndex = 4
        Me.opCustom.Text = "Merged by group: PDF files are named after the group"
        Me.opCustom.UseVisualStyleBackColor = True
        '
        'opAllInOne
        '
        Me.opAllInOne.AutoSize = True
        Me.opAllInOne.Checked = True
        Me.opAllInOne.Location = New System.Drawing.Point(19, 22)
        Me.opAllInOne.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.opAllInOne.Name = "opAllInOne"
        Me.opAllInOne.Size = New System.Drawing.Size(143, 19)
        Me.opAllInOne.TabIndex = 1
        Me.opAllInOne.TabStop = True
        Me.opAllInOne.Text = "Merged all to one file: "
        Me.opAllInOne.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(454, 25)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(28, 15)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = ".pdf"
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(14, 827)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(97, 15)
        Me.Label9.TabIndex = 23
        Me.Label9.Text = "Working Session:"
        '
        'btnCloseWithoutSave
        '
        Me.btnCloseWithoutSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCloseWithoutSave.FlatAppearance.BorderSize = 0
        Me.btnCloseWithoutSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCloseWithoutSave.Image = Global.BrimeBex.Resources.ResourceImages.Image05()
        Me.btnCloseWithoutSave.Location = New System.Drawing.Point(465, 819)
        Me.btnCloseWithoutSave.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnCloseWithoutSave.Name = "btnCloseWithoutSave"
        Me.btnCloseWithoutSave.Size = New System.Drawing.Size(217, 32)
        Me.btnCloseWithoutSave.TabIndex = 4
        Me.btnCloseWithoutSave.Text = "   Close Without Save"
        Me.btnCloseWithoutSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCloseWithoutSave.UseVisualStyleBackColor = True
        Me.btnCloseWithoutSave.Visible = False
        '
        'cmnuFormula
        '
        Me.cmnuFormula.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripMenuItem4, Me.ToolStripSeparator5, Me.ToolStripMenuItem5, Me.ToolStripMenuItem6, Me.ToolStripSeparator6, Me.ToolStripMenuItem7, Me.ToolStripMenuItem8})
        Me.cmnuFormula.Name = "cmnuOpenDSTFile"
        Me.cmnuFormula.Size = New System.Drawing.Size(211, 192)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem1.Text = "Add Sheet Set"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem2.Text = "Add Drawings"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem3.Text = "Add Folder Of Drawings"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem4.Text = "Add Dsd File"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(207, 6)
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem5.Text = "Add Current Drawing"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem6.Text = "Add All Opened Drawings"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(207, 6)
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        Me.ToolStripMenuItem7.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem7.Text = "Save List"
        '
        'ToolStripMenuItem8
        '
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        Me.ToolStripMenuItem8.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItem8.Text = "Open Saved List"
        '
        'frmDSTPublish
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(1440, 864)
        Me.Controls.Add(Me.cmdLoadLisp)
        Me.Controls.Add(Me.btnCloseWithoutSave)
        Me.Controls.Add(Me.chPublishInBackground)
        Me.Controls.Add(Me.btnSaveAs)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.btnNew)
        Me.Controls.Add(Me.cmdActivate)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdPreLog)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdPublish)
        Me.Controls.Add(Me.GroupBox2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MinimumSize = New System.Drawing.Size(1364, 718)
        Me.Name = "frmDSTPublish"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "FENROTOR Batch Publish"
        Me.cmnuTreeView.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.cmnuOpen.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grMergePDF.ResumeLayout(False)
        Me.grMergePDF.PerformLayout()
        Me.grDrawingsOptions.ResumeLayout(False)
        Me.grDrawingsOptions.PerformLayout()
        Me.grSheetSetOptions.ResumeLayout(False)
        Me.grSheetSetOptions.PerformLayout()
        Me.cmnuFormula.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
