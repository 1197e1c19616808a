Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports AcCoreConsole
Imports BrimeBex
Imports FENROTOR.AutoCAD.Attribute.Spreadsheet

''' <summary>
''' The plug-in started as a user starts it: the host's console netloads it and runs JTBBATCHPUBLISH on a drawing; the
''' form is then driven on the console's thread (Invoke through one of its controls) while the console pumps it.
''' </summary>
Public MustInherit Class PluginConsoleTest
    Implements IDisposable

    Protected Shared ReadOnly NetLoad As String = "(command ""._netload"" """ & GetType(frmDSTPublish).Assembly.Location & """)"
    Protected Output As StringWriter
    Protected console As Thread
    Protected f As frmDSTPublish

    ''' <summary>A new folder of this test run under the temp folder, removed when the run ends.</summary>
    Protected Shared Function NewFolder(name As String) As String
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim remove As EventHandler = Sub()
                                         Try
                                             Directory.Delete(root, True)
                                         Catch ex As IOException
                                         End Try
                                     End Sub
        AddHandler AppDomain.CurrentDomain.ProcessExit, remove
        AddHandler AppDomain.CurrentDomain.DomainUnload, remove
        Return Directory.CreateDirectory(Path.Combine(root, name)).FullName
    End Function

    ''' <summary>Loads the plug-in (its start-up activations refuse), then sets the state the passed activation checks leave.</summary>
    Protected Shared Sub LoadBehindTheChecks(drawing As String)
        Toolbox.Commons1.suppressedUI = True
        ' Mono's file dialog falls back to the desktop when the folder it remembers is gone, and shows a modal error
        ' (that no test can answer) in front of the dialog where the home has no Desktop folder.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        HostConsole.Run({"/i", drawing}, New StringReader(NetLoad), TextWriter.Null)
        For Each t In {GetType(AutoCAD_SheetSet.SheetSet), GetType(AutoCAD_Select.Commons), GetType(Plot)}
            t.GetField(If(t Is GetType(Plot), "_isActive", "IsActivated"), BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
        Next
        dgvAttributesSpreadsheet.DBPRO_LICENCED = True
        dgvAttributesSpreadsheet.be = True
        dgvAttributesSpreadsheet.TableLayoutDone = True
    End Sub

    ''' <summary>A generic node of sheet-set XML, in the names of 011's tables.</summary>
    Protected Shared Function G(name As String, value As String) As String
        Return "<NodeName_Generic AttributeName_Name=""" & name & """>" & value & "</NodeName_Generic>"
    End Function

    ''' <summary>Starts the console on the drawing with the plug-in's command and returns once the form is shown. A new
    ''' session remembers no form values, output folders or page-setup drawings.</summary>
    Protected Sub Start(drawing As String, Optional newSession As Boolean = True, Optional savedFormula As String = "")
        If newSession Then
            Dim s = GetType(frmDSTPublish).Assembly.GetType("BrimeBex.My.MySettings").GetProperty("Default").GetValue(Nothing)
            s.StartUpNewSession = True
            s.MainForm2Text = ""
            s.OutputFolders = ""
            s.SavedFormulas = savedFormula
            s.DrawingPathForPageSetup = ""
        End If
        Dim o As New StringWriter
        Output = o
        console = New Thread(Sub() HostConsole.Run({"/i", drawing}, New StringReader(NetLoad & vbLf & "JTBBATCHPUBLISH" & vbLf & "(getkword)"), o))
        console.SetApartmentState(ApartmentState.STA)
        console.Start()
        WaitFor(Function() o.ToString().Contains("(getkword)")) ' the next line runs once the command is done
        f = Application.OpenForms.OfType(Of frmDSTPublish)().Single(Function(x) x.Visible)
    End Sub

    ''' <summary>Waits until fn gives something other than Nothing or False; an error (e.g. a file still being written) counts as not yet.</summary>
    Protected Shared Function WaitFor(Of T)(fn As Func(Of T), Optional seconds As Integer = 30) As T
        For i = 1 To seconds * 10
            Try
                Dim r = fn()
                If r IsNot Nothing AndAlso Not r.Equals(False) Then Return r
            Catch ex As Exception
            End Try
            Thread.Sleep(100)
        Next
        Throw New TimeoutException()
    End Function

    ''' <summary>A control or private member of the form: property, field or method.</summary>
    Protected Function C(name As String, ParamArray args As Object()) As Object
        Const flags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Dim p = GetType(frmDSTPublish).GetProperty(name, flags)
        If p IsNot Nothing Then Return p.GetValue(f)
        Dim fi = GetType(frmDSTPublish).GetField(name, flags)
        If fi IsNot Nothing Then Return fi.GetValue(f)
        Return GetType(frmDSTPublish).GetMethod(name, flags).Invoke(f, args)
    End Function

    ''' <summary>A control of the form: calls through it run on the console's thread (under Mono the form's own Invoke
    ''' runs them on the calling thread).</summary>
    Protected Function Pump() As Control
        Return CType(C("cmdCancel"), Control)
    End Function

    Protected Sub UI(a As Action)
        Pump().Invoke(a)
    End Sub

    Protected Function UI(Of T)(fn As Func(Of T)) As T
        Return CType(Pump().Invoke(fn), T)
    End Function

    Protected Sub CloseForm()
        If f IsNot Nothing AndAlso Not f.IsDisposed Then UI(Sub() f.Close())
        If console IsNot Nothing Then console.Join(30000)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        CloseForm()
    End Sub
End Class
