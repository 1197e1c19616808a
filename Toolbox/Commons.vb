Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Toolbox

Public NotInheritable Class Commons1
    ''' <summary>Set for unattended runs: no log window, message boxes go to standard error.</summary>
    Public Shared suppressedUI As Boolean

    Private Sub New()
    End Sub

    ''' <summary>Sets no licence flag: nothing here is gated by it.</summary>
    Public Shared Sub Activate(password As String)
    End Sub

    ''' <summary>
    ''' Lets the user pick a folder, starting at startPath (or rootPath when startPath is empty).
    ''' Returns "" on cancel.
    ''' </summary>
    Public Shared Function OokiiBrowseFolder(startPath As String, description As String, rootPath As String, showNewFolderButton As Boolean) As String
        Using dlg As New FolderBrowserDialog
            dlg.Description = description
            dlg.ShowNewFolderButton = showNewFolderButton
            dlg.SelectedPath = If(String.IsNullOrEmpty(startPath), rootPath, startPath)
            If dlg.ShowDialog(Form.ActiveForm) = DialogResult.OK Then Return dlg.SelectedPath
        End Using
        Return ""
    End Function
End Class

Public NotInheritable Class Commons2
    Private Sub New()
    End Sub

    ''' <summary>Sets no licence flag: nothing here is gated by it.</summary>
    Public Shared Sub Activate(password As String)
    End Sub
End Class

Public NotInheritable Class Commons4
    Private Sub New()
    End Sub

    Private Shared ReadOnly FeetInches As New Regex(
        "^(?<sign>-)?\s*(?:(?<ft>\d+(?:\.\d*)?)\s*'\s*-?\s*)?(?:(?<in>\d+(?:\.\d*)?)(?:\s+(?<num>\d+)\s*/\s*(?<den>\d+))?|(?<num>\d+)\s*/\s*(?<den>\d+))?\s*""?$")

    ''' <summary>
    ''' Reads a number written plainly (either decimal mark), as a fraction ("1 1/2") or in feet
    ''' and inches ("5'-6 1/2""", in inches). status tells whether text was a number; else 0.
    ''' </summary>
    Public Shared Function ValX(text As String, ByRef status As Boolean) As Double
        status = False
        If text Is Nothing Then Return 0
        Dim s As String = text.Trim
        Dim value As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse
           Double.TryParse(s.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            status = True
            Return value
        End If
        Dim m As Match = FeetInches.Match(s)
        If Not m.Success OrElse Not (m.Groups("ft").Success OrElse m.Groups("in").Success OrElse m.Groups("num").Success) Then Return 0
        If m.Groups("ft").Success Then value = Double.Parse(m.Groups("ft").Value, CultureInfo.InvariantCulture) * 12
        If m.Groups("in").Success Then value += Double.Parse(m.Groups("in").Value, CultureInfo.InvariantCulture)
        If m.Groups("num").Success Then
            Dim den As Double = Double.Parse(m.Groups("den").Value, CultureInfo.InvariantCulture)
            If den = 0 Then Return 0
            value += Double.Parse(m.Groups("num").Value, CultureInfo.InvariantCulture) / den
        End If
        status = True
        Return If(m.Groups("sign").Success, -value, value)
    End Function
End Class

Public NotInheritable Class Icons
    Public Enum IconName
        Open
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>A small drawn placeholder picture (an open folder).</summary>
    Public Shared Function GetIcon(name As IconName) As Image
        Return Draw(Sub(g)
                        g.FillRectangle(Brushes.Goldenrod, 1, 3, 6, 2)
                        g.FillRectangle(Brushes.Goldenrod, 1, 4, 13, 10)
                        g.FillPolygon(Brushes.Gold, {New Point(3, 7), New Point(15, 7), New Point(13, 14), New Point(1, 14)})
                        g.DrawRectangle(Pens.SaddleBrown, 1, 4, 13, 10)
                    End Sub)
    End Function

    ''' <summary>A transparent 16 x 16 picture that paint draws on.</summary>
    Public Shared Function Draw(paint As Action(Of Graphics)) As Image
        Dim bmp As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(bmp)
            paint(g)
        End Using
        Return bmp
    End Function
End Class

End Namespace
