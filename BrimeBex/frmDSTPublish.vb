' Handlers here keep a drawing tree (trvDST, driven through treeviewAcadSelect) in step with the
' title-block settings. Toggling the title-block checkbox switches what the tree lists, reloads
' every drawing once, then calls TitleBlockWildcardChange(True) so it does not reload again.
' Typing a title-block name only sets titleblockchanged; the reload or layout update waits until
' the box is validated or Enter is pressed. Most paths end by calling trvDST_AfterSelect with
' Nothing arguments to refresh the current selection. While freeze is True, the checkbox handler
' and the validation handler return early.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex.AutoCAD_Select
Imports Toolbox

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmDSTPublish
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set on every keystroke in the title-block name box and cleared at the end of
	''' TitleBlockWildcardChange; validation does nothing more when it is False.
	''' </summary>
	Dim titleblockchanged As Boolean
	''' <summary>
	''' Reset to zero before each reload or layout update that follows a title-block change.
	''' </summary>
	Dim total_titleblock_found As Integer
	''' <summary>
	''' Caption passed to ReloadAllDrawings for its progress display.
	''' </summary>
	Dim TitleOfProgressionBar As String = "Open drawings ... "

	Private components As System.ComponentModel.IContainer

	Friend WithEvents tsmExpandAll As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents tsmCollapseAll As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
	Friend WithEvents chPlotTitleBlock As CheckBox
	Friend WithEvents Label6 As Label
	Friend WithEvents Label9 As Label
	Friend WithEvents btnNew As Button
	Friend WithEvents btnSaveAs As Button
	Friend WithEvents btnCloseWithoutSave As Button
	Friend WithEvents btnOpen As Button
	Friend WithEvents btnSave As Button
	Friend WithEvents GroupBox5 As GroupBox
	Friend WithEvents GroupBox4 As GroupBox
	Friend WithEvents Label10 As Label
	Friend WithEvents grMergePDF As GroupBox
	Friend WithEvents txAllInOneFileName As TextBox
	Friend WithEvents grDrawingsOptions As GroupBox
	Friend WithEvents opLayoutsInFolderName As RadioButton
	Friend WithEvents opLayoutsInDwgName As RadioButton
	Friend WithEvents grSheetSetOptions As GroupBox
	Friend WithEvents opSheetsInSubSet As RadioButton
	Friend WithEvents opSheetsInDwgName As RadioButton
	Friend WithEvents opCustom As RadioButton
	Friend WithEvents opAllInOne As RadioButton
	Friend WithEvents Label11 As Label
	Friend WithEvents txTitleBlockName As TextBox
	Friend WithEvents lbDesc As Label
	Friend WithEvents lbDescPageSetups As Label
	Friend WithEvents Label12 As Label
	Friend WithEvents txProperties As ListView
	Friend WithEvents colFieldName As ColumnHeader
	Friend WithEvents colFieldValue As ColumnHeader
	Friend WithEvents cmnuFormula As ContextMenuStrip
	Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem3 As ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem4 As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
	Friend WithEvents ToolStripMenuItem5 As ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem6 As ToolStripMenuItem
	Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
	Friend WithEvents ToolStripMenuItem7 As ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem8 As ToolStripMenuItem
	Friend WithEvents opSheetsInShSet As RadioButton
	Friend WithEvents cmdLoadLisp As Button
	Friend WithEvents chPDFSHX As CheckBox
	Friend WithEvents PictureBox1 As PictureBox
	Friend WithEvents chStartUp As CheckBox
	Friend WithEvents cmdPlotStamp As Button
	Friend WithEvents lblPropertyGridOverlay As Label

	Private mPlots As List(Of Autodesk.AutoCAD.DatabaseServices.PlotSettings)
	Private PlotUI As PlotSettingUI

	Private WithEvents treeviewAcadSelect As AutoCAD_Select.AutoCADSelectTreeView
	Private freeze As Boolean
	Private Shared DebugThisFlag As Boolean
	Dim tooltip As New ToolTip

	''' <summary>
	''' True only while the expand/collapse handler walks the top-level nodes.
	''' </summary>
	Private mfreeze As Boolean

	Private cFormula As String
	Private nodemouseclick_flag As Boolean
	Friend Shared mLogs As LogTexts

	Private outfolderpath As String
	Private firstDwgSelected As String

	Dim selectedPs As PlotSettings
	Private timer As System.Timers.Timer
	Private timerCall As DateTime

	Private mLispFilePath As String

	Private Shared DocsControls As DocSSPControls

	Private mNoAcadDocMode As Boolean
	Dim fieldbox As FieldTextBox
	Dim dateformats As String() = {"yy-MM-dd", "dd-MM-yy", "MM-dd-yy", "yy-dd-MM", "yyyy-MM-dd", "dd-MM-yyyy", "MM-dd-yyyy", "yyyy-dd-MM", "dd-MM", "MM-dd"}

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub cmdOpen_Click(sender As Object, e As EventArgs) Handles cmdOpen.Click
		Dim p As Point = MousePosition
		p.Offset(0, 5)
		cmnuOpen.Show(p)
	End Sub
	''' <summary>
	''' Returns early when the tree holds no drawings; otherwise enables publishing, clears the
	''' property list behind its overlay label, refreshes the filename preview, rebuilds the fields
	''' menu and attaches the tree's context menu.
	''' </summary>
	Private Sub pEnableControlsUponFilesAdded()
		If treeviewAcadSelect.CountDrawings = 0 Then Exit Sub

		cmdPublish.Enabled = True
		txFormula.Enabled = True
		txProperties.Items.Clear()
		lblPropertyGridOverlay.Visible = True
		' Called with Nothing for sender and arguments, so that handler must not depend on them.
		chPreviewFilename_CheckedChanged(Nothing, Nothing)

		pInitFieldsMenu()
		trvDST.ContextMenuStrip = cmnuTreeView


	End Sub
	''' <summary>
	''' Looks up the tree node of every drawing and, when a node exists and the drawing has objects,
	''' the node of each object.
	''' </summary>
	Private Sub Audit()
		Dim node As TreeNode
		For Each mDwgFile As AutoCAD_Select.DrawingFile In treeviewAcadSelect.AllDwgFiles

			node = treeviewAcadSelect.GetNodeFromObject(mDwgFile)
			If node Is Nothing = False Then
				If mDwgFile.DrawingObjects Is Nothing = False Then
					For Each sheet As AutoCAD_Select.DrawingObject In mDwgFile.DrawingObjects
						node = treeviewAcadSelect.GetNodeFromObject(sheet)
					Next
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Serves both menu items; sender decides whether to expand or collapse.
	''' </summary>
	Private Sub tsmExpandAll_Click(sender As Object, e As System.EventArgs) Handles tsmExpandAll.Click, tsmCollapseAll.Click
		Dim nodetocollapse As TreeNode = trvDST.SelectedNode
		trvDST.SuspendLayout()
		Dim havedrawing As Boolean = False

		' Only expanding loads drawings; for collapse havedrawing stays False, so the node loop
		' always runs.
		If sender Is tsmExpandAll Then treeviewAcadSelect.LoadAllDrawings(havedrawing)

		If havedrawing = False Then
			mfreeze = True
			For Each tNode As TreeNode In trvDST.Nodes
				nodetocollapse = tNode

				If sender Is tsmCollapseAll Then
					' With False, child nodes are collapsed as well as the top node.
					nodetocollapse.Collapse(False)
				Else
					nodetocollapse.ExpandAll()
				End If

			Next
			mfreeze = False
		End If

		trvDST.ResumeLayout()
		' Refreshes the views that depend on the selection after the bulk change.
		trvDST_AfterSelect(trvDST, Nothing)
	End Sub

	Private Sub chPlotTitleBlock_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chPlotTitleBlock.CheckedChanged
		If freeze Then Exit Sub

		' Switches the tree between listing title blocks and listing layouts, with the matching
		' image key.
		If chPlotTitleBlock.Checked Then
			treeviewAcadSelect.selectOpts.ObjectTypeName = "TitleBlock"
			treeviewAcadSelect.selectOpts.ObjectImageKey = "Titleblock"
		Else
			treeviewAcadSelect.selectOpts.ObjectTypeName = "Layout"
			treeviewAcadSelect.selectOpts.ObjectImageKey = "Sheet"
		End If
		titleblockchanged = True
		total_titleblock_found = 0
		If txTitleBlockName.Text <> "" Then lbDesc.Text = "No title block found yet"

		' The single reload for this change; passing True below stops TitleBlockWildcardChange
		' from reloading a second time.
		treeviewAcadSelect.ReloadAllDrawings(TitleOfProgressionBar, Me)
		TitleBlockWildcardChange(True)
		trvDST_AfterSelect(trvDST, Nothing)
	End Sub
	Private Sub txTitleBlockName_TextChanged(sender As System.Object, e As System.EventArgs) Handles txTitleBlockName.TextChanged
		titleblockchanged = True
	End Sub
	Private Sub txTitleBlockName_Validated(sender As Object, e As System.EventArgs) Handles txTitleBlockName.Validated
		' The message is updated even while freeze is True, before the early exits.
		If txTitleBlockName.Text = "" Then
			lbDesc.Text = "Title block name is empty. No title block and attributes will be found."

		Else
			lbDesc.Text = ""
		End If
		If freeze Then Exit Sub
		If titleblockchanged = False Then Exit Sub

		' Assigning the trimmed text raises TextChanged again, which sets titleblockchanged back
		' to True until TitleBlockWildcardChange clears it.
		txTitleBlockName.Text = txTitleBlockName.Text.Trim

		TitleBlockWildcardChange()
		chPreviewFilename_CheckedChanged(chPreviewFilename, Nothing)
	End Sub
	''' <summary>
	''' Example: checked with reloadalready False resets the count and reloads all drawings; checked
	''' with True only refreshes the selection; unchecked always updates the drawing layouts instead
	''' of reloading.
	''' </summary>
	Private Sub TitleBlockWildcardChange(Optional ByVal reloadalready As Boolean = False)

		If chPlotTitleBlock.Checked Then
			If reloadalready = False Then
				total_titleblock_found = 0
				If txTitleBlockName.Text <> "" Then lbDesc.Text = "No title found yet"
				treeviewAcadSelect.ReloadAllDrawings(TitleOfProgressionBar, Me)
			End If
		Else
			total_titleblock_found = 0
			If txTitleBlockName.Text <> "" Then lbDesc.Text = "No layout with title block found yet"
			UpdateTitleBlockToDrawingLayouts()
		End If

		trvDST_AfterSelect(trvDST, Nothing)

		' Cleared last so that a later validation with no edits skips this work.
		titleblockchanged = False

	End Sub
	Private Sub txTitleBlockName_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txTitleBlockName.KeyPress
		' Enter runs validation at once, with Nothing as the event arguments.
		If e.KeyChar = vbCr Then
			txTitleBlockName_Validated(sender, Nothing)
		End If
	End Sub
	''' <summary>
	''' Before a drawing closes, reloads its data when a title-block name is set, passing the file
	''' name of its database, the name as a one-element array and the drawing itself.
	''' </summary>
	Private Sub DrawingDatabaseIsGoingToClose(ByVal mDwg As AcadDrawing)
		If txTitleBlockName.Text <> "" Then DwgData.LoadDrawing(Commons1.ThisFileName(mDwg.Database),
																															{txTitleBlockName.Text}, True, False, False, Nothing, mDwg)
	End Sub

End Class
