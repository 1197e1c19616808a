Namespace Toolbox

''' <summary>
''' Raises Changed when the user commits a new value in a combo box (picks an item, presses
''' Enter or leaves it edited) and whenever Text is set. With addToItems a committed value is
''' also put at the top of the list.
''' </summary>
Public Class ComboBox_Filter
    Public Event Changed()

    Private WithEvents mCombo As ComboBox
    Private ReadOnly mAddToItems As Boolean
    Private mCommitted As String

    Public Sub New(combo As ComboBox, addToItems As Boolean)
        mCombo = combo
        mAddToItems = addToItems
        mCommitted = combo.Text
    End Sub

    Public Property Text As String
        Get
            Return mCombo.Text
        End Get
        Set(value As String)
            mCombo.Text = value
            Commit(True)
        End Set
    End Property

    Private Sub Commit(always As Boolean)
        Dim value As String = mCombo.Text
        If Not always AndAlso value = mCommitted Then Exit Sub
        mCommitted = value
        If mAddToItems AndAlso value <> "" AndAlso Not mCombo.Items.Contains(value) Then mCombo.Items.Insert(0, value)
        RaiseEvent Changed()
    End Sub

    Private Sub mCombo_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles mCombo.SelectionChangeCommitted
        ' Text still holds the old value while this event runs.
        If mCombo.SelectedItem IsNot Nothing Then mCombo.Text = mCombo.GetItemText(mCombo.SelectedItem)
        Commit(False)
    End Sub

    Private Sub mCombo_KeyDown(sender As Object, e As KeyEventArgs) Handles mCombo.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Commit(False)
        End If
    End Sub

    Private Sub mCombo_Validated(sender As Object, e As EventArgs) Handles mCombo.Validated
        Commit(False)
    End Sub
End Class

End Namespace
