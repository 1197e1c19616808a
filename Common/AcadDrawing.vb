Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace BrimeBex
''' <summary>A drawing's database with the transaction its objects are opened in.</summary>
Public Class AcadDrawing
    Public ReadOnly Property Database As Database
    ''' <summary>
    ''' Every accessor below opens its object through this transaction, so it must still be active
    ''' whenever they are called.
    ''' </summary>
    Public ReadOnly Property Transaction As Transaction

    Public Sub New(ByVal db As Database, ByVal tr As Transaction)
        Database = db
        Transaction = tr
    End Sub

    ''' <summary>The host document showing this database; Nothing for a side database.</summary>
    Public ReadOnly Property Document As Document
        Get
            ' Matching is by object identity, so a separately opened database of the same file is
            ' not matched and gives Nothing.
            For Each d As Document In AcApp.DocumentManager
                If d.Database Is Database Then Return d
            Next
            Return Nothing
        End Get
    End Property

    Public Function Blocks(ByVal mode As OpenMode) As BlockTable
        Return DirectCast(Transaction.GetObject(Database.BlockTableId, mode), BlockTable)
    End Function

    Public Function Layers(ByVal mode As OpenMode) As LayerTable
        Return DirectCast(Transaction.GetObject(Database.LayerTableId, mode), LayerTable)
    End Function

    ''' <summary>The layout dictionary.</summary>
    Public Function Layouts(ByVal mode As OpenMode) As DBDictionary
        Return DirectCast(Transaction.GetObject(Database.LayoutDictionaryId, mode), DBDictionary)
    End Function

    ''' <summary>The host's current layout.</summary>
    Public Function CurLayout(ByVal mode As OpenMode) As Layout
        ' The layout name comes from the host's LayoutManager rather than from this database, and
        ' it is looked up in this drawing's layout dictionary; that dictionary is opened for read,
        ' while the layout gets the requested mode.
        Return DirectCast(Transaction.GetObject(Layouts(OpenMode.ForRead).GetAt(LayoutManager.Current.CurrentLayout), mode), Layout)
    End Function

    Public Function ModelSpace(ByVal mode As OpenMode) As BlockTableRecord
        ' The block table is only read; the requested mode applies to the model space record
        ' alone.
        Return DirectCast(Transaction.GetObject(Blocks(OpenMode.ForRead)(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
    End Function
End Class
End Namespace
