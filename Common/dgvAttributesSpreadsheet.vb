Imports System.Globalization
Imports System.Windows.Forms

Namespace FENROTOR.AutoCAD.Attribute.Spreadsheet
''' <summary>The attribute grid: the members the block/attribute data and the plug-in use.</summary>
Public Class dgvAttributesSpreadsheet
    ''' <summary>Licence flag: set only by a passed activation, which nothing here performs.</summary>
    Public Shared DBPRO_LICENCED As Boolean
    ''' <summary>
    ''' be and TableLayoutDone gate the block data the way DBPRO_LICENCED does (a silent early exit in
    ''' the data constructors, unrelated to what the grid shows): licence-like, so they stay False too.
    ''' </summary>
    Public Shared be As Boolean
    Public Shared TableLayoutDone As Boolean
    Public Shared Canceled As Boolean
    ''' <summary>Unit of lengths shown: True feet-inches, False or Nothing plain numbers.</summary>
    Public Shared Imperial As Boolean?
    ''' <summary>Marks a row handle as a copy of the reference with the handle that follows.</summary>
    Public Shared prefix_for_clonedBrefData As String = "+"

    Public Property DataGridView As DataGridView

    ''' <summary>Sets no licence flag.</summary>
    Public Shared Sub Activate(ByVal password As String)
    End Sub

    ''' <summary>A length as text: feet and inches when imperial is True (1'-6.5"), else a plain number.</summary>
    Public Shared Function ValueToString(ByVal value As Double, ByVal imperial As Boolean?) As String
        If imperial = True Then
            Dim feet As Double = Math.Floor(Math.Abs(value) / 12)
            Dim inches As Double = Math.Abs(value) - feet * 12
            Return If(value < 0, "-", "") & feet.ToString(CultureInfo.InvariantCulture) & "'-" & inches.ToString("0.####", CultureInfo.InvariantCulture) & """"
        End If
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
