Imports Autodesk.AutoCAD.DatabaseServices

Namespace BrimeBex
''' <summary>Unlocks the locked layers of objects about to be written, and locks them again on Restore.</summary>
Public Class UnlockLayer
    Private ReadOnly mUnlocked As New List(Of LayerTableRecord)

    Public Sub Unlock(ByVal obj As DBObject, ByVal tr As Transaction)
        Dim ent As Entity = TryCast(obj, Entity)
        If ent Is Nothing Then Exit Sub
        Dim ltr As LayerTableRecord = DirectCast(tr.GetObject(ent.LayerId, OpenMode.ForRead), LayerTableRecord)
        If Not ltr.IsLocked Then Exit Sub
        ltr.UpgradeOpen()
        ltr.IsLocked = False
        mUnlocked.Add(ltr)
    End Sub

    Public Sub Restore()
        For Each ltr As LayerTableRecord In mUnlocked
            ltr.IsLocked = True
        Next
        mUnlocked.Clear()
    End Sub
End Class
End Namespace
