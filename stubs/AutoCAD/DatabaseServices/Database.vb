' Stand-in for the CAD host's API (not the real program): the drawing database, transactions, working database and current layout.
Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' The host's OpenMode also has ForNotify, which this stub lacks.
    ''' </summary>
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum

    ''' <summary>Drawing file versions, oldest first.</summary>
    Public Enum DwgVersion
        AC1015
        AC1018
        AC1021
        AC1024
        AC1027
        AC1032
    End Enum

    ''' <summary>A drawing: its objects by handle, read from and saved to the drawing file (see DrawingFile).</summary>
    Public Class Database
        Implements IDisposable

        Private ReadOnly mObjects As New Dictionary(Of Long, DBObject)
        Private mNext As Long = 1
        Friend ReadOnly mTx As New List(Of Transaction)
        Friend mCurrentLayout As String = "Model"

        ''' <summary>
        ''' noDocument is ignored in this stub.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            If buildDefaultDrawing Then
                InitTables()
                EnsureDefaults()
            End If
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property Filename As String = ""
        Public Property OriginalFileVersion As DwgVersion = DwgVersion.AC1032
        Public Property RetainOriginalThumbnailBitmap As Boolean
        Public Property PlotStyleMode As Boolean = True
        Public ReadOnly Property IsDisposed As Boolean
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
        Public ReadOnly Property LayoutDictionaryId As ObjectId
        Public ReadOnly Property PlotSettingsDictionaryId As ObjectId

        ''' <summary>Reads the drawing file; a missing or bad file raises Runtime.Exception.</summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' mode, allowCPConversion and password are ignored in this stub, whereas the host uses
            ' the password to open a protected drawing.
            mObjects.Clear()
            mNext = 1
            mCurrentLayout = "Model"
            DrawingFile.Read(Me, fileName)
            _Filename = fileName
        End Sub

        ''' <summary>The whole file is already read by ReadDwgFile.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        Public Sub SaveAs(fileName As String, Optional version As DwgVersion = DwgVersion.AC1032, Optional flag As Boolean = False)
            DrawingFile.Write(Me, fileName, version)
            _Filename = fileName
        End Sub

        Public Function TryGetObjectId(h As Handle, ByRef id As ObjectId) As Boolean
            id = If(mObjects.ContainsKey(h.Value), New ObjectId(Me, h.Value), ObjectId.Null)
            Return Not id.IsNull
        End Function

        ''' <summary>
        ''' Only IsDisposed is set in this stub, and the objects stay reachable through their ids,
        ''' whereas the host releases the native database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub

        Public Shared Operator =(a As Database, b As Database) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Database, b As Database) As Boolean
            Return a IsNot b
        End Operator

        ''' <summary>Puts an object into this database under the given handle (0 = the next free one).</summary>
        Friend Function Add(o As DBObject, Optional handle As Long = 0) As ObjectId
            If o.mDb IsNot Nothing Then Return o.ObjectId
            If handle = 0 Then handle = mNext
            If mObjects.ContainsKey(handle) Then Throw New Runtime.Exception("eDuplicateHandle " & New Handle(handle).ToString())
            mNext = Math.Max(mNext, handle + 1)
            o.mDb = Me
            o.mHandle = handle
            mObjects.Add(handle, o)
            If mTx.Count > 0 Then mTx(mTx.Count - 1).Created(o)
            Return o.ObjectId
        End Function

        Friend Sub Remove(o As DBObject)
            mObjects.Remove(o.mHandle)
            o.mErased = True
        End Sub

        Friend Function Find(handle As Long) As DBObject
            Dim o As DBObject = Nothing
            mObjects.TryGetValue(handle, o)
            Return o
        End Function

        Friend Sub SkipHandlesTo(handle As Long)
            mNext = Math.Max(mNext, handle + 1)
        End Sub

        Friend Sub InitTables()
            _BlockTableId = Add(New BlockTable)
            _LayerTableId = Add(New LayerTable)
            Dim nod As New DBDictionary
            _NamedObjectsDictionaryId = Add(nod)
            _LayoutDictionaryId = nod.SetAt("ACAD_LAYOUT", New DBDictionary)
            _PlotSettingsDictionaryId = nod.SetAt("ACAD_PLOTSETTINGS", New DBDictionary)
        End Sub

        ''' <summary>Layer 0 and the Model layout, which every drawing has.</summary>
        Friend Sub EnsureDefaults()
            Dim lt As LayerTable = DirectCast(LayerTableId.Target(), LayerTable)
            If Not lt.Has("0") Then lt.Add(New LayerTableRecord With {.Name = "0"})
            Dim layouts As DBDictionary = DirectCast(LayoutDictionaryId.Target(), DBDictionary)
            If Not layouts.Contains("Model") Then AddLayout("Model", 0, True)
        End Sub

        ''' <summary>A layout with its block table record (*Model_Space, *Paper_Space, *Paper_Space0 ...).</summary>
        Friend Function AddLayout(name As String, tabOrder As Integer, modelType As Boolean, Optional handle As Long = 0) As Layout
            Dim bt As BlockTable = DirectCast(BlockTableId.Target(), BlockTable)
            Dim btrName As String = If(modelType, BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace)
            Dim n As Integer = 0
            While bt.Has(btrName) AndAlso Not modelType
                btrName = BlockTableRecord.PaperSpace & n
                n += 1
            End While
            Dim lay As New Layout(modelType, name, tabOrder)
            Add(lay, handle)
            Dim btr As New BlockTableRecord With {.Name = btrName, .mLayoutId = lay.ObjectId}
            lay.mBtrId = bt.Add(btr)
            DirectCast(LayoutDictionaryId.Target(), DBDictionary).SetAt(name, lay)
            Return lay
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly mDb As Database

        Friend Sub New(db As Database)
            mDb = db
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(mDb)
        End Function

        ''' <summary>
        ''' An ordinary Transaction is returned here, with the same undo behaviour as
        ''' StartTransaction, whereas the host returns an OpenCloseTransaction.
        ''' </summary>
        Public Function StartOpenCloseTransaction() As Transaction
            Return New Transaction(mDb)
        End Function
    End Class

    ''' <summary>
    ''' Objects opened through a transaction are saved as they were when first opened; Abort, or Dispose
    ''' without Commit, puts them back and removes the objects added meanwhile. A nested transaction that
    ''' commits hands its saved states to the one around it.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly mDb As Database
        Private ReadOnly mSaved As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly mNew As New List(Of DBObject)
        Private mEnded As Boolean

        Friend Sub New(db As Database)
            mDb = db
            db.mTx.Add(Me)
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            Dim o As DBObject = id.Target()
            If o Is Nothing Then Throw New Runtime.Exception(If(id.IsNull, "eNullObjectId", "eWasErased"))
            If o.IsErased AndAlso Not openErased Then Throw New Runtime.Exception("eWasErased")
            If Not mSaved.ContainsKey(o) Then
                If Not id.Database.mTx.Any(Function(t) t IsNot Me AndAlso t.mSaved.ContainsKey(o)) Then o.mWrite = False
                Keep(o)
            End If
            If mode = OpenMode.ForWrite Then o.UpgradeOpen()
            Return o
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add AndAlso Not mNew.Contains(obj) AndAlso Not mDb.mTx.Any(Function(t) t.mNew.Contains(obj)) Then mNew.Add(obj)
        End Sub

        Friend Sub Keep(o As DBObject)
            If Not mSaved.ContainsKey(o) Then mSaved.Add(o, o.Snapshot())
        End Sub

        Friend Sub Created(o As DBObject)
            mNew.Add(o)
        End Sub

        Public Sub Commit()
            Finish(True)
        End Sub

        Public Sub Abort()
            Finish(False)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mEnded Then Finish(False)
        End Sub

        Private Sub Finish(commit As Boolean)
            If mEnded Then Throw New Runtime.Exception("eInvalidInput")
            mEnded = True
            mDb.mTx.Remove(Me)
            If commit Then
                If mDb.mTx.Count = 0 Then Return
                Dim outer As Transaction = mDb.mTx(mDb.mTx.Count - 1)
                For Each kv In mSaved
                    If Not outer.mSaved.ContainsKey(kv.Key) Then outer.mSaved.Add(kv.Key, kv.Value)
                Next
                outer.mNew.AddRange(mNew)
            Else
                For Each kv In mSaved
                    kv.Key.Restore(kv.Value)
                Next
                For Each o In mNew
                    If o.mDb IsNot Nothing Then o.mDb.Remove(o)
                Next
            End If
        End Sub

        Public Shared Operator =(a As Transaction, b As Transaction) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Transaction, b As Transaction) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public MustInherit Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    ''' <summary>The current layout of the working database.</summary>
    Public NotInheritable Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager

        Public Property CurrentLayout As String
            Get
                Return WorkingDb().mCurrentLayout
            End Get
            Set(value As String)
                Dim id As ObjectId = GetLayoutId(value)
                If id.IsNull Then Throw New Runtime.Exception("eSetFailed")
                WorkingDb().mCurrentLayout = DirectCast(id.Target(), Layout).LayoutName
            End Set
        End Property

        Public Function GetLayoutId(name As String) As ObjectId
            Dim layouts As DBDictionary = DirectCast(WorkingDb().LayoutDictionaryId.Target(), DBDictionary)
            Return If(layouts.Contains(name), layouts.GetAt(name), ObjectId.Null)
        End Function

        Private Shared Function WorkingDb() As Database
            If HostApplicationServices.WorkingDatabase Is Nothing Then Throw New Runtime.Exception("eNoDatabase")
            Return HostApplicationServices.WorkingDatabase
        End Function
    End Class

End Namespace
