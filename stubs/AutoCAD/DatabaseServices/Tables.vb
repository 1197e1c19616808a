' Stand-in for the CAD host's API (not the real program): symbol tables (blocks, layers), their records and layouts.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
    End Enum

    ''' <summary>Records by name (case ignored); For Each gives the ids of the records not erased.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend mIds As New List(Of ObjectId)

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Runtime.Exception("eKeyNotFound")
                Return id
            End Get
        End Property

        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function

        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New Runtime.Exception("eDuplicateRecordName")
            Touch()
            Dim id As ObjectId = mDb.Add(record)
            record.mOwnerId = ObjectId
            mIds.Add(id)
            Return id
        End Function

        Private Function Find(name As String) As ObjectId
            For Each id As ObjectId In Me
                If String.Equals(DirectCast(id.Target(), SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mIds.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Public Property IsLocked As Boolean

        Friend Overrides Function DxfName() As String
            Return "LAYER"
        End Function
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord

        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
    End Class

    ''' <summary>A block definition or a layout's block; For Each gives the ids of its entities not erased.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend mIds As New List(Of ObjectId)
        Friend mLayoutId As ObjectId
        Friend mXref As Boolean
        Friend mOverlay As Boolean
        Friend mAnonymous As Boolean
        ''' <summary>For an anonymous variant of a dynamic block: the dynamic block's name.</summary>
        Friend mDynamicOf As String
        Friend mDynProps As New List(Of DynamicPropertyDefinition)

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not mLayoutId.IsNull
            End Get
        End Property

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return mLayoutId
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return mAnonymous
            End Get
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return mXref
            End Get
        End Property

        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return mOverlay
            End Get
        End Property

        ''' <summary>
        ''' Every xref reads as Resolved here. AutoCAD's XrefStatus also reports unloaded,
        ''' unreferenced, unresolved and not-found references.
        ''' </summary>
        Public ReadOnly Property XrefStatus As XrefStatus
            Get
                Return If(mXref, XrefStatus.Resolved, XrefStatus.NotAnXref)
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return mDynProps.Count > 0
            End Get
        End Property

        Public Function AppendEntity(ent As Entity) As ObjectId
            Touch()
            Dim id As ObjectId = mDb.Add(ent)
            ent.mOwnerId = ObjectId
            mIds.Add(id)
            ent.AddOwned()
            Return id
        End Function

        ''' <summary>The references to this block, wherever they are.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each btrId As ObjectId In DirectCast(mDb.BlockTableId.Target(), BlockTable)
                For Each id As ObjectId In DirectCast(btrId.Target(), BlockTableRecord)
                    Dim br As BlockReference = TryCast(id.Target(), BlockReference)
                    If br IsNot Nothing AndAlso br.BlockTableRecord = ObjectId Then ids.Add(id)
                Next
            Next
            Return ids
        End Function

        ''' <summary>The anonymous variants of this dynamic block.</summary>
        Public Function GetAnonymousBlockIds() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each btrId As ObjectId In DirectCast(mDb.BlockTableId.Target(), BlockTable)
                If String.Equals(DirectCast(btrId.Target(), BlockTableRecord).mDynamicOf, Name, StringComparison.OrdinalIgnoreCase) Then ids.Add(btrId)
            Next
            Return ids
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mIds.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Function DxfName() As String
            Return "BLOCK_RECORD"
        End Function
    End Class

    Public Class Layout
        Inherits PlotSettings

        Friend Sub New(modelType As Boolean, name As String, tabOrder As Integer)
            MyBase.New(modelType)
            LayoutName = name
            Me.TabOrder = tabOrder
        End Sub

        ''' <summary>
        ''' Both properties are read-only in this stub. In AutoCAD a layout's name and tab order can
        ''' be set, and Layout has a public constructor, unlike the Friend one above.
        ''' </summary>
        Public ReadOnly Property LayoutName As String
        Public ReadOnly Property TabOrder As Integer
        Friend mBtrId As ObjectId

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return mBtrId
            End Get
        End Property
    End Class

End Namespace
