' Wraps a Windows Forms TreeView so the user can gather drawing folders, single drawing files,
' sheet sets and DSD sets as root nodes, then pick drawings, objects or sheets from them by check
' box or by selection. Roots arrive through ShowFolder, ShowDwg, ShowSheetSet and ShowDsdSet,
' which the Browse dialogs, drag-and-drop and FromString all call. Each Show method refuses
' duplicates, records the root in its typed list and in mRootItems, and builds nodes either
' through a DrawingTreeController or through the set's own ShowOnTreeView. Result, AllItems and
' AllDwgFiles read those lists back, and ToString with FromString (used by Save and Open) write
' out the roots and checked items as text lines and load them again. Checking a drawing that has
' not been opened yet queues it, and a half-second timer opens the whole batch before
' CheckedSelectionChanged is raised.
Imports System.Drawing
Imports System.Windows.Forms
Imports App.Text
Imports DrawingSelect

Namespace BrimeBex.AutoCAD_Select
''' <summary>
''' Owns no tree control of its own: every node lives in the TreeView passed to the constructor, and
''' the private lists below are the record of which roots were added.
''' </summary>
Public Class AutoCADSelectTreeView


    ''' <summary>
    ''' Options read throughout: MultiSelect decides check boxes, NoDuplication, NoSubFolder and
    ''' NoEmptyFolder govern folder handling, ObjectTypeName picks what Result returns, and
    ''' OpenDrawingLater decides whether drawings open as they are added. DragDrop and FromString
    ''' overwrite NoSubFolder and OpenDrawingLater, and those changes persist for later calls.
    ''' </summary>
    Public selectOpts As SelectDwgObjectOptions
    ''' <summary>
    ''' Built in the constructor around mTrView; this field keeps that helper referenced for as long
    ''' as this object lives.
    ''' </summary>
    Private mTreeView_Check As Toolbox.Treeview_Check

    ''' <summary>
    ''' Typed root lists used for duplicate checks, counting and lookups; they are filled only by
    ''' the Show methods and emptied by Remove and Clear.
    ''' </summary>
    Private mDrawingFolders As New List(Of DrawingFolder)
    Private mDrawingFiles As New List(Of DrawingFile)
    Private mSheetSets As New List(Of AutoCAD_SheetSet.SheetSet)
    Private mDsdSets As New List(Of AutoCAD_SheetSet.dsdSet)

    ''' <summary>
    ''' One controller per folder or single-file root. Sheet sets and DSD sets draw themselves and
    ''' have no controller.
    ''' </summary>
    Private mControllers As New List(Of DrawingTreeController)
    ''' <summary>
    ''' Holds roots of every kind in the order they were added, which is the order ToString writes
    ''' them.
    ''' </summary>
    Private mRootItems As New List(Of Object)
    Private mTrView As TreeView


    Public Event SheetSetAdded(sheetset As AutoCAD_SheetSet.SheetSet)
    Public Event DSDSetAdded(dsdset As AutoCAD_SheetSet.dsdSet)
    ''' <summary>
    ''' Raised only through RaiseDrawingObjectAdded, so it fires from code in this assembly that
    ''' builds object nodes.
    ''' </summary>
    Public Event DrawingObjectAdded(dwgObject As DrawingObject, nod As TreeNode)
    ''' <summary>
    ''' Raised at once for most check changes, after the timer batch for unopened drawings, or
    ''' through RaiseCheckedSelectionChanged.
    ''' </summary>
    Public Event CheckedSelectionChanged()
    Public Event DragDropped()

    ''' <summary>
    ''' Check boxes follow MultiSelect, which also decides how Result gathers nodes. HideSelection
    ''' is off so a node picked by a duplicate check stays highlighted when focus moves away.
    ''' AllowDrop must be True, or DragEnter and DragDrop never fire.
    ''' </summary>
    Public Sub New(ByVal trView As TreeView, iselectOpts As SelectDwgObjectOptions)

        selectOpts = iselectOpts
        mTrView = trView
        mTrView.CheckBoxes = selectOpts.MultiSelect
        mTrView.HideSelection = False
        mTrView.FullRowSelect = True
        mTreeView_Check = New Toolbox.Treeview_Check(mTrView)
        AddHandler mTrView.AfterCheck, AddressOf TreeView_AfterCheck


        AddHandler mTrView.DragEnter, AddressOf TreeView_DragEnter
        AddHandler mTrView.DragDrop, AddressOf TreeView_DragDrop

        mTrView.AllowDrop = True

    End Sub

    ''' <summary>
    ''' Set by TreeView_DragEnter only when the drag carries a file list.
    ''' </summary>
    Private mFileDrops() As String
    Private Sub TreeView_DragEnter(sender As Object, e As DragEventArgs)
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            ' Show An Appropriate Cursor To Let The User Know That 
            ' They Are Dragging A File And That It Possibly Can Be Dropped Here 
            e.Effect = DragDropEffects.Copy
            ' Set The Data From The Drop In A String Array 
            ' The dropped paths are kept here and read again by TreeView_DragDrop, which does not
            ' read e.Data itself.
            mFileDrops = CType(e.Data.GetData(DataFormats.FileDrop), String())
        Else
            e.Effect = DragDropEffects.None 'Else Give The User The Cursor Signfying That They Can Not 
            ' Drop Their Items Here 
        End If

    End Sub

    ''' <summary>
    ''' Handles each dropped path in turn under one progress bar whose step count is the number of
    ''' paths. Directories go to ShowFolder; files are dispatched by extension, and unmatched
    ''' extensions are skipped silently. Exceptions from a Show method are turned into a message,
    ''' and the loop moves on to the next path. The Finally block closes the bar and releases
    ''' MessageBoxX even if a step throws. DragDropped is raised after that.
    ''' </summary>
    Private Sub TreeView_DragDrop(sender As Object, e As DragEventArgs)
        Toolbox.MessageBoxX.Lock(False)
        Toolbox.MessageBoxX.StartProgressionBarX(StringResources.ReadString4(), StringResources.ReadString5(), mFileDrops.Count, , , TreeView.FindForm)
        Dim msg As String
        Try
            For Each sFilePath In mFileDrops
                ' msg is reset for each path, so only a Show method that changes it produces a
                ' message below.
                msg = StringResources.ReadString5()

                If IO.Directory.Exists(sFilePath) Then
                    Toolbox.MessageBoxX.mProgBar.ProgressDescription = StringResources.ReadString6() & sFilePath
                    ' Forcing NoSubFolder off makes the new folder include subfolders and picks
                    ' the nested-path duplicate checks in ShowFolder. The setting stays off for
                    ' later calls.
                    selectOpts.NoSubFolder = False
                    ShowFolder(sFilePath, msg)
                Else
                    Toolbox.MessageBoxX.mProgBar.ProgressDescription = StringResources.ReadString7() & sFilePath
                    ' The extension is upper-cased before it is matched against the ReadString8 to
                    ' ReadString10 labels. A file whose extension matches none of them adds
                    ' nothing and raises no message.
                    Dim ext As String = IO.Path.GetExtension(sFilePath).ToUpper
                    Try
                        Select Case ext
                            Case StringResources.ReadString8()
                                ShowDwg(sFilePath, msg)
                            Case StringResources.ReadString9()
                                ShowSheetSet(sFilePath, msg)
                            Case StringResources.ReadString10()
                                ShowDsdSet(sFilePath, msg)
                        End Select
                    Catch ex As Exception
                        msg = StringResources.ReadString11() & ex.Message
                    End Try
                    If msg <> StringResources.ReadString5() Then
                        Toolbox.MessageBoxX.Show(msg)
                    End If
                End If

                ' Progress advances and cancel is checked once per path, whatever kind it was, so
                ' cancelling stops before the next path.
                Toolbox.MessageBoxX.NextStepForward()
                If Toolbox.MessageBoxX.mProgBar.CancelClicked Then
                    Exit For
                End If
            Next
        Finally
            Toolbox.MessageBoxX.CloseProgressBar()
            Toolbox.MessageBoxX.Release()
        End Try
        RaiseEvent DragDropped()
    End Sub



    ''' <summary>
    ''' State for batching check changes: the queued unopened drawings, a timer created on first
    ''' use, and the time of the most recent queued check.
    ''' </summary>
    Private mTrView_CheckedSelectionChangingColl As New List(Of DrawingFile)
    Private mTrView_CheckedSelectionChangingTimer As System.Windows.Forms.Timer
    Private mTrView_CheckedSelectionChangingTime As Date

    ''' <summary>
    ''' Fires on both check and uncheck, because e.Node.Checked is not read. A DrawingFile not yet
    ''' opened (DoneOpen False) is queued, and the event is put off until the timer handler has
    ''' opened it. Every other node raises CheckedSelectionChanged at once.
    ''' </summary>
    Private Sub TreeView_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)

        Dim dwgFile As DrawingFile = TryCast(Commons.GetItemFromNode(e.Node), DrawingFile)
        If dwgFile IsNot Nothing AndAlso Not dwgFile.DoneOpen Then
            If mTrView_CheckedSelectionChangingColl Is Nothing Then mTrView_CheckedSelectionChangingColl = New List(Of DrawingFile)
            mTrView_CheckedSelectionChangingColl.Add(dwgFile)
            If mTrView_CheckedSelectionChangingTimer Is Nothing Then
                mTrView_CheckedSelectionChangingTimer = New System.Windows.Forms.Timer
                mTrView_CheckedSelectionChangingTimer.Interval = 500 'milliseconds
                AddHandler mTrView_CheckedSelectionChangingTimer.Tick, AddressOf TreeView_CheckedSelectionChanging
            End If
            ' Each queued check moves this time forward, so a burst of checks keeps putting off
            ' the open.
            mTrView_CheckedSelectionChangingTime = Now
            ' Calling Start on a timer that is already running does not reset its count. The Tick
            ' handler therefore compares against the stored time instead of relying on the
            ' interval alone.
            mTrView_CheckedSelectionChangingTimer.Start()
        Else
            RaiseEvent CheckedSelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Acts only once more than 500 ms have passed since the last queued check. Example: checks at
    ''' 0 ms and 300 ms; the tick at 500 ms sees 200 ms and waits; the tick at 1000 ms sees 700 ms,
    ''' stops the timer and opens both drawings under one progress bar.
    ''' </summary>
    Private Sub TreeView_CheckedSelectionChanging(sender As Object, e As EventArgs)
        If (Now - mTrView_CheckedSelectionChangingTime).TotalMilliseconds > 500 Then
            mTrView_CheckedSelectionChangingTimer.Stop()
            If mTrView_CheckedSelectionChangingColl.Count > 0 Then
                Toolbox.MessageBoxX.StartProgressionBarX(StringResources.ReadString12(), StringResources.ReadString5(), mTrView_CheckedSelectionChangingColl.Count)
                If mTrView_CheckedSelectionChangingColl.Count > 0 Then
                    For Each dwg In mTrView_CheckedSelectionChangingColl
                        dwg.OpenAndFindObjects()
                        Toolbox.MessageBoxX.NextStepForward()
                    Next
                End If
                Toolbox.MessageBoxX.CloseProgressBar()
                ' The queue is emptied only after every drawing in it has been opened, so the next
                ' burst starts a fresh batch.
                mTrView_CheckedSelectionChangingColl.Clear()
                RaiseEvent CheckedSelectionChanged()
            End If
        End If
    End Sub




    Public ReadOnly Property TreeView As TreeView
        Get
            Return mTrView
        End Get
    End Property

    ''' <summary>
    ''' The read-only views wrap the live lists. Callers see later additions, but they can only
    ''' change the lists through the Show methods, Remove or Clear.
    ''' </summary>
    Public ReadOnly Property DrawingFiles As ObjectModel.ReadOnlyCollection(Of DrawingFile)
        Get
            Return mDrawingFiles.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property DrawingFolders As ObjectModel.ReadOnlyCollection(Of DrawingFolder)
        Get
            Return mDrawingFolders.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property SheetSets As ObjectModel.ReadOnlyCollection(Of AutoCAD_SheetSet.SheetSet)
        Get
            Return mSheetSets.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property DsdSheets As ObjectModel.ReadOnlyCollection(Of AutoCAD_SheetSet.dsdSet)
        Get
            Return mDsdSets.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Folders report their own drawing count, each single file counts one, sheet sets give
    ''' SheetsCount, and DSD sets count their Drawings entries rather than the sheets listed under
    ''' each entry. Example: a folder reporting 4, two files, a sheet set of 3 sheets and a DSD set
    ''' with 2 entries give 11.
    ''' </summary>
    Public Function CountDrawings() As Integer
        Dim rstVal As Integer = 0
        For Each item In mDrawingFolders
            rstVal += item.CountDrawings
        Next
        For Each item In mDrawingFiles
            rstVal += 1
        Next
        For Each item In mSheetSets
            rstVal += item.SheetsCount
        Next
        For Each item In mDsdSets
            rstVal += item.Drawings.Count
        Next
        Return rstVal
    End Function

    Friend Sub RaiseDrawingObjectAdded(dwgObject As DrawingObject, nod As TreeNode)
        RaiseEvent DrawingObjectAdded(dwgObject, nod)
    End Sub

    ''' <summary>
    ''' Flattens every root into a VB Collection in this order: sheet sets, folders, single files,
    ''' DSD sets. Without including_setitem it returns only leaves: sheets, drawing objects and DSD
    ''' sheets. With it, the containers are added as well: the sets, non-sheet sheet-set entries,
    ''' folders with all subfolders, and drawing files. A drawing whose DrawingObjects is Nothing
    ''' (not opened) adds no objects.
    ''' </summary>
    Public Function AllItems(Optional including_setitem As Boolean = False) As Collection
        Dim rst As New Collection
        For Each item In mSheetSets
            If including_setitem Then
                rst.Add(item)
            End If
            For Each subitem In item.AllItems.Values
                Dim jsheet = TryCast(subitem, AutoCAD_SheetSet.Sheet)
                If jsheet IsNot Nothing Then
                    rst.Add(jsheet)
                ElseIf including_setitem Then
                    rst.Add(subitem)
                End If
            Next
        Next
        For Each item In mDrawingFolders
            If including_setitem Then
                rst.Add(item)
                For Each subitem In item.AllSubFolders
                    rst.Add(subitem)
                Next
            End If
            For Each dwgFile In item.AllDrawings
                If including_setitem Then
                    rst.Add(dwgFile)
                End If
                If dwgFile.DrawingObjects IsNot Nothing Then
                    For Each dwgObj In dwgFile.DrawingObjects
                        rst.Add(dwgObj)
                    Next
                End If
            Next
        Next
        For Each dwgFile In mDrawingFiles
            If including_setitem Then
                rst.Add(dwgFile)
            End If
            If dwgFile.DrawingObjects IsNot Nothing Then
                For Each dwgObj In dwgFile.DrawingObjects
                    rst.Add(dwgObj)
                Next
            End If
        Next
        For Each item In mDsdSets
            If including_setitem Then
                rst.Add(item)
            End If
            For Each listOfSheet In item.Drawings.Values
                For Each dsdSheet In listOfSheet
                    rst.Add(dsdSheet)
                Next
            Next
        Next

        Return rst
    End Function

    ''' <summary>
    ''' Single files come first, then every drawing found through each folder. Drawings reached
    ''' through sheet sets or DSD sets are not included.
    ''' </summary>
    Public Function AllDwgFiles() As Collection
        Dim rst As New Collection
        For Each item In mDrawingFiles
            rst.Add(item)
        Next
        For Each fld In mDrawingFolders
            For Each item In fld.AllDrawings
                rst.Add(item)
            Next
        Next
        Return rst
    End Function

    ''' <summary>
    ''' Returns True only when a new folder root was added. On refusal, msg is set and, where an
    ''' existing item matched, that node is selected. A root that Has the path and is that same
    ''' folder is always refused; a folder already nested in a root is refused only under
    ''' NoDuplication. Path comparisons below are lower-cased.
    ''' </summary>
    Public Function ShowFolder(FolderPath As String, Optional ByRef msg As String = "", Optional ByRef cancelOpenAndFindObjects As Boolean = False, Optional Expand As Boolean = True, Optional filter() As String = Nothing) As Boolean

        If Not FileIO.FileSystem.DirectoryExists(FolderPath) Then
            msg = StringResources.ReadString13()
            Return False
        End If

        For Each itm In mDrawingFolders
            Dim exsistingItem As DrawingFolder = TryCast(itm.Has(FolderPath), DrawingFolder)

            If exsistingItem IsNot Nothing AndAlso (exsistingItem Is itm OrElse selectOpts.NoDuplication) Then
                Dim nd As TreeNode = Commons.GetNodeFromObject(exsistingItem, mTrView.Nodes)
                mTrView.SelectedNode = nd
                msg = StringResources.ReadString14()
                Return False
            End If
        Next

        If selectOpts.NoDuplication Then
            Dim lcFPath As String = FolderPath.ToLower
            ' Without subfolders, only single files lying directly in the folder block it. With
            ' subfolders, single files in the folder or matched below it by the Like pattern block
            ' it, and so do existing folder roots matched below it.
            If selectOpts.NoSubFolder Then

                For Each itm In mDrawingFiles
                    If IO.Path.GetDirectoryName(itm.Path).ToLower = lcFPath Then
                        msg = StringResources.ReadString15() & itm.Path
                        Return False
                    End If
                Next
            Else
                For Each itm In mDrawingFiles
                    Dim lcDirName As String = IO.Path.GetDirectoryName(itm.Path).ToLower
                    If lcDirName = lcFPath Or lcDirName Like lcFPath & IO.Path.DirectorySeparatorChar & StringResources.ReadString16() Then
                        msg = StringResources.ReadString17()
                        Return False
                    End If
                Next
                For Each itm In mDrawingFolders
                    Dim lcfolder As String = itm.Path.ToLower
                    If lcfolder Like lcFPath & IO.Path.DirectorySeparatorChar & StringResources.ReadString16() Then
                        msg = StringResources.ReadString18() & itm.Path
                        Return False
                    End If
                Next
            End If
        End If

        ' NoSubFolder is passed inverted. The controller is created before the lists are updated,
        ' and the Collapse below relies on it having put the root node into mTrView.Nodes by then.
        Dim nFolder As New DrawingFolder(FolderPath, Nothing, selectOpts.ObjectTypeName, StringResources.ReadString5(), Not selectOpts.NoSubFolder, True, filter)
        Dim folderController As New DrawingTreeController(nFolder, mTrView, Me, False, selectOpts.NoEmptyFolder, True)
        ' Each root goes into three lists: the typed list for lookups, mControllers so Remove can
        ' dispose its controller, and mRootItems whose order ToString writes out.
        mDrawingFolders.Add(nFolder)
        mControllers.Add(folderController)
        mRootItems.Add(nFolder)
        ' With OpenDrawingLater off, drawings are read now, and the ByRef cancel flag lets
        ' OpenAndFindObjects report a cancel back to the caller.
        If Not selectOpts.OpenDrawingLater Then
            nFolder.OpenAndFindObjects(cancelOpenAndFindObjects)
        End If
        If Not Expand Then Commons.GetNodeFromObject(nFolder, mTrView.Nodes).Collapse()
        Return True
    End Function


    Friend Sub RaiseCheckedSelectionChanged()
        RaiseEvent CheckedSelectionChanged()
    End Sub

    ''' <summary>
    ''' Only top-level nodes are made bold, and nodes whose ImageKey equals ReadString19 are
    ''' skipped. The bold font is built once from the tree's font at first call and reused
    ''' afterwards. Exceptions are swallowed, so EndUpdate still runs and repainting resumes.
    ''' </summary>
    Public Sub SetPrimeNodesBold()
        mTrView.BeginUpdate()
        Try
            If mFntNodeBold Is Nothing Then mFntNodeBold = New Font(mTrView.Font, FontStyle.Bold)
            For Each nod As TreeNode In mTrView.Nodes
                If nod.ImageKey <> StringResources.ReadString19() Then
                    nod.NodeFont = mFntNodeBold
                End If
            Next
        Catch ex As Exception

        End Try

        mTrView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Matches against single files case-insensitively every time, but against files inside folders
    ''' only under NoDuplication, asking each folder root with the lower-cased path. A file that
    ''' exists and passes both checks becomes a new root with its own controller, and it is opened
    ''' at once unless OpenDrawingLater is on.
    ''' </summary>
    Public Function ShowDwg(dwgPath As String, Optional ByRef msg As String = "", Optional Expand As Boolean = True) As Boolean
        If Not IO.File.Exists(dwgPath) Then
            msg = StringResources.ReadString20()
            Return False
        End If

        Dim lcStr As String = dwgPath.ToLower
        For Each itm In mDrawingFiles
            If itm.Path.ToLower = lcStr Then
                Dim nd As TreeNode = Commons.GetNodeFromObject(itm, mTrView.Nodes)
                mTrView.SelectedNode = nd
                msg = StringResources.ReadString21() & IO.Path.GetFileName(dwgPath)
                Return False
            End If

        Next
        If selectOpts.NoDuplication Then
            For Each itm In mDrawingFolders
                Dim itmDwg = itm.Has(lcStr)
                If itmDwg IsNot Nothing Then
                    Dim nd As TreeNode = Commons.GetNodeFromObject(itmDwg, mTrView.Nodes)
                    mTrView.SelectedNode = nd
                    msg = StringResources.ReadString22() & IO.Path.GetFileName(dwgPath)
                    Return False
                End If
            Next
        End If


        Dim nFile As New DrawingFile(dwgPath, Nothing, selectOpts.ObjectTypeName, selectOpts.ObjectNameWildCard, True)
        mDrawingFiles.Add(nFile)
        mRootItems.Add(nFile)
        Dim fileController As New DrawingTreeController(nFile, mTrView, Me, False, Expand)
        mControllers.Add(fileController)
        If Not selectOpts.OpenDrawingLater Then 'Launch the objects finding
            nFile.OpenAndFindObjects()
        End If
        If Not Expand Then Commons.GetNodeFromObject(nFile, mTrView.Nodes).Collapse()
        Return True
    End Function

    ''' <summary>
    ''' Duplicate matching here uses exact Path equality, so it is case-sensitive, unlike ShowDwg.
    ''' Building the set and drawing it both sit inside the Try, so if either throws nothing is
    ''' added to the lists and msg names the path. SheetSetAdded is raised only after both lists are
    ''' updated.
    ''' </summary>
    Public Function ShowSheetSet(dstPath As String, Optional ByRef msg As String = "", Optional Expand As Boolean = True) As Boolean
        If Not IO.File.Exists(dstPath) Then
            msg = StringResources.ReadString23()
            Return False
        End If
        For Each itm As AutoCAD_SheetSet.SheetSet In mSheetSets
            If itm.Path = dstPath Then
                Dim nd As TreeNode = Commons.GetNodeFromObject(itm, mTrView.Nodes)
                mTrView.SelectedNode = nd
                msg = StringResources.ReadString24()
                Return False
            End If
        Next
        Try
            Dim nSSet As New AutoCAD_SheetSet.SheetSet(dstPath)
            AutoCAD_SheetSet.SheetSet.ShowOnTreeView(nSSet, mTrView, False, False, Expand)
            mSheetSets.Add(nSSet)
            mRootItems.Add(nSSet)
            RaiseEvent SheetSetAdded(nSSet)
            Return True
        Catch ex As Exception
            msg = StringResources.ReadString25() & dstPath & StringResources.ReadString26()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same duplicate check as ShowSheetSet, but with no Try: an exception from building or drawing
    ''' the set reaches the caller, and nothing is added to the lists.
    ''' </summary>
    Public Function ShowDsdSet(dsdPath As String, Optional ByRef msg As String = "", Optional Expand As Boolean = True) As Boolean
        If Not IO.File.Exists(dsdPath) Then
            msg = StringResources.ReadString27()
            Return False
        End If

        Dim dsdSet As AutoCAD_SheetSet.dsdSet
        For Each itm As AutoCAD_SheetSet.dsdSet In mDsdSets
            If itm.Path = dsdPath Then
                Dim nd As TreeNode = Commons.GetNodeFromObject(itm, mTrView.Nodes)
                mTrView.SelectedNode = nd
                msg = StringResources.ReadString28()
                Return False
            End If
        Next
        dsdSet = New AutoCAD_SheetSet.dsdSet(dsdPath)
        AutoCAD_SheetSet.dsdSet.ShowOnTreeView(dsdSet, mTrView, False, False, Expand)
        mDsdSets.Add(dsdSet)
        mRootItems.Add(dsdSet)
        RaiseEvent DSDSetAdded(dsdSet)
        Return True
    End Function


    ''' <summary>
    ''' folderPath returns the chosen path even when ShowFolder refuses it, and the refusal reason
    ''' is shown to the user. filter is passed through to the new DrawingFolder.
    ''' </summary>
    Public Function BrowseFolder(Optional ByRef folderPath As String = "", Optional ByVal filter() As String = Nothing) As Boolean
        Dim Browse As New Ookii.Dialogs.VistaFolderBrowserDialog
        If Browse.ShowDialog(mTrView.FindForm) = Windows.Forms.DialogResult.OK Then
            Dim msg As String = StringResources.ReadString5()
            folderPath = Browse.SelectedPath
            If Not ShowFolder(folderPath, msg, filter:=filter) Then
                Toolbox.MessageBoxX.Show(StringResources.ReadString29() & msg)
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns True whenever the dialog is confirmed, even if ShowDwg refused some files; those
    ''' refusals are not shown here. The progress percentage is files done over files chosen: with
    ''' three files it reads 33.3, 66.7 and then 100.
    ''' </summary>
    Public Function BrowseDrawings(Optional Multi As Boolean = False, Optional ByRef dwgs() As String = Nothing, Optional ByRef filter As String = "dwg|*.dwg") As Boolean
        Dim browse As New OpenFileDialog

        browse.Multiselect = Multi
        browse.Filter = filter
        If browse.ShowDialog(mTrView.FindForm) = Windows.Forms.DialogResult.OK Then
            dwgs = browse.FileNames


            Dim progresBar As New Toolbox.ProgressionBarX(mTrView.FindForm)
            Dim msg As String = StringResources.ReadString5()
            progresBar.Title = StringResources.ReadString30()
            Using progresBar
                Dim iTracker As Integer = 0
                progresBar.Show()
                For Each itm In dwgs
                    ShowDwg(itm, msg)
                    iTracker += 1
                    progresBar.Running(StringResources.ReadString31() & IO.Path.GetFileName(itm), iTracker / dwgs.Length * 100)
                    If progresBar.CancelClicked Then Exit For
                Next
            End Using
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Unlike BrowseDrawings, each refused sheet set is reported through MessageBoxX, between
    ''' Lock(False) and Release. msg is not reset between files, but every False path of
    ''' ShowSheetSet sets it before returning.
    ''' </summary>
    Public Function BrowseSheetSet(Optional Multi As Boolean = False, Optional ByRef dsts() As String = Nothing) As Boolean
        Dim browse As New OpenFileDialog

        browse.Multiselect = Multi
        browse.Filter = StringResources.ReadString32()
        If browse.ShowDialog(mTrView.FindForm) = Windows.Forms.DialogResult.OK Then
            Dim msg As String = StringResources.ReadString5()
            dsts = browse.FileNames


            Dim progresBar As New Toolbox.ProgressionBarX(mTrView.FindForm)
            Toolbox.MessageBoxX.Lock(False)
            progresBar.Title = StringResources.ReadString30()
            Using progresBar
                Dim iTracker As Integer = 0
                progresBar.Show()
                For Each itm In dsts
                    If Not ShowSheetSet(itm, msg) Then Toolbox.MessageBoxX.Show(msg)
                    iTracker += 1
                    progresBar.Running(StringResources.ReadString31() & IO.Path.GetFileName(itm), iTracker / dsts.Length * 100)
                    If progresBar.CancelClicked Then Exit For
                Next
            End Using
            Toolbox.MessageBoxX.Release()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same loop as BrowseDrawings. Refusals from ShowDsdSet are not shown, and dsds returns the
    ''' chosen file names.
    ''' </summary>
    Public Function BrowseDsdSet(Optional Multi As Boolean = False, Optional ByRef dsds() As String = Nothing) As Boolean
        Dim browse As New OpenFileDialog

        browse.Multiselect = Multi
        browse.Filter = StringResources.ReadString33()
        If browse.ShowDialog(mTrView.FindForm) = Windows.Forms.DialogResult.OK Then
            Dim msg As String = StringResources.ReadString5()

            Dim progresBar As New Toolbox.ProgressionBarX(mTrView.FindForm)
            dsds = browse.FileNames

            progresBar.Title = StringResources.ReadString34()
            Using progresBar
                Dim iTracker As Integer = 0
                progresBar.Show()
                For Each itm In dsds
                    ShowDsdSet(itm, msg)
                    iTracker += 1
                    progresBar.Running(StringResources.ReadString35() & IO.Path.GetFileName(itm), iTracker / dsds.Length * 100)
                    If progresBar.CancelClicked Then Exit For
                Next
            End Using
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only root nodes can be removed; a child node is refused, with a message unless NoMsgAlert is
    ''' set. The root's kind is read from nod.Tag. Folders and single files also have their
    ''' controller disposed, while sets only lose their node and list entry.
    ''' </summary>
    Public Function Remove(nod As TreeNode, Optional NoMsgAlert As Boolean = False) As Boolean
        If nod Is Nothing Then Return False
        If nod.Parent Is Nothing Then

            Dim dwgFile As DrawingFile = TryCast(nod.Tag, DrawingFile)
            Dim dwgGrp As DrawingFolder = TryCast(nod.Tag, DrawingFolder)
            Dim sheetSet As AutoCAD_SheetSet.SheetSet = TryCast(nod.Tag, AutoCAD_SheetSet.SheetSet)
            Dim dsdSet As AutoCAD_SheetSet.dsdSet = TryCast(nod.Tag, AutoCAD_SheetSet.dsdSet)
            Try
                mRootItems.Remove(nod.Tag)
            Catch

            End Try
            If dwgGrp IsNot Nothing Then
                nod.Remove()
                mDrawingFolders.Remove(dwgGrp)
                For Each itm In mControllers
                    If itm.GetRootFolder() Is dwgGrp Then
                        itm.Dispose()
                        ' Removing from mControllers inside its own For Each is only possible because
                        ' the method returns at once; without the Return the enumerator would
                        ' throw on the next step.
                        mControllers.Remove(itm)
                        Return True
                    End If
                Next

            ElseIf dwgFile IsNot Nothing Then
                nod.Remove()
                mDrawingFiles.Remove(dwgFile)
                For Each itm In mControllers
                    If itm.GetRootFile() Is dwgFile Then
                        itm.Dispose()
                        mControllers.Remove(itm)
                        Return True
                    End If
                Next
            ElseIf sheetSet IsNot Nothing Then
                nod.Remove()
                mSheetSets.Remove(sheetSet)
            ElseIf dsdSet IsNot Nothing Then
                nod.Remove()
                mDsdSets.Remove(dsdSet)
            Else
                Return False
            End If
            ' Folder and file roots reach this line when no controller matched; the node and list
            ' entry are already gone, so the result is still True.
            Return True
        Else
            If Not NoMsgAlert Then
                Commons.MessageBoxShow(StringResources.ReadString36())
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Folders count two progress steps each and files one. Example: two folders and one file give
    ''' maxTracker 5, so progress reads 40 and 80 after the folders and 100 after the file. With no
    ''' roots neither loop runs, so the zero maximum is never divided by. Exit Sub inside Using
    ''' still disposes the bar.
    ''' </summary>
    Public Sub LoadAllDrawings(Optional ByRef cancel As Boolean = False)
        Dim progresBar As New Toolbox.ProgressionBarX(mTrView.FindForm)
        Dim iTracker As Integer = 0
        Dim maxTracker As Integer = (mDrawingFolders.Count * 2) + mDrawingFiles.Count
        Using progresBar
            For Each grp In mDrawingFolders
                grp.OpenAndFindObjects(cancel)
                iTracker += 2
                progresBar.Running(StringResources.ReadString37() & grp.Name, iTracker / maxTracker * 100)
                ' The folder loop stops on either the bar's cancel or a cancel set by
                ' OpenAndFindObjects; the file loop checks only the bar.
                If progresBar.CancelClicked Or cancel Then
                    cancel = True
                    Exit Sub
                End If
            Next
            For Each dwgFile In mDrawingFiles
                dwgFile.OpenAndFindObjects()
                iTracker += 1
                progresBar.Running(StringResources.ReadString38() & dwgFile.Name, iTracker / maxTracker * 100)
                If progresBar.CancelClicked Then
                    cancel = True
                    Exit Sub
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty list, when check boxes are off and no node is selected.
    ''' Drawing files are returned instead of drawing objects only when ObjectTypeName equals the
    ''' ReadString5 value. Sheets and DSD sheets are always returned, and folders and sets never
    ''' are.
    ''' </summary>
    Public Function Result() As List(Of Object)
        Dim rst As New List(Of Object)
        Dim nodes As List(Of TreeNode)
        If mTrView.CheckBoxes Then
            nodes = Toolbox.Treeview_Check.AllSelectedNodes(mTrView)
        Else
            Dim nod As TreeNode = mTrView.SelectedNode
            If nod Is Nothing Then
                Return Nothing
            End If
            nodes = New List(Of TreeNode)
            nodes.Add(nod)
        End If
        For Each itmNd As TreeNode In nodes
            Dim dwgObj As DrawingObject = TryCast(itmNd.Tag, DrawingObject)
            Dim dwgFile As DrawingFile = TryCast(itmNd.Tag, DrawingFile)
            Dim sheet As AutoCAD_SheetSet.Sheet = TryCast(itmNd.Tag, AutoCAD_SheetSet.Sheet)

            Dim dsdSheet As AutoCAD_SheetSet.dsdSheet = TryCast(itmNd.Tag, AutoCAD_SheetSet.dsdSheet)

            If selectOpts.ObjectTypeName = StringResources.ReadString5() Then
                If dwgFile IsNot Nothing Then
                    rst.Add(dwgFile)
                End If
            Else
                If dwgObj IsNot Nothing Then
                    rst.Add(dwgObj)
                End If
            End If
            If sheet IsNot Nothing Then
                rst.Add(sheet)
            End If
            If dsdSheet IsNot Nothing Then
                rst.Add(dsdSheet)
            End If
        Next
        Return rst
    End Function


    ''' <summary>
    ''' Writes two sections. First comes one line per root in mRootItems order, its prefix chosen by
    ''' kind. Then comes one line for every checked item from AllItems(True), and a checked drawing
    ''' object is preceded by a line naming its drawing. FromString reads these lines back by their
    ''' first character, so these prefixes and its Case codes have to stay in step.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim rstString As String = StringResources.ReadString5()
        Dim dwgFolder As DrawingFolder
        Dim dwgFile As DrawingFile
        Dim sheetSet As AutoCAD_SheetSet.SheetSet
        Dim dsdSheet As AutoCAD_SheetSet.dsdSet
        For Each itm In mRootItems
            dwgFolder = TryCast(itm, DrawingFolder)
            dwgFile = TryCast(itm, DrawingFile)
            sheetSet = TryCast(itm, AutoCAD_SheetSet.SheetSet)
            dsdSheet = TryCast(itm, AutoCAD_SheetSet.dsdSet)
            If dwgFolder IsNot Nothing Then
                rstString &= StringResources.ReadString39() & dwgFolder.Path & StringResources.ReadString40()
            ElseIf dwgFile IsNot Nothing Then
                rstString &= StringResources.ReadString41() & dwgFile.Path & StringResources.ReadString40()
            ElseIf sheetSet IsNot Nothing Then
                rstString &= StringResources.ReadString42() & sheetSet.Path & StringResources.ReadString40()
            ElseIf dsdSheet IsNot Nothing Then
                rstString &= StringResources.ReadString43() & dsdSheet.Path & StringResources.ReadString40()
            End If
        Next
        Dim dwgObj As DrawingObject
        For Each itmObj In AllItems(True)
            Dim itmNod As TreeNode = GetNodeFromObject(itmObj)
            Dim nodIsChecked As Boolean
            If itmNod Is Nothing OrElse Not itmNod.Checked Then
                nodIsChecked = False
            Else
                nodIsChecked = True
            End If
            If nodIsChecked Then
                dwgObj = TryCast(itmObj, DrawingObject)
                If dwgObj IsNot Nothing Then
                    Dim df As DrawingFile = dwgObj.Parent
                    ' This line lets FromString open the drawing before its matching pass.
                    ' Otherwise the drawing would stay unopened under the forced OpenDrawingLater,
                    ' and its objects could not be found and re-checked.
                    rstString &= StringResources.ReadString44() & df.Path & StringResources.ReadString40()
                End If
                Dim lineString As String = ObjectToString(itmObj)
                rstString &= StringResources.ReadString45() & lineString & StringResources.ReadString40()
            End If
        Next
        Return rstString
    End Function

    ''' <summary>
    ''' Returns a String in every case, built from the item's parent or owner path plus its own name
    ''' or title. An unrecognised type yields the ReadString5 value. ToString writes this text and
    ''' FromString compares against it, so a sheet renamed or renumbered between saving and loading
    ''' is not checked again.
    ''' </summary>
    Private Function ObjectToString(iobj As Object) As Object
        Dim sheet As AutoCAD_SheetSet.Sheet = TryCast(iobj, AutoCAD_SheetSet.Sheet)
        Dim dwgObj As DrawingObject = TryCast(iobj, DrawingObject)
        Dim dsdSheet = TryCast(iobj, AutoCAD_SheetSet.dsdSheet)
        Dim rstString As String = StringResources.ReadString5()
        If sheet IsNot Nothing Then
            rstString = sheet.Owner.Path
            rstString &= StringResources.ReadString46() & sheet.SubSetPath(True) & StringResources.ReadString46() & sheet.Title & StringResources.ReadString47() & sheet.Number
        ElseIf dwgObj IsNot Nothing Then
            rstString = dwgObj.Parent.Path & StringResources.ReadString46() & dwgObj.Name
        ElseIf dsdSheet IsNot Nothing Then
            rstString = dsdSheet.Parent.Path & StringResources.ReadString46() & dsdSheet.Name
        Else
            Dim ssset As AutoCAD_SheetSet.SheetSet = TryCast(iobj, AutoCAD_SheetSet.SheetSet)
            Dim subSet As AutoCAD_SheetSet.SubSet = TryCast(iobj, AutoCAD_SheetSet.SubSet)
            Dim dwgFolder As DrawingFolder = TryCast(iobj, DrawingFolder)
            Dim dsdSet As AutoCAD_SheetSet.dsdSet = TryCast(iobj, AutoCAD_SheetSet.dsdSet)
            Dim dwgFile As DrawingFile = TryCast(iobj, DrawingFile)

            If dwgFile IsNot Nothing Then
                rstString = dwgFile.Path
            ElseIf ssset IsNot Nothing Then
                rstString = ssset.Path
            ElseIf subSet IsNot Nothing Then
                rstString = subSet.Owner.Path & StringResources.ReadString46() & subSet.Title
            ElseIf dwgFolder IsNot Nothing Then
                rstString = dwgFolder.Path
            ElseIf dsdSet IsNot Nothing Then
                rstString = dsdSet.Path
            End If
        End If
        Return rstString
    End Function

    ''' <summary>
    ''' Empties the tree and all six lists together, so no list refers to nodes that are gone;
    ''' FromString relies on this to start from nothing.
    ''' </summary>
    Public Sub Clear()
        mTrView.Nodes.Clear()
        mDrawingFiles.Clear()
        mDrawingFolders.Clear()
        mDsdSets.Clear()
        mSheetSets.Clear()
        mControllers.Clear()
        mRootItems.Clear()
    End Sub


    ''' <summary>
    ''' Empty input returns before Clear, so the current tree survives. Otherwise the tree is
    ''' cleared, cancel is disabled, and OpenDrawingLater is forced on and left on. Each line's
    ''' error is appended to errMsg and the loop moves on. Folder, drawing and set roots are added
    ''' collapsed.
    ''' </summary>
    Public Sub FromString(text As String, Optional ByRef errMsg As String = "")
        If text = StringResources.ReadString5() Then Exit Sub
        Dim stringsToLoop As String()
        Dim progresBar As New Toolbox.ProgressionBarX(mTrView.FindForm)
        Dim iTracker As Integer = 0
        progresBar.Title = StringResources.ReadString48()
        stringsToLoop = text.Split(New String() {StringResources.ReadString40()}, StringSplitOptions.None)
        Clear()
        Dim cancelOpenAndFindObjects As Boolean = False

        progresBar.DisableCancel = True
        selectOpts.OpenDrawingLater = True


        Using progresBar
            Dim loadedFiles As New List(Of String)
            Dim dwgColl As Collection
            For Each itm In stringsToLoop
                iTracker += 1
                If itm Like StringResources.ReadString49() Then
                    Try
                        ' Val reads the first character as the kind code, and the path starts at
                        ' the third character. A non-digit first character gives 0, which matches
                        ' no Case, so the line is ignored.
                        Dim elType As String = Val(itm.Substring(0, 1))
                        Dim elPath As String = itm.Substring(2)
                        progresBar.Running(elPath, iTracker / stringsToLoop.Length * 100)

                        Select Case elType
                            Case 1
                                ShowFolder(elPath, , cancelOpenAndFindObjects, False)
                            Case 2
                                ShowDwg(elPath, , False)
                            Case 3
                                ShowSheetSet(elPath, , False)
                            Case 4
                                ShowDsdSet(elPath, , False)
                            ' Opens every loaded drawing, single or inside a folder, whose path
                            ' matches case-insensitively, so that its objects exist for the
                            ' matching pass below.
                            Case 6
                                dwgColl = AllDwgFiles()
                                For Each itmf As DrawingFile In dwgColl
                                    If itmf.Path.ToLower = elPath.ToLower Then
                                        itmf.OpenAndFindObjects()
                                    End If
                                Next
                            Case 5
                                ' Checked entries are only collected at this point, because the
                                ' items they name may not exist until later lines have been read.
                                loadedFiles.Add(elPath.ToLower)
                        End Select
                    Catch ex As Exception
                        errMsg &= itm & StringResources.ReadString40() & ex.Message
                    End Try

                End If
            Next
            ' Every item's text is lower-cased and compared with the collected entries. On a match
            ' the node is checked and its ancestors are expanded, and the entry is removed, so
            ' each saved entry checks at most one item. Checking a node fires AfterCheck, which
            ' can queue unopened drawings for the timer.
            Dim objColl As Collection = AllItems(True)
            For Each itmd In objColl
                Dim campPath As String = ObjectToString(itmd)
                campPath = campPath.ToLower
                Dim matched As Boolean = False
                For Each itmc As String In loadedFiles
                    If campPath = itmc Then
                        Dim itmn As TreeNode = GetNodeFromObject(itmd)
                        itmn.Checked = True
                        While True
                            If itmn.Parent Is Nothing Then Exit While
                            itmn.Parent.Expand()
                            itmn = itmn.Parent
                        End While

                        matched = True
                        Exit For
                    End If
                Next
                If matched Then
                    loadedFiles.Remove(campPath)
                End If
            Next
        End Using
    End Sub
    ''' <summary>
    ''' WriteAllText overwrites any existing file with the ToString text.
    ''' </summary>
    Public Sub Save(fpath As String)
        Dim text As String = ToString()
        IO.File.WriteAllText(fpath, text)
    End Sub

    Public Sub Save(folderPath As String, filename As String)
        ' The ReadString50 value is appended to filename as its extension.
        Save(IO.Path.Combine(folderPath, filename & StringResources.ReadString50()))
    End Sub


    ''' <summary>
    ''' Any errMsg that FromString collects is not passed back to the caller.
    ''' </summary>
    Public Sub Open(fpath As String)
        Dim text As String = IO.File.ReadAllText(fpath)
        FromString(text)
    End Sub

    ''' <summary>
    ''' Does nothing when the tree is empty. The current ObjectTypeName is pushed to every folder
    ''' and then to every drawing before it reloads, so a change of object type takes effect. A
    ''' drawing that throws is skipped without advancing the bar, and cancel is disabled. Sheet sets
    ''' and DSD sets are not reloaded.
    ''' </summary>
    Public Sub ReloadAllDrawings(Title As String, Optional ParentForm As System.Windows.Forms.Form = Nothing)
        If mTrView.Nodes.Count = 0 Then Exit Sub
        Dim dwgColl As Collection = AllDwgFiles()
        Toolbox.MessageBoxX.Lock(False)
        Toolbox.MessageBoxX.StartProgressionBarX(Title, StringResources.ReadString5(), dwgColl.Count, , , ParentForm)
        With Toolbox.MessageBoxX.mProgBar

            .DisableCancel = True
        End With
        For Each grp In mDrawingFolders
            grp.ObjectTypeName = selectOpts.ObjectTypeName
        Next

        For Each itm In dwgColl
            Try
                Dim idwg As DrawingFile = TryCast(itm, DrawingFile)
                If idwg IsNot Nothing Then
                    idwg.ObjectTypeName = selectOpts.ObjectTypeName
                    idwg.Reload()
                End If
                Toolbox.MessageBoxX.NextStepForward()
            Catch ex As Exception

            End Try
        Next

        Toolbox.MessageBoxX.CloseProgressBar()
        Toolbox.MessageBoxX.Release()
    End Sub

    ''' <summary>
    ''' Searches the whole tree through the sheet-set helper. ToString and FromString use it for
    ''' items of every kind.
    ''' </summary>
    Public Function GetNodeFromObject(obj As Object) As TreeNode
        Return AutoCAD_SheetSet.SheetSet.GetNodeFromObject(obj, mTrView.Nodes)
    End Function

    ''' <summary>
    ''' Cached bold font, created on the first SetPrimeNodesBold call.
    ''' </summary>
    Private mFntNodeBold As Font
End Class
End Namespace
