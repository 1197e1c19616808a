Imports System.Text.RegularExpressions

Namespace Toolbox

''' <summary>
''' A formula editor on a RichTextBox: [FIELD] tokens of known fields are shown blue and
''' underlined, other bracketed tokens red. Its context menu inserts a field or a saved formula
''' and saves the current formula.
''' </summary>
Public Class FieldTextBox
    Implements IDisposable

    ''' <summary>Saved formulas, the latest first.</summary>
    Public mSavedTexts As List(Of String)

    Private ReadOnly mBox As RichTextBox
    Private ReadOnly mMenu As ContextMenuStrip
    Private ReadOnly mFields As List(Of String)
    Private ReadOnly mCompare As StringComparison
    ''' <summary>
    ''' Set while UpdateTextChanged runs, so a TextChanged raised during its own re-marking returns
    ''' at once instead of starting the marking again.
    ''' </summary>
    Private mUpdating As Boolean

    ''' <summary>Fields are matched ignoring case unless caseSensitive.</summary>
    Public Sub New(box As RichTextBox, menu As ContextMenuStrip, fields As List(Of String), savedTexts As List(Of String), caseSensitive As Boolean)
        mBox = box
        mMenu = menu
        ' The field list is copied, so AddFieldWildcardIfNotExist grows this editor's own list,
        ' while the saved formulas on the next line are the caller's list itself and AddSaveText
        ' changes it.
        mFields = If(fields IsNot Nothing, New List(Of String)(fields), New List(Of String))
        mSavedTexts = If(savedTexts, New List(Of String))
        ' With OrdinalIgnoreCase, "[width]" counts as the known field "WIDTH"; with Ordinal it is
        ' marked red.
        mCompare = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        If mMenu IsNot Nothing Then
            mBox.ContextMenuStrip = mMenu
            AddHandler mMenu.Opening, AddressOf Menu_Opening
            ' The menu is built here and again on every Opening, so fields and formulas added
            ' later appear.
            BuildMenu()
        End If
        AddHandler mBox.TextChanged, AddressOf Box_TextChanged
        ' Marks any text the box already holds.
        UpdateTextChanged()
    End Sub

    Private Function IsField(name As String) As Boolean
        Return mFields.Exists(Function(f) String.Equals(f, name, mCompare))
    End Function

    Public Sub AddFieldWildcardIfNotExist(field As String)
        ' Duplicates are judged with the same comparison as marking, so "Width" is not added when
        ' "WIDTH" exists and matching ignores case.
        If String.IsNullOrEmpty(field) OrElse IsField(field) Then Exit Sub
        mFields.Add(field)
    End Sub

    ''' <summary>Keeps text at the top of the saved formulas (once).</summary>
    Public Sub AddSaveText(text As String)
        If text Is Nothing OrElse text.Trim = "" Then Exit Sub
        ' Remove uses exact string equality, so a repeated formula moves to index 0 rather than
        ' appearing twice.
        mSavedTexts.Remove(text)
        mSavedTexts.Insert(0, text)
    End Sub

    ''' <summary>Puts [field] in place of the selection, upper-cased if upperCase.</summary>
    Public Sub InsertFieldToTextBox(field As String, upperCase As Boolean)
        mBox.SelectedText = "[" & If(upperCase, field.ToUpper, field) & "]"
        mBox.Focus()
    End Sub

    ''' <summary>Marks the tokens of the current text again.</summary>
    Public Sub UpdateTextChanged()
        If mUpdating Then Exit Sub
        mUpdating = True
        Try
            ' Marking moves the selection, so the caret and selection are saved here and restored
            ' at the end.
            Dim selStart As Integer = mBox.SelectionStart, selLength As Integer = mBox.SelectionLength
            ' Resetting the whole text to plain first removes colour from tokens that are no
            ' longer bracketed.
            mBox.SelectAll()
            mBox.SelectionColor = mBox.ForeColor
            mBox.SelectionFont = mBox.Font
            ' Brackets cannot nest: in "[A[B]]" only "[B]" matches. In "[LEN]*2" the match has
            ' index 0 and length 5, and the name checked is "LEN".
            For Each m As Match In Regex.Matches(mBox.Text, "\[[^\[\]]*\]")
                mBox.Select(m.Index, m.Length)
                If IsField(m.Value.Substring(1, m.Length - 2)) Then
                    mBox.SelectionColor = Color.Blue
                    mBox.SelectionFont = New Font(mBox.Font, FontStyle.Underline)
                Else
                    mBox.SelectionColor = Color.Red
                End If
            Next
            mBox.Select(selStart, selLength)
        Finally
            mUpdating = False
        End Try
    End Sub

    Private Sub Box_TextChanged(sender As Object, e As EventArgs)
        UpdateTextChanged()
    End Sub

    Private Sub Menu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        BuildMenu()
        ' Opening is always let through once the items are rebuilt.
        e.Cancel = False
    End Sub

    Private Sub BuildMenu()
        mMenu.Items.Clear()
        Dim fields As New ToolStripMenuItem("Insert field")
        For Each f In mFields
            ' Each item's handler keeps its own copy of the name.
            Dim name As String = f
            fields.DropDownItems.Add(name, Nothing, Sub() InsertFieldToTextBox(name, False))
        Next
        fields.Enabled = mFields.Count > 0
        Dim saved As New ToolStripMenuItem("Saved formulas")
        For Each t In mSavedTexts
            Dim text As String = t
            ' Assigning Text replaces the whole formula and raises TextChanged, which marks it
            ' again.
            saved.DropDownItems.Add(text, Nothing, Sub() mBox.Text = text)
        Next
        saved.Enabled = mSavedTexts.Count > 0
        mMenu.Items.Add(fields)
        mMenu.Items.Add(saved)
        mMenu.Items.Add(New ToolStripSeparator)
        ' The current text goes through AddSaveText, so blank text is ignored, and it shows in the
        ' list the next time the menu opens.
        mMenu.Items.Add("Save formula", Nothing, Sub() AddSaveText(mBox.Text))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the handlers and menu items are removed; the box and menu themselves stay alive.
        RemoveHandler mBox.TextChanged, AddressOf Box_TextChanged
        If mMenu IsNot Nothing Then
            RemoveHandler mMenu.Opening, AddressOf Menu_Opening
            mMenu.Items.Clear()
        End If
    End Sub
End Class

End Namespace
