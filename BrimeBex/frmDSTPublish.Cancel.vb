' Closes the form when its cancel button is clicked.
Partial Public Class frmDSTPublish
    Inherits System.Windows.Forms.Form

#Region "Form Events and Methods"

    ''' <summary>
    ''' Any FormClosing handler can still cancel this close.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
#End Region

End Class
