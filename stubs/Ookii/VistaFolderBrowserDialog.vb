' Stand-in for the Ookii dialogs library (Ookii.Dialogs, not the real library): its folder
' dialog, shown here as WinForms' FolderBrowserDialog.
Imports System.Windows.Forms

Namespace Ookii.Dialogs

Public Class VistaFolderBrowserDialog
    Public Property SelectedPath As String = ""

    Public Function ShowDialog(owner As IWin32Window) As DialogResult
        Using dlg As New FolderBrowserDialog With {.SelectedPath = SelectedPath}
            Dim result As DialogResult = dlg.ShowDialog(owner)
            If result = DialogResult.OK Then SelectedPath = dlg.SelectedPath
            Return result
        End Using
    End Function
End Class

End Namespace
