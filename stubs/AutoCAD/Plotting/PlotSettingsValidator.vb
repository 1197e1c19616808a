' Stand-in for the CAD host's API (not the real program): PlotSettingsValidator, the only way to change plot settings.
Imports System.Collections.Specialized
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Each setter writes its value straight into the settings' S record. The only checks are on
    ''' device, media and style-sheet names, which are looked up in PlotCatalogue; an unknown name
    ''' throws eInvalidInput.
    ''' </summary>
    Public Class PlotSettingsValidator

        Public Shared ReadOnly Property Current As New PlotSettingsValidator

        Private Shared Function Device(name As String) As PlotDevice
            Dim d As PlotDevice = PlotCatalogue.FindDevice(name)
            If d Is Nothing Then Throw New Runtime.Exception("eInvalidInput: no plot device " & name)
            Return d
        End Function

        Public Function GetPlotDeviceList() As StringCollection
            Return PlotCatalogue.ToCollection(PlotCatalogue.Devices.Select(Function(d) d.Name))
        End Function

        Public Function GetPlotStyleSheetList() As StringCollection
            Return PlotCatalogue.ToCollection(PlotCatalogue.StyleSheets)
        End Function

        ''' <summary>
        ''' This does nothing in the stub, because every list here is read from PlotCatalogue each
        ''' time it is asked for. AutoCAD's RefreshLists reloads the device and media lists that the
        ''' validator keeps for these settings.
        ''' </summary>
        Public Sub RefreshLists(ps As PlotSettings)
        End Sub

        Public Function GetCanonicalMediaNameList(ps As PlotSettings) As StringCollection
            Return PlotCatalogue.ToCollection(Device(ps.S.Device).Media.Select(Function(m) m.Canonical))
        End Function

        Public Function GetLocaleMediaName(ps As PlotSettings, index As Integer) As String
            Return Device(ps.S.Device).Media(index).Locale
        End Function

        Public Sub SetPlotConfigurationName(ps As PlotSettings, plotConfigName As String, mediaName As String)
            Dim d As PlotDevice = Device(plotConfigName)
            If mediaName Is Nothing Then mediaName = d.Media(0).Canonical
            If d.FindMedia(mediaName) Is Nothing Then Throw New Runtime.Exception("eInvalidInput: no media " & mediaName & " on " & d.Name)
            ps.S.Device = d.Name
            ps.S.Media = d.FindMedia(mediaName).Canonical
        End Sub

        Public Sub SetCanonicalMediaName(ps As PlotSettings, mediaName As String)
            Dim m As PlotMedia = Device(ps.S.Device).FindMedia(mediaName)
            If m Is Nothing Then Throw New Runtime.Exception("eInvalidInput: no media " & mediaName & " on " & ps.S.Device)
            ps.S.Media = m.Canonical
        End Sub

        Public Sub SetCurrentStyleSheet(ps As PlotSettings, styleSheetName As String)
            If styleSheetName <> "" AndAlso Not PlotCatalogue.StyleSheets.Contains(styleSheetName, StringComparer.OrdinalIgnoreCase) Then
                Throw New Runtime.Exception("eInvalidInput: no plot style table " & styleSheetName)
            End If
            ps.S.StyleSheet = styleSheetName
        End Sub

        Public Sub SetPlotRotation(ps As PlotSettings, rotation As PlotRotation)
            ps.S.Rotation = rotation
        End Sub

        Public Sub SetPlotPaperUnits(ps As PlotSettings, units As PlotPaperUnit)
            ps.S.PaperUnits = units
        End Sub

        Public Sub SetPlotWindowArea(ps As PlotSettings, window As Extents2d)
            ps.S.Window = {window.MinPoint.X, window.MinPoint.Y, window.MaxPoint.X, window.MaxPoint.Y}
        End Sub

        Public Sub SetPlotType(ps As PlotSettings, type As PlotType)
            ps.S.Type = type
        End Sub

        Public Sub SetUseStandardScale(ps As PlotSettings, useStandard As Boolean)
            ps.S.UseStdScale = useStandard
        End Sub

        Public Sub SetStdScaleType(ps As PlotSettings, scaleType As StdScaleType)
            ps.S.StdScaleType = scaleType
            ps.S.UseStdScale = True
        End Sub

        Public Sub SetStdScale(ps As PlotSettings, scale As Double)
            ps.S.StdScale = scale
        End Sub

        Public Sub SetCustomPrintScale(ps As PlotSettings, scale As CustomScale)
            ps.S.CustomScale = scale
            ps.S.UseStdScale = False
        End Sub

        Public Sub SetPlotCentered(ps As PlotSettings, centered As Boolean)
            ps.S.Centered = centered
        End Sub

        Public Sub SetPlotOrigin(ps As PlotSettings, origin As Point2d)
            ps.S.Origin = {origin.X, origin.Y}
        End Sub

        Public Sub SetPlotViewName(ps As PlotSettings, viewName As String)
            ps.S.ViewName = viewName
        End Sub

    End Class

End Namespace
