' Stand-in for the CAD host's API (not the real program): dictionaries, xrecords, result buffers and typed values.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(e As DBDictionaryEntry) As System.Collections.DictionaryEntry
            Return New System.Collections.DictionaryEntry(e.Key, e.Value)
        End Operator
    End Structure

    ''' <summary>Named entries (case ignored) in the order they were added.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)

        Friend mEntries As New List(Of DBDictionaryEntry)

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Return GetAt(key)
            End Get
        End Property

        Public Function GetAt(key As String) As ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then Throw New Runtime.Exception("eKeyNotFound")
            Return mEntries(i).Value
        End Function

        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        ''' <summary>Adds the object to the database when it is not in it yet, and files it under the key.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            ' No write-mode check here, whereas the host raises eNotOpenForWrite when SetAt is
            ' called on a dictionary opened for read.
            Touch()
            Dim id As ObjectId = mDb.Add(value)
            value.mOwnerId = ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then
                mEntries.Add(New DBDictionaryEntry(key, id))
            Else
                mEntries(i) = New DBDictionaryEntry(key, id)
            End If
            Return id
        End Function

        Private Function IndexOf(key As String) As Integer
            Return mEntries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not e.Value.IsErased)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return mEntries.Where(Function(e) Not e.Value.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Function DxfName() As String
            Return "DICTIONARY"
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject

        Friend mData As New List(Of TypedValue)

        ''' <summary>A copy of the values; set replaces them.</summary>
        Public Property Data As ResultBuffer
            Get
                Return New ResultBuffer(mData.ToArray())
            End Get
            Set(value As ResultBuffer)
                mData = If(value Is Nothing, New List(Of TypedValue), value.AsArray().ToList())
            End Set
        End Property
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, Optional value As Object = Nothing)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>
    ''' Not IDisposable in this stub, unlike the host's ResultBuffer, which is a disposable wrapper.
    ''' </summary>
    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue)

        Private ReadOnly mValues As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            mValues.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            mValues.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return mValues.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return mValues.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
