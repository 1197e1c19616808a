Partial Class frmDSTPublish
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Friend WithEvents trvDST As System.Windows.Forms.TreeView
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmnuTreeView As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cbPageSetup As System.Windows.Forms.ComboBox
    Friend WithEvents cbCTB As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbPapersize As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdPublish As System.Windows.Forms.Button
    Friend WithEvents chPreviewFilename As System.Windows.Forms.CheckBox

    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents cmdBrowseOutFolder As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chCreateSubsetFolder As System.Windows.Forms.CheckBox
    Friend WithEvents lbPlotterDesc As System.Windows.Forms.Label
    Friend WithEvents cmdBrowsePageSetupsDwg As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cbPlotters As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents CheckUncheckALLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdPreLog As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents txFormula As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdActivate As System.Windows.Forms.Button
    Friend WithEvents OpenDrawingFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdOpenOutput As System.Windows.Forms.Button
    Friend WithEvents OpenDrawingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbOutputFolder As System.Windows.Forms.ComboBox
    Friend WithEvents cbDwgForPageSetup As System.Windows.Forms.ComboBox
    Friend WithEvents cmnuOpen As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmAddSheetSet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmAddDwgs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmAddDsd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmAddFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chMergePDF As System.Windows.Forms.CheckBox
    Friend WithEvents tsmAddCurrent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmAddAllCurrentDwgs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chPlotStamp As System.Windows.Forms.CheckBox
    Friend WithEvents chPublishInBackground As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
End Class
