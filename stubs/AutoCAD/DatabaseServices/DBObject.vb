' Stand-in for the CAD host's API (not the real program): database objects.
Imports System.Reflection

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class DBObject
        Implements IDisposable

        Friend mDb As Database
        Friend mHandle As Long
        Friend mOwnerId As ObjectId
        Friend mErased As Boolean
        Friend mWrite As Boolean = True
        Friend mFieldId As ObjectId
        ''' <summary>The field code a clone carries until it joins a database.</summary>
        Friend mCloneField As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(mDb Is Nothing, ObjectId.Null, New ObjectId(mDb, mHandle))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mHandle)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mErased
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return mWrite
            End Get
        End Property

        ''' <summary>An entity on a locked layer is refused (eOnLockedLayer), as by the host.</summary>
        Public Sub UpgradeOpen()
            If Not mWrite AndAlso TypeOf Me Is Entity AndAlso DirectCast(Me, Entity).OnLockedLayer Then Throw New Runtime.Exception("eOnLockedLayer")
            mWrite = True
        End Sub

        ''' <summary>
        ''' No write-mode check here, whereas the host raises eNotOpenForWrite when Erase is called
        ''' on an object opened for read.
        ''' </summary>
        Public Sub [Erase]()
            Touch()
            mErased = True
        End Sub

        ''' <summary>Lets the open transaction of this object's database keep its state before a change made from inside the stand-in.</summary>
        Friend Sub Touch()
            If mDb IsNot Nothing AndAlso mDb.mTx.Count > 0 Then mDb.mTx(mDb.mTx.Count - 1).Keep(Me)
        End Sub

        Public ReadOnly Property HasFields As Boolean
            Get
                Return Not mFieldId.IsErased
            End Get
        End Property

        Public Function GetField() As ObjectId
            Return If(HasFields, mFieldId, ObjectId.Null)
        End Function

        Friend Function SetField(fld As Field) As ObjectId
            If HasFields Then mFieldId.Target().Erase()
            Touch()
            fld.mOwnerId = ObjectId
            mFieldId = mDb.Add(fld)
            Return mFieldId
        End Function

        ''' <summary>A copy that belongs to no database.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = Snapshot()
            If HasFields Then c.mCloneField = DirectCast(mFieldId.Target(), Field).GetFieldCode()
            c.mDb = Nothing
            c.mHandle = 0
            c.mOwnerId = ObjectId.Null
            c.mFieldId = ObjectId.Null
            c.mErased = False
            c.mWrite = True
            Return c
        End Function

        ''' <summary>Called once the object is in a database: puts what a clone owns there too.</summary>
        Friend Overridable Sub AddOwned()
            If mCloneField Is Nothing Then Return
            SetField(New Field(mCloneField))
            mCloneField = Nothing
        End Sub

        Friend Overridable Function DxfName() As String
            Return Me.GetType().Name.ToUpperInvariant()
        End Function

        ''' <summary>
        ''' An empty body in this stub, whereas the host's Dispose closes or frees the native object
        ''' the wrapper holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Shared Operator =(a As DBObject, b As DBObject) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As DBObject, b As DBObject) As Boolean
            Return a IsNot b
        End Operator

#Region "Undo state for transactions"
        Private Const AllFields As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
        Private Shared ReadOnly CloneMethod As MethodInfo = GetType(Object).GetMethod("MemberwiseClone", BindingFlags.Instance Or BindingFlags.NonPublic)

        ''' <summary>A copy of this object's state; collections and plain objects inside are copied too.</summary>
        Friend Function Snapshot() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            CopyFields(c, c, New Dictionary(Of Object, Object)(New SameObject))
            Return c
        End Function

        ''' <summary>Puts back the state a snapshot holds.</summary>
        Friend Sub Restore(snap As DBObject)
            CopyFields(snap, Me, Nothing)
        End Sub

        ''' <summary>Copies every field; with a memo (the copies made so far) the values are deep copies.</summary>
        Private Shared Sub CopyFields(source As Object, target As Object, memo As Dictionary(Of Object, Object))
            Dim t As Type = source.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f As FieldInfo In t.GetFields(AllFields)
                    Dim v As Object = f.GetValue(source)
                    f.SetValue(target, If(memo Is Nothing, v, DeepCopy(v, memo)))
                Next
                t = t.BaseType
            End While
        End Sub

        Private Shared Function DeepCopy(v As Object, memo As Dictionary(Of Object, Object)) As Object
            If v Is Nothing OrElse TypeOf v Is String OrElse v.GetType().IsValueType OrElse TypeOf v Is DBObject _
                OrElse TypeOf v Is Database OrElse TypeOf v Is Newtonsoft.Json.Linq.JToken Then Return v
            Dim c As Object = Nothing
            If memo.TryGetValue(v, c) Then Return c
            If TypeOf v Is Array Then
                Dim a As Array = DirectCast(DirectCast(v, Array).Clone(), Array)
                memo.Add(v, a)
                If Not v.GetType().GetElementType().IsValueType Then
                    For i As Integer = 0 To a.Length - 1
                        a.SetValue(DeepCopy(a.GetValue(i), memo), i)
                    Next
                End If
                Return a
            End If
            c = CloneMethod.Invoke(v, Nothing)
            memo.Add(v, c)
            CopyFields(c, c, memo)
            Return c
        End Function

        Private Class SameObject
            Implements IEqualityComparer(Of Object)

            Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function

            Public Overloads Function GetHashCode(o As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o)
            End Function
        End Class
#End Region

    End Class

End Namespace
