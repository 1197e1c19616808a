' Shows a dialog where the user picks drawing objects of one configured type from a folder of
' drawings, displayed in a tree. The caller must set SelectOptions before the form loads, because
' the Load handler reads it to set the title, check boxes, visible controls, layout and filter
' hooks. When the form is shown, LoadLayouts builds a DrawingFolder and a DrawingTreeController
' that fill the tree; changing the folder combo rebuilds them, and changing the wildcard combo
' updates the folder's wildcard. OK and Cancel hide the form, and GetSelection then turns the tree
' state into folder-path and object-name pairs.
Imports System.IO
Imports App.Text

Namespace DrawingSelect
Friend Class DrawingSelectForm
	'****************************************************************
	' Variables
	'****************************
	Public SelectOptions As BrimeBex.AutoCAD_Select.SelectDwgObjectOptions
    ''' <summary>
    ''' Both filters exist only when their combo is editable, so the Changed handlers never run for
    ''' hidden controls.
    ''' </summary>
    Private FilterFolderPath As Toolbox.ComboBox_Filter
    Private FilterWildcard As Toolbox.ComboBox_Filter
    Private TreeView_Support As Toolbox.Treeview_Check
    '****************************
    Private tfDrawingFolder As BrimeBex.AutoCAD_Select.DrawingFolder
    ''' <summary>
    ''' Owned by this form and disposed whenever the folder is replaced or becomes invalid.
    ''' </summary>
    Private tvlcLoader As DrawingTreeController
    ''' <summary>
    ''' Captured on OK and used only in single-select mode.
    ''' </summary>
    Private tnSelected As TreeNode
    '****************************************************************


    '****************************************************************
    ' Browse Form
    '****************************
    Public Sub New()
        ' Initialize and load form
        InitializeComponent()
    End Sub
    '****************************************************************
    Private Sub BrowseObject_Handle_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        With SelectOptions

            ' Load Options
            DrawingTree.CheckBoxes = .MultiSelect
            ' For this object type the wildcard is forced to be read-only, so the block at 61
            ' hides the wildcard row and moves the tree up.
            If .ObjectTypeName = StringResources.ReadString5() Then
                Me.Text = StringResources.ReadString86()
                SelectOptions.NoEditWildcard = True
            Else
                Me.Text = StringResources.ReadString87() & .ObjectTypeName.ToUpper
            End If
            WildcardLabel.Text = StringResources.ReadString88() & .ObjectTypeName.ToUpper & StringResources.ReadString89()
            ' In multi-select mode a suffix is added to the title chosen above.
            If .MultiSelect = True Then
                Me.Text = Me.Text & StringResources.ReadString90()
            End If
            FolderLabel.Visible = Not (.NoBrowseOtherFolder)
            BrowseButton.Visible = FolderLabel.Visible
            FolderCombo.Visible = FolderLabel.Visible
            WildcardLabel.Visible = Not .NoEditWildcard
            WildcardCombo.Visible = Not .NoEditWildcard

            ' Resize Control
            If .NoBrowseOtherFolder = True Then
                ' Move Location
                Dim distance As Integer = BrowseButton.Top + BrowseButton.Height
                ' Everything below the folder row moves up by the browse button's bottom edge, and
                ' the tree grows by the same amount so its bottom stays in place. For example, Top
                ' 10 and Height 23 move the tree up 33 pixels.
                WildcardLabel.Top -= distance
                WildcardCombo.Top -= distance
                DrawingTree.Top -= distance
                DrawingTree.Height += distance
            End If

            If .NoEditWildcard = True Then
                ' Move Location
                Dim distance As Integer = WildcardLabel.Height + FolderLabel.Top
                ' This shift adds to the one at 57 when both rows are hidden.
                DrawingTree.Top -= distance
                DrawingTree.Height += distance
            End If

            ' Load options text
            FolderCombo.Text = .FolderPath.Trim
            ' The starting text is written before the filters at 74 and 79 are attached.
            WildcardCombo.Text = .ObjectNameWildCard.Trim

            ' Handle events
            If .NoBrowseOtherFolder = False Then
                FilterFolderPath = New Toolbox.ComboBox_Filter(FolderCombo, False)
                AddHandler FilterFolderPath.Changed, AddressOf cbFolderPath_Changed
            End If

            If .NoEditWildcard = False Then
                FilterWildcard = New Toolbox.ComboBox_Filter(WildcardCombo, False)
                AddHandler FilterWildcard.Changed, AddressOf cbWildcard_Changed
            End If

            ' The check-box helper is attached even in single-select mode.
            TreeView_Support = New Toolbox.Treeview_Check(DrawingTree)

        End With

    End Sub
    Private Sub BrowseObject_Handle_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Loading waits for Shown so that Load has already written the folder text. It is skipped
        ' when the path equals this resource string.
        If SelectOptions.FolderPath <> StringResources.ReadString5() Then
            LoadLayouts()
        End If

    End Sub
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        'Browse
        Dim LoadDialog As New Ookii.Dialogs.VistaFolderBrowserDialog
        LoadDialog.SelectedPath = FolderCombo.Text
        If LoadDialog.ShowDialog(Me) = DialogResult.OK Then
            ' The path is written through the filter instead of directly to the combo.
            FilterFolderPath.Text = LoadDialog.SelectedPath
        End If
    End Sub
    '****************************************************************


    '****************************************************************
    ' Other Function
    '****************************
    Private Sub LoadLayouts()
        'Load files and layouts to treeview

        Dim strFolderPath As String = FolderCombo.Text
        Dim strWildcard As String = WildcardCombo.Text.ToUpper
        Dim blnCancelled As Boolean


        If FileIO.FileSystem.DirectoryExists(strFolderPath) Then

            ' The tree is rebuilt only for a new or different folder path, so re-selecting the
            ' same path keeps the existing tree.
            If tfDrawingFolder Is Nothing OrElse tfDrawingFolder.Path <> strFolderPath Then
                ' Reload
                DrawingTree.Nodes.Clear()

                ' Dispose current loader
                If tvlcLoader IsNot Nothing Then tvlcLoader.Dispose()

                ' Reload
                FolderLabel.Text = StringResources.ReadString66()

                ' The wildcard is passed as typed, not upper-cased.
                tfDrawingFolder = New BrimeBex.AutoCAD_Select.DrawingFolder(strFolderPath, Nothing, SelectOptions.ObjectTypeName, WildcardCombo.Text, Not SelectOptions.NoSubFolder, True, Nothing)
                ' The controller is attached to the new folder before any drawings are opened at
                ' 132.
                tvlcLoader = New DrawingTreeController(tfDrawingFolder, DrawingTree, Nothing, True, SelectOptions.NoEmptyFolder, True)

                If SelectOptions.OpenDrawingLater = False Then
                    tfDrawingFolder.OpenAndFindObjects(blnCancelled)
                End If
            End If


        Else ' Reset
            ' An invalid path clears all state, so GetSelection returns an empty list until a
            ' valid folder is loaded.
            DrawingTree.Nodes.Clear()
            FolderLabel.Text = StringResources.ReadString91()
            tfDrawingFolder = Nothing

            If tvlcLoader IsNot Nothing Then tvlcLoader.Dispose()
            tvlcLoader = Nothing

        End If

    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfirmButton.Click
        'Accept
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' The form is hidden, not closed, so the caller can still read GetSelection after
        ' ShowDialog returns; the selected node is taken before hiding clears it.
        tnSelected = DrawingTree.SelectedNode
        Me.Hide()

    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DismissButton.Click
        ' Cancel
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()

    End Sub
    ''' <summary>
    ''' Each entry is a two-element array of a path and a List(Of String) of object names.
    ''' Multi-select reads the check boxes across the whole tree. Single-select uses the node
    ''' captured on OK, which must hold a DrawingObject, and pairs it with its parent's path.
    ''' </summary>
    Public Function GetSelection() As List(Of Object)
        'Return array of folder path, object name
        Dim listResult As New List(Of Object)

        If tfDrawingFolder Is Nothing Then Return listResult

        If SelectOptions.MultiSelect = True Then
            GetObjectNameInTreeNodeCollection(DrawingTree.Nodes, listResult)
        ElseIf tnSelected IsNot Nothing Then
            Dim tfObject As BrimeBex.AutoCAD_Select.DrawingObject = TryCast(tnSelected.Tag, BrimeBex.AutoCAD_Select.DrawingObject)
            If tfObject Is Nothing = False Then
                Dim listNames As New List(Of String)
                listNames.Add(tfObject.Name)
                listResult.Add(New Object() {tfObject.Parent.Path, listNames})
            End If
        End If

        Return listResult
    End Function
    ''' <summary>
    ''' Folder nodes are searched recursively. For file nodes, only direct children are checked.
    ''' Files with no checked objects add nothing, so two checked objects in one file give one entry
    ''' with two names.
    ''' </summary>
    Private Sub GetObjectNameInTreeNodeCollection(ByVal nodes As TreeNodeCollection, ByVal names As List(Of Object))
        'Get object name and its parent folder path

        For Each nd As TreeNode In nodes
            Dim tfFile As BrimeBex.AutoCAD_Select.DrawingFile = TryCast(nd.Tag, BrimeBex.AutoCAD_Select.DrawingFile)
            Dim tfFolder As BrimeBex.AutoCAD_Select.DrawingFolder = TryCast(nd.Tag, BrimeBex.AutoCAD_Select.DrawingFolder)
            Dim tfObj As BrimeBex.AutoCAD_Select.DrawingObject = TryCast(nd.Tag, BrimeBex.AutoCAD_Select.DrawingObject)
            If tfFile Is Nothing = False Then
                Dim listName As New List(Of String)
                For Each child As TreeNode In nd.Nodes
                    If child.Checked Then
                        ' This overwrites the value from 188 for each child node.
                        tfObj = TryCast(child.Tag, BrimeBex.AutoCAD_Select.DrawingObject)
                        If tfObj Is Nothing = False Then
                            listName.Add(tfObj.Name)
                        End If
                    End If
                Next
                If listName.Count > 0 Then
                    names.Add(New Object() {tfFile.Path, listName})
                End If
            ElseIf tfFolder Is Nothing = False Then
                GetObjectNameInTreeNodeCollection(nd.Nodes, names)
            End If
        Next
    End Sub
    '****************************************************************


    '****************************************************************
    ' Events
    '****************************
    Private Sub cbFolderPath_Changed()
        ' Load treeview if combobox was changed
        LoadLayouts()
    End Sub
    ''' <summary>
    ''' Only the folder's wildcard is updated here; the tree is not rebuilt.
    ''' </summary>
    Private Sub cbWildcard_Changed()
        ' Update wildcard if combobox was changed
        If tfDrawingFolder IsNot Nothing Then
            tfDrawingFolder.ObjectNameWildCard = WildcardCombo.Text
        End If
    End Sub
    '****************************************************************

End Class
End Namespace
