' Stand-in for the CAD host's console program accoreconsole.exe (not the real program): opens a drawing, loads plug-ins, runs script or standard-input lines.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace AcCoreConsole

    ''' <summary>
    ''' accoreconsole.exe /i &lt;drawing&gt; /s &lt;script&gt;; without /s the lines come from standard input.
    ''' Run is the same console in-process. Loaded plug-ins and their commands stay registered for the process.
    ''' </summary>
    Public NotInheritable Class HostConsole

        ''' <summary>
        ''' Run opens one drawing. Pump then feeds script or standard-input lines through a
        ''' background reader into mLines, Tokenize splits them into Items, and RunItem runs each
        ''' item as a command or a one-level LISP call. Commands that prompt read from the same
        ''' Items and lines through NextArg. NetLoad fills Commands and LispFunctions from plug-in
        ''' attributes and keeps each started IExtensionApplication in Apps until Main calls
        ''' Terminate. The real console runs the host's whole command set and AutoLISP, but here
        ''' only the five built-in commands, system variables and registered methods are known.
        ''' </summary>
        Private Shared ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly LispFunctions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Loaded As New List(Of Assembly)
        Private Shared ReadOnly Apps As New List(Of IExtensionApplication)
        ''' <summary>Command-line items waiting to run: the rest of the current line and queued strings.</summary>
        Private Shared ReadOnly Items As New LinkedList(Of String)
        Private Shared mLines As BlockingCollection(Of String)

        Private Sub New()
        End Sub

        <STAThread>
        Public Shared Function Main(args As String()) As Integer
            ' Redirected output is UTF-16, as the real console writes it.
            Dim output = Console.Out
            If Console.IsOutputRedirected Then output = New StreamWriter(Console.OpenStandardOutput(), New UnicodeEncoding(False, False)) With {.AutoFlush = True}
            Dim code = Run(args, Console.In, output)
            For Each app In Apps
                Try
                    app.Terminate()
                Catch
                End Try
            Next
            output.Flush()
            Return code
        End Function

        ''' <summary>Runs the console as a user runs it: /i opens the drawing, /s names the script, else lines come from input.</summary>
        Public Shared Function Run(args As String(), input As TextReader, output As TextWriter) As Integer
            Dim drawing As String = Nothing, script As String = Nothing
            For i = 0 To args.Length - 2
                If String.Equals(args(i), "/i", StringComparison.OrdinalIgnoreCase) Then drawing = args(i + 1)
                If String.Equals(args(i), "/s", StringComparison.OrdinalIgnoreCase) Then script = args(i + 1)
            Next
            Acad.Output = TextWriter.Synchronized(output)
            Items.Clear()
            Acad.DocumentManager.Pending.Clear()
            Try
                Dim doc As Document
                If drawing IsNot Nothing Then
                    doc = Acad.DocumentManager.Open(drawing, False)
                Else
                    doc = Acad.DocumentManager.Add(New Document(New Database(True, False), "Drawing1.dwg", False))
                End If
                Acad.SystemVariables("LOGFILENAME") = Path.Combine(CStr(Acad.GetSystemVariable("LOGFILEPATH")), Path.GetFileNameWithoutExtension(doc.Name) & "_" & Date.Now.ToString("yyyyMMddHHmmssfff") & ".log")
                If script IsNot Nothing Then input = New StringReader(File.ReadAllText(script))
                Pump(input)
                Return 0
            Catch ex As System.Exception
                Acad.WriteText(ex.Message & vbCrLf)
                Return 1
            Finally
                For Each d In Acad.DocumentManager.ToList()
                    d.CloseAndDiscard()
                Next
                Acad.SystemVariables("LOGFILEMODE") = 0S
                Acad.Output.Flush()
                Acad.Output = Nothing
            End Try
        End Function

        ''' <summary>Runs items and lines until the input ends and no form is left open.</summary>
        Private Shared Sub Pump(input As TextReader)
            Dim lines As New BlockingCollection(Of String)
            mLines = lines
            Dim reader As New Threading.Thread(
                Sub()
                    Dim line = input.ReadLine()
                    Do While line IsNot Nothing
                        lines.Add(line)
                        line = input.ReadLine()
                    Loop
                    lines.CompleteAdding()
                End Sub) With {.IsBackground = True}
            reader.Start()
            Do
                Dim line As String = Nothing
                TakePending() ' queued strings run after the current command, before the rest of the input
                If Items.Count > 0 Then
                    RunItem(TakeItem())
                ElseIf lines.TryTake(line, 10) Then
                    AddItems(line)
                ElseIf lines.IsCompleted Then
                    If Not AnyFormShown() Then Exit Do
                    Threading.Thread.Sleep(10)
                End If
                If System.Windows.Forms.Application.OpenForms.Count > 0 Then System.Windows.Forms.Application.DoEvents()
            Loop
        End Sub

        Private Shared Function AnyFormShown() As Boolean
            Return System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Visible)
        End Function

        ''' <summary>Splits command-line text into items: words, "quoted words" and whole (LISP expressions).</summary>
        Private Shared Function Tokenize(text As String) As List(Of String)
            Dim result As New List(Of String), sb As New StringBuilder, depth = 0, inString = False
            Dim i = 0
            Do While i < text.Length
                Dim c = text(i)
                If inString Then
                    sb.Append(c)
                    If c = "\"c AndAlso depth > 0 AndAlso i + 1 < text.Length Then
                        i += 1
                        sb.Append(text(i))
                    ElseIf c = """"c Then
                        inString = False
                    End If
                ElseIf depth = 0 AndAlso (Char.IsWhiteSpace(c) OrElse c = "("c) Then
                    If sb.Length > 0 Then result.Add(sb.ToString())
                    sb.Clear()
                    If c = "("c Then
                        sb.Append(c)
                        depth = 1
                    End If
                Else
                    sb.Append(c)
                    If c = """"c Then inString = True
                    If c = "("c Then depth += 1
                    If c = ")"c AndAlso depth > 0 Then
                        depth -= 1
                        If depth = 0 Then
                            result.Add(sb.ToString())
                            sb.Clear()
                        End If
                    End If
                End If
                i += 1
            Loop
            If sb.Length > 0 Then result.Add(sb.ToString())
            Return result
        End Function

        Private Shared Sub AddItems(text As String, Optional first As Boolean = False)
            Dim tokens = Tokenize(text)
            If first Then
                For i = tokens.Count - 1 To 0 Step -1
                    Items.AddFirst(tokens(i))
                Next
            Else
                For Each t In tokens
                    Items.AddLast(t)
                Next
            End If
        End Sub

        Private Shared Function TakeItem() As String
            If Items.Count = 0 Then Return Nothing
            Dim item = Items.First.Value
            Items.RemoveFirst()
            Return item
        End Function

        ''' <summary>
        ''' A command's input: the next item, else the next input line (shown with its prompt; whole, spaces included,
        ''' for a file name); Nothing at the end.
        ''' </summary>
        Private Shared Function NextArg(prompt As String, Optional wholeLine As Boolean = False) As String
            If Items.Count = 0 AndAlso mLines IsNot Nothing Then
                Acad.WriteText(prompt)
                Dim line As String = Nothing
                mLines.TryTake(line, Threading.Timeout.Infinite)
                Acad.WriteText(line & vbCrLf)
                If wholeLine Then Return Unquote(line)
                If line IsNot Nothing Then AddItems(line)
            End If
            Return Unquote(TakeItem())
        End Function

        Private Shared Function Unquote(s As String) As String
            If s IsNot Nothing AndAlso s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then Return s.Substring(1, s.Length - 2)
            Return s
        End Function

        ''' <summary>Runs one item: a command name or a LISP call, whose result is printed.</summary>
        Private Shared Sub RunItem(item As String)
            Acad.WriteText("Command: " & item & vbCrLf)
            Try
                If item.StartsWith("(") Then
                    Acad.WriteText(ToLisp(EvalLisp(item)) & vbCrLf)
                Else
                    RunCommand(item)
                End If
            Catch ex As LispError
                Acad.WriteText("; error: " & ex.Message & vbCrLf)
            Catch ex As System.Exception
                Acad.WriteText("; error: " & ex.ToString() & vbCrLf)
            End Try
        End Sub

        ''' <summary>Puts the strings queued by SendStringToExecute before the rest of the input.</summary>
        Private Shared Sub TakePending()
            Dim queued As New StringBuilder
            Do While Acad.DocumentManager.Pending.Count > 0
                queued.Append(Acad.DocumentManager.Pending.Dequeue()).Append(vbLf)
            Loop
            AddItems(queued.ToString(), True)
        End Sub

        Private Shared Sub RunCommand(item As String)
            Dim name = item.TrimStart("."c, "_"c, "'"c)
            Dim method As MethodInfo = Nothing
            Select Case name.ToUpperInvariant()
                Case "NETLOAD"
                    NetLoad(NextArg("Assembly file name: ", True))
                Case "LOGFILEON"
                    Acad.SetSystemVariable("LOGFILEMODE", 1)
                Case "PLOTSTAMP"
                    Acad.WriteText("Plot stamp: " & If(Acad.PlotStampOn, "ON", "OFF") & vbCrLf)
                Case "-PLOTSTAMP"
                    ' Only ON and OFF are understood here. AutoCAD's -PLOTSTAMP also offers
                    ' options for the stamp's fields, location, text properties and log file.
                    Dim opt = NextArg("Enter an option [ON/OFF]: ")
                    If String.Equals(opt, "ON", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(opt, "OFF", StringComparison.OrdinalIgnoreCase) Then
                        Acad.PlotStampOn = String.Equals(opt, "ON", StringComparison.OrdinalIgnoreCase)
                    Else
                        Acad.WriteText("Invalid option keyword." & vbCrLf)
                    End If
                Case "QSAVE"
                    Dim doc = Acad.DocumentManager.MdiActiveDocument
                    ' The drawing is written to its current name even if it was never saved, such
                    ' as the Drawing1.dwg of a run without /i. AutoCAD's QSAVE asks for a file
                    ' name in that case.
                    doc.Database.SaveAs(doc.Name)
                Case Else
                    If Commands.TryGetValue(name, method) Then
                        Invoke(method, {})
                    ElseIf Acad.GetSystemVariable(name) IsNot Nothing Then
                        SetVar(name, NextArg("Enter new value for " & name.ToUpperInvariant() & " <" & CStr(Acad.GetSystemVariable(name)) & ">: "))
                    Else
                        Acad.WriteText("Unknown command """ & name.ToUpperInvariant() & """.  Press F1 for help." & vbCrLf)
                    End If
            End Select
        End Sub

        Private Shared Sub SetVar(name As String, value As Object)
            Try
                Acad.SetSystemVariable(name, value)
            Catch ex As System.Exception
                Throw New LispError("variable setting rejected: " & name & " " & Convert.ToString(value))
            End Try
        End Sub

        ''' <summary>Loads the plug-in (or takes it when already loaded), calls its IExtensionApplication.Initialize and registers its commands and LISP functions.</summary>
        Private Shared Sub NetLoad(fileName As String)
            Dim asm As Assembly
            Try
                Dim full = Path.GetFullPath(fileName)
                Dim identity = AssemblyName.GetAssemblyName(full).FullName
                asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.FullName = identity)
                If asm Is Nothing Then asm = Assembly.LoadFrom(full)
            Catch ex As System.Exception
                Acad.WriteText("Cannot load assembly. Error details: " & ex.Message & vbCrLf)
                Return
            End Try
            If Loaded.Contains(asm) Then Return
            Loaded.Add(asm)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t In types.Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x) AndAlso x.IsClass AndAlso Not x.IsAbstract)
                Try
                    Dim app = CType(Activator.CreateInstance(t), IExtensionApplication)
                    Apps.Add(app)
                    app.Initialize()
                Catch ex As System.Exception
                    Acad.WriteText("; error: " & If(ex.InnerException, ex).ToString() & vbCrLf)
                End Try
            Next
            For Each t In types
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    For Each c In m.GetCustomAttributes(Of CommandMethodAttribute)()
                        Commands(c.GlobalName) = m
                    Next
                    For Each l In m.GetCustomAttributes(Of LispFunctionAttribute)()
                        LispFunctions(l.GlobalName) = m
                    Next
                Next
            Next
        End Sub

        ''' <summary>Calls a command or LISP method; an instance method gets a new instance of its class.</summary>
        Private Shared Function Invoke(method As MethodInfo, args As Object()) As Object
            ' A new instance is made for every call, so instance fields do not carry over from one
            ' call to the next. AutoCAD instead keeps one instance of the class per document for
            ' its instance command methods.
            Dim target = If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType))
            Try
                Return method.Invoke(target, args)
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' One call (name arg ...) with atom arguments: "text", integers, reals, nil, T (other symbols are unbound: nil).
        ''' command, load (recorded, no LISP is run) and getkword are the host's; the rest are registered LISP functions.
        ''' </summary>
        Private Shared Function EvalLisp(expr As String) As Object
            Dim name As String = Nothing
            Dim args = ParseCall(expr, name)
            Select Case name.ToUpperInvariant()
                Case "COMMAND"
                    Dim before = Items.Count
                    For i = args.Count - 1 To 0 Step -1
                        Items.AddFirst(If(args(i).Value Is Nothing, "", Convert.ToString(args(i).Value, Globalization.CultureInfo.InvariantCulture)))
                    Next
                    Do While Items.Count > before
                        Dim item = TakeItem()
                        ' An empty argument is dropped here. In AutoCAD, a "" inside (command ...)
                        ' acts as pressing Enter, which ends a prompt or repeats the last command.
                        If item <> "" Then RunCommand(item)
                    Loop
                    Return Nothing
                Case "LOAD"
                    Dim file = CStr(args(0).Value)
                    ' The name is checked as given, relative to the working folder. AutoCAD's load
                    ' also searches the support path, tries a .lsp extension, and returns the
                    ' value of the file's last expression rather than nil.
                    If Not IO.File.Exists(file) Then Throw New LispError("LOAD failed: """ & file & """")
                    Acad.WriteText("Loaded " & file & " (recorded; the stand-in runs no LISP)" & vbCrLf)
                    Return Nothing
                Case "GETKWORD"
                    ' This returns nil without reading any input. AutoLISP's getkword waits for
                    ' the user to type one of the allowed keywords.
                    Return Nothing
            End Select
            Dim method As MethodInfo = Nothing
            If Not LispFunctions.TryGetValue(name, method) Then Throw New LispError("no function definition: " & name.ToUpperInvariant())
            Dim rb As ResultBuffer = Nothing
            If args.Count > 0 Then rb = New ResultBuffer(args.ToArray())
            Return Invoke(method, If(method.GetParameters().Length = 0, {}, {rb}))
        End Function

        Private Shared Function ParseCall(expr As String, ByRef name As String) As List(Of TypedValue)
            If Not expr.EndsWith(")") Then Throw New LispError("malformed list")
            Dim args As New List(Of TypedValue)
            Dim i = 1, n = expr.Length - 1
            Do
                Do While i < n AndAlso Char.IsWhiteSpace(expr(i))
                    i += 1
                Loop
                If i >= n Then Exit Do
                If expr(i) = """"c Then
                    Dim sb As New StringBuilder
                    i += 1
                    Do While i < n AndAlso expr(i) <> """"c
                        If expr(i) = "\"c AndAlso i + 1 < n Then
                            i += 1
                            sb.Append(If(expr(i) = "n"c, vbLf, If(expr(i) = "t"c, vbTab, If(expr(i) = "r"c, vbCr, expr(i)))))
                        Else
                            sb.Append(expr(i))
                        End If
                        i += 1
                    Loop
                    i += 1
                    If name Is Nothing Then Throw New LispError("bad function: """ & sb.ToString() & """")
                    args.Add(New TypedValue(LispDataType.Text, sb.ToString()))
                Else
                    ' A nested list is not evaluated here: its pieces become separate atoms,
                    ' mostly nil. For example, (a (b 1)) passes "(b" and "1)", which both become
                    ' nil, whereas AutoLISP would evaluate the inner call first.
                    Dim start = i
                    Do While i < n AndAlso Not Char.IsWhiteSpace(expr(i)) AndAlso expr(i) <> """"c
                        i += 1
                    Loop
                    Dim atom = expr.Substring(start, i - start)
                    If name Is Nothing Then
                        name = atom
                    Else
                        args.Add(ToTypedValue(atom))
                    End If
                End If
            Loop
            If name Is Nothing Then Throw New LispError("malformed list")
            Return args
        End Function

        Private Shared Function ToTypedValue(atom As String) As TypedValue
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim i As Integer, d As Double
            If String.Equals(atom, "T", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.T_atom)
            If Integer.TryParse(atom, Globalization.NumberStyles.AllowLeadingSign, inv, i) Then
                If i >= Short.MinValue AndAlso i <= Short.MaxValue Then Return New TypedValue(LispDataType.Int16, CShort(i))
                Return New TypedValue(LispDataType.Int32, i)
            End If
            If Double.TryParse(atom, Globalization.NumberStyles.Float, inv, d) Then Return New TypedValue(LispDataType.Double, d)
            Return New TypedValue(LispDataType.Nil)
        End Function

        ''' <summary>A result as LISP prints it: a ResultBuffer's ListBegin/ListEnd make lists, several top-level values make one list.</summary>
        Private Shared Function ToLisp(value As Object) As String
            If TypeOf value Is TypedValue Then value = New ResultBuffer(CType(value, TypedValue))
            If TypeOf value IsNot ResultBuffer Then Return Atom(value)
            Dim lists As New Stack(Of List(Of String))
            lists.Push(New List(Of String))
            For Each tv As TypedValue In CType(value, ResultBuffer)
                Select Case tv.TypeCode
                    Case LispDataType.ListBegin
                        lists.Push(New List(Of String))
                    Case LispDataType.ListEnd
                        If lists.Count > 1 Then
                            Dim l = lists.Pop()
                            lists.Peek().Add(If(l.Count = 0, "nil", "(" & String.Join(" ", l) & ")"))
                        End If
                    Case LispDataType.Nil
                        lists.Peek().Add("nil")
                    Case LispDataType.T_atom
                        lists.Peek().Add("T")
                    Case LispDataType.None
                    Case Else
                        lists.Peek().Add(Atom(tv.Value))
                End Select
            Next
            Dim root = lists.Last()
            If root.Count = 0 Then Return "nil"
            If root.Count = 1 Then Return root(0)
            Return "(" & String.Join(" ", root) & ")"
        End Function

        Private Shared Function Atom(value As Object) As String
            Select Case True
                Case value Is Nothing
                    Return "nil"
                Case TypeOf value Is String
                    Return """" & CStr(value).Replace("\", "\\").Replace("""", "\""") & """"
                Case TypeOf value Is Boolean
                    Return If(CBool(value), "T", "nil")
                Case TypeOf value Is Double OrElse TypeOf value Is Single
                    Return CDbl(value).ToString("0.0#####", Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>An error the console reports by its message only.</summary>
        Private Class LispError
            Inherits System.Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

    End Class

End Namespace
