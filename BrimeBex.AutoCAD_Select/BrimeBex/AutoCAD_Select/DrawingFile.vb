' Lists the named objects of one kind found in a DWG file, such as layouts, blocks, xref blocks or
' layers, and splits them into visible and hidden lists by a name wildcard. Loading opens the file
' as a hidden database through Commons1 and reads the tables inside one transaction. It fills the
' visible list, then Filter_Drawing moves names that do not match into the hidden list. Each
' result is copied unfiltered into a shared cache keyed by type and path, so later instances for
' the same file and type copy from it instead of reopening the file. The object type and wildcard
' are stored only on a root instance; nested instances read them through their DrawingFolder
' parent, and completion is reported either by OpenDrawingsDone or by the parent's FinishOpening.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.ObjectModel
Imports System.IO
Imports Ookii.Dialogs
Imports App.Text
Namespace BrimeBex.AutoCAD_Select

''' <summary>
''' Represent either a AutoCAD Drawing (*.dwg) file or Layout/Model/Space Blocks/Layers/NamedObject in a AutoCAD Drawing file.
''' </summary>
Public Class DrawingFile
    ''' <summary>
    ''' A public object that can be use to store some additional information. Invisible to AutoCAD_Select Object Model
    ''' </summary>
    Public Tag As String
    ''' <summary>
    ''' Fire just before closing the HIDDEN Database, thus chance to save it to physical file.
    ''' </summary>
    Public Shared Event DrawingDataIsGoingToClose(ByVal mDwg As AcadDrawing)
    ''' <summary>
    ''' For App to add-in their own special objects to a drawing file.
    ''' </summary>
    Public Shared Event GetCustomDrawingObjects(ByVal DwgFile As DrawingFile,
                                                ByRef DwgObjs As List(Of DrawingObject),
                                                ByRef DwgError As String)
    ''' <summary>
    ''' Drop all stored FileDrawings
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ClearSavedDrawingFiles()
        ' Empties the shared cache, so the next load of any file and type reads the DWG again
        ' instead of copying a cached list.
        mSaveDrawingFile.Clear
    End Sub
    ''' <summary>
    ''' Remove a physical DWG file
    ''' </summary>
    ''' <param name="dwgpath"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearSavedDrawingFiles(ByVal dwgpath As String)
        ' Keys are collected first and removed afterwards, because removing entries from a
        ' Dictionary while enumerating its Keys throws InvalidOperationException.
        Dim RemovedList As New List(Of String)
        For Each key As String In mSaveDrawingFile.Keys
            ' The match is exact, case-sensitive string equality on the stored path, so the same
            ' file given under a differently written path is not removed.
            If mSaveDrawingFile.Item(key).Path = dwgpath Then RemovedList.Add(key)
        Next
        For Each key As String In RemovedList
            mSaveDrawingFile.Remove(key)
        Next
    End Sub

    ''' <summary>
    ''' Fire when change the object wild card
    ''' </summary>
    ''' <remarks></remarks>
    Public Event WildCardChanged()
    ''' <summary>
    ''' Fire when done opening (applied for root level only)
    ''' </summary>
    ''' <param name="cancelled"></param>
    ''' <remarks></remarks>
    Public Event OpenDrawingsDone(ByVal cancelled As Boolean, ByVal dwgs As List(Of DrawingFile))
    ''' <summary>
    ''' Shared by every instance, keyed by ObjectTypeName plus the ReadString46 text plus Path; each
    ''' entry holds the full unfiltered list and the error message from one load.
    ''' </summary>
    Private Shared mSaveDrawingFile As New Dictionary(Of String, DrawingFile)
    Private mDwgPath As String
    ''' <summary>
    ''' Objects that pass the current wildcard; together with DwgObjects_ButInvisible it holds every
    ''' loaded object, and HideObject and Filter_Drawing only move objects between the two lists.
    ''' </summary>
    Private DwgObjects As List(Of DrawingObject)
    Private DwgObjects_ButInvisible As List(Of DrawingObject)
    Private mParent As DrawingFolder
    Private mErrorMessage As String
    Public XTagObject As Object
    Public ImageIcon As System.Drawing.Image
    ''' <summary>
    ''' Return last Error Message 
    ''' </summary>
    Public ReadOnly Property [ErrorMessage] As String
        Get
            Return mErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Return the DrawingFolder that own this object.
    ''' Return nothing if this object is at the root level.
    ''' </summary>
    Public ReadOnly Property Parent As DrawingFolder
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' Return the root object.
    ''' </summary>
    Public ReadOnly Property Parent_Root As DrawingFolder
        Get
            ' A root-level file has no folder above it and returns Nothing rather than itself;
            ' otherwise the loop climbs Parent links until it reaches a folder whose Parent is
            ' Nothing.
            If mParent Is Nothing Then
                Parent_Root = Nothing
            Else
                Dim p As DrawingFolder = mParent
                While (True)
                    If p.Parent Is Nothing Then
                        Parent_Root = p
                        Exit While
                    Else
                        p = p.Parent
                    End If
                End While
            End If
        End Get
    End Property
    Friend Function GetHiddenObjects() As ReadOnlyCollection(Of DrawingObject)
        If DwgObjects_ButInvisible Is Nothing Then
            Return Nothing
        Else
            Return DwgObjects_ButInvisible.AsReadOnly
        End If
    End Function
    ''' <summary>
    ''' Return the list of object contained in this DrawingFile
    ''' </summary>
    Public ReadOnly Property DrawingObjects As ReadOnlyCollection(Of DrawingObject)
        Get
            If DwgObjects Is Nothing Then
                Return Nothing
            Else
                Return DwgObjects.AsReadOnly
            End If
        End Get
    End Property
    ''' <summary>
    ''' Return the file name without path and file extension
    ''' </summary>
    Public ReadOnly Property [Name] As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(mDwgPath)
        End Get
    End Property
    ''' <summary>
    ''' Return the physical path.
    ''' </summary>
    Public ReadOnly Property [Path] As String
        Get
            Return mDwgPath
        End Get
    End Property
    Private mObjectTypeName As String
    ''' <summary>
    ''' Return or Set the Object Type that this DLL should find the list. 
    ''' Note: This is apply to root level GetDrawingFolder only.
    ''' </summary>
    Public Property ObjectTypeName As String
        Set(value As String)
            ' Only a root instance keeps its own type; on a nested instance the assignment is
            ' ignored and the getter keeps delegating to the parent folder.
            If Parent Is Nothing Then mObjectTypeName = value
        End Set
        Get
            If Parent Is Nothing Then
                ' The value is upper-cased on every read, so all comparisons against the
                ' ReadString values in the loader see the upper-case form whatever case was
                ' stored.
                Return mObjectTypeName.ToUpper
            Else
                Return Parent.ObjectTypeName.ToUpper
            End If
        End Get
    End Property
    Private mObjectNameWildCard As String
    ''' <summary>
    ''' Return or Set the Object WildCard Naming that this DLL should find the list
    ''' </summary>
    Public Property [ObjectNameWildCard] As String
        Friend Set(value As String)
            ' On a nested instance the new value is dropped, but the lists are still refiltered
            ' using the parent's wildcard, and only a root instance raises WildCardChanged.
            If mParent Is Nothing Then mObjectNameWildCard = value
            If DwgObjects IsNot Nothing Then Filter_Drawing()
            If mParent Is Nothing Then RaiseEvent WildCardChanged()
        End Set
        Get
            If Parent Is Nothing Then
                Return mObjectNameWildCard.ToUpper
            Else
                Return Parent.ObjectNameWildCard.ToUpper
            End If
        End Get
    End Property
    Public Sub Reload()
        ' Clearing both lists and mDone_Open lets the loader run again, but it hits the shared
        ' cache first, so ClearSavedDrawingFiles must be called before this to read the file
        ' again.
        DwgObjects = Nothing
        DwgObjects_ButInvisible = Nothing
        If mDone_Open Then
            mDone_Open = False
            OpenAndFindObjects()
        End If
    End Sub
    ''' <summary>
    ''' Hide an object from the return list. (Note: Reload() will toggle back)
    ''' </summary>
    Public Sub HideObject(ByVal dwgObj As DrawingObject, Optional Hide As Boolean = True)
        If Hide Then
            ' Objects that are not in the source list are ignored. Any later Filter_Drawing call,
            ' including a wildcard change, brings every hidden object back before filtering.
            If DwgObjects.Contains(dwgObj) Then
                DwgObjects.Remove(dwgObj)
                DwgObjects_ButInvisible.Add(dwgObj)
            End If
        Else
            If DwgObjects_ButInvisible.Contains(dwgObj) Then
                DwgObjects_ButInvisible.Remove(dwgObj)
                DwgObjects.Add(dwgObj)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Filter the DwgObjects according to ObjectWildCard
    ''' </summary>
    Private Sub Filter_Drawing()
        Dim ObjectNameWildCard As String = Me.ObjectNameWildCard
        ' Every hidden object is restored first, so each filter starts from the full set; restored
        ' objects are appended after the visible ones, so an earlier tab-order sort is not kept
        ' for them.
        DwgObjects.AddRange(DwgObjects_ButInvisible.ToArray)
        DwgObjects_ButInvisible.Clear()
        ' The ReadString5 and ReadString16 values mean no filtering, so every object stays
        ' visible.
        If Not ObjectNameWildCard = StringResources.ReadString5() And Not ObjectNameWildCard = StringResources.ReadString16() Then
            Dim newDwgList As New List(Of DrawingObject)
            For Each dwg As DrawingObject In DwgObjects
                ' Both the name and the pattern are upper-case, so the VB Like match ignores case;
                ' for example, with pattern A*, a block named base becomes BASE, fails the match
                ' and is hidden, while Arch is kept.
                If Not dwg.Name.ToUpper Like ObjectNameWildCard Then
                    newDwgList.Add(dwg)
                End If
            Next
            For Each dwg As DrawingObject In newDwgList
                DwgObjects.Remove(dwg)
            Next
            DwgObjects_ButInvisible = newDwgList
        End If
    End Sub
    Private Sub New()
    End Sub
    ''' <summary>
    ''' In cases where OpenDrawingLater is True, user muse call OpenAndFindObjects() to actual open the DrawingFile.
    ''' </summary>
    ''' <param name="dwgPath"></param>
    ''' <param name="parent"></param>
    ''' <param name="objectName"></param>
    ''' <param name="objectnamewildcard"></param>
    ''' <param name="OpenDrawingLater">(Optional) Use Open with wildcard speed </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal dwgPath As String, parent As DrawingFolder, objectName As String, objectnamewildcard As String, Optional OpenDrawingLater As Boolean = False)
        ' Type and wildcard arguments are used only when parent is Nothing; a nested instance
        ' always takes both from its folder.
        mDwgPath = dwgPath
        mParent = parent
        If parent Is Nothing Then
            ' A Nothing type or wildcard falls back to the ReadString5 value, which for the
            ' wildcard means no filtering.
            If objectName IsNot Nothing Then mObjectTypeName = objectName Else mObjectTypeName = StringResources.ReadString5()
            If objectnamewildcard IsNot Nothing Then mObjectNameWildCard = objectnamewildcard Else mObjectNameWildCard = StringResources.ReadString5()
        End If
        ' A file whose type is the ReadString5 value is always marked open at once, since the
        ' loader then only creates empty lists; deferral applies only to real types.
        If ObjectTypeName = StringResources.ReadString5() Or (OpenDrawingLater = False) Then
            OpenAndFindObjects_CallFromFolder()
        End If
    End Sub
    Private mDone_Open As Boolean
    Public ReadOnly Property DoneOpen As Boolean
        Get
            Return mDone_Open
        End Get
    End Property
    ''' <summary>
    ''' Actually open the drawing and get the object list; only required when OpenDrawinglater is true in constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenAndFindObjects()
        ' Loads the objects and then reports completion: a root instance raises OpenDrawingsDone
        ' with a one-item list, and a nested one hands itself to its folder's FinishOpening.
        OpenAndFindObjects_CallFromFolder()
        If Parent Is Nothing Then
            Dim dwgs As New List(Of DrawingFile)
            dwgs.Add(Me)
            RaiseEvent OpenDrawingsDone(False, dwgs)
        Else
            Parent.FinishOpening(False, Me)
        End If

    End Sub
    Public Sub OpenAndFindObjects_CallFromFolder()
        If Not mDone_Open Then

            ' The flag is set before any work, so a second call, or one made after a failed load,
            ' does nothing until Reload clears it.
            mDone_Open = True
            DwgObjects = New List(Of DrawingObject)
            DwgObjects_ButInvisible = New List(Of DrawingObject)

            If Not ObjectTypeName = StringResources.ReadString5() = True Then
                ' Type and path together form the key, so the same file read for layouts and for
                ' layers gets two separate cache entries.
                Dim cacheKey As String = ObjectTypeName & StringResources.ReadString46() & Path
                If mSaveDrawingFile.ContainsKey(cacheKey) Then
                    Dim DwgFile As DrawingFile = mSaveDrawingFile.Item(cacheKey)
                    ' A cache hit copies the stored list and error message, filters it with this
                    ' instance's wildcard, and returns without raising DrawingDataIsGoingToClose.
                    Me.CopyObjectsFrom(DwgFile)
                    Exit Sub
                End If

                Dim acadDatabase As Database
                Dim doc As Document
                Dim treatment As String = ObjectTypeName
                Select Case True
                    ' Only these six type values open the drawing; any other value goes to Case
                    ' Else and is filled by GetCustomDrawingObjects handlers.
                    Case treatment = StringResources.ReadString59(),
                        treatment = StringResources.ReadString60(),
                        treatment = StringResources.ReadString61(),
                        treatment = StringResources.ReadString62(),
                        treatment = StringResources.ReadString63(),
                        treatment = StringResources.ReadString64()
                        Try
                            doc = Nothing
                            ' doc is passed by reference; the database is disposed below only when
                            ' doc is still Nothing after this call.
                            acadDatabase = Commons1.OpenDwgAsHiddenDatabase(mDwgPath, doc)
                            Dim trans As Transaction = Commons1.NewTrans(acadDatabase)
                            ' mDwg wraps the same database and transaction and is the object
                            ' handed to DrawingDataIsGoingToClose handlers.
                            Dim mDwg As New AcadDrawing(acadDatabase, trans)
                            Using trans
                                Select Case ObjectTypeName
                                    Case StringResources.ReadString59()
                                        Dim layDict = DirectCast(trans.GetObject(acadDatabase.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                        Dim dbDictEntry As DBDictionaryEntry
                                        For Each dbDictEntry In layDict
                                            Dim layout As Layout = DirectCast(trans.GetObject(dbDictEntry.Value, OpenMode.ForRead), Layout)
                                            ' This case skips the model layout; the next case
                                            ' lists every layout including it. Both store TabOrder
                                            ' so that Sort_By_TabOrder can order them as their
                                            ' tabs.
                                            If Not layout.ModelType Then
                                                Dim layoutObj As New DrawingObject(layout.LayoutName, Me, layout.TabOrder)
                                                DwgObjects.Add(layoutObj)
                                            End If
                                        Next
                                        Sort_By_TabOrder()
                                    Case StringResources.ReadString60()
                                        Dim layDict = DirectCast(trans.GetObject(acadDatabase.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                        Dim dbDictEntry As DBDictionaryEntry
                                        For Each dbDictEntry In layDict
                                            Dim layout As Layout = DirectCast(trans.GetObject(dbDictEntry.Value, OpenMode.ForRead), Layout)
                                            Dim layoutObj As New DrawingObject(layout.LayoutName, Me, layout.TabOrder)
                                            DwgObjects.Add(layoutObj)
                                        Next
                                        Sort_By_TabOrder()

                                    Case StringResources.ReadString61(), StringResources.ReadString62()
                                        ' One loop serves both block cases: the plain case keeps
                                        ' only non-xref records that are not layouts, not from an
                                        ' external reference and not anonymous, while the xref
                                        ' case keeps every record whose XrefStatus is not
                                        ' NotAnXref.
                                        Dim xrefBlocksOnly As Boolean = (ObjectTypeName = StringResources.ReadString62())
                                        For Each ObjectId As ObjectId In mDwg.Blocks(OpenMode.ForRead)
                                            Dim blockTableRecord As BlockTableRecord = DirectCast(trans.GetObject(ObjectId, OpenMode.ForRead), BlockTableRecord)
                                            If (Not xrefBlocksOnly) AndAlso (blockTableRecord.XrefStatus = XrefStatus.NotAnXref) Then
                                                If Not blockTableRecord.IsLayout AndAlso _
                                                Not blockTableRecord.IsFromExternalReference AndAlso _
                                                Not blockTableRecord.IsAnonymous Then
                                                    Dim dwgBlk As New DrawingObject((blockTableRecord.Name), Me)
                                                    Me.DwgObjects.Add(dwgBlk)
                                                End If

                                            ElseIf xrefBlocksOnly And (blockTableRecord.XrefStatus <> XrefStatus.NotAnXref) Then
                                                Dim dwgBlk As New DrawingObject((blockTableRecord.Name), Me)
                                                Me.DwgObjects.Add(dwgBlk)
                                            End If
                                        Next

                                    Case StringResources.ReadString63()
                                        For Each ObjectId As ObjectId In mDwg.Layers(OpenMode.ForRead)
                                            Dim layerTableRecord As LayerTableRecord = DirectCast(trans.GetObject(ObjectId, OpenMode.ForRead), LayerTableRecord)
                                            ' Layers whose name contains the ReadString46 text,
                                            ' the same text that joins the cache key, are left
                                            ' out.
                                            If Not layerTableRecord.Name.Contains(StringResources.ReadString46()) Then
                                                Dim dwgObj As New DrawingObject(layerTableRecord.Name, Me)
                                                Me.DwgObjects.Add(dwgObj)
                                            End If
                                        Next

                                    ' This type collects no objects, so its list stays empty but
                                    ' is still filtered and cached.
                                    Case StringResources.ReadString64()
                                End Select
                                ' Raised while the transaction is still open, so handlers can
                                ' still read or save through mDwg before it is disposed.
                                RaiseEvent DrawingDataIsGoingToClose(mDwg)
                                Filter_Drawing()
                                OnObjectsLoaded()
                            End Using '(trans)
                            If doc Is Nothing Then acadDatabase.Dispose()
                        Catch ex As Exception
                            mErrorMessage = ex.Message
                            If doc Is Nothing AndAlso acadDatabase IsNot Nothing Then acadDatabase.Dispose()
                        End Try
                        ' Runs after the Try whether or not loading threw, so the cache also
                        ' records a failed load together with its error message. The copy has no
                        ' parent and uses the no-filter wildcard, and it does not load on
                        ' construction because OpenDrawingLater is True and its type is a real
                        ' one.
                        Dim cachedCopy As New DrawingFile(Me.Path, Nothing, ObjectTypeName, StringResources.ReadString5(), True)
                        cachedCopy.CopyObjectsFrom(Me)
                        mSaveDrawingFile.Add(cacheKey, cachedCopy)
                    Case Else
                        ' The message is reset to the ReadString5 value; handlers receive both the
                        ' list and the message by reference and may fill or replace either. This
                        ' branch neither filters nor caches the result.
                        mErrorMessage = StringResources.ReadString5()
                        RaiseEvent GetCustomDrawingObjects(Me, DwgObjects, mErrorMessage)
                        mDone_Open = True
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' This will replace all data in the current drawing object (mean no referencing with the input dwg object)
    ''' </summary>
    Friend Sub CopyObjectsFrom(ByVal dwg As DrawingFile)
        ' The lists are new, but the DrawingObject instances are the same ones held by the source,
        ' so their Parent is still the DrawingFile that first loaded them.
        mDone_Open = True
        DwgObjects = New List(Of DrawingObject)
        DwgObjects_ButInvisible = New List(Of DrawingObject)
        If Not dwg.DrawingObjects Is Nothing Then
            For Each o As DrawingObject In dwg.DrawingObjects
                DwgObjects.Add(o)
            Next
            ' Visible and hidden source objects are merged into one list, so Filter_Drawing below
            ' can apply this instance's own wildcard to the full set.
            For Each o As DrawingObject In dwg.GetHiddenObjects()
                DwgObjects.Add(o)
            Next
        End If
        Filter_Drawing()
        mErrorMessage = dwg.ErrorMessage
    End Sub
    Private Sub Sort_By_TabOrder()
        ' Ascending by TabOrder; for example, layouts with tab orders 2, 0 and 1 end up in the
        ' order 0, 1, 2. List.Sort is not stable, so layouts with equal TabOrder may swap places.
        DwgObjects.Sort(New TabOrderComparer)
    End Sub
    Private Sub OnObjectsLoaded()
    End Sub
    Private Class TabOrderComparer : Inherits Generic.Comparer(Of DrawingObject)
        Public Overrides Function Compare(ByVal x As DrawingObject, ByVal y As DrawingObject) As Integer
            ' Returns 1, -1 or 0 rather than a subtraction of the two values, so the result can
            ' never overflow.
            If x.TabOrder > y.TabOrder Then
                Return 1
            ElseIf x.TabOrder < y.TabOrder Then
                Return -1
            End If
            Return 0
        End Function
    End Class
End Class
End Namespace
