Imports Toolbox

Namespace _7cadAppForm

''' <summary>
''' The open documents of one kind, stored in files with the given extensions. A derived class
''' makes its documents through NewDoc0.
''' </summary>
Public MustInherit Class Document0s(Of T As Document0)
    Friend ReadOnly SingleDocument As Boolean
    Friend ReadOnly Extensions As String()
    Friend ReadOnly Documents As New List(Of T)
    Private ReadOnly mLock As Boolean
    Private mActive As T

    ''' <summary>singleDocument: opening or starting a document closes the one open before.</summary>
    Public Sub New(singleDocument As Boolean, extensions As String(), lock As Boolean)
        Me.SingleDocument = singleDocument
        Me.Extensions = extensions
        mLock = lock
    End Sub

    ''' <summary>A new document, read from filepath when that file exists.</summary>
    Protected MustOverride Function NewDoc0(filepath As String, parent As Document0s(Of T), Optional lock As Boolean = False) As T

    Friend Function Create(filepath As String) As T
        Return NewDoc0(filepath, Me, mLock)
    End Function

    Friend Sub Remove(doc As T)
        Documents.Remove(doc)
        If doc Is mActive Then mActive = Nothing
    End Sub

    Public Property ActiveDocument As T
        Get
            Return mActive
        End Get
        Set(value As T)
            mActive = value
            If value IsNot Nothing AndAlso Not Documents.Contains(value) Then Documents.Add(value)
        End Set
    End Property

    Friend Function Filter() As String
        Return String.Join("|", Extensions.Select(Function(e) e.ToUpper & " files (*." & e & ")|*." & e))
    End Function
End Class

''' <summary>One document: Read fills it from its file when it is made, Write stores it.</summary>
Public MustInherit Class Document0
    Public Property Modified As Boolean
    Public Property FilePath As String = ""

    Public Sub New(filepath As String, parent As Object, lock As Boolean)
        If Not String.IsNullOrEmpty(filepath) AndAlso IO.File.Exists(filepath) AndAlso Read(filepath) Then Me.FilePath = filepath
    End Sub

    Protected MustOverride Function Read(filepath As String) As Boolean
    Protected MustOverride Function Write(filepath As String) As Boolean

    Friend Function Save(filepath As String) As Boolean
        If Not Write(filepath) Then Return False
        Me.FilePath = filepath
        Modified = False
        Return True
    End Function
End Class

''' <summary>
''' New, Open, Save, Save As and Close of the documents. The editor shows the active document:
''' LoadDocumentToEditor fills the editor from it (with Nothing once it is closed),
''' LoadEditorToDocument writes the editor back (both to be overridden). A modified document
''' is saved on close when AutoSave is set, else the user is asked.
''' </summary>
Public Class Document0Controls(Of T As Document0)
    Public AutoSave As Boolean = True
    Protected mDocument0s As Document0s(Of T)

    ''' <summary>editors: the editor's controls; the derived class loads and saves them itself.</summary>
    Public Sub New(docs As Document0s(Of T), ParamArray editors() As Control)
        mDocument0s = docs
    End Sub

    Public ReadOnly Property ActiveDocument As T
        Get
            Return mDocument0s.ActiveDocument
        End Get
    End Property

    Public Overridable Sub LoadEditorToDocument(Optional doc As T = Nothing)
    End Sub

    Public Overridable Sub LoadDocumentToEditor(Optional doc As T = Nothing)
    End Sub

    Public Sub ClickNew()
        If mDocument0s.SingleDocument AndAlso Not CloseDocument(ActiveDocument) Then Exit Sub
        mDocument0s.ActiveDocument = mDocument0s.Create("")
        LoadDocumentToEditor(ActiveDocument)
    End Sub

    Public Sub ClickOpen()
        Dim path As String
        Using dlg As New OpenFileDialog With {.Filter = mDocument0s.Filter()}
            If dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK Then Exit Sub
            path = dlg.FileName
        End Using
        Dim doc As T
        Try
            doc = mDocument0s.Create(path)
        Catch ex As Exception
            MessageBoxX.Show(path & vbCrLf & ex.Message, True)
            Exit Sub
        End Try
        If mDocument0s.SingleDocument AndAlso Not CloseDocument(ActiveDocument) Then Exit Sub
        mDocument0s.ActiveDocument = doc
        LoadDocumentToEditor(doc)
    End Sub

    Public Sub ClickSave()
        Dim doc As T = ActiveDocument
        If doc Is Nothing Then Exit Sub
        If doc.FilePath = "" Then
            SaveDocument(doc, True)
        Else
            LoadEditorToDocument(doc)
            If doc.Modified Then SaveDocument(doc, False)
        End If
    End Sub

    Public Sub ClickSaveAs()
        If ActiveDocument IsNot Nothing Then SaveDocument(ActiveDocument, True)
    End Sub

    Public Sub CloseAll()
        Do While mDocument0s.Documents.Count > 0
            If Not CloseDocument(mDocument0s.Documents(0)) Then Exit Sub
        Loop
        mDocument0s.ActiveDocument = Nothing
    End Sub

    ''' <summary>False when the user cancels or saving fails.</summary>
    Private Function CloseDocument(doc As T) As Boolean
        If doc Is Nothing Then Return True
        If doc.Modified Then
            Dim answer As DialogResult = DialogResult.Yes
            If Not AutoSave Then answer = MessageBoxX.Show("Save changes to " & If(doc.FilePath = "", "the new document", doc.FilePath) & "?", False, True, True)
            If answer = DialogResult.Cancel Then Return False
            If answer = DialogResult.Yes AndAlso Not SaveDocument(doc, doc.FilePath = "") Then Return False
        End If
        mDocument0s.Remove(doc)
        If ActiveDocument Is Nothing Then LoadDocumentToEditor()
        Return True
    End Function

    Private Function SaveDocument(doc As T, askPath As Boolean) As Boolean
        Dim path As String = doc.FilePath
        If askPath Then
            Using dlg As New SaveFileDialog With {.Filter = mDocument0s.Filter(), .FileName = IO.Path.GetFileName(path)}
                If path <> "" Then dlg.InitialDirectory = IO.Path.GetDirectoryName(path)
                If dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK Then Return False
                path = dlg.FileName
            End Using
        End If
        Try
            LoadEditorToDocument(doc)
            Return doc.Save(path)
        Catch ex As Exception
            MessageBoxX.Show(path & vbCrLf & ex.Message, True)
            Return False
        End Try
    End Function
End Class

End Namespace
