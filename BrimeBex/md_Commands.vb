Imports Autodesk.AutoCAD.Runtime
Imports FENROTOR_World

''' <summary>
''' The plug-in's command and the members the form and clsRun call.
''' </summary>
Public Module md_Commands

    Const GroupName As String = "JTBWPLUGINS"

    ''' <summary>The foreground run waiting for its queued JTBBATCHPUBLISH (clsRun async mode).</summary>
    Public async_clsRun As clsRun

    ''' <summary>
    ''' Opens the Batch Publish form modeless; cmdPublish hides and re-shows it. While an async run is
    ''' set, each call takes its next step; the last ends the run and re-shows the hidden form.
    ''' </summary>
    <CommandMethod(GroupName, "JTBBATCHPUBLISH", CommandFlags.Session)>
    Public Sub BatchPublish()
        If async_clsRun Is Nothing Then
            ThisApplication.ShowModelessDialog(New frmDSTPublish)
        ElseIf async_clsRun.async_done = False Then
            async_clsRun.RunDwgNext()
        Else
            async_clsRun.RunEnds()
            If Commons1.suppressedUI = False Then async_clsRun.mLogs.Show(ThisAssemblyInfo.ProductName & " Logs", False)
            Application.OpenForms.OfType(Of frmDSTPublish)().FirstOrDefault()?.Show()
            async_clsRun = Nothing
        End If
    End Sub

    Public Function CheckValidFileName(filepath As String) As Boolean
        Return NorsaFen.md_Commands.CheckValidFileName(filepath)
    End Function

    Public Sub MessageBoxShow(msg As String)
        Toolbox.MessageBoxX.Show(msg)
    End Sub

End Module

Partial Friend Class StartUp_Class_1
    Public Shared ReadOnly Property PELREDEX_License As License
        Get
            Return JTBW_License
        End Get
    End Property
End Class
