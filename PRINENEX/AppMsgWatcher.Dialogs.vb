Option Explicit On


Partial Public Class AppMsgWatcher
    ''' <summary>
    ''' Callback shape shared by EnumWindows and EnumChildWindows; returning True keeps the
    ''' enumeration going, and both lambdas below always do, so every window is visited.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
    Private Declare Function User32_GetWindowThreadProcessId Lib "user32" Alias "GetWindowThreadProcessId" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function IsWindowVisible Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function GetClassName Lib "user32" (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As IntPtr
    Private Declare Auto Function PostMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    ''' <summary>
    ''' WM_GETTEXT reads a window's caption or a button's label, WM_CLOSE asks a dialog to close as
    ''' its title-bar X would, and BM_CLICK presses a button as a mouse click would.
    ''' </summary>
    Const WM_GETTEXT = &HD, WM_CLOSE = &H10, BM_CLICK = &HF5

    ''' <summary>Owning process id of a window; 0 when it fails (also where user32 is missing).</summary>
    Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef ProcessId As Integer) As Integer
        Try
            ' ProcessId receives the owner's process id, while the return value is the thread id,
            ' so a return of 0 works as the failure signal for the callers below.
            Return User32_GetWindowThreadProcessId(hWnd, ProcessId)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Function WindowText(ByVal hWnd As IntPtr, Optional ByVal ClassName As Boolean = False) As String
        Dim sb As New StringBuilder(256)
        ' Both paths fill a 256-character buffer, so longer texts are cut off; GetClassName gives
        ' the window class, such as "#32770" for a standard dialog, and WM_GETTEXT gives the
        ' visible text.
        If ClassName Then GetClassName(hWnd, sb, sb.Capacity) Else SendMessage(hWnd, WM_GETTEXT, New IntPtr(sb.Capacity), sb)
        Return sb.ToString
    End Function

    ''' <summary>Button to press for a dialog: the first text of the title's pair in Map (title wildcard, button
    ''' texts) found among Buttons, "#" = close the dialog, "" = leave it.</summary>
    Friend Shared Function ButtonToPress(ByVal DTitle As String, ByVal Buttons As IList(Of String), ByVal Map As Object) As String
        Dim t = LCase(DTitle)
        ' Map is read as a flat array of pairs: the wildcard at i, the button list at i + 1. For
        ' example, with Map = {"save*", "no,cancel"} and Buttons {"&Yes", "&No"}, the title "Save
        ' Changes?" matches, "no" is tried first and "&No" is returned.
        For i = 0 To UBound(Map) - 1 Step 2
            If Not t Like LCase(Map(i)) Then Continue For
            If Map(i + 1) = "#" Then Return "#"
            For Each want In Split(Map(i + 1), ",")
                For Each b In Buttons
                    ' Ampersands mark mnemonic letters in captions, so they are removed before
                    ' matching. The original text b is returned so the caller can find it again
                    ' with IndexOf, and the order of wanted texts decides over the order of
                    ' buttons.
                    If LCase(Trim(Replace(b, "&", ""))) Like LCase(Trim(want)) Then Return b
                Next
            Next
        Next
        Return ""
    End Function

    ''' <summary>Answers the program's visible dialogs found in MapDTitle2CtrlText (only those whose title is like
    ''' DTitleWc, when given); raises ConnectionBroken when the program has ended.</summary>
    Public Sub CheckClearMsgNow(ByVal DTitleWc As String)
        Try
            Dim Pid As Integer
            ' With a tracked process, its exit is checked first; otherwise the owner of mHwnd
            ' gives Pid, and a failed lookup ends the check quietly.
            If mProcess IsNot Nothing Then
                If mProcess.HasExited Then
                    Application = Nothing
                    RaiseConnectionBroken()
                    Return
                End If
                Pid = mProcess.Id
            ElseIf GetWindowThreadProcessId(mHwnd, Pid) = 0 Then
                Return
            End If
            Dim dialogs As New List(Of IntPtr)
            ' Only visible top-level "#32770" windows of process Pid are collected, and they are
            ' acted on only after the enumeration has finished.
            EnumWindows(Function(h As IntPtr, l As IntPtr)
                            Dim p As Integer
                            If GetWindowThreadProcessId(h, p) > 0 AndAlso p = Pid AndAlso IsWindowVisible(h) AndAlso WindowText(h, True) = "#32770" Then dialogs.Add(h)
                            Return True
                        End Function, IntPtr.Zero)
            For Each dlg In dialogs
                Dim DTitle = WindowText(dlg)
                ' An empty DTitleWc lets every dialog of the program through.
                If DTitleWc <> "" AndAlso Not LCase(DTitle) Like LCase(DTitleWc) Then Continue For
                Dim hButtons As New List(Of IntPtr), Buttons As New List(Of String)
                EnumChildWindows(dlg, Function(h As IntPtr, l As IntPtr)
                                          ' hButtons and Buttons grow in step, so an index into
                                          ' Buttons finds the matching handle.
                                          If LCase(WindowText(h, True)) = "button" Then hButtons.Add(h) : Buttons.Add(WindowText(h))
                                          Return True
                                      End Function, IntPtr.Zero)
                Dim b = ButtonToPress(DTitle, Buttons, MapDTitle2CtrlText)
                If b = "" Then Continue For
                ' PostMessage queues the message and returns at once, so the dialog may still be
                ' open when the log line and DialogClosed below are raised.
                If b = "#" Then PostMessage(dlg, WM_CLOSE, IntPtr.Zero, IntPtr.Zero) Else PostMessage(hButtons(Buttons.IndexOf(b)), BM_CLICK, IntPtr.Zero, IntPtr.Zero)
                ' Logs the quoted title followed by "closed" or the button text, e.g. "Save
                ' Changes?": &No.
                RaiseLogging("""" & DTitle & """: " & If(b = "#", "closed", b))
                RaiseDialogClosed(DTitle)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Connects to the CAD program: App (its COM object or main window handle), else the running object
    ''' of ProgID, else the first process whose main window title is like one of TitleWildCards (String() or
    ''' comma list) and not like IgnoreTitleWc. Empty arguments keep the values given before; DTitle2CtrlText
    ''' replaces MapDTitle2CtrlText. Returns True when connected.</summary>
    Public Function ConnectToCADApp(ByVal ProgID As String, ByVal App As Object, ByVal MainThreadControl As Object, ByVal TitleWildCards As Object, ByVal IgnoreTitleWc As String, ByVal DTitle2CtrlText As Object) As Boolean
        Try
            ' Each setting is replaced only when a value is given, so repeated calls with empty
            ' arguments keep the earlier ones.
            If ProgID <> "" Then Me.progID = ProgID
            ' A comma list such as "app*,*drawing*" becomes a String array; each wildcard is
            ' trimmed and lowercased when it is tested.
            If TypeOf TitleWildCards Is String Then TitleWildCards = Split(TitleWildCards, ",")
            If TitleWildCards IsNot Nothing Then AppTitleWildCards = TitleWildCards
            If IgnoreTitleWc <> "" Then mIgnoreTitleWc = IgnoreTitleWc
            If DTitle2CtrlText IsNot Nothing Then MapDTitle2CtrlText = DTitle2CtrlText
            If MainThreadControl IsNot Nothing Then ThisControl = MainThreadControl
            ' A tracked process that is still running counts as connected, and all lookups are
            ' skipped, so an App or ProgID passed now has no effect until that process exits.
            If mProcess IsNot Nothing AndAlso Not mProcess.HasExited Then Return True

            If App Is Nothing AndAlso Me.progID <> "" Then
                Try
                    ' GetObject with an empty path asks for the running instance registered under
                    ' the ProgID; a failure is only logged, so the title search can still run.
                    App = GetObject(, Me.progID)
                Catch ex As Exception
                    RaiseLogging("Connect " & Me.progID & ": " & ex.Message)
                End Try
            End If
            If App Is Nothing AndAlso AppTitleWildCards IsNot Nothing Then
                For Each p In System.Diagnostics.Process.GetProcesses()
                    Try
                        Dim t = LCase(p.MainWindowTitle)
                        ' Processes without a main window have an empty title and are skipped, and
                        ' the ignore wildcard is tested first, so it wins over any wanted title.
                        If t = "" OrElse (mIgnoreTitleWc <> "" AndAlso t Like LCase(mIgnoreTitleWc)) Then Continue For
                        ' App then holds the window handle rather than a COM object, and the first
                        ' match in GetProcesses order is taken; the Try skips processes whose
                        ' title cannot be read.
                        If AppTitleWildCards.Any(Function(w) t Like LCase(Trim(w))) Then App = p.MainWindowHandle : Exit For
                    Catch ex As Exception
                    End Try
                Next
            End If
            If App Is Nothing Then Return False

            Application(ThisControl) = App
            ' The connection counts only when the assignment left either a COM object in mApp or a
            ' handle in mHwnd.
            If mApp Is Nothing AndAlso mHwnd = Nothing Then Return False
            RaiseConnectedDone()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RaiseConnectedDone()
        ' Events go to ThisControl's thread through Invoke, which waits for the handlers to
        ' finish; with no control, they run on the calling thread.
        If ThisControl IsNot Nothing AndAlso ThisControl.InvokeRequired Then
            ThisControl.Invoke(New RaiseConnectionCallback(AddressOf RaiseConnectedDone))
        Else
            RaiseEvent ConnectedDone()
        End If
    End Sub

    Private Sub RaiseConnectionBroken()
        If ThisControl IsNot Nothing AndAlso ThisControl.InvokeRequired Then
            ThisControl.Invoke(New RaiseConnectionCallback(AddressOf RaiseConnectionBroken))
        Else
            RaiseEvent ConnectionBroken()
        End If
    End Sub

End Class
