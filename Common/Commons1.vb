Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace BrimeBex
''' <summary>
''' The host's active document, its database and editor; drawings opened in the host or read as
''' side databases; system variables set for a run and restored after it.
''' </summary>
Public Module Commons1
    Private ReadOnly mOldVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Sets no licence flag: nothing is gated by it.</summary>
    Public Sub Activate(ByVal password As String)
    End Sub

    ''' <summary>The same value as Toolbox.Commons1.suppressedUI.</summary>
    Public ReadOnly Property suppressedUI As Boolean
        Get
            Return Toolbox.Commons1.suppressedUI
        End Get
    End Property

    Public Function ThisDocument() As Document
        Return AcApp.DocumentManager.MdiActiveDocument
    End Function

    Public Function ThisDatabase() As Database
        Dim doc As Document = ThisDocument()
        Return If(doc Is Nothing, Nothing, doc.Database)
    End Function

    Public Function ThisEditor() As Editor
        Dim doc As Document = ThisDocument()
        Return If(doc Is Nothing, Nothing, doc.Editor)
    End Function

    ''' <summary>The drawing file of db; Nothing means the active drawing.</summary>
    Public Function ThisFileName(Optional ByVal db As Database = Nothing) As String
        If db Is Nothing Then db = ThisDatabase()
        Return If(db Is Nothing, Nothing, db.Filename)
    End Function

    ''' <summary>Starts a transaction on db; Nothing means the working database.</summary>
    Public Function NewTrans(ByVal db As Database) As Transaction
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
        Return db.TransactionManager.StartTransaction()
    End Function

    ''' <summary>
    ''' The database of the drawing when it is open in the host (doc is then its document);
    ''' otherwise the file read into a side database that the caller disposes (doc is Nothing).
    ''' </summary>
    Public Function OpenDwgAsHiddenDatabase(ByVal dwgPath As String, ByRef doc As Document) As Database
        doc = FindDocument(dwgPath)
        If doc IsNot Nothing Then Return doc.Database
        Dim db As New Database(False, True)
        Try
            db.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndAllShare, False, "")
            db.CloseInput(True)
        Catch
            db.Dispose()
            Throw
        End Try
        Return db
    End Function

    ''' <summary>
    ''' Opens the drawing in the host, or returns its document when it is already open (exists is
    ''' then True). With activate, the document becomes the active one. The callers pass no password.
    ''' </summary>
    Public Function OpenDocument(ByVal dwgPath As String, ByVal forReadOnly As Boolean, ByRef exists As Boolean, ByVal activate As Boolean, ByVal password As String) As Document
        Dim doc As Document = FindDocument(dwgPath)
        exists = doc IsNot Nothing
        If doc Is Nothing Then doc = AcApp.DocumentManager.Open(dwgPath, forReadOnly)
        If activate Then AcApp.DocumentManager.MdiActiveDocument = doc
        Return doc
    End Function

    ''' <summary>Sets a system variable; its value before the first SetVar is kept for ReSetVars.</summary>
    Public Sub SetVar(ByVal name As String, ByVal value As Object)
        If Not mOldVars.ContainsKey(name) Then mOldVars.Add(name, AcApp.GetSystemVariable(name))
        AcApp.SetSystemVariable(name, value)
    End Sub

    Public Sub ReSetVars()
        For Each v As KeyValuePair(Of String, Object) In mOldVars
            AcApp.SetSystemVariable(v.Key, v.Value)
        Next
        mOldVars.Clear()
    End Sub

    Private Function FindDocument(ByVal dwgPath As String) As Document
        Dim full As String = FullPath(dwgPath)
        For Each d As Document In AcApp.DocumentManager
            If String.Equals(FullPath(d.Name), full, StringComparison.OrdinalIgnoreCase) Then Return d
        Next
        Return Nothing
    End Function

    Private Function FullPath(ByVal p As String) As String
        Return IO.Path.GetFullPath(p.Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Function
End Module
End Namespace
