' String table of the batch program (Localization.StringTable). Each member returns its own name, except
' where the project's own code fixes the value (comment names the line).
Namespace Localization

Public Module StringTable
    ' = "": compared as empty, BatchPublisher.vb:86,269,294
    Public ReadOnly Property GetString10 As String = ""
    Public ReadOnly Property GetString21 As String = "GetString21"
    Public ReadOnly Property GetString22 As String = "GetString22"
    Public ReadOnly Property GetString23 As String = "GetString23"
    Public ReadOnly Property GetString24 As String = "GetString24"
    Public ReadOnly Property GetString25 As String = "GetString25"
    Public ReadOnly Property GetString26 As String = "GetString26"
    ' = ".pdf": the merge target's extension, 010 frmDSTPublish.LoadAndCheckedSheets.vb:602 adds ".pdf" to pdfDestination
    Public ReadOnly Property GetString27 As String = ".pdf"
    Public ReadOnly Property GetString28 As String = "GetString28"
    Public ReadOnly Property GetString29 As String = "GetString29"
    Public ReadOnly Property GetString30 As String = "GetString30"
    Public ReadOnly Property GetString31 As String = "GetString31"
    Public ReadOnly Property GetString32 As String = "GetString32"
    Public ReadOnly Property GetString33 As String = "GetString33"
    Public ReadOnly Property GetString34 As String = "GetString34"
    Public ReadOnly Property GetString35 As String = "GetString35"
    Public ReadOnly Property GetString36 As String = "GetString36"
    Public ReadOnly Property GetString37 As String = "GetString37"
    Public ReadOnly Property GetString38 As String = "GetString38"
    Public ReadOnly Property GetString39 As String = "GetString39"
    Public ReadOnly Property GetString40 As String = "GetString40"
    Public ReadOnly Property GetString41 As String = "GetString41"
    Public ReadOnly Property GetString42 As String = "GetString42"
    Public ReadOnly Property GetString43 As String = "GetString43"
    Public ReadOnly Property GetString44 As String = "GetString44"
    Public ReadOnly Property GetString45 As String = "GetString45"
    Public ReadOnly Property GetString46 As String = "GetString46"
    Public ReadOnly Property GetString47 As String = "GetString47"
    Public ReadOnly Property GetString48 As String = "GetString48"
    Public ReadOnly Property GetString49 As String = "GetString49"
    Public ReadOnly Property GetString50 As String = "GetString50"
    ' = "FENROTOR Batch Publish 0.dll": the netloaded engine, 010 clsRun2.vb:105
    Public ReadOnly Property GetString51 As String = "FENROTOR Batch Publish 0.dll"
    ' = "\": backslash swapped for a slash in the LISP string, 010 clsRun2.vb:108
    Public ReadOnly Property GetString52 As String = "\"
    ' = "/": 010 clsRun2.vb:108
    Public ReadOnly Property GetString53 As String = "/"
    ' = "secureload 0" & vbCrLf: first script line, 010 clsRun2.vb:110
    Public ReadOnly Property GetString54 As String = "secureload 0" & vbCrLf
    ' = "logfileon" & vbCrLf: 010 clsRun2.vb:111
    Public ReadOnly Property GetString55 As String = "logfileon" & vbCrLf
    ' = "-PLOTSTAMP ON " & vbCrLf: the command 010 frmDSTPublish.Publish.vb:544 sends to the command line
    Public ReadOnly Property GetString56 As String = "-PLOTSTAMP ON " & vbCrLf
    ' = "-PLOTSTAMP OFF " & vbCrLf: 010 frmDSTPublish.Publish.vb:546
    Public ReadOnly Property GetString57 As String = "-PLOTSTAMP OFF " & vbCrLf
    ' = "PDFSHX 1" & vbCrLf: the system variable and value of 010 frmDSTPublish.Publish.vb:615, as a script line like clsRun2.vb:110
    Public ReadOnly Property GetString58 As String = "PDFSHX 1" & vbCrLf
    ' = "PDFSHX 0" & vbCrLf: 010 frmDSTPublish.Publish.vb:617
    Public ReadOnly Property GetString59 As String = "PDFSHX 0" & vbCrLf
    ' = "(command ""._netload"" ""{0}"")": 010 clsRun2.vb:112
    Public ReadOnly Property GetString60 As String = "(command ""._netload"" ""{0}"")"
    ' = vbCrLf: the script's line end, 010 clsRun2.vb:112
    Public ReadOnly Property GetString61 As String = vbCrLf
    ' = "accoreJTBBATCHPUBLISH" & vbCrLf & "(getkword)" & vbCrLf: the engine's command, 003 md_Commands.vb:17, then the last line of 010 clsRun2.vb:114
    Public ReadOnly Property GetString62 As String = "accoreJTBBATCHPUBLISH" & vbCrLf & "(getkword)" & vbCrLf
    ' = "script.scr": 010 clsRun2.vb:116
    Public ReadOnly Property GetString63 As String = "script.scr"
    ' = "/i ""{0}"" /s ""{1}""": the console's arguments, 010 clsRun2.vb:119
    Public ReadOnly Property GetString64 As String = "/i ""{0}"" /s ""{1}"""
    Public ReadOnly Property GetString65 As String = "GetString65"
    Public ReadOnly Property GetString66 As String = "GetString66"
    ' = ", ": separator in an assembly's full name (args.Name), AssemblyResolver.vb:40
    Public ReadOnly Property GetString67 As String = ", "
    Public ReadOnly Property GetString68 As String = "GetString68"
    Public ReadOnly Property GetString69 As String = "GetString69"
    ' = ".dll": file name of a built assembly on disk, as 010 clsRun2.vb:105 names the engine
    Public ReadOnly Property GetString70 As String = ".dll"
    Public ReadOnly Property GetString71 As String = "GetString71"
    Public ReadOnly Property GetString72 As String = "GetString72"
    Public ReadOnly Property GetString73 As String = "GetString73"
    Public ReadOnly Property GetString74 As String = "GetString74"
    Public ReadOnly Property GetString75 As String = "GetString75"
    Public ReadOnly Property GetString76 As String = "GetString76"
End Module

End Namespace
