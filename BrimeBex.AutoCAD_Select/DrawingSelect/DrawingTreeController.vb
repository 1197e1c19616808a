' Builds and maintains a WinForms tree that mirrors either a drawing folder hierarchy or one
' drawing file, with one child node per drawing object under each file whose objects are loaded.
' Each of the two constructors builds the root node and subscribes to the source's events. Files
' not yet opened get a placeholder child, so the tree shows an expand glyph. Expanding such a file
' opens it and replaces the placeholder. Checking a node under the root is deferred to the next
' Application.Idle, which opens the drawings beneath it. The mOpening flag is set while this
' controller opens drawings itself, so the shared "done" handler does not add the same nodes
' again.
Imports System.Windows.Forms
Imports System.Drawing
Imports Toolbox
Imports App.Text
Imports BrimeBex.AutoCAD_Select

Namespace DrawingSelect
Friend Class DrawingTreeController : Implements IDisposable
    Private mFolder As DrawingFolder
	Private mFile As DrawingFile
	Private mTree As TreeView
	Private mRootNode As TreeNode
	Private mSelectTreeView As AutoCADSelectTreeView
	''' <summary>
	''' True only while Tree_BeforeExpand or Application_Idle is opening drawings;
	''' OnOpenDrawingsDone returns early then, because those callers fill the nodes themselves.
	''' </summary>
	Private mOpening As Boolean

	' Move this declaration to the class level
	Private Shared mProgressBar As ProgressionBarX

	''' <summary>
	''' Set to True by AddObjectNodes while it copies the parent's check state onto new object
	''' nodes, then restored; Application_Idle resets it to False.
	''' </summary>
	Private mSuppressEvents As Boolean
	''' <summary>
	''' Checked node waiting for the next idle pass; if several nodes are checked before then, the
	''' shallowest one is kept.
	''' </summary>
	Private mPendingNode As TreeNode
	Private mDisposed As Boolean

	Public Shared ReadOnly Property GetFolderImage() As Image
		Get
			Return TreeImages.FolderImage
		End Get
	End Property
	Public Shared ReadOnly Property GetFileImage() As Image
		Get
			Return TreeImages.FileImage
		End Get
	End Property

    ''' <summary>
    ''' Depth-first walk: file-tagged nodes are collected, folder-tagged nodes are descended into,
    ''' and any other tag (object nodes, placeholders) is ignored. File nodes are not descended
    ''' into, and the list follows node order. Pass Nothing to start from the tree's top-level
    ''' nodes.
    ''' </summary>
    Public Shared Function CollectFileNodes(ByVal Tree As TreeView, Optional ByVal Parent As TreeNode = Nothing) As List(Of TreeNode)
		Dim aNodeCol As TreeNodeCollection

		If Parent Is Nothing Then
			aNodeCol = Tree.Nodes
		Else
			aNodeCol = Parent.Nodes
		End If

		Dim aLst As New List(Of TreeNode)

		For Each aNode As TreeNode In aNodeCol
			Dim aDf = TryCast(aNode.Tag, DrawingFile)
			Dim aFo = TryCast(aNode.Tag, DrawingFolder)
			If aDf IsNot Nothing Then
				aLst.Add(aNode)
			ElseIf aFo IsNot Nothing Then
				aLst.AddRange(CollectFileNodes(Tree, aNode))
			End If
		Next

		Return aLst
	End Function

	Public ReadOnly Property GetRootNode() As TreeNode
		Get
			Return mRootNode
		End Get
	End Property
	Public ReadOnly Property GetRootFile() As DrawingFile
		Get
			Return mFile
		End Get
	End Property
	Public ReadOnly Property GetRootFolder() As DrawingFolder
		Get
			Return mFolder
		End Get
	End Property
	Public ReadOnly Property GetTreeView() As TreeView
		Get
			Return mTree
		End Get
	End Property

	''' <summary>
	''' Builds a file-rooted tree. This mode attaches no AfterCheck or per-drawing progress
	''' handlers, unlike the folder constructor.
	''' </summary>
	Public Sub New(ByVal file As DrawingFile, ByVal tv As TreeView,
		ByVal aCADSelectTV As AutoCADSelectTreeView,
		Optional ByVal clean As Boolean = False, Optional ByVal expand As Boolean = True)

		mFile = file
		mTree = tv
		mTree.FullRowSelect = True
		mSelectTreeView = aCADSelectTV
		AddHandler mFile.WildCardChanged, AddressOf Me.RefreshTree
		AddHandler file.OpenDrawingsDone, AddressOf Me.OnOpenDrawingsDone
		If clean Then tv.Nodes.Clear()
		EnsureImages()

		' Same key that EnsureImages registers for the file image, so it must run after
		' EnsureImages.
		Dim blockImageKey As String = StringResources.ReadString19()
		mRootNode = tv.Nodes.Add(file.Name)
		mRootNode.ImageKey = blockImageKey
		mRootNode.SelectedImageKey = blockImageKey
		mRootNode.Tag = file
		mRootNode.ToolTipText = file.Path

		If file.DrawingObjects IsNot Nothing Then
			AddObjectNodes(file, mRootNode)
		Else
			Dim aDumNode As TreeNode
			' Placeholder so the root shows an expand glyph; AddObjectNodes clears it once objects
			' are loaded.
			aDumNode = mRootNode.Nodes.Add(StringResources.ReadString65())
			aDumNode.ImageKey = StringResources.ReadString3()
			aDumNode.SelectedImageKey = StringResources.ReadString3()
		End If

        ' Attached before the Expand below, so when expand is True and objects are not loaded yet,
        ' the drawing is opened during construction.
        AddHandler tv.BeforeExpand, AddressOf Me.Tree_BeforeExpand
        If expand Then
			mRootNode.Expand()
		Else
			mRootNode.Collapse(False)
		End If

	End Sub
	''' <summary>
	''' Registers four images under resource keys only when missing, so several controllers sharing
	''' one TreeView don't add duplicate keys. Creates an ImageList if the tree has none.
	''' </summary>
	Private Sub EnsureImages()

		If mTree.ImageList Is Nothing Then mTree.ImageList = New ImageList

		If Not mTree.ImageList.Images.ContainsKey(StringResources.ReadString66()) Then
			mTree.ImageList.Images.Add(StringResources.ReadString66(), GetFolderImage)
		End If
		If Not mTree.ImageList.Images.ContainsKey(StringResources.ReadString19()) Then
			mTree.ImageList.Images.Add(StringResources.ReadString19(), GetFileImage)
		End If
		If Not mTree.ImageList.Images.ContainsKey(StringResources.ReadString3()) Then
			mTree.ImageList.Images.Add(StringResources.ReadString3(), TreeImages.PendingImage)
		End If
		If Not mTree.ImageList.Images.ContainsKey(StringResources.ReadString67()) Then
			mTree.ImageList.Images.Add(StringResources.ReadString67(), AutoCAD_SheetSet.SheetSet.SheetIcon)
		End If

	End Sub
	''' <summary>
	''' Builds a folder-rooted tree. Unlike the file mode, it also reports per-drawing open progress
	''' and reacts to check boxes.
	''' </summary>
	Public Sub New(ByVal folder As DrawingFolder, ByVal tv As TreeView,
		ByVal aCADSelectTV As AutoCADSelectTreeView, Optional ByVal clean As Boolean = False,
		Optional ByVal NoEmptyFolder As Boolean = False, Optional ByVal expand As Boolean = True)

		mSelectTreeView = aCADSelectTV
		mFolder = folder
		mTree = tv
		mTree.FullRowSelect = True
		AddHandler mFolder.WildCardChanged, AddressOf Me.RefreshTree
		AddHandler mFolder.OpenDrawing, AddressOf Me.OnOpenDrawing
		AddHandler mFolder.OpenDrawingsDone, AddressOf Me.OnOpenDrawingsDone
		If clean Then tv.Nodes.Clear()
		EnsureImages()

        Dim FolderImageKey As String = StringResources.ReadString66()
        mRootNode = tv.Nodes.Add(folder.Name)
        mRootNode.ImageKey = FolderImageKey
        mRootNode.SelectedImageKey = FolderImageKey
        mRootNode.Tag = folder

        AddHandler tv.BeforeExpand, AddressOf Me.Tree_BeforeExpand
        AddHandler tv.AfterCheck, AddressOf Me.Tree_AfterCheck

        ' Runs after the handlers are attached; expanding folder nodes fires BeforeExpand, but
        ' that handler only acts on file tags.
        Me.AddFolderNodes(folder, mRootNode, NoEmptyFolder, expand)
    End Sub
	''' <summary>
	''' Disposes the shared progress bar. Unless this controller started the opening, it finds each
	''' opened file's node through SheetSet.GetNodeFromObject and fills in its objects.
	''' </summary>
	Private Sub OnOpenDrawingsDone(ByVal cancelled As Boolean, ByVal allOpenedFiles As List(Of DrawingFile))

		If mProgressBar IsNot Nothing Then mProgressBar.Dispose()
		mProgressBar = Nothing

		If mOpening Then Exit Sub
        For Each aDf As DrawingFile In allOpenedFiles
            Dim aNode = AutoCAD_SheetSet.SheetSet.GetNodeFromObject(aDf, mTree.Nodes)
            AddObjectNodes(aDf, aNode)
        Next

    End Sub

    ''' <summary>
    ''' Recursively fills object nodes under ParentNode: file nodes with loaded objects are
    ''' refilled, and every non-file node is descended into.
    ''' </summary>
    Private Sub FillLoadedNodes( _
                ByVal ParentNode As TreeNode)
        Dim df As DrawingFile = TryCast(ParentNode.Tag, DrawingFile)

        If df IsNot Nothing Then
            If df.DrawingObjects IsNot Nothing Then
                AddObjectNodes(df, ParentNode)
            End If
        Else
            For Each aNode As TreeNode In ParentNode.Nodes
                FillLoadedNodes(aNode)
            Next
        End If
	End Sub

	''' <summary>
	''' Progress callback for each drawing. The cancel value written here goes back to the raiser,
	''' so the cancel button can stop a folder-wide open.
	''' </summary>
	Private Sub OnOpenDrawing(ByVal df As DrawingFile, ByRef cancel As Boolean, ByVal curItem As Integer, ByVal max As Integer)
		If mProgressBar Is Nothing Then
			mProgressBar = New ProgressionBarX(mTree.FindForm)
			mProgressBar.Show()
		End If
		With mProgressBar
			.Title = StringResources.ReadString68()
			If max > 0 Then
				' Floating division, then rounding, e.g. curItem 3 of max 12 gives 3/12*100 = 25.
				' CInt rounds halves to even, so 1 of 8 (12.5) shows 12.
				.ProgressValue = CInt(curItem / max * 100)
			Else
				' With max 0 or less, the bar shows full instead of dividing by zero.
				.ProgressValue = 100
			End If
			.Running(df.Path, .ProgressValue)
			cancel = .CancelClicked
		End With
		' If I dont call DoEvents, the CancelClicked codes goes not fire
		If Not cancel Then
			Application.DoEvents()
		End If


    End Sub
    ''' <summary>
    ''' Handler for WildCardChanged; refreshes the whole tree from the root.
    ''' </summary>
    Private Sub RefreshTree()
        RefreshNode(mRootNode)
    End Sub
    ''' <summary>
    ''' Walks the children of rootNode, recursing into folder nodes and rebuilding object nodes for
    ''' file nodes. AddObjectNodes leaves unopened files unchanged.
    ''' </summary>
    Private Sub RefreshNode(ByVal rootNode As TreeNode)

        ' check if node tag is file or folder
        Dim tagFolder As DrawingFolder
        Dim tagFile As DrawingFile
        For Each dNode As TreeNode In rootNode.Nodes
            tagFolder = TryCast(dNode.Tag, DrawingFolder)
            tagFile = TryCast(dNode.Tag, DrawingFile)

            If tagFolder IsNot Nothing Then
                RefreshNode(dNode)
            ElseIf tagFile IsNot Nothing Then
                AddObjectNodes(tagFile, dNode)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Creates a tree view for the folder object
    ''' </summary>
    ''' <param name="NoEmptyFolder">leave out sub folders that hold no drawings</param>
    Private Sub AddFolderNodes(ByVal folder As DrawingFolder, ByVal subNode As TreeNode,
                        Optional ByVal NoEmptyFolder As Boolean = False,
                        Optional ByVal expand As Boolean = True)

        ' Sub folders are added before files. Recursion always passes expand True, so only the top
        ' level honours the caller's expand argument.
        Dim folderImageKey As String = StringResources.ReadString66()
        For Each subfld As DrawingFolder In folder.SubFolders
            ' With NoEmptyFolder set, sub folders whose CountDrawings is 0 get no node.
            If NoEmptyFolder AndAlso subfld.CountDrawings = 0 Then
                ' folder has no drawings
            Else
                Dim sfNode As TreeNode = subNode.Nodes.Add(subfld.Name)
                sfNode.ImageKey = folderImageKey
                sfNode.SelectedImageKey = folderImageKey
                sfNode.Tag = subfld
                sfNode.ToolTipText = subfld.Path
                AddFolderNodes(subfld, sfNode, NoEmptyFolder, True)
            End If
        Next

        Dim FileImageKey As String = StringResources.ReadString19()
        For Each aFile As DrawingFile In folder.DrawingFiles
            Dim fileNode As TreeNode = subNode.Nodes.Add(aFile.Name)
            fileNode.ImageKey = FileImageKey
            fileNode.SelectedImageKey = FileImageKey
            fileNode.Tag = aFile
            fileNode.ToolTipText = aFile.Path
            If aFile.DrawingObjects IsNot Nothing Then
                AddObjectNodes(aFile, fileNode)
            Else
                ' Placeholder giving unopened files an expand glyph; Tree_BeforeExpand replaces
                ' it.
                fileNode.Nodes.Add(StringResources.ReadString65()) ' dummy
            End If
        Next

		If expand Then
			subNode.Expand()
		Else
			' Collapse(True) also collapses every descendant node.
			subNode.Collapse(True)
		End If

	End Sub
	''' <summary>
	''' Does nothing if the file's objects are not loaded. Otherwise it clears all children,
	''' including the placeholder, and adds one node per object. It then expands the file node and
	''' marks it red when the file reports an error.
	''' </summary>
	Private Sub AddObjectNodes(ByVal file As DrawingFile, ByVal subNode As TreeNode)
		If file.DrawingObjects IsNot Nothing Then
			subNode.Nodes.Clear()
            For Each aObj As DrawingObject In file.DrawingObjects
                Dim objNode As TreeNode = subNode.Nodes.Add(aObj.Name)
                objNode.Tag = aObj
                If mSelectTreeView IsNot Nothing Then objNode.ImageKey = mSelectTreeView.selectOpts.ObjectImageKey
                ' Copies ImageKey, so both keys stay unset when there is no select tree view.
                objNode.SelectedImageKey = objNode.ImageKey

                If mSelectTreeView IsNot Nothing Then
					Try
                        ' Exceptions from listeners are swallowed, so one failing handler doesn't
                        ' stop the remaining objects from being added.
                        mSelectTreeView.RaiseDrawingObjectAdded(aObj, objNode)
                    Catch ex As Exception
                    End Try
				End If

                Dim evStatus As Boolean = mSuppressEvents
                mSuppressEvents = True
                ' New object nodes inherit the file node's check state; a checked file yields
                ' checked objects.
                objNode.Checked = subNode.Checked
                mSuppressEvents = evStatus
            Next
            subNode.Expand()

            ' The file counts as having an error when ErrorMessage differs from resource string 5.
            ' The node text is then rebuilt from two resource strings, the message and the file
            ' name.
            If file.ErrorMessage <> StringResources.ReadString5() Then
                subNode.ForeColor = Color.Red
                subNode.ToolTipText = file.ErrorMessage
                subNode.Text = StringResources.ReadString69() & file.ErrorMessage & StringResources.ReadString70() & file.Name
            End If
        End If
    End Sub
	''' <summary>
	''' The drawing is opened only the first time its node is expanded; later expansions find
	''' DrawingObjects set and do nothing.
	''' </summary>
	Private Sub Tree_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
		' When a node is expanded, open the drawing and find its objects
        Dim expandNode As TreeNode = e.Node
        ' if node is a file?
        Dim file As DrawingFile = TryCast(expandNode.Tag, DrawingFile)
        If file IsNot Nothing Then
            If file.DrawingObjects Is Nothing Then

                mOpening = True

                ' is there an progression bar open?
                Dim aBar As ProgressionBarX
                aBar = Nothing
                ' Reuses a progress bar that is already showing. aBar is set only when this call
                ' started the bar, so only a bar started here gets closed.
                If MessageBoxX.mProgBar Is Nothing Then
                    MessageBoxX.StartProgressionBarX(StringResources.ReadString71(), file.Path, 100, -1, -1, Nothing)
                    aBar = MessageBoxX.mProgBar
                End If

                file.OpenAndFindObjects()

				Me.AddObjectNodes(file, expandNode)

				If aBar IsNot Nothing Then
					MessageBoxX.CloseProgressBar()
				End If
                mOpening = False
			End If
		End If
	End Sub
	''' <summary>
	''' Only checking, not unchecking, is handled. Work is deferred to Application.Idle, so opening
	''' drawings does not run inside the check event.
	''' </summary>
	Private Sub Tree_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
		' Send a find objects to the checked file 
		Dim checkedNode As TreeNode = e.Node
		If checkedNode.Checked Then
			Dim tagNode = checkedNode

			' check if Node is coming from the Rootnode
			Do Until tagNode Is Nothing
				If tagNode Is mRootNode Then GoTo DoneParents
				tagNode = tagNode.Parent
			Loop
			Exit Sub
