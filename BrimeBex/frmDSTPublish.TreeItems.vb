' Links a title-block block name typed in txTitleBlockName to the drawings, layouts, sheet-set
' sheets and DSD sheets held in the tree view, and handles the menu commands that add, remove,
' open and check those items. Each lookup calls DwgData.LoadDrawing with that name as its only
' pattern, and treats a matched block reference whose layout text is wrapped in parentheses as
' sitting on the layout named inside them. The results are stored in each item's XTagObject.
' update_total_titleblock_count later reads those tags, without reopening drawings, to recount and
' refresh lbDesc. The tags must therefore be refreshed by UpdateTitleBlockToDrawingLayouts,
' SheetSetShown, DSDSetShown or DrawingObjectAdded before the count reflects the current
' title-block name. The field total_titleblock_found is shared by these methods and written by
' several of them.
Option Strict Off
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.ApplicationServices.Core

Imports Toolbox
Imports System.ComponentModel

Imports BrimeBex.AutoCAD_Select

Partial Public Class frmDSTPublish
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    ''' <summary>
    ''' Add custom drawing objects for processing
    ''' </summary>
    Private Sub DrawingFileGetCustomDrawingObjects(ByVal DrawingFile As DrawingFile, ByRef DwgObjs As List(Of DrawingObject), ByRef DwgOpenError As String)
        ' When the form is gone or no title-block name is given, DwgObjs is left untouched and
        ' DwgOpenError keeps whatever the caller passed in.
        If Me.IsDisposed Then Return
        If txTitleBlockName.Text = "" Then Return

        Dim DwgData = AddOrGetDwgData_and_UpdateWildcards(DrawingFile)
        If Not DwgData.errorOpen Then
            Dim blockreffound As Integer
            For Each bData As BdefData In DwgData
                blockreffound += 1
                If bData.matched Then
                    For Each kBRef As BrefData In bData
                        ' Layout text is expected as "(Name)". For "(Layout1)", which has length
                        ' 9, Substring(1, 7) yields "Layout1". References whose layout text lacks
                        ' the parentheses are skipped.
                        If kBRef.layout.StartsWith("(") AndAlso kBRef.layout.EndsWith(")") Then
                            Dim sheetname As String = kBRef.layout.Substring(1, kBRef.layout.Length - 2)
                            ' One DrawingObject is created per matching reference. A layout
                            ' holding two matching references therefore produces two entries,
                            ' named like "Layout1 | TB" from the layout and the block's effective
                            ' name.
                            Dim newDwgObj = New DrawingObject(sheetname & " | " & bData.EffectiveName, DrawingFile, 0)
                            DwgObjs.Add(newDwgObj)
                            ' The tag here holds a single BrefData, not the List(Of BrefData) that
                            ' the other lookups in this file store.
                            newDwgObj.XTagObject = kBRef
                            newDwgObj.Desc = "tb"
                            ' The running total is added to, not reset. Elsewhere in this file it
                            ' is overwritten by UpdateTitleBlockToDrawingLayouts and reset by
                            ' update_total_titleblock_count.
                            total_titleblock_found += 1
                        End If
                    Next
                End If
            Next

            lbDesc.Text = total_titleblock_found.ToString & " title block(s) found."
        Else
            ' When the drawing cannot be opened, no objects are added and the load error is passed
            ' back through the ByRef argument.
            DwgOpenError = DwgData.errorOpenMsg
        End If
    End Sub

    Private Function AddOrGetDwgData_and_UpdateWildcards(ByVal DrawingFile As DrawingFile) As DwgData
        ' Uses the same LoadDrawing arguments as GetTitleBlockInLayout, so both read a drawing
        ' with the same single pattern and options.
        Return DwgData.LoadDrawing(DrawingFile.Path, New String() {txTitleBlockName.Text}, True, False, False, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Recomputes the title-block list for every item in the tree, behind a progress bar with one
    ''' step per item. The total it reports counts layouts that have at least one title block, not
    ''' individual references.
    ''' </summary>
    Private Sub UpdateTitleBlockToDrawingLayouts()

        Dim filecount As Integer
        Dim sCol = treeviewAcadSelect.AllItems(False)
        ' Lock here and Release at the end bracket the progress-bar session, so both must stay
        ' paired around the loop.
        Toolbox.MessageBoxX.Lock(False)
        Toolbox.MessageBoxX.StartProgressionBarX(TitleOfProgressionBar, "", sCol.Count, -1, -1, Me)
        For Each sAdded In sCol
            Try
                Dim dwgObject As DrawingObject
                Dim bDatas As List(Of BrefData) = Nothing
                dwgObject = TryCast(sAdded, DrawingObject)

                If Not dwgObject Is Nothing Then
                    ' The tag is cleared before the lookup. If GetTitleBlockInLayout throws, the
                    ' item is then left with Nothing rather than a stale list from an earlier
                    ' title-block name.
                    dwgObject.XTagObject = Nothing
                    ' A DrawingObject's name is used as the layout name, and its parent's path as
                    ' the drawing to open.
                    bDatas = GetTitleBlockInLayout(dwgObject.Parent.Path, dwgObject.Name)
                    dwgObject.XTagObject = bDatas
                Else
                    Dim sheetItem = TryCast(sAdded, Sheet)
                    If Not sheetItem Is Nothing Then
                        sheetItem.XTagObject = Nothing
                        bDatas = GetTitleBlockInLayout(sheetItem.FilePath, sheetItem.LayoutName)
                        sheetItem.XTagObject = bDatas
                    Else
                        Dim gsheet = TryCast(sAdded, dsdSheet)
                        If Not gsheet Is Nothing Then
                            gsheet.XTagObject = Nothing
                            bDatas = GetTitleBlockInLayout(gsheet.Path, gsheet.Name)
                            gsheet.XTagObject = bDatas
                        End If
                    End If
                End If

                ' Items of other types leave bDatas as Nothing and are not counted. An empty list,
                ' such as one caused by a failed open, is not counted either.
                If Not bDatas Is Nothing Then
                    If bDatas.Count > 0 Then filecount += 1
                End If

                ' The step and the cancel check sit inside the Try. An AutoCAD exception earlier
                ' in the iteration skips both for that item.
                MessageBoxX.NextStepForward(1, Nothing)
                If MessageBoxX.mProgBar.CancelClicked Then
                    ' On cancel, the count gathered so far is still written to the total and to
                    ' lbDesc.
                    Exit For
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MessageBoxX.Show(ex.Message, True, False, False)
            End Try
        Next
        Me.total_titleblock_found = filecount
        lbDesc.Text = Me.total_titleblock_found.ToString & " layouts with titleblocks found."

        Toolbox.MessageBoxX.CloseProgressBar()
        MessageBoxX.Release(Nothing)

    End Sub

    ''' <summary>
    ''' Returns the matched references whose layout name equals sheetlayoutname, ignoring case. The
    ''' result is an empty list when no name is entered, the drawing fails to open or nothing
    ''' matches, and Nothing only when the form is disposed.
    ''' </summary>
    Private Function GetTitleBlockInLayout(ByVal drawingfilepath As String, ByVal sheetlayoutname As String) As List(Of BrefData)
        If Me.IsDisposed Then Return Nothing

        Dim bDataColl = New List(Of BrefData)
        Dim blockreffound As Integer = 0
        If txTitleBlockName.Text <> "" Then
            Dim dwgInfo = DwgData.LoadDrawing(drawingfilepath, New String() {txTitleBlockName.Text}, True, False, False, Nothing, Nothing)
            ' Both sides are upper-cased, so "layout1" matches a reference on "(LAYOUT1)".
            sheetlayoutname = sheetlayoutname.ToUpper

            ' An open error yields an empty list. The error message is not passed on, so callers
            ' cannot tell a failed open from a layout without title blocks.
            If Not dwgInfo.errorOpen Then
                For Each bData As BdefData In dwgInfo
                    blockreffound += 1
                    If bData.matched Then
                        For Each kBRef As BrefData In bData
                            If kBRef.layout.StartsWith("(") AndAlso kBRef.layout.EndsWith(")") Then
                                Dim sheetname As String = kBRef.layout.Substring(1, kBRef.layout.Length - 2)
                                If sheetname.ToUpper = sheetlayoutname Then
                                    bDataColl.Add(kBRef)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return bDataColl
    End Function
    ''' <summary>
    ''' With no title-block name, sheet tags are left exactly as they were, and the count is not
    ''' refreshed.
    ''' </summary>
    Private Sub SheetSetShown(ByVal shownSheetSet As SheetSet)
        If txTitleBlockName.Text <> "" Then
            For Each itemValue In shownSheetSet.AllItems.Values
                Dim sheetItem As Sheet = TryCast(itemValue, Sheet)
                If Not sheetItem Is Nothing Then
                    sheetItem.XTagObject = Nothing
                    Dim bDatas = GetTitleBlockInLayout(sheetItem.FilePath, sheetItem.LayoutName)
                    sheetItem.XTagObject = bDatas
                    treeviewAcadSelect.GetNodeFromObject(sheetItem)
                End If
            Next
            ' The recount runs once, after every sheet of the set has a fresh tag.
            Me.update_total_titleblock_count()
        End If
    End Sub

    ''' <summary>
    ''' There is no name check here. When the name is empty, GetTitleBlockInLayout returns empty
    ''' lists, so every DSD sheet tag becomes an empty list.
    ''' </summary>
    Private Sub DSDSetShown(ByVal shownDsdSet As dsdSet)
        For Each glist In shownDsdSet.Drawings.Values
            For Each dsheet In glist
                dsheet.XTagObject = Nothing
                Dim bDatas = GetTitleBlockInLayout(dsheet.Path, dsheet.Name)
                dsheet.XTagObject = bDatas
                treeviewAcadSelect.GetNodeFromObject(dsheet)
            Next
            ' The recount runs after each drawing group, so lbDesc updates group by group while
            ' the set is processed.
            Me.update_total_titleblock_count()
        Next
    End Sub

    Private Sub DrawingObjectAdded(ByVal dwgLayoutOrTitleblock As DrawingObject, ByVal nod As TreeNode)
        ' The layout lookup runs only in "Layout" selection mode. Otherwise the tag is kept, for
        ' example the single BrefData set by DrawingFileGetCustomDrawingObjects.
        If treeviewAcadSelect.selectOpts.ObjectTypeName = "Layout" Then
            With dwgLayoutOrTitleblock
                .XTagObject = Nothing
                Dim bDatas = GetTitleBlockInLayout(.Parent.Path, .Name)
                .XTagObject = bDatas
            End With
        End If

        nod.Text = dwgLayoutOrTitleblock.Name
        Dim warning As Boolean
        If chPreviewFilename.Checked Then
            ' With preview on, the node shows the file name generated from txFormula. pGenFileName
            ' raises warning through its ByRef argument to flag a problem with the result.
            nod.Text = pGenFileName(dwgLayoutOrTitleblock, txFormula.Text, warning)
        End If
        ' When preview is off, warning stays False, so the node is always drawn black.
        If warning Then
            nod.ForeColor = Color.Red
        Else
            nod.ForeColor = Color.Black
        End If
        Me.update_total_titleblock_count()
    End Sub

    Private Sub SetTreeNodeBold_Error()
        treeviewAcadSelect.SetPrimeNodesBold()
    End Sub


    Private Sub tsmAddSheetSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddSheetSet.Click
        Dim sheetSetPath() As String = Nothing
        ' BrowseSheetSet fills sheetSetPath with the chosen file path or paths when it returns
        ' True.
        If treeviewAcadSelect.BrowseSheetSet(True, sheetSetPath) Then
            pEnableControlsUponFilesAdded()

            SetTreeNodeBold_Error()

            For Each sfile In treeviewAcadSelect.SheetSets
                ' Only the first chosen path is compared, ignoring case, so this needs at least
                ' one path whenever the browse returns True. The matching set's output folder is
                ' then offered as an output folder.
                If sfile.Path.ToUpper = sheetSetPath(0).ToUpper Then
                    If sfile.OutputFolderPath <> "" Then
                        pAddOutputFolder(sfile.OutputFolderPath)
                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' One handler serves both menu items, and the sender decides between the active drawing only
    ''' and all open drawings.
    ''' </summary>
    Private Sub tsmAddCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddCurrent.Click, tsmAddAllCurrentDwgs.Click
        If sender Is tsmAddCurrent Then
            Dim doc = ThisDocument()
            If doc Is Nothing Then
                Commons.MessageBoxShow("No drawing is open")
                Exit Sub
            Else
                ' An unsaved drawing has no file to load. It is refused with a message for the
                ' single case and skipped silently in the all-documents loop.
                If doc.IsNamedDrawing Then
                    With treeviewAcadSelect
                        .ShowDwg(doc.Name, "", True)
                    End With
                    pEnableControlsUponFilesAdded()
                Else
                    Commons.MessageBoxShow("Current drawing is not saved")
                End If
            End If
        Else
            For Each doc As Autodesk.AutoCAD.ApplicationServices.Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                If doc.IsNamedDrawing Then
                    With treeviewAcadSelect
                        .ShowDwg(doc.Name, "", True)
                    End With
                End If
            Next
            ' Controls are enabled even when no open drawing was named and nothing was added.
            pEnableControlsUponFilesAdded()
        End If
    End Sub

    Private Sub tsmAddDwgs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddDwgs.Click
        Dim fileout() As String = Nothing
        ' The filter alternates description and pattern, giving a DWG entry and a DXF entry.
        Dim fil As String = "dwg|*.dwg|Dxf files|*.dxf"

        If treeviewAcadSelect.BrowseDrawings(True, fileout, fil) Then
            pEnableControlsUponFilesAdded()
        End If
    End Sub

    Private Sub tsmAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddFolder.Click
        ' Folder browsing collects files with either extension.
        Dim vArray() As String = New String() {".dwg", ".dxf"}
        If treeviewAcadSelect.BrowseFolder("", vArray) Then
            pEnableControlsUponFilesAdded()
            SetTreeNodeBold_Error()
        End If
    End Sub

    Private Sub tsmAddDsd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddDsd.Click
        If treeviewAcadSelect.BrowseDsdSet(True, Nothing) Then
            pEnableControlsUponFilesAdded()

            SetTreeNodeBold_Error()
        End If
    End Sub

    Private Sub RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Click
        ' The menu item is enabled only for top-level nodes (see cmnuTreeView_Opening). The
        ' selection state and the count are refreshed afterwards because the removed item's tags
        ' no longer apply.
        treeviewAcadSelect.Remove(trvDST.SelectedNode, False)

        Me.sheets_SelectionChanged()
        Me.update_total_titleblock_count()
    End Sub

    ''' <summary>
    ''' Recounts from the tags already stored on the items, without reopening any drawing. With no
    ''' title-block name, the total stays 0 and lbDesc is cleared.
    ''' </summary>
    Private Sub update_total_titleblock_count()
        total_titleblock_found = 0

        lbDesc.Text = ""
        Dim sCol As Collection
        'count up all titleblock found
        If txTitleBlockName.Text <> "" Then
            sCol = treeviewAcadSelect.AllItems(False)
            For Each sAdded In sCol
                Try
                    Dim dwgObject As DrawingObject

                    dwgObject = TryCast(sAdded, DrawingObject)
                    ' In plot-title-block mode, only DrawingObjects are counted, one per object
                    ' with any tag. Sheet and DSD sheet items are ignored.
                    If chPlotTitleBlock.Checked Then
                        If Not dwgObject Is Nothing AndAlso dwgObject.XTagObject IsNot Nothing Then
                            Me.total_titleblock_found += 1
                        End If
                    Else
                        Dim bDatas As List(Of BrefData) = Nothing

                        If Not dwgObject Is Nothing Then
                            ' With Option Strict Off, the tag is converted to List(Of BrefData) at
                            ' run time. The count below relies on the tag holding such a list.
                            bDatas = dwgObject.XTagObject
                        Else
                            Dim sheetItem = TryCast(sAdded, Sheet)
                            If Not sheetItem Is Nothing Then
                                bDatas = sheetItem.XTagObject
                            Else
                                Dim gsheet = TryCast(sAdded, dsdSheet)
                                If Not gsheet Is Nothing Then
                                    bDatas = gsheet.XTagObject
                                End If
                            End If
                        End If

                        ' Only a tag that holds at least one title block is counted.
                        If Not bDatas Is Nothing AndAlso bDatas.Count > 0 Then
                            Me.total_titleblock_found += 1
                        End If
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MessageBoxX.Show(ex.Message, True, False, False)
                End Try

            Next
            If Me.total_titleblock_found = 0 Then
                lbDesc.Text = "No title block found yet."
            Else
                ' The wording follows the counting mode: individual title blocks in
                ' plot-title-block mode, otherwise layouts that contain at least one.
                If chPlotTitleBlock.Checked Then
                    lbDesc.Text = Me.total_titleblock_found.ToString & " title block(s) found."
                Else
                    lbDesc.Text = Me.total_titleblock_found.ToString & " layout(s) with title blocks found."
                End If
            End If
        End If

    End Sub

    Private Sub cmnuTreeView_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmnuTreeView.Opening
        Dim nod As TreeNode = trvDST.SelectedNode
        If nod Is Nothing Then
            'no node is selected
            OpenDrawingFolderToolStripMenuItem.Enabled = False
            OpenDrawingToolStripMenuItem.Enabled = False
            RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Enabled = False
        Else
            ' Removal is allowed only for root nodes, matching the primary-item-only removal in
            ' its handler.
            RemoveSelectedItemPrimaryItemOnlyToolStripMenuItem.Enabled = nod.Parent Is Nothing

            OpenDrawingFolderToolStripMenuItem.Enabled = True
            OpenDrawingToolStripMenuItem.Enabled = True

            ' Open Drawing stays enabled only for tags that resolve to a single drawing file: a
            ' Sheet, DrawingFile, DrawingObject, dsdSheet or list of dsdSheet. These are the same
            ' types OpenDrawingToolStripMenuItem_Click handles.
            If Not TypeOf (nod.Tag) Is Sheet AndAlso Not TypeOf (nod.Tag) Is AutoCAD_Select.DrawingFile AndAlso Not TypeOf (nod.Tag) Is AutoCAD_Select.DrawingObject AndAlso Not TypeOf (nod.Tag) Is dsdSheet AndAlso Not TypeOf (nod.Tag) Is List(Of dsdSheet) Then
                OpenDrawingToolStripMenuItem.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tag type is resolved to a folder. Sheet sets, subsets, DSD sets, sheets and drawings
    ''' give the directory of their file, and a DrawingFolder gives its own path.
    ''' </summary>
    Private Sub OpenDrawingFolderToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenDrawingFolderToolStripMenuItem.Click
        Dim filepath As String = ""

        Dim nod As TreeNode = trvDST.SelectedNode
        If Not nod Is Nothing Then
            Dim sset As SheetSet = TryCast(nod.Tag, SheetSet)
            If Not sset Is Nothing Then
                filepath = IO.Path.GetDirectoryName(sset.Path)
            Else

                Dim sSub As SubSet = TryCast(nod.Tag, SubSet)
                If Not sSub Is Nothing Then
                    ' A subset uses its owning sheet set's folder.
                    sset = sSub.Owner
                    filepath = IO.Path.GetDirectoryName(sset.Path)
                Else
                    Dim dwgFolder As DrawingFolder = TryCast(nod.Tag, DrawingFolder)
                    If Not dwgFolder Is Nothing Then
                        filepath = dwgFolder.Path

                    Else
                        Dim dsd As dsdSet = TryCast(nod.Tag, dsdSet)
                        If Not dsd Is Nothing Then
                            filepath = IO.Path.GetDirectoryName(dsd.Path)
                        Else
                            Dim sheetItem As Sheet = TryCast(nod.Tag, Sheet)

                            If Not sheetItem Is Nothing Then
                                filepath = IO.Path.GetDirectoryName(sheetItem.FoundFilePath(True))
                            Else
                                Dim cDrawing As DrawingFile = TryCast(nod.Tag, DrawingFile)

                                If Not cDrawing Is Nothing Then
                                    filepath = IO.Path.GetDirectoryName(cDrawing.Path)
                                Else
                                    Dim cDrawingLayout As DrawingObject = TryCast(nod.Tag, DrawingObject)

                                    If Not cDrawingLayout Is Nothing Then
                                        cDrawing = cDrawingLayout.Parent

                                        filepath = IO.Path.GetDirectoryName(cDrawing.Path)
                                    Else
                                        Dim gsheet As dsdSheet = TryCast(nod.Tag, dsdSheet)
                                        If Not gsheet Is Nothing Then
                                            filepath = IO.Path.GetDirectoryName(gsheet.Path)
                                        Else
                                            Dim gsheets As List(Of dsdSheet) = TryCast(nod.Tag, List(Of dsdSheet))
                                            If Not gsheets Is Nothing Then
                                                ' A group of DSD sheets uses its first sheet's
                                                ' folder, so the list must not be empty.
                                                gsheet = gsheets(0)
                                                filepath = IO.Path.GetDirectoryName(gsheet.Path)
                                            End If

                                        End If
                                    End If

                                End If
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' An unrecognised tag leaves the path empty. With shell execution, the folder path opens
        ' in the system file browser.
        If filepath <> "" AndAlso IO.Directory.Exists(filepath) Then
            Dim psi As New ProcessStartInfo
            psi.FileName = filepath
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
        Else

            Commons.MessageBoxShow("Can't find folder path of selected item: """ & filepath & """")
        End If
    End Sub

    Private Sub CheckUncheckALLToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckUncheckALLToolStripMenuItem.Click
        If Me.trvDST.Nodes.Count = 0 Then Exit Sub

        ' The toggle follows the first root node: if it is checked, every root is unchecked, and
        ' otherwise all are checked.
        Dim checkON As Boolean = Not Me.trvDST.Nodes(0).Checked
        Dim cancelled As Boolean
        If checkON Then
            ' Only checking on loads every drawing first, and a cancelled load leaves all check
            ' marks unchanged.
            treeviewAcadSelect.LoadAllDrawings(cancelled)
        End If
        If Not cancelled Then
            For Each nod As TreeNode In Me.trvDST.Nodes
                nod.Checked = checkON
            Next
        End If

    End Sub

    Private Sub DragDropped()
        ' Files dropped on the tree enable the same controls as files added through the menus.
        pEnableControlsUponFilesAdded()
    End Sub

    Private Sub OpenDrawingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenDrawingToolStripMenuItem.Click
        Dim filepath As String = ""

        Dim nod As TreeNode = trvDST.SelectedNode
        If Not nod Is Nothing Then
            Try
                Dim sheetItem As Sheet = TryCast(nod.Tag, Sheet)

                If Not sheetItem Is Nothing Then
                    ' A sheet's drawing is located through FoundFilePath, as in the folder
                    ' command.
                    filepath = sheetItem.FoundFilePath(True)
                Else
                    Dim cDrawing As DrawingFile = TryCast(nod.Tag, DrawingFile)

                    If Not cDrawing Is Nothing Then
                        filepath = cDrawing.Path
                    Else
                        Dim cDrawingLayout As DrawingObject = TryCast(nod.Tag, DrawingObject)

                        If Not cDrawingLayout Is Nothing Then
                            cDrawing = cDrawingLayout.Parent
                            filepath = cDrawing.Path
                        Else
                            Dim gsheet As dsdSheet = TryCast(nod.Tag, dsdSheet)
                            If Not gsheet Is Nothing Then
                                filepath = gsheet.Path
                            Else
                                Dim gsheets As List(Of dsdSheet) = TryCast(nod.Tag, List(Of dsdSheet))
                                If Not gsheets Is Nothing Then
                                    ' A group of DSD sheets opens its first sheet's drawing.
                                    gsheet = gsheets(0)
                                    filepath = gsheet.Path

                                End If

                            End If

                        End If
                    End If
                End If

                ' An unmatched tag leaves the path empty, which fails this check and shows the
                ' message with no path.
                If Not IO.File.Exists(filepath) Then
                    Commons.MessageBoxShow("Drawing file doesn't exist: " & filepath)
                    Exit Sub
                Else
                    ' The opened document is made the active one so the user sees it immediately.
                    Dim doc = Commons1.OpenDocument(filepath, False, False, False, "")
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc
                End If
            Catch ex As Exception
                Commons.MessageBoxShow("Error when trying to open drawing: " & ex.Message)
            End Try
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally, so it runs even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
