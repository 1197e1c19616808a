' Exposes AutoCAD LISP entry points and shared helpers for selecting objects from drawings,
' looking up tree nodes for sheet-set items, reading or rewriting the sheet-set path stored in a
' drawing, and resolving the layout name of each sheet. The LISP selector reads positional
' arguments into a SelectDwgObjectOptions, shows DrawingSelectForm modally, and turns the
' selection into a nested LISP list. Activate sets the shared IsActivated flag and MessageTitle,
' which MessageBoxShow later reads. Several entry points first call Activate on other modules'
' Commons1 classes with the same StringResources value before using them.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_SheetSet
Imports DrawingSelect
Imports App.Text
Namespace BrimeBex.AutoCAD_Select
''' <summary>
''' Holds only shared members, and the private constructor stops any instance from being created.
''' </summary>
Public Class Commons
    Friend Shared IsActivated As Boolean
    Private Shared MessageTitle As String
    Private Sub New()

    End Sub
    ''' <summary>
    ''' IsActivated becomes True only when pass equals StringResources.ReadString51(). The title is
    ''' stored for MessageBoxShow, which shows a Nothing title until Activate has run.
    ''' </summary>
    Public Shared Sub Activate(ByVal pass As String, Optional ByVal MessageBoxTitle As String = "FENROTOR World")
        IsActivated = pass = StringResources.ReadString51()
        MessageTitle = MessageBoxTitle
    End Sub
    Public Shared Sub MessageBoxShow(ByVal msg As String)
        MessageBox.Show(msg, MessageTitle)
    End Sub
#Region "Select Objects"
    ''' <summary>
    ''' Returns a flat list that alternates a drawing file name with a sublist of its object names.
    ''' For example, file A with objects X and Y plus file B with Z gives ("A" ("X" "Y") "B" ("Z")).
    ''' It returns nil when reading the arguments fails or the dialog is not confirmed.
    ''' </summary>
    <LispFunction("l+SelectDrawingObjects")>
    Public Shared Function SelectObject(args As ResultBuffer) As ResultBuffer
        Commons1.Activate(StringResources.ReadString51())
        Toolbox.Commons1.Activate(StringResources.ReadString51())
        ' These defaults hold for any option that the LISP call does not supply.
        Dim selOpt As New SelectDwgObjectOptions With {.ObjectTypeName = StringResources.ReadString5(), .ObjectNameWildCard = StringResources.ReadString5(),
                .MultiSelect = True, .OpenDrawingLater = True, .NoEditWildcard = True}
        Try
            ' Any exception while reading the arguments writes a message to the editor and returns
            ' nil, so the dialog is never shown.
            ReadArguments(args, selOpt)
        Catch ex As System.Exception
            Commons1.ThisEditor().WriteMessage(StringResources.ReadString52())
            Return Nothing
        End Try

        Dim Objects = SelectDrawingObject(selOpt)
        If IsNothing(Objects) Then Return Nothing
        Dim rb As New ResultBuffer
        rb.Add(New TypedValue(LispDataType.ListBegin))
        For Each drawingObj In Objects
            ' Each selection entry is read late-bound: index 0 must be the file name and index 1 a
            ' List(Of String) of object names.
            Dim dwgFileName As String = drawingObj(0)
            Dim ObjNames As List(Of String) = drawingObj(1)
            rb.Add(New TypedValue(LispDataType.Text, dwgFileName))
            rb.Add(New TypedValue(LispDataType.ListBegin))
            For Each Name In ObjNames
                rb.Add(New TypedValue(LispDataType.Text, Name))
            Next
            rb.Add(New TypedValue(LispDataType.ListEnd))
        Next
        rb.Add(New TypedValue(LispDataType.ListEnd))
        ' This runs only on the success path, because both nil returns above exit before it.
        DrawingFile.ClearSavedDrawingFiles()
        Return rb
    End Function
    ''' <summary>
    ''' Arguments are positional: 1 is the folder path, 2 the object type, 3 the name wildcard, and
    ''' 4 to 9 are flags. A flag is True for any value other than nil, so (… "*" nil) turns
    ''' MultiSelect off. Missing trailing arguments keep their defaults, and arguments after the
    ''' ninth are ignored.
    ''' </summary>
    Private Shared Sub ReadArguments(args As ResultBuffer, ByRef options As SelectDwgObjectOptions)
        Dim index As Integer = 0
        For Each tv As TypedValue In args
            index += 1
            Select Case index
                Case 1
                    options.FolderPath = tv.Value.ToString
                Case 2
                    options.ObjectTypeName = tv.Value.ToString
                Case 3
                    options.ObjectNameWildCard = tv.Value.ToString
                Case 4
                    options.MultiSelect = tv.TypeCode <> LispDataType.Nil
                Case 5
                    options.NoSubFolder = tv.TypeCode <> LispDataType.Nil
                Case 6
                    options.NoEmptyFolder = tv.TypeCode <> LispDataType.Nil
                Case 7
                    options.OpenDrawingLater = tv.TypeCode <> LispDataType.Nil
                Case 8
                    options.NoBrowseOtherFolder = tv.TypeCode <> LispDataType.Nil
                Case 9
                    options.NoEditWildcard = tv.TypeCode <> LispDataType.Nil
            End Select
        Next
    End Sub
    ''' <summary>
    ''' The selection is read before Dispose, because the form cannot be queried once it is
    ''' disposed. The form is disposed on both branches, and any result other than OK gives Nothing.
    ''' </summary>
    Public Shared Function SelectDrawingObject(selectOpts As SelectDwgObjectOptions) As List(Of Object)
        Dim wd As New DrawingSelectForm With {.SelectOptions = selectOpts}
        Dim result = Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(wd)
        If result = DialogResult.OK Then
            Dim DrawObjects = wd.GetSelection
            wd.Close()
            wd.Dispose()
            Return DrawObjects
        Else
            wd.Dispose()
            Return Nothing
        End If
    End Function
