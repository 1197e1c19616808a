Imports System.Threading
Imports PRINENEX
Imports Xunit

Public Class AppMsgWatcherTests

    <Fact>
    Public Sub Matching_PicksButtonOrCloseByTitle()
        ' The map is the title-to-button table that a new AppMsgWatcher holds, so these cases
        ' check ButtonToPress against that table and not against one built by the test.
        Dim map = New AppMsgWatcher().MapDTitle2CtrlText
        Assert.Equal("#", AppMsgWatcher.ButtonToPress("Plot Progress", {"Cancel"}, map))
        Assert.Equal("&Yes", AppMsgWatcher.ButtonToPress("AutoCAD Alert", {"&No", "&Yes"}, map))
        Assert.Equal("OK", AppMsgWatcher.ButtonToPress("AutoCAD", {"Cancel", "OK"}, map))
        Assert.Equal("Continue opening DWG file", AppMsgWatcher.ButtonToPress("Drawing1 - Foreign DWG File", {"Cancel", "Continue opening DWG file"}, map))
        Assert.Equal("&Load", AppMsgWatcher.ButtonToPress("File Loading - Security Concern", {"Do &Not Load", "&Load"}, map))
        ' An empty string means no button is chosen. A known title whose buttons include none of
        ' its entries (Retry under AutoCAD) and an unknown title (Notepad) both give it.
        Assert.Equal("", AppMsgWatcher.ButtonToPress("AutoCAD", {"Retry"}, map))
        Assert.Equal("", AppMsgWatcher.ButtonToPress("Notepad", {"OK", "Yes"}, map))
    End Sub

    <Fact>
    Public Sub Watching_WithoutProgram_ReconnectsQuietlyUntilStopped()
        Dim w As New AppMsgWatcher, logs As New Concurrent.ConcurrentQueue(Of String), connected = False
        AddHandler w.Logging, Sub(t) logs.Enqueue(t)
        AddHandler w.ConnectedDone, Sub() connected = True
        ' The connect fails for a ProgID that names no program, and the log count after the
        ' failure is the baseline that the timer's later message must pass.
        Assert.False(w.ConnectToCADApp("NoSuchCAD.Application", Nothing, Nothing, "nosuchcad*", "", Nothing))
        Dim first = logs.Count
        w.Application = New IntPtr(1)
        w.Application = New IntPtr(1) ' a second assignment (as a reconnect makes) replaces the timer
        Assert.True(SpinWait.SpinUntil(Function() logs.Count > first, 30000)) ' the timer's reconnect, ~4.2 s on
        w.StopControl()
        Dim n = logs.Count
        ' The count must stay fixed for 4.5 s, longer than the reconnect interval of about 4.2 s,
        ' so any timer still running after StopControl would add a line.
        Thread.Sleep(4500)
        Assert.Equal(n, logs.Count)
        Assert.False(connected)
        Assert.Null(w.Process)
        Assert.Null(w.Application)
    End Sub

End Class