DoneParents:
			' The Idle handler is attached only when nothing is pending, so it is subscribed at
			' most once.
			If mPendingNode Is Nothing Then
				mPendingNode = checkedNode
				AddHandler Application.Idle, AddressOf Me.Application_Idle
			Else
				' Keeps the shallowest node. Checking a folder at level 1 and then a file at level
				' 3 before idle leaves the folder pending, and it covers the file.
				If checkedNode.Level < mPendingNode.Level Then
					mPendingNode = checkedNode
				End If
			End If

		End If
	End Sub
	''' <summary>
	''' Detaches itself first so it runs once per queued node. It then opens the pending folder or
	''' file and fills the object nodes beneath it.
	''' </summary>
	Private Sub Application_Idle(ByVal sender As Object, ByVal e As EventArgs)
		RemoveHandler Application.Idle, AddressOf Me.Application_Idle

        Dim EvNode As TreeNode = mPendingNode
        mPendingNode = Nothing

        If Me.mFolder Is Nothing AndAlso Me.mFile Is Nothing Then GoTo Done

		' dont do the ZwCad symbols
		If Me.mFolder IsNot Nothing AndAlso Me.mFolder.ObjectTypeName = StringResources.ReadString5() Then GoTo Done
		If Me.mFile IsNot Nothing AndAlso Me.mFile.ObjectTypeName = StringResources.ReadString5() Then GoTo Done

		Dim aFolder As DrawingFolder
		aFolder = TryCast(EvNode.Tag, DrawingFolder)
		Dim aFile As DrawingFile
		aFile = TryCast(EvNode.Tag, DrawingFile)
		Dim DontOpenClosedDrawings As Boolean

        mOpening = True

        If aFolder IsNot Nothing Then
            ' DontOpenClosedDrawings starts False and is passed to the folder call. If it is True
            ' afterwards, the checks below are undone.
            aFolder.OpenAndFindObjects(DontOpenClosedDrawings)
        ElseIf aFile IsNot Nothing Then
            aFile.OpenAndFindObjects()
        Else
            GoTo Done
        End If
        If DontOpenClosedDrawings Then
            EvNode.Checked = False
        End If

        FillLoadedNodes(EvNode)


        ' Expands only nodes currently visible, so collapsed branches stay collapsed.
        If EvNode.IsVisible Then EvNode.Expand()

        mOpening = False
		If DontOpenClosedDrawings Then
			' Unchecks every file node under EvNode that still has no loaded objects, so check
			' marks match what was actually opened.
			Dim aNodes As List(Of TreeNode) = CollectFileNodes(mTree, EvNode)
			For Each aNode As TreeNode In aNodes
				aFile = TryCast(aNode.Tag, DrawingFile)
				If aFile.DrawingObjects Is Nothing Then
					' if not, uncheck
					aNode.Checked = False
				End If
			Next
		End If

