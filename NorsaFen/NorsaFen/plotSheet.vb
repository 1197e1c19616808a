' One sheet of a plot job, read from JSON. The plotting code fills logs, errMsg and outputresult.
Namespace NorsaFen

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

End Namespace
