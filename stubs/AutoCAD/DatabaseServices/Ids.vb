' Stand-in for the CAD host's API (not the real program): object ids, handles and id collections.
Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Names one object of one database: the database and the object's handle.</summary>
    Public Structure ObjectId
        Private ReadOnly mDb As Database
        Private ReadOnly mHandle As Long

        Friend Sub New(db As Database, handle As Long)
            mDb = db
            mHandle = handle
        End Sub

        Public Shared ReadOnly Null As ObjectId

        Public ReadOnly Property IsNull As Boolean
            Get
                Return mDb Is Nothing OrElse mHandle = 0
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Dim o As DBObject = Target()
                Return o Is Nothing OrElse o.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mHandle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDb
            End Get
        End Property

        Public ReadOnly Property ObjectClass As Runtime.RXClass
            Get
                Dim o As DBObject = Target()
                Return If(o Is Nothing, Nothing, New Runtime.RXClass(o))
            End Get
        End Property

        ''' <summary>The object, or Nothing when the id is null, its database disposed or the object removed.</summary>
        Friend Function Target() As DBObject
            If IsNull OrElse mDb.IsDisposed Then Return Nothing
            Return mDb.Find(mHandle)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.mDb Is b.mDb AndAlso a.mHandle = b.mHandle OrElse a.IsNull AndAlso b.IsNull
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso Me = DirectCast(obj, ObjectId)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(IsNull, 0, mHandle.GetHashCode())
        End Function
    End Structure

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        ''' <summary>Hexadecimal, upper case, as handles are shown in drawings.</summary>
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>
    ''' Unlike the host's ObjectIdCollection, which wraps a native object and is disposable, this
    ''' stub is a plain managed Collection(Of ObjectId) with no Dispose, so it shows nothing about
    ''' the real class's disposal.
    ''' </summary>
    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As ObjectId())
            MyBase.New(New List(Of ObjectId)(ids))
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>The run-time class of a database object.</summary>
    Public Class RXClass
        Private ReadOnly mObject As DatabaseServices.DBObject

        Friend Sub New(o As DatabaseServices.DBObject)
            mObject = o
        End Sub

        Public ReadOnly Property DxfName As String
            Get
                Return mObject.DxfName()
            End Get
        End Property
    End Class

End Namespace
