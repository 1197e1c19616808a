Option Explicit On
Imports System.Threading
Imports System.Runtime.InteropServices


Partial Public Class AppMsgWatcher
    Public MapDTitle2CtrlText = New String() {"plot progress*", "#", "lookfrom*", "#", "bricscad*", "Yes, No, Cancel, OK, Close", "*foreign dwg file*", "continue*", "file loading*security*", "load", "select template*", "open", "open drawing*errors found*", "no", "*large number of scales*", "yes", "*files required to convert the text entities and symbol table*", "yes", "*educational version*", "continue*", "*open drawing*damaged file*", "recover*", "*autocad alert*", "yes", "autocad", "yes,ok"}


    Dim progID As String
    Dim AppTitleWildCards() As String
    Dim mIgnoreTitleWc As String
    Public Event ConnectedDone()
    Dim mApp
    Dim mHwnd As IntPtr
    Dim mProcess As System.Diagnostics.Process


    Public Event ConnectionBroken()
    Public Event DialogClosed(ByVal DTitle As String)
    Dim mThreadTimer As Timer
    Dim TimerDelegate As TimerCallback
    Dim TimerTaskTicks As Integer
    Public ThisControl As New System.Windows.Forms.Control
    Public ReadOnly Property Process() As System.Diagnostics.Process
        Get
            Return mProcess
        End Get
    End Property

    Sub StopControl() 'called when form closed
        'stopping timer, else ThisControl.Invoke might be called after form closed, causing error
        ' on my black Dell laptop, after closing a form, and repeatedly reopen it result in a
        ' lot of handle being used up.  RaiseLogging is still calling ThisControl.Invoke.
        If mThreadTimer IsNot Nothing Then mThreadTimer.Dispose()
    End Sub

    Property Application(Optional ByVal MainThreadControl As System.Windows.Forms.Control = Nothing)
        Get
            Return mApp
        End Get
        Set(ByVal Value)
            If Value Is Nothing Then
                mApp = Nothing
                mHwnd = Nothing
                mProcess = Nothing
                TimerDelegate = Nothing
            Else
                TimerDelegate = AddressOf TimerTask
                ' The first callback comes after 100 ms, then every 200 ms, on a thread-pool
                ' thread. A timer from an earlier assignment is stopped first.
                If mThreadTimer IsNot Nothing Then mThreadTimer.Dispose()
                mThreadTimer = New Timer(TimerDelegate, Me, 100, 200)
                ThisControl = MainThreadControl

                ' A raw window handle sets only mHwnd; mApp is not assigned on this path.
                If TypeName(Value) Like "*IntPtr" Then
                    mHwnd = Value
                Else
                    mApp = Value
                    Try
                        ' CInt throws if HWND is missing or beyond Int32 range, so HWND32 is tried
                        ' next; if both fail, no process is resolved.
                        mHwnd = New IntPtr(CInt(mApp.HWND))
                    Catch ex As Exception
                        Try
                            mHwnd = New IntPtr(CInt(mApp.HWND32))
                        Catch ex2 As Exception
                            Exit Property
                        End Try
                    End Try
                End If
                Dim Pid As Integer
                ' GetWindowThreadProcessId returns 0 on failure and writes the owning process id
                ' into Pid.
                If Not mHwnd = Nothing AndAlso GetWindowThreadProcessId(mHwnd, Pid) > 0 Then
                    mProcess = System.Diagnostics.Process.GetProcessById(Pid)
                    RaiseLogging("Get process HWND = " & Process.MainWindowHandle.ToString)
                End If

            End If
        End Set
    End Property

    Private Sub TimerTask(ByVal StateObj As System.Object)
        If TimerTaskTicks < 0 Then Return 'ignore this tick
        'clear message that failed to be cleared cause WM_CLOSE message being processed too slow.
        'window dialog sometimes showed after CAD closed. 
        If Not mHwnd = Nothing Then
            ' Subtracting 100 makes the counter negative while the clear runs, so overlapping 200
            ' ms callbacks return early at the check above, or skip the clear when they passed it
            ' at the same time; adding 100 afterwards restores the count.
            If Interlocked.Add(TimerTaskTicks, -100) >= -100 Then CheckClearMsgNow("")
            Interlocked.Add(TimerTaskTicks, 100)
        End If

        ' Without an application object, each tick adds 1; after 21 ticks (about 4.2 s at 200 ms)
        ' the counter resets and a reconnect is attempted.
        If mApp Is Nothing Then
            Interlocked.Increment(TimerTaskTicks)
            If TimerTaskTicks > 20 Then
                TimerTaskTicks = 0
                ConnectToCADApp("", Nothing, Nothing, Nothing, "", Nothing)
            End If
        End If

    End Sub
    Event Logging(ByVal Text As String)
    Private Delegate Sub RaiseDialogClosedCallback(ByVal DTitle As String)
    Private Delegate Sub RaiseConnectionCallback()
    Private Delegate Sub RaiseLoggingCallback(ByVal Text As String)
    Private Sub RaiseLogging(ByVal Text As String)
        ' With no control, handlers run on the caller's thread, which may be the timer thread.
        If ThisControl Is Nothing Then
            RaiseEvent Logging(Text)
        Else
            ' Invoke re-enters this method on the UI thread and blocks the timer thread until the
            ' handlers return.
            If ThisControl.InvokeRequired Then
                ThisControl.Invoke(New RaiseLoggingCallback(AddressOf RaiseLogging), Text)
            Else
                RaiseEvent Logging(Text)
            End If
        End If

    End Sub
    Friend Sub RaiseDialogClosed(ByVal Dtitle As String)
        If ThisControl Is Nothing Then
            RaiseEvent DialogClosed(Dtitle)
        Else

            If ThisControl.InvokeRequired Then
                ThisControl.Invoke(New RaiseDialogClosedCallback(AddressOf RaiseDialogClosed), Dtitle)
            Else
                RaiseEvent DialogClosed(Dtitle)
            End If

        End If
    End Sub

End Class
