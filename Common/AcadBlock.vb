Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices

Namespace BrimeBex
''' <summary>A block definition of a drawing.</summary>
Public Class AcadBlock
    Public ReadOnly Property Block As BlockTableRecord
    Private ReadOnly mDwg As AcadDrawing

    Public Sub New(ByVal btr As BlockTableRecord, ByVal dwg As AcadDrawing)
        Block = btr
        mDwg = dwg
    End Sub

    ''' <summary>For an anonymous variant of a dynamic block, the dynamic block's name; else the block's name.</summary>
    Public Function EffectiveName() As String
        If Block.IsAnonymous Then
            For Each id As ObjectId In mDwg.Blocks(OpenMode.ForRead)
                Dim btr As BlockTableRecord = DirectCast(mDwg.Transaction.GetObject(id, OpenMode.ForRead), BlockTableRecord)
                If btr.IsDynamicBlock AndAlso btr.GetAnonymousBlockIds().Contains(Block.Id) Then Return btr.Name
            Next
        End If
        Return Block.Name
    End Function

    ''' <summary>Names of the anonymous variants of a dynamic block (empty for other blocks); Nothing means the drawing's transaction.</summary>
    Public Function AllLinkedUnnamedBlocks(Optional ByVal tr As Transaction = Nothing) As List(Of String)
        If tr Is Nothing Then tr = mDwg.Transaction
        Dim names As New List(Of String)
        If Block.IsDynamicBlock Then
            For Each id As ObjectId In Block.GetAnonymousBlockIds()
                names.Add(DirectCast(tr.GetObject(id, OpenMode.ForRead), BlockTableRecord).Name)
            Next
        End If
        Return names
    End Function
End Class

''' <summary>A block reference of a drawing.</summary>
Public Class AcadBlockReference
    Public ReadOnly Property BlockReference As BlockReference
    Public ReadOnly Property Drawing As AcadDrawing

    Public Sub New(ByVal bref As BlockReference, ByVal dwg As AcadDrawing)
        BlockReference = bref
        Drawing = dwg
    End Sub

    ''' <summary>
    ''' The value of a dynamic property; with value given, the property is set first (converted to
    ''' the property's type). Nothing when the reference has no such property.
    ''' </summary>
    Public Function GetDynProp(ByVal name As String, Optional ByVal value As Object = Nothing) As Object
        For Each p As DynamicBlockReferenceProperty In BlockReference.DynamicBlockReferencePropertyCollection
            If String.Equals(p.PropertyName, name, StringComparison.OrdinalIgnoreCase) Then
                If value IsNot Nothing Then
                    If p.Value IsNot Nothing Then value = Convert.ChangeType(value, p.Value.GetType(), CultureInfo.InvariantCulture)
                    p.Value = value
                End If
                Return p.Value
            End If
        Next
        Return Nothing
    End Function
End Class
End Namespace
