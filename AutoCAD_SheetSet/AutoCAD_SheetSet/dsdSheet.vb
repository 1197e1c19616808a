' Holds one sheet entry from a parsed set: the drawing file path, the sheet name and the set that
' created it.
Namespace AutoCAD_SheetSet
Public Class dsdSheet
    Public Tag As String
    ''' <summary>
    ''' Friend limits creation to this assembly, such as the dsdSet parser.
    ''' </summary>
    Friend Sub New(ipath As String, shtName As String, setParent As dsdSet)
        _dwgPath = ipath
        _shtName = shtName
        _sheetSet = setParent
    End Sub
#Region "Private Members"
    Private _dwgPath As String
    Private _shtName As String
    Private _sheetSet As dsdSet
    ''' <summary>
    ''' Free slot for callers to attach any object. This class never reads it.
    ''' </summary>
    Public XTagObject As Object
#End Region

    Public ReadOnly Property Parent As dsdSet
        Get
            Return _sheetSet
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return _dwgPath
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _shtName
        End Get
    End Property

    Public ReadOnly Property DrawingName As String
        Get
            ' Gives the grouping key before upper-casing. For example, "C:\X\Plan.dwg" gives
            ' "Plan".
            Return System.IO.Path.GetFileNameWithoutExtension(_dwgPath)
        End Get
    End Property
End Class
End Namespace
