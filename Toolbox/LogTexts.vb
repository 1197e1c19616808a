Namespace Toolbox

''' <summary>
''' A log of tasks, each with a status and its own text. The window lists the tasks and shows
''' the text of the selected one.
''' </summary>
Public Class LogTexts
    Private ReadOnly mTaskTitle As String
    Private ReadOnly mStatusTitle As String
    Private ReadOnly mItems As New List(Of LogText)

    Public Sub New(taskTitle As String, statusTitle As String)
        mTaskTitle = taskTitle
        mStatusTitle = statusTitle
    End Sub

    ''' <summary>Adds a task; a selected one is shown first when the window opens.</summary>
    Public Function Add(name As String, status As String, Optional selected As Boolean = False) As LogText
        Dim item As New LogText(name, status, selected)
        mItems.Add(item)
        Return item
    End Function

    Public Sub Show(title As String, Optional modal As Boolean = False)
        Dim f As Form = DisplayForm(title, False)
        If modal Then
            f.ShowDialog()
            f.Dispose()
        Else
            f.Show()
        End If
    End Sub

    ''' <summary>A new window showing the log as it is now; the caller shows it.</summary>
    Public Function DisplayForm(title As String, Optional topMost As Boolean = False) As Form
        Dim f As New Form With {.Text = title, .TopMost = topMost, .ClientSize = New Size(760, 460),
            .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = True}
        Dim split As New SplitContainer With {.Size = f.ClientSize, .Orientation = Orientation.Horizontal,
            .SplitterDistance = 160, .Dock = DockStyle.Fill}
        Dim list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
            .MultiSelect = False, .HideSelection = False}
        Dim box As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
            .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
        list.Columns.Add(mTaskTitle, 480)
        list.Columns.Add(mStatusTitle, 240)
        Dim first As ListViewItem = Nothing
        For Each item In mItems
            Dim row As ListViewItem = list.Items.Add(item.Name)
            row.SubItems.Add(If(item.Status, ""))
            row.Tag = item
            If first Is Nothing OrElse (item.Selected AndAlso Not CType(first.Tag, LogText).Selected) Then first = row
        Next
        AddHandler list.SelectedIndexChanged,
            Sub()
                If list.SelectedItems.Count > 0 Then box.Text = CType(list.SelectedItems(0).Tag, LogText).Content
            End Sub
        split.Panel1.Controls.Add(list)
        split.Panel2.Controls.Add(box)
        f.Controls.Add(split)
        If first IsNot Nothing Then first.Selected = True
        Return f
    End Function
End Class

''' <summary>One task of a LogTexts: its status and its lines.</summary>
Public Class LogText
    Friend ReadOnly Name As String
    Friend ReadOnly Selected As Boolean
    Private ReadOnly mContent As New System.Text.StringBuilder
    Public Property Status As String

    Friend Sub New(name As String, status As String, selected As Boolean)
        Me.Name = name
        Me.Status = status
        Me.Selected = selected
    End Sub

    ''' <summary>Adds a line, after the time of day when timeStamp is set.</summary>
    Public Sub AddContent(text As String, Optional timeStamp As Boolean = False)
        If timeStamp Then mContent.Append(Date.Now.ToString("HH:mm:ss "))
        mContent.Append(text).Append(vbCrLf)
    End Sub

    Public Sub AddSectionBreak()
        mContent.Append(New String("-"c, 60)).Append(vbCrLf)
    End Sub

    Friend ReadOnly Property Content As String
        Get
            Return mContent.ToString()
        End Get
    End Property
End Class

End Namespace
