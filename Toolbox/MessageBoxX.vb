Namespace Toolbox

''' <summary>
''' Message boxes under one title, and the one shared progress bar. Between Lock and Release the
''' messages are held and then shown together in one box. While Commons1.suppressedUI is set no
''' box opens: the text goes to standard error, so an unattended run never waits for a click.
''' </summary>
Public NotInheritable Class MessageBoxX
    Public Shared Title As String = ""
    ''' <summary>The bar started by StartProgressionBarX; Nothing when none is open.</summary>
    Public Shared mProgBar As ProgressionBarX

    Private Shared mLocked As Boolean
    Private Shared mDiscard As Boolean
    Private Shared mHeldError As Boolean
    Private Shared ReadOnly mHeld As New List(Of String)

    Private Sub New()
    End Sub

    ''' <summary>Holds messages back until Release; with discard they are dropped there.</summary>
    Public Shared Sub Lock(Optional discard As Boolean = False)
        mLocked = True
        mDiscard = discard
    End Sub

    Public Shared Sub Release(Optional owner As IWin32Window = Nothing)
        mLocked = False
        Dim text As String = String.Join(vbCrLf & vbCrLf, mHeld)
        Dim held As Boolean = mHeld.Count > 0 AndAlso Not mDiscard
        Dim icon As MessageBoxIcon = If(mHeldError, MessageBoxIcon.Error, MessageBoxIcon.Information)
        mHeld.Clear()
        mHeldError = False
        If held Then ShowBox(owner, text, MessageBoxButtons.OK, icon)
    End Sub

    Public Shared Function Show(text As String, Optional isError As Boolean = False, Optional yesNo As Boolean = False, Optional withCancel As Boolean = False) As DialogResult
        If mLocked Then
            mHeld.Add(text)
            mHeldError = mHeldError Or isError
            Return DialogResult.None
        End If
        Dim buttons As MessageBoxButtons
        If yesNo Then
            buttons = If(withCancel, MessageBoxButtons.YesNoCancel, MessageBoxButtons.YesNo)
        Else
            buttons = If(withCancel, MessageBoxButtons.OKCancel, MessageBoxButtons.OK)
        End If
        Return ShowBox(Nothing, text, buttons, If(isError, MessageBoxIcon.Error, MessageBoxIcon.Information))
    End Function

    Private Shared Function ShowBox(owner As IWin32Window, text As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        If Commons1.suppressedUI Then
            Console.Error.WriteLine(If(Title = "", text, Title & ": " & text))
            Return DialogResult.None
        End If
        Return MessageBox.Show(owner, text, Title, buttons, icon)
    End Function

    ''' <summary>
    ''' Starts the shared bar with max steps. It is shown at once, owned by owner, when an owner
    ''' is given; otherwise the caller shows DisplayForm itself. left/top place it (-1: centred).
    ''' </summary>
    Public Shared Sub StartProgressionBarX(title As String, description As String, max As Integer, Optional left As Integer = -1, Optional top As Integer = -1, Optional owner As Form = Nothing)
        CloseProgressBar()
        mProgBar = New ProgressionBarX(owner)
        mProgBar.Title = title
        mProgBar.Maximum = max
        mProgBar.ProgressDescription = description
        If left >= 0 AndAlso top >= 0 Then
            mProgBar.DisplayForm.StartPosition = FormStartPosition.Manual
            mProgBar.DisplayForm.Location = New Point(left, top)
        End If
        If owner IsNot Nothing Then mProgBar.Show()
    End Sub

    ''' <summary>Moves the shared bar on; a visible bar then handles pending clicks (Cancel).</summary>
    Public Shared Sub NextStepForward(Optional steps As Integer = 1, Optional description As String = Nothing)
        If mProgBar Is Nothing Then Exit Sub
        mProgBar.ProgressValue += steps
        If description IsNot Nothing Then mProgBar.ProgressDescription = description
        If mProgBar.DisplayForm.Visible Then Application.DoEvents()
    End Sub

    Public Shared Sub CloseProgressBar()
        If mProgBar IsNot Nothing Then mProgBar.Dispose()
        mProgBar = Nothing
    End Sub
End Class

''' <summary>A small modeless window with a description, a progress bar and a Cancel button.</summary>
Public Class ProgressionBarX
    Implements IDisposable

    Private ReadOnly mOwner As Form
    Private ReadOnly mForm As Form
    Private ReadOnly mLabel As Label
    Private ReadOnly mBar As ProgressBar
    Private ReadOnly mCancel As Button
    Private mCancelClicked As Boolean

    Public Sub New(owner As Form)
        mOwner = owner
        mForm = New Form With {.FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False,
            .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(420, 96)}
        mLabel = New Label With {.AutoEllipsis = True, .Bounds = New Rectangle(12, 10, 396, 20)}
        mBar = New ProgressBar With {.Bounds = New Rectangle(12, 34, 396, 20), .Maximum = 100}
        mCancel = New Button With {.Text = "Cancel", .Bounds = New Rectangle(333, 62, 75, 24)}
        AddHandler mCancel.Click, Sub() mCancelClicked = True
        mForm.Controls.AddRange({mLabel, mBar, mCancel})
    End Sub

    Public Property Title As String
        Get
            Return mForm.Text
        End Get
        Set(value As String)
            mForm.Text = value
        End Set
    End Property

    Public ReadOnly Property DisplayForm As Form
        Get
            Return mForm
        End Get
    End Property

    Public Sub Show()
        If mForm.Visible Then Exit Sub
        If mOwner IsNot Nothing AndAlso Not mOwner.IsDisposed Then mForm.Show(mOwner) Else mForm.Show()
        mForm.Refresh()
    End Sub

    ''' <summary>Shows text and sets the bar to percent (of Maximum, 100 unless the shared bar).</summary>
    Public Sub Running(text As String, percent As Double)
        ProgressDescription = text
        ProgressValue = CInt(percent)
    End Sub

    Public ReadOnly Property CancelClicked As Boolean
        Get
            Return mCancelClicked
        End Get
    End Property

    Public Property DisableCancel As Boolean
        Get
            Return Not mCancel.Enabled
        End Get
        Set(value As Boolean)
            mCancel.Enabled = Not value
        End Set
    End Property

    Friend Property Maximum As Integer
        Get
            Return mBar.Maximum
        End Get
        Set(value As Integer)
            mBar.Maximum = Math.Max(value, 1)
        End Set
    End Property

    Public Property ProgressValue As Integer
        Get
            Return mBar.Value
        End Get
        Set(value As Integer)
            mBar.Value = Math.Min(Math.Max(value, 0), mBar.Maximum)
            If mForm.Visible Then mBar.Refresh()
        End Set
    End Property

    Public Property ProgressDescription As String
        Get
            Return mLabel.Text
        End Get
        Set(value As String)
            mLabel.Text = value
            If mForm.Visible Then mLabel.Refresh()
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm.Dispose()
    End Sub
End Class

End Namespace
