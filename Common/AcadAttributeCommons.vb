Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices

Namespace BrimeBex
''' <summary>Attribute text, field and format checks, attribute sync with the block definition.</summary>
Public NotInheritable Class AcadAttributeCommons
    Private Sub New()
    End Sub

    ' MText format codes: toggles, codes ending in ";" and stacked text \Sa/b;.
    Private Shared ReadOnly FormatCodes As New Regex("\\(?:[LlOoKkPX~]|[ACcFfHQTWp][^;]*;|S[^;]*;)")
    Private Shared ReadOnly StripCodes As New Regex("\\(?:[LlOoKkX]|[ACcFfHQTWp][^;]*;|S([^;]*);)")

    ''' <summary>True when the text holds a field code %&lt;\...&gt;%; False for Nothing.</summary>
    Public Shared Function TextStringHasFields(ByVal s As String) As Boolean
        Return s IsNot Nothing AndAlso s.Contains("%<\") AndAlso s.Contains(">%")
    End Function

    ''' <summary>True when the text holds MText format codes; False for Nothing.</summary>
    Public Shared Function TextStringHasFormat(ByVal s As String) As Boolean
        Return s IsNot Nothing AndAlso FormatCodes.IsMatch(s)
    End Function

    ''' <summary>
    ''' The text shown for a value: format codes and grouping braces removed (stacked text as a/b,
    ''' line breaks \P kept); text without format codes is returned as it is.
    ''' </summary>
    Public Shared Function TextStringWithoutFormat(ByVal s As String) As String
        If Not TextStringHasFormat(s) Then Return s
        s = StripCodes.Replace(s, Function(m) If(m.Groups(1).Success, m.Groups(1).Value.Replace("^"c, "/"c).Replace("#"c, "/"c), ""))
        s = Regex.Replace(s, "(?<!\\)[{}]", "")
        Return s.Replace("\~", " ").Replace("\{", "{").Replace("\}", "}")
    End Function

    ''' <summary>Writes the text into the attribute (its MText for a multi-line attribute); the caller opens it for write.</summary>
    Public Shared Sub SetTextForAttribute(ByVal att As AttributeReference, ByVal text As String, ByVal tr As Transaction, ByVal leaderAttribute As Boolean)
        If att.IsMTextAttribute Then
            Dim mt As MText = att.MTextAttribute
            mt.Contents = text
            att.MTextAttribute = mt
            att.UpdateMTextAttribute()
        Else
            att.TextString = text
        End If
    End Sub

    ''' <summary>
    ''' ATTSYNC: the reference gets one attribute per non-constant definition of the block, in the
    ''' definition's order. Existing attributes are kept by tag (repeated tags pair up in turn) with
    ''' their text, or the default text with resetValues; missing ones are added, the rest erased.
    ''' </summary>
    Public Shared Sub AttributesSYNC(ByVal btr As BlockTableRecord, ByVal bref As BlockReference, ByVal tr As Transaction, ByVal resetValues As Boolean)
        Dim existing As New Dictionary(Of String, Queue(Of AttributeReference))(StringComparer.OrdinalIgnoreCase)
        For Each id As ObjectId In bref.AttributeCollection
            If id.IsErased Then Continue For
            Dim ar As AttributeReference = DirectCast(tr.GetObject(id, OpenMode.ForWrite), AttributeReference)
            If Not existing.ContainsKey(ar.Tag) Then existing.Add(ar.Tag, New Queue(Of AttributeReference))
            existing(ar.Tag).Enqueue(ar)
        Next
        bref.UpgradeOpen()
        For Each id As ObjectId In btr
            Dim ad As AttributeDefinition = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeDefinition)
            If ad Is Nothing OrElse ad.Constant Then Continue For
            Dim q As Queue(Of AttributeReference) = Nothing
            If existing.TryGetValue(ad.Tag, q) AndAlso q.Count > 0 Then
                Dim ar As AttributeReference = q.Dequeue()
                If resetValues Then ar.TextString = ad.TextString
            Else
                Dim ar As New AttributeReference()
                ar.SetAttributeFromBlock(ad, bref.BlockTransform)
                bref.AttributeCollection.AppendAttribute(ar)
                tr.AddNewlyCreatedDBObject(ar, True)
            End If
        Next
        For Each q As Queue(Of AttributeReference) In existing.Values
            For Each ar As AttributeReference In q
                ar.Erase()
            Next
        Next
    End Sub

    ''' <summary>The definition in the reference's block with the attribute's tag; Nothing if none.</summary>
    Public Shared Function FindAttributeDef(ByVal attref As AttributeReference, ByVal bref As BlockReference, ByVal dwg As AcadDrawing) As AttributeDefinition
        Dim btr As BlockTableRecord = DirectCast(dwg.Transaction.GetObject(bref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
        For Each id As ObjectId In btr
            Dim ad As AttributeDefinition = TryCast(dwg.Transaction.GetObject(id, OpenMode.ForRead), AttributeDefinition)
            If ad IsNot Nothing AndAlso String.Equals(ad.Tag, attref.Tag, StringComparison.OrdinalIgnoreCase) Then Return ad
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For a leader with block content: the ids of the block's attribute definitions, with the
    ''' leader's text of each (textStrings) and its MText contents or text (textCodes); blkId is
    ''' the block. An empty list for other leaders.
    ''' </summary>
    Public Shared Function GetMLeaderAttributes(ByVal leader As MLeader, ByVal tr As Transaction, ByRef blkId As ObjectId, ByVal textStrings As List(Of String), ByVal textCodes As List(Of String)) As List(Of ObjectId)
        Dim ids As New List(Of ObjectId)
        If leader.ContentType <> ContentType.BlockContent Then Return ids
        blkId = leader.BlockContentId
        Dim btr As BlockTableRecord = DirectCast(tr.GetObject(blkId, OpenMode.ForRead), BlockTableRecord)
        For Each id As ObjectId In btr
            Dim ad As AttributeDefinition = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeDefinition)
            If ad Is Nothing OrElse ad.Constant Then Continue For
            Dim ar As AttributeReference = leader.GetBlockAttribute(id)
            ids.Add(id)
            textStrings.Add(ar.TextString)
            textCodes.Add(If(ar.IsMTextAttribute, ar.MTextAttribute.Contents, ar.TextString))
        Next
        Return ids
    End Function
End Class
End Namespace
