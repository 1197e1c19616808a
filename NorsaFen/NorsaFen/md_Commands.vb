' Registers the session-context batch-publish command. The command loads the job from the common
' app folder, activates the helper libraries, runs the job and writes it back with its results.
' CheckValidFileName serves the per-sheet plotting code.
Imports System.IO
Imports Autodesk.AutoCAD.Runtime
Imports BrimeBex
Imports Resources

Namespace NorsaFen

Public Class md_Commands

    Const GroupName As String = "JTBWPLUGINS"


    ''' <summary>
    ''' CommandFlags.Session runs the command in application context, which is why plotting locks
    ''' the document.
    ''' </summary>
    <CommandMethod(GroupName, "accoreJTBBATCHPUBLISH", CommandFlags.Session)>
    Public Shared Sub PublishDST()
        Dim appfolder = clsRun2Core.GetAppFolderPath()

        Dim inputdata As String = clsRun2Core.inputjsonfilepath

        inputdata = System.IO.Path.Combine(appfolder, inputdata)

        ActivateLibraries()

        Dim jp = CType(clsRun2Core.FromFile(inputdata), clsRun2Core)
        jp.Run()
        ' Overwrites the input file, so done, errMsg and each sheet's logs and outputresult end up
        ' there.
        jp.Save2File(inputdata)
    End Sub

    Private Shared Sub ActivateLibraries()
        BrimeBex.Commons1.Activate(StringTable.GetString35())
        BrimeBex.Commons2.Activate(StringTable.GetString35())
        Toolbox.Commons1.Activate(StringTable.GetString35())
        BrimeBex.Plot.Activate(StringTable.GetString35())
    End Sub

    ''' <summary>
    ''' Returns True when a FileInfo can be built from the path; the file need not exist. Each
    ''' failure prints its message to the editor, if there is one.
    ''' </summary>
    Public Shared Function CheckValidFileName(filepath As String) As Boolean
        Dim fileInfo As FileInfo = Nothing
        Try
            fileInfo = New FileInfo(filepath)
        Catch e1 As ArgumentException
            If BrimeBex.Commons1.ThisEditor() IsNot Nothing Then BrimeBex.Commons1.ThisEditor().WriteMessage(StringTable.GetString36() & e1.Message)
        Catch e2 As IO.PathTooLongException
            If BrimeBex.Commons1.ThisEditor() IsNot Nothing Then BrimeBex.Commons1.ThisEditor().WriteMessage(StringTable.GetString36() & e2.Message)
        Catch e3 As NotSupportedException
            If BrimeBex.Commons1.ThisEditor() IsNot Nothing Then BrimeBex.Commons1.ThisEditor().WriteMessage(StringTable.GetString36() & e3.Message)
        Catch ex As System.Exception
            If BrimeBex.Commons1.ThisEditor() IsNot Nothing Then BrimeBex.Commons1.ThisEditor().WriteMessage(StringTable.GetString36() & ex.Message)
        End Try
        Return fileInfo IsNot Nothing
    End Function

End Class

End Namespace
