' Runs a batch of drawings through AutoCAD's console engine one at a time. For each clsRun2Core in
' Drawings, Run writes the item to a shared input.json, starts accoreconsole on the drawing with a
' generated script, and waits. It then reads the rewritten json back onto the item. Drawings must
' be set before Run is called, and RunEnds writes the whole list to results.json even after a
' cancel.
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Microsoft.Win32

Public Class clsRun2
    Public Drawings As List(Of clsRun2Core)

    Public Sub New()


    End Sub

    Sub RunStarts()
        Toolbox.MessageBoxX.CloseProgressBar()
        ' The maximum is twice the drawing count because Run steps the bar before and after each
        ' drawing, so 3 drawings give 6 steps.
        Toolbox.MessageBoxX.StartProgressionBarX(
       StartUp_Class_1.ThisAssemblyInfo().ProductName, "", Drawings.Count * 2, -1, -1, Nothing
        )
        Toolbox.MessageBoxX.mProgBar.DisplayForm.StartPosition = FormStartPosition.CenterScreen

    End Sub

    Sub RunEnds()
        Dim fp As String = IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.outputjson_all_filepath)
        clsRun2Core.JsonSerialize_ToFile(Drawings, GetType(List(Of clsRun2Core)), fp, Formatting.Indented)
        Toolbox.MessageBoxX.CloseProgressBar()
    End Sub

    Sub Run()
        RunStarts()
        Dim accoreconsole As String = accoreconsoleFilePath()

        For Each item In Drawings

            ' Cancel is checked only between drawings; this item and all later ones are skipped,
            ' yet the jump still reaches RunEnds so the results are saved.
            If Toolbox.MessageBoxX.mProgBar.CancelClicked Then
                item.errMsg = "*CANCEL*"
                GoTo quit
            End If

            Toolbox.MessageBoxX.NextStepForward(1, item.drawingpath)
            Dim fp As String = IO.Path.Combine(clsRun2Core.GetAppFolderPath(), clsRun2Core.inputjsonfilepath)
            ' Every drawing reuses this one file, so the runs must stay strictly sequential.
            item.Save2File(fp)


            Try
                ' Run accoreconsole and wait for it to complete.
                pRunDwg(item.drawingpath, accoreconsole)

                ' When script is done, accoreconsole will update the json file.
                ' Get the results from the json file.
                Dim result As clsRun2Core = clsRun2Core.FromFile(fp)

                ' No errors due to json file problems
                If result.done Then
                    ' Get the error from the drawing script processing.
                    item.errMsg = result.errMsg

                    item.sheets = result.sheets

                    Dim fp_logs As String = result.textwindows_logfilepath
                    If File.Exists(fp_logs) Then
                        item.textwindows_logs = File.ReadAllText(fp_logs)
                    Else
                        item.textwindows_logs = "File doesn't exist."
                    End If
                Else
                    item.errMsg = "UNEXPECTED ERROR: no result from accoreconsole."
                End If

            Catch ex As Exception
                ' Any failure is stored on the item and the loop moves on. This includes an empty
                ' json, where FromFile yields Nothing and reading done throws.
                item.errMsg = "UNEXPECTED ERROR: " & ex.Message
            End Try

            Toolbox.MessageBoxX.NextStepForward(1, item.drawingpath)
        Next
quit:
        RunEnds()

    End Sub

    Private Sub pRunDwg(ByVal dwgpath As String, ByVal accorepath As String)
        Dim psi As New ProcessStartInfo(accorepath, "")
        psi.UseShellExecute = False
        psi.WindowStyle = ProcessWindowStyle.Normal

        Dim s As String

        Dim appfile = ""
        ' *** Remember the command has to be FULLY QUALIFIED with correct version
        appfile = StartUp_Class_1.ThisAssemblyInfo().DirectoryPath
        appfile = IO.Path.Combine(appfile, "FENROTOR Batch Publish 0.dll")
        ' AutoLISP strings treat backslash as an escape, so the netload path uses forward slashes.
        appfile = Replace(appfile, "\", "/")

        ' Secure loading is switched off so the add-in DLL can be netloaded before its batch
        ' command runs.
        s = "secureload 0" & vbCrLf
        s += "logfileon" & vbCrLf
        s = s & String.Format("(command ""._netload"" ""{0}"")", appfile) & vbCrLf
        s += "accoreJTBBATCHPUBLISH" & vbCrLf
        s += "(getkword)" & vbCrLf

        Dim fp = IO.Path.Combine(clsRun2Core.GetAppFolderPath(), "script.scr")
        IO.File.WriteAllText(fp, s)
        ' /i opens the drawing and /s runs the script; the quotes keep paths with spaces intact.
        psi.Arguments = String.Format("/i ""{0}"" /s ""{1}""", dwgpath, fp)


        Try
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
            End Using
        Catch ex As Exception
            Throw New Exception("Can't run accoreconsole: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Looks through the HKLM AutoCAD release keys that match R plus two digits, in reverse listed
    ''' order. It returns accoreconsole.exe under the first ACAD product subkey with a non-empty
    ''' AcadLocation, or Nothing if none qualifies.
    ''' </summary>
    Public Shared Function accoreconsoleFilePath() As String
        Dim acadsubkey As RegistryKey = _
                Registry.LocalMachine.
                OpenSubKey("SOFTWARE\Autodesk\AutoCAD")

        For Each rel As String In acadsubkey.GetSubKeyNames().Reverse()
            If rel Like "R##*" Then
                Dim subkey = acadsubkey.OpenSubKey(rel)

                For Each varia As String In subkey.GetSubKeyNames()
                    If varia.StartsWith("ACAD") Then

                        Dim s As String = subkey.OpenSubKey(varia).GetValue("AcadLocation")
                        If s <> "" Then
                            s = IO.Path.Combine(s, "accoreconsole.exe")
                            Return s
                        End If
                    End If
                Next
            End If
        Next

        Return Nothing

    End Function

End Class
