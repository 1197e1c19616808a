Imports Teigha.DatabaseServices

Namespace BrimeBex
''' <summary>
''' A block id with attribute values keyed by tag.
''' </summary>
Public Class BlockInfo
    Property BlockId As ObjectId

    ''' <summary>
    ''' Attribute handle and value
    ''' </summary>
    Property Attributes As New Dictionary(Of String, String)

End Class
End Namespace
