Imports Autodesk.AutoCAD.Runtime
Imports FENROTOR_World

''' <summary>
''' The plug-in's command and the members the form and clsRun call.
''' </summary>
Public Module md_Commands

    Const GroupName As String = "JTBWPLUGINS"

    ''' <summary>The foreground run waiting for its queued JTBBATCHPUBLISH (clsRun async mode).</summary>
    Public async_clsRun As clsRun

    ''' <summary>Opens the Batch Publish form modeless; cmdPublish hides and re-shows it.</summary>
    <CommandMethod(GroupName, "JTBBATCHPUBLISH", CommandFlags.Session)>
    Public Sub BatchPublish()
        ThisApplication.ShowModelessDialog(New frmDSTPublish)
    End Sub

    Public Function CheckValidFileName(filepath As String) As Boolean
        Return NorsaFen.md_Commands0.CheckValidFileName(filepath)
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
