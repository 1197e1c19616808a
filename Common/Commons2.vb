Imports Autodesk.AutoCAD.DatabaseServices

Namespace BrimeBex
Public Module Commons2

    ''' <summary>Sets no licence flag: nothing is gated by it.</summary>
    Public Sub Activate(ByVal password As String)
    End Sub

    ''' <summary>The object of a hexadecimal handle, opened for read in the drawing's transaction; Nothing if absent.</summary>
    Public Function Handent(ByVal hexHandle As String, ByVal dwg As AcadDrawing) As DBObject
        Dim id As ObjectId = Handent(New Handle(Convert.ToInt64(hexHandle, 16)), dwg)
        If id.IsNull OrElse id.IsErased Then Return Nothing
        Return dwg.Transaction.GetObject(id, OpenMode.ForRead)
    End Function

    ''' <summary>The id of a handle in the drawing's database; ObjectId.Null if absent.</summary>
    Public Function Handent(ByVal h As Handle, ByVal dwg As AcadDrawing) As ObjectId
        Dim id As ObjectId = ObjectId.Null
        dwg.Database.TryGetObjectId(h, id)
        Return id
    End Function
End Module
End Namespace
