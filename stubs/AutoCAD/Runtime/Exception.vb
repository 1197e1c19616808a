' Stand-in for the CAD host's API (not the real program): Autodesk.AutoCAD.Runtime.Exception.
Namespace Autodesk.AutoCAD.Runtime

    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace
