' Stand-in for the CAD host's API (not the real program): open drawings (documents), the document collection, document locks.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document

        Friend LockCount As Integer

        Friend Sub New(database As Database, name As String, isNamedDrawing As Boolean)
            Me.Database = database
            Me.Name = name
            Me.IsNamedDrawing = isNamedDrawing
        End Sub

        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New Editor
        ''' <summary>The drawing's full file path.</summary>
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsNamedDrawing As Boolean

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>Write while a lock from LockDocument is held, else NotLocked.</summary>
        Public Function LockMode() As DocumentLockMode
            Return If(LockCount > 0, DocumentLockMode.Write, DocumentLockMode.NotLocked)
        End Function

        ''' <summary>Queues the text for the command line; the console runs it after the current command.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' This stub ignores wrapUpInactiveDoc and echoCommand and only queues the text,
            ' whereas the host uses echoCommand to decide whether the command is echoed on the
            ' command line.
            If activate Then Core.Application.DocumentManager.MdiActiveDocument = Me
            Core.Application.DocumentManager.Pending.Enqueue(command)
        End Sub

        Public Sub CloseAndDiscard()
            Core.Application.DocumentManager.Close(Me)
        End Sub

        Public Shared Operator =(a As Document, b As Document) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Document, b As Document) As Boolean
            Return a IsNot b
        End Operator

    End Class

    Public Enum DocumentLockMode
        NotLocked = 2
        Write = 4
    End Enum

    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Private mDocument As Document

        Friend Sub New(document As Document)
            mDocument = document
            document.LockCount += 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mDocument IsNot Nothing Then mDocument.LockCount -= 1
            mDocument = Nothing
        End Sub

    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)

        Private ReadOnly mDocuments As New List(Of Document)
        Private mActive As Document

        ''' <summary>Strings sent by SendStringToExecute, waiting for the console.</summary>
        Friend ReadOnly Pending As New Queue(Of String)

        Friend Sub New()
        End Sub

        Public Event DocumentBecameCurrent As EventHandler(Of DocumentCollectionEventArgs)
        Public Event DocumentDestroyed As EventHandler(Of DocumentDestroyedEventArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return mDocuments.Count
            End Get
        End Property

        ''' <summary>Setting it also makes the document's database the working database.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return mActive
            End Get
            Set(value As Document)
                If value Is mActive Then Return
                mActive = value
                HostApplicationServices.WorkingDatabase = value?.Database
                If value IsNot Nothing Then RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(value))
            End Set
        End Property

        ''' <summary>Reads the drawing file into a new document and makes it the active one.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            ' forReadOnly is ignored in this stub, which always opens the drawing the same way,
            ' unlike the host, which opens the drawing read-only when it is true.
            fileName = FindFile(fileName)
            Dim db As New Database(False, True)
            Try
                db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, False, "")
            Catch
                db.Dispose()
                Throw
            End Try
            Return Add(New Document(db, IO.Path.GetFullPath(fileName), True))
        End Function

        ''' <summary>The host's file system ignores case: the file's real path, whatever the case of the given one.</summary>
        Private Shared Function FindFile(fileName As String) As String
            Dim found = IO.Path.GetFullPath(fileName)
            If IO.File.Exists(found) Then Return found
            Dim path = IO.Path.GetPathRoot(found)
            For Each part In found.Substring(path.Length).Split(IO.Path.DirectorySeparatorChar)
                If Not IO.Directory.Exists(path) Then Return found
                path = If(IO.Directory.GetFileSystemEntries(path).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)), IO.Path.Combine(path, part))
            Next
            Return path
        End Function

        Friend Function Add(doc As Document) As Document
            mDocuments.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function

        Friend Sub Close(doc As Document)
            If Not mDocuments.Remove(doc) Then Return
            If mActive Is doc Then MdiActiveDocument = mDocuments.FirstOrDefault()
            doc.Database.Dispose()
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs)
        End Sub

        ''' <summary>The index-th open document: Cast(Of Document)(0) is the first.</summary>
        Public Function Cast(Of TResult)(index As Integer) As TResult
            Return mDocuments.Cast(Of TResult)().ElementAt(index)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return mDocuments.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    ''' <summary>
    ''' Unlike the host's class, whose arguments carry the FileName of the closed drawing, these
    ''' arguments carry nothing.
    ''' </summary>
    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

    Public Class DocumentActivationChangedEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

End Namespace
