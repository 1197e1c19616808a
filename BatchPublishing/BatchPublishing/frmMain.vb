Imports ObraNia

Namespace BatchPublishing
''' <summary>
''' The program's window: shows the console's output while the batch runs and closes when it is done.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend WithEvents txConsole As TextBox

    Public Sub New()
        txConsole = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
            .ScrollBars = ScrollBars.Both, .WordWrap = False}
        Controls.Add(txConsole)
        ClientSize = New Drawing.Size(720, 420)
        Text = My.Application.Info.ProductName
    End Sub

    ''' <summary>
    ''' Shown fires after the window is first displayed, so the batch starts with the console
    ''' already visible.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Patch runs before BatchPublisher is created, so its changes are in place when the batch
        ' code runs.
        LoadSharedDlls.Patch(AppDomain.CurrentDomain, Reflection.Assembly.GetExecutingAssembly())
        Dim batch As New BatchPublisher With {.MainForm = Me}
        batch.RunBatch()
    End Sub
End Class
End Namespace

Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The application framework uses this form as its startup window.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            MainForm = New BatchPublishing.frmMain
        End Sub
    End Class
End Namespace