#End Region
#Region "Get Node/Item"
    ''' <summary>
    ''' The search depth and matching rule belong to SheetSet.GetNodeFromObject. The typed overloads
    ''' below all pass the TreeView's top-level Nodes to it.
    ''' </summary>
    Public Shared Function GetNodeFromObject(obj As Object, Nods As TreeNodeCollection) As TreeNode
        Return AutoCAD_SheetSet.SheetSet.GetNodeFromObject(obj, Nods)
    End Function
    Public Shared Function GetNodeFromItem(sheetset As SheetSet, tv As TreeView) As TreeNode
        Return GetNodeFromObject(sheetset, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(subset As SubSet, tv As TreeView) As TreeNode
        Return GetNodeFromObject(subset, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(sheet As Sheet, tv As TreeView) As TreeNode
        Return GetNodeFromObject(sheet, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(dwgFolder As DrawingFolder, tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgFolder, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(dwgFile As DrawingFile, tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgFile, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(dwgObj As DrawingObject, tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgObj, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(dsd As dsdSet, tv As TreeView) As TreeNode
        Return GetNodeFromObject(dsd, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(dsdSh As dsdSheet, tv As TreeView) As TreeNode
        Return GetNodeFromObject(dsdSh, tv.Nodes)
    End Function
    ''' <summary>
    ''' This is the reverse of the lookups above, since the item is kept in the node's Tag.
    ''' </summary>
    Public Shared Function GetItemFromNode(nod As TreeNode) As Object
        Return nod.Tag
    End Function
#End Region
    ''' <summary>
    ''' Return the .dst file associated with the drawing.
    ''' </summary>
    ''' <param name="data">A drawing Database</param>
    ''' <param name="setnewpath">String, or null.  Null will leave the current path as it is. Empty string will erase the current path.</param>
    ''' <returns>A string with the path and file name.</returns>
    ''' <remarks>This procedure will edit the Database.</remarks>
    <LispFunction("l+GetAssociatedSheetSetPath")>
    Public Shared Function lispGetAssSheetSetPath(args As ResultBuffer) As TypedValue
        Dim setnewpath As String = Nothing
        ' When no argument is given, the exception is swallowed and setnewpath stays Nothing.
        Try
            setnewpath = args.AsArray(0).Value.ToString
        Catch
        End Try
        Dim result = GetAssociatedSheetSetPath(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database, setnewpath)
        ' A Nothing result reaches LISP as nil, and any other result as a text value.
        If IsNothing(result) Then Return New TypedValue(LispDataType.Nil)
        Return New TypedValue(LispDataType.Text, result)
    End Function
    Public Shared Function GetAssociatedSheetSetPath(data As Database, Optional setnewpath As String = Nothing) As String
        ' There are three outcomes: the ReadString5() value when either dictionary level or its
        ' key is missing, Nothing when the inner entry is missing, and otherwise the code-1 text
        ' from the Xrecord.
        If data.NamedObjectsDictionaryId = ObjectId.Null Then Return StringResources.ReadString5()
        Dim trx As Transaction = data.TransactionManager.StartTransaction
        Using trx
            Dim nod As DBDictionary = trx.GetObject(data.NamedObjectsDictionaryId, OpenMode.ForRead)
            Dim sspathid As ObjectId
            ' GetAt throws when the key is absent. The catch leaves sspathid Null, which triggers
            ' the early return.
            Try
                sspathid = nod.GetAt(StringResources.ReadString53())
            Catch
            End Try
            If sspathid = ObjectId.Null Then Return StringResources.ReadString5()

            ' If the entry is not a dictionary, ssdict is Nothing and the next GetAt throws inside
            ' the Try. That leaves id Null, so Nothing is returned.
            Dim ssdict = TryCast(trx.GetObject(sspathid, OpenMode.ForRead), DBDictionary)
            Dim id As ObjectId
            Try
                id = ssdict.GetAt(StringResources.ReadString54())
            Catch
            End Try
            If id = ObjectId.Null Then Return Nothing

            Dim xr = TryCast(trx.GetObject(id, OpenMode.ForRead), Xrecord)
            Dim rb As New ResultBuffer
            Dim Result As String = Nothing
            ' rb rebuilds the Xrecord data in its original order, with each code-1 value replaced
            ' by setnewpath. Result keeps the old code-1 text, which is what the caller gets back.
            For Each tv As TypedValue In xr.Data
                If tv.TypeCode = 1 Then
                    Result = tv.Value.ToString
                    If setnewpath = StringResources.ReadString5() Then Exit For
                    ' The Xrecord must be open for write before its Data can be assigned below.
                    xr.UpgradeOpen()
                    rb.Add(New TypedValue(1, setnewpath))
                Else
                    rb.Add(tv)
                End If
            Next
            ' The change is committed only when both the new and old paths differ from the
            ' ReadString5() value. Otherwise the Using block disposes the uncommitted transaction,
            ' so the edit is discarded.
            If (setnewpath <> StringResources.ReadString5()) AndAlso (Result <> StringResources.ReadString5()) Then
                xr.Data = rb
                trx.Commit()
            End If
            Return Result
        End Using
    End Function
    'Find and set the Layout if the SheetSet is not associated with a drawing file.
    Public Shared Sub FindLayout(sheet As Sheet, mdwg As AcadDrawing)
        ' Uses the caller's transaction and never commits it. Layouts are matched by their
        ' handle's string form against sheet.LayoutHandle.
        Dim trx = mdwg.Transaction
        Dim lID As ObjectId
        Dim lay As Layout = Nothing
        For Each entry As System.Collections.DictionaryEntry In mdwg.Layouts(OpenMode.ForRead)
            lID = entry.Value
            lay = trx.GetObject(lID, OpenMode.ForRead)
            If lay.Handle.ToString = sheet.LayoutHandle Then Exit For
            ' lay is cleared after each mismatch, so after the loop it is non-Nothing only when a
            ' match caused the exit.
            lay = Nothing
        Next
        If IsNothing(lay) Then
            sheet.FoundLayoutName = StringResources.ReadString5()
        Else
            sheet.FoundLayoutName = lay.LayoutName
        End If
    End Sub
    ''' <summary>
    ''' Opens each distinct sheet drawing once and resolves the layout of every sheet that shares
    ''' its file path. For example, with S1 and S2 in file A and S3 in B, S1 opens A and handles S1
    ''' and S2. S2 is then skipped through res, and S3 opens B.
    ''' </summary>
    Public Shared Sub FindLayouts(sheetset As SheetSet)
        AutoCAD_SheetSet.SheetSet.Activate(StringResources.ReadString51(), StringResources.ReadString5())
        Commons1.Activate(StringResources.ReadString51())
        Dim res As New List(Of Sheet)
        For Each subSetItem In sheetset.Root.SubSets
            For Each sheetItem In subSetItem.Sheets
                If res.Contains(sheetItem) Then Continue For
                Dim doc As Document = Nothing
                ' OpenDwgAsHiddenDatabase can hand back a Document through doc along with the
                ' database.
                Dim DWDB = Commons1.OpenDwgAsHiddenDatabase(sheetItem.FilePath, doc)
                ' The transaction is only read from and is never committed.
                Dim trx = DWDB.TransactionManager.StartTransaction
                Using trx
                    Dim acadDwg = New AcadDrawing(DWDB, trx)
                    For Each anySubSet In sheetset.Root.SubSets
                        For Each anySheet In anySubSet.Sheets
                            If sheetItem.FilePath <> anySheet.FilePath Then Continue For
                            res.Add(anySheet)
                            FindLayout(anySheet, acadDwg)
                        Next
                    Next
                End Using
                ' The database is disposed here only when doc stayed Nothing. When a Document came
                ' back, the database is left as it is.
                If doc Is Nothing Then DWDB.Dispose()
            Next
        Next
    End Sub
End Class
End Namespace
