' A modal dialog for picking named objects from the drawings in a folder, shaped by the public
' Options, which must be assigned before the form loads because Load reads it unchecked. Load
' sizes and hides controls and attaches filter helpers, Shown starts the first scan, and
' LoadLayouts builds a DrawingFolder plus a DrawingTreeController that fills LayoutTree. OK and
' Cancel only hide the form, so the caller can read DialogResult and then call GetSelection, which
' returns one entry per drawing as an object array of path and list of object names.
Imports BrimeBex.AutoCAD_Select

Friend Class DrawingSelectionForm
    Private cbFolder_Filter As Toolbox.ComboBox_Filter
    Private cbWildcard_Filter As Toolbox.ComboBox_Filter
    Private tvLayoutsCheck As Toolbox.Treeview_Check
    Private dwgFolder As DrawingFolder
    Private dwgTree As DrawingSelect.DrawingTreeController
    ''' <summary>
    ''' Captured in cmdOK_Click and read only by GetSelection in single-select mode.
    ''' </summary>
    Private selectedNode As TreeNode


    Public Options As SelectDwgObjectOptions

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmDrawingObjectSelect_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With Options
            LayoutTree.CheckBoxes = .MultiSelect

            If .ObjectTypeName = Controls_Text.SelectForm_DefaultName_AllObjects Then
                Text = Controls_Text.SelectForm_Caption_AllObjects
                ' Forcing this flag means the wildcard controls are hidden below and the tree is
                ' shifted up for them too.
                Options.NoEditWildcard = True
            Else
                Text = Controls_Text.SelectForm_Caption_Prefix & .ObjectTypeName.ToUpper
            End If

            WildcardLabel.Text = Controls_Text.SelectForm_WildcardLabel_Prefix & .ObjectTypeName.ToUpper & Controls_Text.SelectForm_WildcardLabel_Suffix
            If .MultiSelect Then
                Text &= Controls_Text.SelectForm_Caption_MultiSelect_Suffix
            End If

            FolderLabel.Visible = Not .NoBrowseOtherFolder
            BrowseButton.Visible = FolderLabel.Visible
            FolderComboBox.Visible = FolderLabel.Visible

            WildcardLabel.Visible = Not .NoEditWildcard
            WildcardComboBox.Visible = Not .NoEditWildcard

            If .NoBrowseOtherFolder Then
                ' The shift equals the bottom edge of the browse button, so the whole folder row
                ' is removed; with Top 10 and Height 23 everything below moves up 33 pixels, and
                ' this adds to the wildcard shift when both flags are set.
                Dim yUp As Integer = BrowseButton.Top + BrowseButton.Height
                WildcardLabel.Top -= yUp
                WildcardComboBox.Top -= yUp

                LayoutTree.Top -= yUp
                LayoutTree.Height += yUp
            End If

            If .NoEditWildcard Then
                ' Removes the wildcard label height plus the folder label's top margin from above
                ' the tree.
                Dim yUp As Integer = WildcardLabel.Height + FolderLabel.Top
                LayoutTree.Top -= yUp
                LayoutTree.Height += yUp
            End If

            FolderComboBox.Text = .FolderPath.Trim
            WildcardComboBox.Text = .ObjectNameWildCard.Trim

            ' A filter helper exists only for a visible box, so cbFolder_Filter stays Nothing when
            ' browsing is off, which is also when the browse button that uses it is hidden.
            If Not .NoBrowseOtherFolder Then
                cbFolder_Filter = New Toolbox.ComboBox_Filter(FolderComboBox, False)
                AddHandler cbFolder_Filter.Changed, AddressOf FolderChanged
            End If

            If Not .NoEditWildcard Then
                cbWildcard_Filter = New Toolbox.ComboBox_Filter(WildcardComboBox, False)
                AddHandler cbWildcard_Filter.Changed, AddressOf WildcardChanged
            End If
            tvLayoutsCheck = New Toolbox.Treeview_Check(LayoutTree)
        End With
    End Sub

    Private Sub frmDrawingObjectSelect_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Scanning waits until the form is visible, and is skipped when FolderPath equals the
        ' all-objects default name.
        If Options.FolderPath <> Controls_Text.SelectForm_DefaultName_AllObjects Then
            FolderChanged()
        End If
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles BrowseButton.Click
        Dim fbd As New Ookii.Dialogs.VistaFolderBrowserDialog
        fbd.SelectedPath = FolderComboBox.Text
        If fbd.ShowDialog(Me) = DialogResult.OK Then
            cbFolder_Filter.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub LoadLayouts()
        Dim folder As String = FolderComboBox.Text

        Dim wildCard As String = WildcardComboBox.Text.ToUpper

        Dim cancelled As Boolean
        If FileIO.FileSystem.DirectoryExists(folder) Then
            ' The tree is rebuilt only when the folder path differs from the loaded one, so
            ' re-entering the same path keeps existing nodes and check marks.
            If dwgFolder Is Nothing OrElse dwgFolder.Path <> folder Then
                LayoutTree.Nodes.Clear()
                ' The old controller is disposed before a new one takes over the same LayoutTree.
                If dwgTree IsNot Nothing Then dwgTree.Dispose()

                FolderLabel.Text = "Folder"

                dwgFolder = New DrawingFolder(folder, Nothing, Options.ObjectTypeName, WildcardComboBox.Text, Not Options.NoSubFolder, True, Nothing)
                dwgTree = New DrawingSelect.DrawingTreeController(dwgFolder, LayoutTree, Nothing, True, Options.NoEmptyFolder, True)

                ' With OpenDrawingLater set, the drawings are not opened while the tree is built.
                If Options.OpenDrawingLater = False Then
                    dwgFolder.OpenAndFindObjects(cancelled)
                End If

            End If
        Else
            ' A missing folder clears the tree and drops both objects, so GetSelection then
            ' returns an empty list.
            LayoutTree.Nodes.Clear()
            FolderLabel.Text = Controls_Text.SelectForm_Status_FolderNotExist
            dwgFolder = Nothing
            If dwgTree IsNot Nothing Then dwgTree.Dispose()
            dwgTree = Nothing
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Hide()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        DialogResult = Windows.Forms.DialogResult.OK
        ' Hiding clears the tree's selected node, so it is taken first for GetSelection.
        selectedNode = LayoutTree.SelectedNode
        Hide()
    End Sub

    Public Function GetSelection() As List(Of Object)
        Dim result As New List(Of Object)
        If dwgFolder Is Nothing Then Return result

        If Options.MultiSelect Then
            AddParamSets(LayoutTree.Nodes, result)
        Else
            ' No selected node, or a selected node whose Tag is not a DrawingObject, yields an
            ' empty result.
            If selectedNode Is Nothing Then
            Else
                Dim node_dwgObject As DrawingObject = TryCast(selectedNode.Tag, DrawingObject)
                If node_dwgObject IsNot Nothing Then
                    Dim objectNames As New List(Of String)
                    objectNames.Add(node_dwgObject.Name)
                    ' Same entry shape as multi-select: the owning drawing's path and a one-name
                    ' list.
                    result.Add(New Object() {node_dwgObject.Parent.Path, objectNames})
                End If

            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Walks folder nodes recursively and reads only the checked children of file nodes, ignoring a
    ''' file node's own check mark; a file with three objects of which two are checked gives one
    ''' entry with two names, and one with none checked gives no entry.
    ''' </summary>
    Private Sub AddParamSets(tvNodes As TreeNodeCollection, result As List(Of Object))
        For Each tvNode As TreeNode In tvNodes
            Dim node_drawingFile As DrawingFile = TryCast(tvNode.Tag, DrawingFile)
            Dim node_dwgFolder As DrawingFolder = TryCast(tvNode.Tag, DrawingFolder)
            Dim node_dwgObject As DrawingObject = TryCast(tvNode.Tag, DrawingObject)

            If node_drawingFile IsNot Nothing Then
                Dim ObjectNames As New List(Of String)
                For Each tvSubNode As TreeNode In tvNode.Nodes
                    If tvSubNode.Checked Then
                        node_dwgObject = TryCast(tvSubNode.Tag, DrawingObject)
                        If node_dwgObject IsNot Nothing Then
                            ObjectNames.Add(node_dwgObject.Name)
                        End If
                    End If
                Next
                If ObjectNames.Count > 0 Then
                    result.Add(New Object() {node_drawingFile.Path, ObjectNames})
                End If
            ElseIf node_dwgFolder IsNot Nothing Then
                AddParamSets(tvNode.Nodes, result)
            End If
        Next
    End Sub

    Private Sub FolderChanged()
        LoadLayouts()
    End Sub

    Private Sub WildcardChanged()
        ' Only the wildcard is updated on the loaded folder; the tree is not rebuilt here.
        If dwgFolder IsNot Nothing Then
            dwgFolder.ObjectNameWildCard = WildcardComboBox.Text
        End If
    End Sub

End Class
