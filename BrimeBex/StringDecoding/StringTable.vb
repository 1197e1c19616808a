' String table StringDecoding.StringTable: the resource keys ResourceImages reads; each member returns its own name.
Namespace StringDecoding
''' <summary>
''' Exposes fifteen read-only string properties, GetText0 to GetText14, each set once when the
''' module is first used and unchangeable afterwards, so every read returns the same fixed text.
''' </summary>
Friend Module StringTable
    Public ReadOnly Property GetText0 As String = "GetText0"
    Public ReadOnly Property GetText1 As String = "GetText1"
    Public ReadOnly Property GetText2 As String = "GetText2"
    Public ReadOnly Property GetText3 As String = "GetText3"
    Public ReadOnly Property GetText4 As String = "GetText4"
    Public ReadOnly Property GetText5 As String = "GetText5"
    Public ReadOnly Property GetText6 As String = "GetText6"
    Public ReadOnly Property GetText7 As String = "GetText7"
    Public ReadOnly Property GetText8 As String = "GetText8"
    Public ReadOnly Property GetText9 As String = "GetText9"
    Public ReadOnly Property GetText10 As String = "GetText10"
    Public ReadOnly Property GetText11 As String = "GetText11"
    Public ReadOnly Property GetText12 As String = "GetText12"
    Public ReadOnly Property GetText13 As String = "GetText13"
    Public ReadOnly Property GetText14 As String = "GetText14"
End Module
End Namespace
