' Holds the spreadsheet data for one block reference or multileader: its handle, its layout and
' tab order, and one row per attribute value. The public block-reference constructor reads the
' attributes twice, once as they stand and once after syncing them to the block definition. It
' then adds rows for the X, Y and Z position and for dynamic properties. The multileader
' constructor builds its rows from parallel lists it is given. CreateCopy clones an instance,
' links the clone to the first instance of the chain and registers it with the parent;
' AssignHandle later gives the clone its own handle and drops that link.
Option Explicit On
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace BrimeBex
Public Class BrefData
    Implements IEnumerable

    ''' <summary>
    ''' Owning definition; BlockName and EffectiveName read through to it and fall back to a fixed
    ''' string when it is Nothing.
    ''' </summary>
    Private ReadOnly _parent As BdefData

    ''' <summary>
    ''' Instance this one was copied from, or Nothing for instances read from the drawing and for
    ''' copies that have had AssignHandle called.
    ''' </summary>
    Private _replaces As BrefData

    Private Sub SetOriginal(ByVal b As BrefData)
        _replaces = b
    End Sub
    Friend Function GetOriginal() As BrefData
        Return _replaces
    End Function
    Friend ReadOnly Property HasOriginal As Boolean
        Get
            Return GetOriginal() IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' Clearing the original first means HasOriginal turns False once a copy receives its real
    ''' handle.
    ''' </summary>
    Friend Sub AssignHandle(ByVal s As Handle)
        SetOriginal(Nothing)
        handle = s
    End Sub
    Private _handle As Handle
    Public Property handle As Handle
        Get
            Return _handle
        End Get
        Private Set(ByVal value As Handle)
            _handle = value
        End Set
    End Property
    Private ReadOnly _isLeader As Boolean
    Public ReadOnly Property isLeader As Boolean
        Get
            Return _isLeader
        End Get
    End Property
    ''' <summary>
    ''' Tags for dynamic-property rows are the property name with a fixed prefix, which IsDynPropTag
    ''' tests for.
    ''' </summary>
    Public Shared Function DynamicPropTag(ByVal propname As String) As String
        Return StringTables.StringTable.LookupString47() & propname
    End Function
    Public Shared Function TagFromDynamicProp(ByVal tag As String) As String
        'assume (but don't check) that tag IsDynPropTag
        Return tag.Substring(2)
    End Function
    Public Shared Function IsDynPropTag(ByVal tag As String) As Boolean
        Return tag.StartsWith(StringTables.StringTable.LookupString47())
    End Function
    Public ReadOnly Property BlockName As String
        Get
            If Me.parent Is Nothing Then Return StringTables.StringTable.LookupString3()
            Return Me.parent.BlockName
        End Get
    End Property
    Public ReadOnly Property EffectiveName As String
        Get
            If Me.parent Is Nothing Then Return StringTables.StringTable.LookupString3()
            Return Me.parent.EffectiveName
        End Get
    End Property
    Public ReadOnly Property parent As BdefData
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' A copy starts with a zero handle, and attDatasSynced is the same list object as attDatas, so
    ''' a row added to one is in both. The original always resolves to the first instance of the
    ''' chain: copying copy C of A links the new copy to A, not C. isLeader comes from that
    ''' original, and every row is cloned with this instance as its parent.
    ''' </summary>
    Private Sub New(ByVal b As BrefData)
        If Not dgvAttributesSpreadsheet.DBPRO_LICENCED Then Exit Sub
        _parent = b.parent
        handle = New Teigha.DatabaseServices.Handle(0L)
        attDatas = New List(Of AttData)
        attDatasSynced = attDatas
        If b.HasOriginal Then
            SetOriginal(b.GetOriginal())
        Else
            SetOriginal(b)
        End If
        layout = b.layout
        layoutTab = b.layoutTab
        Position = b.Position
        _isLeader = GetOriginal().isLeader
        For Each ad As AttData In b.attDatas
            attDatas.Add(ad.CloneWithParent(Me))
        Next
    End Sub
    ''' <summary>
    ''' The copy is also added to the parent definition's list before it is returned.
    ''' </summary>
    Friend Function CreateCopy() As BrefData
        Dim b As New BrefData(Me)
        parent.AddBrefData(b)
        Return b
    End Function
    Public Sub New(ByVal iParent As BdefData, ByVal abref As AcadBlockReference, Optional ByVal noneedAttSync As Boolean = False)
        If Not dgvAttributesSpreadsheet.DBPRO_LICENCED Then Exit Sub
        _parent = iParent
        handle = abref.BlockReference.Handle
        attDatas = New List(Of AttData)
        attDatasSynced = New List(Of AttData)
        _insertAttDatas(abref, noneedAttSync)
    End Sub
    Public Sub New(ByVal iParent As BdefData,
                   ByVal leader As MLeader,
                   ByVal attdefs As List(Of ObjectId),
                   ByVal textstrings As List(Of String),
                   ByVal tran As Transaction,
                   ByVal textcodestrings As List(Of String)
                  )
        _parent = iParent
        handle = leader.Handle
        _isLeader = True
        attDatas = New List(Of AttData)
        attDatasSynced = New List(Of AttData)
        Dim i As Integer = 0
        Dim tags As New List(Of String)
        ' attdefs, textstrings and textcodestrings are read in step by index i, so both string
        ' lists must have at least as many items as attdefs.
        For Each aId As ObjectId In attdefs
            Dim textstring As String = textstrings(i)
            Dim textcodestring As String = textcodestrings(i)
            Dim adef As AttributeDefinition = TryCast(tran.GetObject(aId, OpenMode.ForRead), AttributeDefinition)
            Dim tag As String = adef.Tag.ToUpper
            ' seq counts how often this upper-cased tag has appeared so far, including this one:
            ' tags A, b, a, B get 1, 1, 2, 2. Tag plus seq tells repeated tags apart.
            Dim seq As Integer = 0
            tags.Add(tag)
            For Each s As String In tags
                If s = tag Then seq += 1
            Next
            ' The same row object goes into both lists, since a leader gets no separate sync pass.
            Dim ad As New AttData(adef, Me, seq, textstring, textcodestring)
            attDatas.Add(ad)
            attDatasSynced.Add(ad)
            i += 1
        Next
        _setLayoutTab(leader, tran)
    End Sub
    Private Sub _insertAttDatas(ByVal b As AcadBlockReference, Optional ByVal noneedAttSync As Boolean = False)
        Dim dwg As AcadDrawing = b.Drawing
        Dim trans As Transaction = dwg.Transaction
        Dim bd As BlockTableRecord = Nothing
        ' The block definition is found by the parent's block name.
        bd = trans.GetObject(dwg.Blocks(OpenMode.ForRead)(BlockName), OpenMode.ForRead)
        Dim repeats As Integer
        ' The reference's layer is unlocked only while AttributesSYNC writes to it, then restored.
        Dim unlockL As New UnlockLayer
        ' Two passes: the first reads the attributes as they stand into attDatas, the second runs
        ' AttributesSYNC and reads the result into attDatasSynced. With noneedAttSync set, only the first
        ' pass runs, so attDatasSynced gets no attribute rows.
        For repeats = 1 To 2
            If noneedAttSync AndAlso repeats = 2 Then Exit For
            If repeats = 2 Then
                unlockL.Unlock(b.BlockReference, trans)
                AcadAttributeCommons.AttributesSYNC(bd, b.BlockReference, trans, False)
                unlockL.Restore()
            End If
            Dim attrColl As AttributeCollection = b.BlockReference.AttributeCollection
            Dim doneTags As New List(Of String)
            For Each obj As ObjectId In attrColl
                ' Erased attributes are skipped and add nothing to the seq count.
                If Not obj.IsErased Then
                    Dim attref As AttributeReference = trans.GetObject(obj, OpenMode.ForRead)
                    Dim attdef As AttributeDefinition = AcadAttributeCommons.FindAttributeDef(attref, b.BlockReference, dwg)
                    Dim tag As String = attref.Tag.ToUpper
                    Dim seq As Integer = 0
                    doneTags.Add(tag)
                    For Each s As String In doneTags
                        If s = tag Then seq += 1
                    Next
                    Dim ad As AttData
                    ' Without a matching attribute definition the row gets a fixed prompt instead
                    ' of the definition's prompt.
                    If attdef = Nothing Then
                        ad = New AttData(attref, Me, seq, StringTables.StringTable.LookupString3(), dwg)
                    Else
                        ad = New AttData(attref, Me, seq, attdef.Prompt, dwg)
                    End If
                    If repeats = 1 Then
                        attDatas.Add(ad)
                    Else
                        attDatasSynced.Add(ad)
                    End If
                End If
            Next
        Next
        Position = b.BlockReference.Position
        ' Layout is set only when some attribute row was read. Any unsynced row with fields then
        ' passes its value to every synced row with the same full tag, so the sync does not lose
        ' the field text.
        If attDatas.Count > 0 OrElse attDatasSynced.Count > 0 Then
            _setLayoutTab(b.BlockReference, trans)
            For Each atds As AttData In attDatasSynced
                For Each atdv As AttData In attDatas
                    If atds.TagFull() = atdv.TagFull() AndAlso atdv.hasFields Then
                        atds.SetRawValue(atdv.Value)
                    End If
                Next
            Next
        End If
        ' Each position row is inserted at index 0, Z first, so both lists begin X, Y, Z.
        Dim adexd As AttData_Ex_Double
        adexd = New AttData_Ex_Double(Me, Position.Z, StringTables.StringTable.LookupString97(), _
            dgvAttributesSpreadsheet.Imperial)
        _insertNonAttribute(adexd, True)
        adexd = New AttData_Ex_Double(Me, Position.Y, StringTables.StringTable.LookupString98(), _
            dgvAttributesSpreadsheet.Imperial)
        _insertNonAttribute(adexd, True)
        adexd = New AttData_Ex_Double(Me, Position.X, StringTables.StringTable.LookupString99(), _
            dgvAttributesSpreadsheet.Imperial)
        _insertNonAttribute(adexd, True)
        If b.BlockReference.IsDynamicBlock Then
            For Each dbrp As DynamicBlockReferenceProperty In b.BlockReference.DynamicBlockReferencePropertyCollection
                ' Properties with this one name get no row. Distance values are stored as doubles
                ' in the drawing's imperial or metric form.
                If Not (dbrp.PropertyName = StringTables.StringTable.LookupString100()) Then
                    If dbrp.UnitsType = DynamicBlockReferencePropertyUnitsType.Distance Then
                        adexd = New AttData_Ex_Double(Me, DirectCast(dbrp.Value, Double), dbrp.PropertyName, dgvAttributesSpreadsheet.Imperial)
                        Dim allowedvalues() As Object = dbrp.GetAllowedValues
                        ' Allowed values are copied only when the property returns a non-empty
                        ' list.
                        If allowedvalues IsNot Nothing AndAlso allowedvalues.Length <> 0 Then
                            adexd.AllowedValues.AddRange(dbrp.GetAllowedValues)
                        End If
                        _insertNonAttribute(adexd, False)
                    ElseIf dbrp.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                        ' Radians become whole degrees: 1.5708 rad × 180 / π rounds to 90. No
                        ' imperial flag is passed, and IsAngular marks the row.
                        adexd = New AttData_Ex_Double(Me, Math.Round(DirectCast(dbrp.Value, Double) * 180 / Math.PI), dbrp.PropertyName, Nothing)
                        adexd.IsAngular = True
                        _insertNonAttribute(adexd, False)
                    ElseIf dbrp.UnitsType = DynamicBlockReferencePropertyUnitsType.Auto Then
                        Dim adexs As AttData_Ex_String = _
                            New AttData_Ex_String(Me, dbrp.Value.ToString, dbrp.PropertyName)
                        Dim allowedvalues() As Object = dbrp.GetAllowedValues
                        If allowedvalues IsNot Nothing AndAlso allowedvalues.Length <> 0 Then
                            adexs.AllowedValues.AddRange(dbrp.GetAllowedValues)
                        End If
                        _insertNonAttribute(adexs, False)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' With isPosition set, the row keeps its tag and goes to the front of both lists. Without it, the
    ''' tag gets the dynamic-property prefix and the row goes to the end.
    ''' </summary>
    Private Sub _insertNonAttribute(ByVal b As AttData, Optional ByVal isPosition As Boolean = False)
        ' Non-position rows take the prefixed tag and a fixed prompt. The same row object goes to
        ' both lists in either branch.
        If Not isPosition Then
            b.tag = DynamicPropTag(b.tag)
            b.prompt = StringTables.StringTable.LookupString101()
            attDatas.Add(b)
            attDatasSynced.Add(b)
        Else
            attDatas.Insert(0, b)
            attDatasSynced.Insert(0, b)
        End If
    End Sub
    ''' <summary>
    ''' In a layout block, layout is the layout name between two fixed strings and layoutTab is its
    ''' tab order. Otherwise layout is the owning block's name and layoutTab keeps its current
    ''' value.
    ''' </summary>
    Private Sub _setLayoutTab(ByVal entity As Entity, ByVal tran As Transaction)
        Dim bd As BlockTableRecord = tran.GetObject(entity.BlockId, OpenMode.ForRead)
        If bd.IsLayout Then
            Dim l As Teigha.DatabaseServices.Layout = tran.GetObject(bd.LayoutId, OpenMode.ForRead)
            layout = StringTables.StringTable.LookupString51() & l.LayoutName & StringTables.StringTable.LookupString90()
            layoutTab = l.TabOrder
        Else
            layout = entity.BlockName
        End If
    End Sub
    ''' <summary>
    ''' Enumeration walks attDatas only; synced rows are reached through attDatasSynced.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return attDatas.GetEnumerator
    End Function
    ''' <summary>
    ''' attDatas holds rows as read. attDatasSynced holds rows after the sync, or the same rows for
    ''' leaders, for copies and, after the non-attribute rows are added, for noneedAttSync.
    ''' </summary>
    Public attDatas As List(Of AttData)
    Public attDatasSynced As List(Of AttData)
    Public Const positionXTag As String = "~*Position X"
    Public Const positionYTag As String = "~*Position Y"
    Public Const positionZTag As String = "~*Position Z"
    Public Position As Point3d
    ''' <summary>
    ''' Fixed-string default, kept when _setLayoutTab never runs.
    ''' </summary>
    Public layout As String = StringTables.StringTable.LookupString3()
    ''' <summary>
    ''' -1 until a layout tab order is assigned.
    ''' </summary>
    Public layoutTab As Integer = -1
End Class
End Namespace
