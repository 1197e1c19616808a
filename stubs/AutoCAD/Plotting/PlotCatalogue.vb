' Stand-in for the CAD host's API (not the real program): the built-in plot devices, media and style sheets.
Imports System.Collections.Specialized

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Class PlotMedia
        Public Canonical As String
        Public Locale As String
        Public Width As Double
        Public Height As Double

        Public Sub New(canonical As String, locale As String, width As Double, height As Double)
            Me.Canonical = canonical
            Me.Locale = locale
            Me.Width = width
            Me.Height = height
        End Sub
    End Class

    Friend Class PlotDevice
        Public Name As String
        Public Driver As String
        Public Port As String
        Public MustPlotToFile As Boolean
        Public Media As PlotMedia()

        Public Sub New(name As String, driver As String, port As String, mustPlotToFile As Boolean, media As PlotMedia())
            Me.Name = name
            Me.Driver = driver
            Me.Port = port
            Me.MustPlotToFile = mustPlotToFile
            Me.Media = media
        End Sub

        Public Function FindMedia(canonical As String) As PlotMedia
            Return Media.FirstOrDefault(Function(m) String.Equals(m.Canonical, canonical, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Friend Module PlotCatalogue

        Private Function Iso(sheet As String, w As Double, h As Double) As PlotMedia
            Dim size As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.00} x {1:0.00} MM", w, h)
            Return New PlotMedia("ISO_full_bleed_" & sheet & "_(" & size.Replace(" ", "_") & ")", "ISO full bleed " & sheet & " (" & size & ")", w, h)
        End Function

        ''' <summary>
        ''' The device list is fixed here, whereas AutoCAD lists the plotter configurations
        ''' installed on the machine.
        ''' </summary>
        Public ReadOnly Devices As PlotDevice() = {
            New PlotDevice("None", "", "", False, {New PlotMedia("none_user_media", "none_user_media", 297, 210)}),
            New PlotDevice("DWG To PDF.pc3", "dwgtopdf.hdi", "", True, {
                Iso("A4", 297, 210), Iso("A4", 210, 297), Iso("A3", 420, 297), Iso("A3", 297, 420),
                Iso("A2", 594, 420), Iso("A1", 841, 594), Iso("A0", 1189, 841),
                New PlotMedia("ANSI_A_(8.50_x_11.00_Inches)", "ANSI A (8.50 x 11.00 Inches)", 215.9, 279.4),
                New PlotMedia("ANSI_B_(11.00_x_17.00_Inches)", "ANSI B (11.00 x 17.00 Inches)", 279.4, 431.8)}),
            New PlotDevice("Office Printer.pc3", "winprint.hdi", "LPT1:", False, {
                New PlotMedia("A4", "A4", 210, 297), New PlotMedia("A3", "A3", 297, 420),
                New PlotMedia("Letter", "Letter", 215.9, 279.4)})}

        Public ReadOnly StyleSheets As String() = {"monochrome.ctb", "acad.ctb", "Grayscale.ctb", "acad.stb", "monochrome.stb"}

        Public Function FindDevice(name As String) As PlotDevice
            Return Devices.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function DefaultMedia(device As String) As String
            Dim d As PlotDevice = FindDevice(device)
            Return If(d Is Nothing, "", d.Media(0).Canonical)
        End Function

        ' Width and height in mm of a medium, looked up on all devices; 0 x 0 when unknown.
        Public Function PaperSize(canonical As String) As Double()
            For Each d As PlotDevice In Devices
                Dim m As PlotMedia = d.FindMedia(canonical)
                If m IsNot Nothing Then Return {m.Width, m.Height}
            Next
            Return {0.0, 0.0}
        End Function

        Public Function ToCollection(items As IEnumerable(Of String)) As StringCollection
            Dim c As New StringCollection
            c.AddRange(items.ToArray())
            Return c
        End Function

    End Module

End Namespace
