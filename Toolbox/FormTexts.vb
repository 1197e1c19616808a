Imports System.Globalization
Imports System.Text

Namespace FENROTOR.DST.Publish.frmDST_NEW

''' <summary>
''' The values of a form's named check boxes, radio buttons, text boxes, combo boxes and number
''' boxes as text ("Name=value" lines), and back. Controls in the excluded list, and all
''' controls inside them, are left out.
''' </summary>
Public Module FormTexts
    ''' <summary>
    ''' Each value is written as "Name=value" plus LF, with backslash, CR and LF escaped, so "a\b"
    ''' followed by CRLF becomes "a\\b\r\n" on one line.
    ''' </summary>
    Public Function SaveToText(form As Form, excluded As List(Of Control)) As String
        Dim sb As New StringBuilder
        Dim names As New HashSet(Of String)
        For Each c In AllControls(form, excluded)
            Dim value As String = ValueOf(c)
            ' Controls of unhandled types, unnamed controls and every repeat of a name already
            ' written are skipped.
            If value Is Nothing OrElse c.Name = "" OrElse Not names.Add(c.Name) Then Continue For
            sb.Append(c.Name).Append("="c).Append(value.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")).Append(vbLf)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Empty or null text leaves the form unchanged.
    ''' </summary>
    Public Sub LoadFromText(form As Form, text As String, Optional excluded As List(Of Control) = Nothing)
        If String.IsNullOrEmpty(text) Then Exit Sub
        Dim values As New Dictionary(Of String, String)
        For Each line In text.Split(vbLf(0))
            Dim i As Integer = line.IndexOf("="c)
            ' The name ends at the first "=", so values may contain "="; lines with no name, such
            ' as the trailing empty line, are skipped, and for a repeated name the first value
            ' wins.
            If i > 0 AndAlso Not values.ContainsKey(line.Substring(0, i)) Then values.Add(line.Substring(0, i), Unescape(line.Substring(i + 1)))
        Next
        For Each c In AllControls(form, excluded)
            Dim value As String = Nothing
            If c.Name = "" OrElse ValueOf(c) Is Nothing OrElse Not values.TryGetValue(c.Name, value) Then Continue For
            ' The value is removed once used, so a later control with the same name keeps its
            ' value, as SaveToText writes only the first.
            values.Remove(c.Name)
            SetValue(c, value)
        Next
    End Sub

    Private Function AllControls(parent As Control, excluded As List(Of Control)) As List(Of Control)
        Dim res As New List(Of Control)
        For Each c As Control In parent.Controls
            ' An excluded control is skipped together with everything inside it, because its
            ' children are never visited.
            If excluded IsNot Nothing AndAlso excluded.Contains(c) Then Continue For
            res.Add(c)
            ' Depth-first, with each parent before its children, in the same order for saving and
            ' loading.
            res.AddRange(AllControls(c, excluded))
        Next
        Return res
    End Function

    Private Function ValueOf(c As Control) As String
        If TypeOf c Is CheckBox Then Return CType(c, CheckBox).Checked.ToString
        If TypeOf c Is RadioButton Then Return CType(c, RadioButton).Checked.ToString
        ' Invariant culture keeps "." as the decimal mark, matching the parse in SetValue.
        If TypeOf c Is NumericUpDown Then Return CType(c, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
        If TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox Then Return c.Text
        Return Nothing
    End Function

    Private Sub SetValue(c As Control, value As String)
        Dim flag As Boolean, number As Decimal
        If TypeOf c Is CheckBox Then
            If Boolean.TryParse(value, flag) Then CType(c, CheckBox).Checked = flag
        ElseIf TypeOf c Is RadioButton Then
            If Boolean.TryParse(value, flag) Then CType(c, RadioButton).Checked = flag
        ElseIf TypeOf c Is NumericUpDown Then
            Dim box = CType(c, NumericUpDown)
            ' Stored values are clamped into range, since NumericUpDown throws on a Value outside
            ' Minimum..Maximum: 150 with Maximum 100 becomes 100.
            If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then box.Value = Math.Min(Math.Max(number, box.Minimum), box.Maximum)
        ElseIf TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDownList Then
            Dim index As Integer = CType(c, ComboBox).FindStringExact(value)
            If index >= 0 Then CType(c, ComboBox).SelectedIndex = index
        Else
            c.Text = value
        End If
    End Sub

    Private Function Unescape(s As String) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        Do While i < s.Length
            ' A backslash at the very end is kept as it is. "\r" gives CR, "\n" gives LF and any
            ' other escaped character is kept as itself, so "\\" gives "\".
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                i += 1
                sb.Append(If(s(i) = "r"c, vbCr, If(s(i) = "n"c, vbLf, s(i).ToString)))
            Else
                sb.Append(s(i))
            End If
            i += 1
        Loop
        Return sb.ToString
    End Function
End Module

End Namespace
