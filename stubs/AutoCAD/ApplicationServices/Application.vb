' Stand-in for the CAD host's API (not the real program): the application (documents, system variables, dialogs, text window output).
Imports System.IO

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("accoreconsole")>

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The one application state; Autodesk.AutoCAD.ApplicationServices.Application.X reaches the same members.</summary>
    Public NotInheritable Class Application

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Friend Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"BACKGROUNDPLOT", 2S}, {"PDFSHX", 1S}, {"FILEDIA", 1S}, {"SECURELOAD", 1S},
            {"LOGFILEMODE", 0S}, {"LOGFILEPATH", Path.GetTempPath()}, {"LOGFILENAME", ""}}

        ''' <summary>Set by -PLOTSTAMP ON/OFF.</summary>
        Friend Shared PlotStampOn As Boolean

        Private Shared mOutput As TextWriter

        ''' <summary>The text window: the console's standard output.</summary>
        Friend Shared Property Output As TextWriter
            Get
                Return If(mOutput, Console.Out)
            End Get
            Set(value As TextWriter)
                mOutput = value
            End Set
        End Property

        ''' <summary>Writes to the text window and, while LOGFILEMODE is 1, appends to the LOGFILENAME file.</summary>
        Friend Shared Sub WriteText(text As String)
            Output.Write(text)
            Dim logFile = CStr(SystemVariables("LOGFILENAME"))
            If CShort(SystemVariables("LOGFILEMODE")) = 1 AndAlso logFile <> "" Then File.AppendAllText(logFile, text)
        End Sub

        ''' <summary>Nothing for an unknown name, as (getvar) gives nil. PSTYLEMODE follows the active drawing.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            If String.Equals(name, "PSTYLEMODE", StringComparison.OrdinalIgnoreCase) Then
                Dim doc = DocumentManager.MdiActiveDocument
                Return If(doc Is Nothing OrElse doc.Database.PlotStyleMode, 1S, 0S)
            End If
            Dim value As Object = Nothing
            SystemVariables.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>The value is converted to the variable's own type; an unknown or read-only name is refused.</summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            Dim old As Object = Nothing
            If Not SystemVariables.TryGetValue(name, old) OrElse String.Equals(name, "LOGFILENAME", StringComparison.OrdinalIgnoreCase) Then
                Throw New Runtime.Exception("eInvalidInput")
            End If
            SystemVariables(name) = Convert.ChangeType(value, old.GetType(), Globalization.CultureInfo.InvariantCulture)
        End Sub

        Friend Shared ReadOnly Property AcadApplication As New Interop.AcadApplication

        Friend Shared ReadOnly Property MainWindow As New Windows.Window

    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Application

    ''' <summary>
    ''' Autodesk.AutoCAD.ApplicationServices.Application is a namespace here, so that files importing both
    ''' ApplicationServices and ApplicationServices.Core see one Application; its members use Core.Application's state.
    ''' </summary>
    Public Module ApplicationMembers

        Public Function GetSystemVariable(name As String) As Object
            Return Core.Application.GetSystemVariable(name)
        End Function

        Public Sub SetSystemVariable(name As String, value As Object)
            Core.Application.SetSystemVariable(name, value)
        End Sub

        ''' <summary>The host's COM application object; its Path is the folder of accoreconsole.exe.</summary>
        Public ReadOnly Property AcadApplication As Object
            Get
                Return Core.Application.AcadApplication
            End Get
        End Property

        Public ReadOnly Property MainWindow As Windows.Window
            Get
                Return Core.Application.MainWindow
            End Get
        End Property

        Public Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return formToShow.ShowDialog()
        End Function

        ''' <summary>The console keeps pumping messages until the form is closed.</summary>
        Public Sub ShowModelessDialog(formToShow As System.Windows.Forms.Form)
            formToShow.Show()
        End Sub

    End Module

End Namespace

Namespace Autodesk.AutoCAD.Interop

    Public Class AcadApplication

        Friend Sub New()
        End Sub

        Public ReadOnly Property Path As String = IO.Path.GetDirectoryName(GetType(AcadApplication).Assembly.Location)

    End Class

End Namespace

Namespace Autodesk.AutoCAD.Windows

    ''' <summary>The host's main window; the console has none to bring forward.</summary>
    Public Class Window

        Friend Sub New()
        End Sub

        Public Sub Focus()
        End Sub

    End Class

End Namespace
