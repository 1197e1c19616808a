' Holds one drawing's publish job and its results, passed to and from the console run as JSON. The
' add-in fills the input fields and saves the object with Save2File. The console side writes the
' same file back with done, errMsg, sheets and the log path, and FromFile reads them. Shared
' helpers give the common app folder, locate accoreconsole through the registry, and wrap
' Newtonsoft serialization, turning failures into exceptions with a short message prefix.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Newtonsoft.Json

Public Class clsRun2Core
    Public PageSetupDrawing As String
    Public PageSetup As String
    Public AltPlotter As String
    Public AltPlotStyle As String
    Public AltPaperSize As String
    Public errMsg_PageSetup As String

    Public drawingpath As String
    Public lispfilepath As String

    ''' <summary>
    ''' Filled by the console run; clsRun2 replaces its own list with the returned one.
    ''' </summary>
    Public sheets As List(Of plotSheet)

    Public accoreconsole As String
    Public PDFSHX As Boolean
    Public PlotStamp As Boolean

    Public errMsg As String
    ''' <summary>
    ''' clsRun2 reads this from the returned copy and treats False as no result.
    ''' </summary>
    Public done As Boolean
    Public textwindows_logfilepath As String
    Public textwindows_logs As String

    Public Shared externalappname = "FENROTOR Batch Publish 0 EXE.Core.exe"
    Public Shared inputjsonfilepath = "input.json"
    Public Shared inputjson_all_filepath = "backgroundprocess.json"
    Public Shared outputjson_all_filepath = "results.json"

    ''' <summary>
    ''' Builds Public Documents\FENROTOR Apps\FENROTOR Batch Publish and creates it on first call,
    ''' so callers can write into it at once.
    ''' </summary>
    Shared Function GetAppFolderPath() As String
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "FENROTOR Apps", "FENROTOR Batch Publish")
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Same registry search as clsRun2.accoreconsoleFilePath: R## release keys are tried in reverse
    ''' listed order, and the first ACAD subkey with an AcadLocation wins.
    ''' </summary>
    Shared Function accoreconsoleFilePath() As String
        Dim acadsubkey As Microsoft.Win32.RegistryKey =
            Microsoft.Win32.Registry.LocalMachine.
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

#Region "json needed"
    Public Shared Sub JsonSerialize_ToFile(_Object As Object, T As Type,
             datapath As String, Optional formatting As Formatting = Formatting.Indented)
        ' When no type is given, the object's runtime type is used, so a Nothing object throws
        ' here, outside the Try.
        If T Is Nothing Then
            T = _Object.GetType()
        End If

        Try
            Dim folderpath = IO.Path.GetDirectoryName(datapath)
            ' The target folder is created if absent, so a path under a new folder can still be
            ' written.
            If Not IO.Directory.Exists(folderpath) Then IO.Directory.CreateDirectory(folderpath)

            ' append:=False overwrites earlier content, which lets input.json be reused for each
            ' drawing.
            Dim sw As StreamWriter = New StreamWriter(datapath, append:=False)
            Dim ser As JsonSerializer = New JsonSerializer()
            Using (sw)
                ser.Formatting = formatting
                ser.Serialize(sw, _Object, T)
            End Using
        Catch ex As Exception
            Throw New Exception("Can't serialize object to file: " & ex.Message)
        End Try

    End Sub

    Public Shared Function JsonSerialize_ToString(_Object As Object, T As Type, Optional formatting As Formatting = Formatting.Indented) As String
        If T Is Nothing Then
            T = _Object.GetType()
        End If

        Dim s As String

        Try
            Dim sw As StringWriter = New StringWriter()
            Dim ser As JsonSerializer = New JsonSerializer()
            ser.Formatting = formatting
            Using (sw)
                ser.Serialize(sw, _Object, T)
            End Using

            s = sw.ToString()
        Catch ex As Exception
            Throw New Exception("Can't serialize object to string: " & ex.Message)
        End Try

        Return s
    End Function

    ''' <summary>
    ''' Returns Object. When both sources are given datapath wins, and Nothing comes back when
    ''' neither is given.
    ''' </summary>
    Public Shared Function JsonSerialize_New(T As Type, Optional datapath As String = Nothing, Optional FromString As String = Nothing)
        Dim ser = New JsonSerializer()

        If datapath IsNot Nothing Then
            ' The reader is opened before the Try, so a missing file raises its own exception
            ' without the prefix.
            Dim sr As StreamReader = New StreamReader(datapath)

            Try
                Using (sr)
                    Return ser.Deserialize(sr, T)
                End Using
            Catch ex As Exception
                Throw New Exception("Can't deserialize from file: " & ex.Message)
            End Try
        ElseIf FromString IsNot Nothing Then
            Dim sr As StringReader = New StringReader(FromString)

            Try
                Using (sr)
                    Return ser.Deserialize(sr, T)
                End Using
            Catch ex As Exception
                Throw New Exception("Can't deserialize from text: " & ex.Message)
            End Try
        End If

        Return Nothing
    End Function

    Sub Save2File(filepath As String)
        clsRun2Core.JsonSerialize_ToFile(Me, GetType(clsRun2Core), filepath)
    End Sub


    Public Shared Function FromFile(filepath As String)
        ' Newtonsoft gives Nothing for an empty file, so callers may receive Nothing here.
        Return CType(clsRun2Core.JsonSerialize_New(GetType(clsRun2Core), filepath), clsRun2Core)
    End Function

#End Region

End Class
