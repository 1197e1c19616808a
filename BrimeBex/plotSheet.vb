' One layout to publish and its outcome, carried in clsRun2Core's sheets through the JSON exchange
' with the console run, with its own log lines and error.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Newtonsoft.Json

Public Class plotSheet
    Public ID As Integer
    Public layoutname As String
    Public layoutnamehandle As String
    Public titleblockhandle As String
    Public outputfilename As String
    Public outputfolder As String
    Public subfolders As String
    Public pdfDestination As String
    Public outputresult As String

    Public logs As New List(Of String)
    Public errMsg As String

End Class