' Every exit path, including the early GoTo jumps, clears both flags here.
Done:
		mSuppressEvents = False
        mOpening = False
    End Sub
    ' IDisposable
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        ' Safe to call twice. The check of mFolder decides which source's events were subscribed,
        ' matching the two constructors.
        If mDisposed Then Exit Sub

        If disposing Then
            Try
                RemoveHandler mTree.BeforeExpand, AddressOf Me.Tree_BeforeExpand
                RemoveHandler mTree.AfterCheck, AddressOf Me.Tree_AfterCheck
            Catch ex As Exception
            End Try

            Try
                If mFolder IsNot Nothing Then
                    RemoveHandler mFolder.WildCardChanged, AddressOf Me.RefreshTree
                    RemoveHandler mFolder.OpenDrawing, AddressOf Me.OnOpenDrawing
                    RemoveHandler mFolder.OpenDrawingsDone, AddressOf Me.OnOpenDrawingsDone
                Else
                    RemoveHandler mFile.WildCardChanged, AddressOf Me.RefreshTree
                    RemoveHandler mFile.OpenDrawingsDone, AddressOf Me.OnOpenDrawingsDone
                End If
            Catch ex As Exception
            End Try
        End If

        mFolder = Nothing
        mFile = Nothing
        mTree = Nothing

        mDisposed = True
    End Sub
#Region " IDisposable Support "
    ''' <summary>
    ''' Public entry point; it delegates to ReleaseResources with disposing True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in ReleaseResources(ByVal disposing As Boolean) above.
        ReleaseResources(True)
    End Sub
#End Region

End Class

End Namespace
