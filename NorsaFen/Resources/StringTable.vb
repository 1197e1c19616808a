' String table of the publishing engine (Resources.StringTable). Each member returns its own name, except
' where the project's own code fixes the value (comment names the line).
Namespace Resources

Public Module StringTable

    ' = "FENROTOR Batch Publish 0 EXE.Core.exe": 010 clsRun2Core.vb:36
    Public ReadOnly Property GetString0 As String = "FENROTOR Batch Publish 0 EXE.Core.exe"
    ' = "input.json": 010 clsRun2Core.vb:37
    Public ReadOnly Property GetString1 As String = "input.json"
    ' = "backgroundprocess.json": 010 clsRun2Core.vb:38
    Public ReadOnly Property GetString2 As String = "backgroundprocess.json"
    ' = "results.json": 010 clsRun2Core.vb:39
    Public ReadOnly Property GetString3 As String = "results.json"
    Public ReadOnly Property GetString4 As String = "GetString4"
    ' = "": compared as empty, clsRun2Core.vb:75,117,172
    Public ReadOnly Property GetString5 As String = ""
    ' = "\" and "/": the swap of 010 clsRun.vb:60, before the path goes into a LISP string
    Public ReadOnly Property GetString6 As String = "\"
    Public ReadOnly Property GetString7 As String = "/"
    ' = the load line of 010 clsRun.vb:190, {0} for the path
    Public ReadOnly Property GetString8 As String = "(load ""{0}"") "
    ' = "accoreJTBBATCHPUBLISH ": the engine's command, md_Commands.vb:17, with the space that ends a queued command, 010 clsRun.vb:168
    Public ReadOnly Property GetString9 As String = "accoreJTBBATCHPUBLISH "
    Public ReadOnly Property GetString10 As String = "GetString10"
    Public ReadOnly Property GetString11 As String = "GetString11"
    Public ReadOnly Property GetString12 As String = "GetString12"
    Public ReadOnly Property GetString13 As String = "GetString13"
    Public ReadOnly Property GetString14 As String = "GetString14"
    Public ReadOnly Property GetString15 As String = "GetString15"
    Public ReadOnly Property GetString16 As String = "GetString16"
    Public ReadOnly Property GetString17 As String = "GetString17"
    Public ReadOnly Property GetString18 As String = "GetString18"
    Public ReadOnly Property GetString19 As String = "GetString19"
    Public ReadOnly Property GetString20 As String = "GetString20"
    Public ReadOnly Property GetString21 As String = "GetString21"
    Public ReadOnly Property GetString22 As String = "GetString22"
    Public ReadOnly Property GetString23 As String = "GetString23"
    ' = "FENROTOR Apps": 010 clsRun2Core.vb:46
    Public ReadOnly Property GetString24 As String = "FENROTOR Apps"
    ' = "FENROTOR Batch Publish": 010 clsRun2Core.vb:46
    Public ReadOnly Property GetString25 As String = "FENROTOR Batch Publish"
    Public ReadOnly Property GetString26 As String = "GetString26"
    Public ReadOnly Property GetString27 As String = "GetString27"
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
    ' = ", ": separator in an assembly's full name (args.Name), AssemblyResolver.vb:45
    Public ReadOnly Property GetString39 As String = ", "
    Public ReadOnly Property GetString40 As String = "GetString40"
    Public ReadOnly Property GetString41 As String = "GetString41"
    ' = ".dll": file name of a built assembly on disk, as 010 clsRun2.vb:105 names this one
    Public ReadOnly Property GetString42 As String = ".dll"
    Public ReadOnly Property GetString43 As String = "GetString43"
    Public ReadOnly Property GetString44 As String = "GetString44"
    Public ReadOnly Property GetString45 As String = "GetString45"
    Public ReadOnly Property GetString46 As String = "GetString46"
    Public ReadOnly Property GetString47 As String = "GetString47"
    Public ReadOnly Property GetString48 As String = "GetString48"

End Module

End Namespace
