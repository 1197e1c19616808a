' Stand-in for the CAD host's API (not the real program): entities - block references with attributes and dynamic properties, texts, attribute definitions, fields, multileaders.
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Entity
        Inherits DBObject

        Public Property Layer As String = "0"

        ''' <summary>
        ''' The id is looked up by the layer name on each read, and is null when no layer of that
        ''' name exists. It is read-only here, while AutoCAD's Entity.LayerId can also be set.
        ''' </summary>
        Public ReadOnly Property LayerId As ObjectId
            Get
                Dim lt As LayerTable = DirectCast(mDb.LayerTableId.Target(), LayerTable)
                Return If(lt.Has(Layer), lt(Layer), ObjectId.Null)
            End Get
        End Property

        Friend ReadOnly Property OnLockedLayer As Boolean
            Get
                Return mDb IsNot Nothing AndAlso Not LayerId.IsNull AndAlso DirectCast(LayerId.Target(), LayerTableRecord).IsLocked
            End Get
        End Property

        ''' <summary>The block table record that holds this entity.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return mOwnerId
            End Get
        End Property

        Public ReadOnly Property BlockName As String
            Get
                Dim btr As BlockTableRecord = TryCast(mOwnerId.Target(), BlockTableRecord)
                Return If(btr Is Nothing, "", btr.Name)
            End Get
        End Property
    End Class

    Public Class BlockReference
        Inherits Entity

        Friend mBlockId As ObjectId
        Friend mPosition As Point3d
        Friend mExtents As Extents3d?
        Friend mAttIds As New List(Of ObjectId)
        Friend mDyn As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Attributes of a clone, added to the database with it.</summary>
        Friend mCloneAtts As List(Of AttributeReference)

        ''' <summary>
        ''' This constructor is Friend here, so only code inside this library can create a block
        ''' reference. AutoCAD's BlockReference constructor that takes a position and a block id is
        ''' public.
        ''' </summary>
        Friend Sub New(position As Point3d, blockTableRecord As ObjectId)
            mPosition = position
            mBlockId = blockTableRecord
        End Sub

        ''' <summary>
        ''' Position is read-only in this stub, and TransformBy is the only way to move the
        ''' reference. AutoCAD's Position can also be set directly.
        ''' </summary>
        Public ReadOnly Property Position As Point3d
            Get
                Return mPosition
            End Get
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return mBlockId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(mBlockId.Target(), BlockTableRecord).Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>The dynamic block this reference shows: for an anonymous variant, the block it was made from.</summary>
        Friend ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Dim btr As BlockTableRecord = DirectCast(mBlockId.Target(), BlockTableRecord)
                Dim bt As BlockTable = DirectCast(mDb.BlockTableId.Target(), BlockTable)
                Return If(Not String.IsNullOrEmpty(btr.mDynamicOf) AndAlso bt.Has(btr.mDynamicOf), bt(btr.mDynamicOf), mBlockId)
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DynamicDefinitions().Count > 0
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Return New DynamicBlockReferencePropertyCollection(DynamicDefinitions().Select(Function(d) New DynamicBlockReferenceProperty(Me, d)))
            End Get
        End Property

        Private Function DynamicDefinitions() As List(Of DynamicPropertyDefinition)
            Return DirectCast(DynamicBlockTableRecord.Target(), BlockTableRecord).mDynProps
        End Function

        ''' <summary>The extents the drawing file gives; without them, the insertion point.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Return If(mExtents, New Extents3d(mPosition, mPosition))
            End Get
        End Property

        ''' <summary>
        ''' BlockTransform is only a translation to the insertion point. AutoCAD's BlockTransform
        ''' also holds the reference's scale factors, rotation and normal, which this stub does not
        ''' keep.
        ''' </summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Displacement(New Point3d(0, 0, 0).GetVectorTo(mPosition))
            End Get
        End Property

        Public Sub TransformBy(m As Matrix3d)
            mPosition = mPosition.TransformBy(m)
            If mExtents.HasValue Then mExtents = New Extents3d(mExtents.Value.MinPoint.TransformBy(m), mExtents.Value.MaxPoint.TransformBy(m))
        End Sub

        ''' <summary>A copy with copies of the attributes, which join the database when the copy is appended.</summary>
        Public Overrides Function Clone() As Object
            Dim c As BlockReference = DirectCast(MyBase.Clone(), BlockReference)
            c.mAttIds = New List(Of ObjectId)
            c.mCloneAtts = mAttIds.Where(Function(id) Not id.IsErased).Select(Function(id) DirectCast(id.Target().Clone(), AttributeReference)).ToList()
            Return c
        End Function

        Friend Overrides Sub AddOwned()
            MyBase.AddOwned()
            If mCloneAtts Is Nothing Then Return
            For Each a As AttributeReference In mCloneAtts
                AttributeCollection.AppendAttribute(a)
            Next
            mCloneAtts = Nothing
        End Sub

        Friend Overrides Function DxfName() As String
            Return "INSERT"
        End Function
    End Class

    ''' <summary>The attribute ids of a block reference, erased ones included.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly mRef As BlockReference

        Friend Sub New(ref As BlockReference)
            mRef = ref
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mRef.mAttIds.Count
            End Get
        End Property

        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            mRef.Touch()
            Dim id As ObjectId = mRef.mDb.Add(att)
            att.mOwnerId = mRef.ObjectId
            mRef.mAttIds.Add(id)
            att.AddOwned()
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mRef.mAttIds.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DBText
        Inherits Entity

        Public Property TextString As String = ""

        ''' <summary>Drops the field; the text keeps its current value.</summary>
        Public Sub ConvertFieldToText()
            If HasFields Then mFieldId.Target().Erase()
            Touch()
            mFieldId = ObjectId.Null
        End Sub

        Friend Overrides Function DxfName() As String
            Return "TEXT"
        End Function
    End Class

    Public Class MText
        Inherits Entity

        Public Property Contents As String = ""
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Constant As Boolean

        Friend Overrides Function DxfName() As String
            Return "ATTDEF"
        End Function
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String = ""
        Public Property IsMTextAttribute As Boolean

        ''' <summary>The multi-line text of an MText attribute (its contents are the TextString).</summary>
        Public Property MTextAttribute As MText
            Get
                Return New MText With {.Contents = TextString, .Layer = Layer}
            End Get
            Set(value As MText)
                TextString = value.Contents
            End Set
        End Property

        ''' <summary>MTextAttribute writes the text at once.</summary>
        Public Sub UpdateMTextAttribute()
        End Sub

        ''' <summary>
        ''' The blockTransform argument is ignored, and only tag, text and layer are copied. AutoCAD
        ''' also takes the definition's position and text settings and places them by the transform.
        ''' </summary>
        Public Sub SetAttributeFromBlock(def As AttributeDefinition, blockTransform As Matrix3d)
            Tag = def.Tag
            TextString = def.TextString
            Layer = def.Layer
        End Sub

        Friend Overrides Function DxfName() As String
            Return "ATTRIB"
        End Function
    End Class

    ''' <summary>A field of a text; its value is the text it belongs to.</summary>
    Public Class Field
        Inherits DBObject

        Private ReadOnly mCode As String

        ''' <summary>
        ''' The constructor is Friend here, while AutoCAD's Field has public constructors, including
        ''' one that takes a field code.
        ''' </summary>
        Friend Sub New(fieldCode As String)
            mCode = fieldCode
        End Sub

        Public Function GetFieldCode() As String
            Return mCode
        End Function

        Public Function GetStringValue() As String
            Dim t As DBText = TryCast(mOwnerId.Target(), DBText)
            Return If(t Is Nothing, "", t.TextString)
        End Function
    End Class

    ''' <summary>A multileader with block content: attribute values by the block's attribute definitions.</summary>
    Public Class MLeader
        Inherits Entity

        Friend mBlockId As ObjectId
        Friend mValues As New Dictionary(Of Long, String)

        ''' <summary>Block content when the leader names a block, else text.</summary>
        Public ReadOnly Property ContentType As ContentType
            Get
                Return If(mBlockId.IsNull, ContentType.MTextContent, ContentType.BlockContent)
            End Get
        End Property

        Public ReadOnly Property BlockContentId As ObjectId
            Get
                Return mBlockId
            End Get
        End Property

        Public Function GetBlockAttribute(attDefId As ObjectId) As AttributeReference
            Dim def As AttributeDefinition = DirectCast(attDefId.Target(), AttributeDefinition)
            Dim text As String = Nothing
            If Not mValues.TryGetValue(attDefId.Handle.Value, text) Then text = def.TextString
            Return New AttributeReference With {.Tag = def.Tag, .TextString = text, .Layer = Layer}
        End Function

        Public Sub SetBlockAttribute(attDefId As ObjectId, att As AttributeReference)
            mValues(attDefId.Handle.Value) = att.TextString
        End Sub

        Friend Overrides Function DxfName() As String
            Return "MULTILEADER"
        End Function
    End Class

    ''' <summary>
    ''' Only two kinds exist here, and ContentType above never gives any other. AutoCAD's
    ''' ContentType also has NoneContent and ToleranceContent.
    ''' </summary>
    Public Enum ContentType
        BlockContent = 1
        MTextContent = 2
    End Enum

    Public Enum DynamicBlockReferencePropertyUnitsType
        NoUnits = 0
        Angular = 1
        Distance = 2
        Area = 3
        Auto = 4
    End Enum

    ''' <summary>A dynamic property as the block defines it: default value and allowed values.</summary>
    Friend Class DynamicPropertyDefinition
        Public Name As String
        Public Units As DynamicBlockReferencePropertyUnitsType
        Public Value As Object
        Public Allowed As Object()
    End Class

    Public Class DynamicBlockReferenceProperty
        Private ReadOnly mRef As BlockReference
        Private ReadOnly mDef As DynamicPropertyDefinition

        Friend Sub New(ref As BlockReference, def As DynamicPropertyDefinition)
            mRef = ref
            mDef = def
        End Sub

        Public ReadOnly Property PropertyName As String
            Get
                Return mDef.Name
            End Get
        End Property

        Public ReadOnly Property UnitsType As DynamicBlockReferencePropertyUnitsType
            Get
                Return mDef.Units
            End Get
        End Property

        ''' <summary>Numbers for distances, angles (radians) and areas; a value not allowed is refused.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                Return If(mRef.mDyn.TryGetValue(mDef.Name, v), v, mDef.Value)
            End Get
            Set(v As Object)
                If mDef.Units <> DynamicBlockReferencePropertyUnitsType.NoUnits AndAlso mDef.Units <> DynamicBlockReferencePropertyUnitsType.Auto Then
                    v = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                End If
                If mDef.Allowed.Length > 0 AndAlso Not mDef.Allowed.Any(Function(a) SameValue(a, v)) Then Throw New Runtime.Exception("eInvalidInput")
                mRef.mDyn(mDef.Name) = v
            End Set
        End Property

        Public Function GetAllowedValues() As Object()
            Return DirectCast(mDef.Allowed.Clone(), Object())
        End Function

        Private Shared Function SameValue(a As Object, b As Object) As Boolean
            If TypeOf a Is Double AndAlso TypeOf b Is Double Then Return Math.Abs(CDbl(a) - CDbl(b)) < 0.000000001
            Return String.Equals(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture))
        End Function
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable(Of DynamicBlockReferenceProperty)

        Private ReadOnly mItems As List(Of DynamicBlockReferenceProperty)

        Friend Sub New(items As IEnumerable(Of DynamicBlockReferenceProperty))
            mItems = items.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DynamicBlockReferenceProperty) Implements IEnumerable(Of DynamicBlockReferenceProperty).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
