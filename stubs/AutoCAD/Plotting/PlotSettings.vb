' Stand-in for the CAD host's API (not the real program): named plot settings (page setups).
Imports Autodesk.AutoCAD.Geometry
Imports Newtonsoft.Json.Linq

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class PlotSettings
        Inherits DBObject

        ' The values only PlotSettingsValidator changes.
        Friend Class Values
            Public Device As String = "None"
            Public Media As String = ""
            Public StyleSheet As String = ""
            Public Rotation As PlotRotation
            Public PaperUnits As PlotPaperUnit = PlotPaperUnit.Millimeters
            Public Type As PlotType
            Public UseStdScale As Boolean = True
            Public StdScaleType As StdScaleType = StdScaleType.ScaleToFit
            Public StdScale As Double = 1
            Public CustomScale As New CustomScale(1, 1)
            Public Centered As Boolean
            Public ViewName As String = ""
            Public Window As Double() = {0, 0, 0, 0}
            Public Origin As Double() = {0, 0}

            Public Function Copy() As Values
                Return CType(MemberwiseClone(), Values)
            End Function
        End Class

        Friend S As New Values

        Public Sub New(modelType As Boolean)
            Me.ModelType = modelType
            S.Type = If(modelType, PlotType.Extents, PlotType.Layout)
        End Sub

        Public ReadOnly Property ModelType As Boolean
        Public Property PlotSettingsName As String = ""

        Public ReadOnly Property PlotConfigurationName As String
            Get
                Return S.Device
            End Get
        End Property
        Public ReadOnly Property CanonicalMediaName As String
            Get
                Return S.Media
            End Get
        End Property
        Public ReadOnly Property CurrentStyleSheet As String
            Get
                Return S.StyleSheet
            End Get
        End Property
        Public ReadOnly Property PlotRotation As PlotRotation
            Get
                Return S.Rotation
            End Get
        End Property
        Public ReadOnly Property PlotPaperUnits As PlotPaperUnit
            Get
                Return S.PaperUnits
            End Get
        End Property
        Public ReadOnly Property PlotType As PlotType
            Get
                Return S.Type
            End Get
        End Property
        Public ReadOnly Property UseStandardScale As Boolean
            Get
                Return S.UseStdScale
            End Get
        End Property
        Public ReadOnly Property StdScaleType As StdScaleType
            Get
                Return S.StdScaleType
            End Get
        End Property
        Public ReadOnly Property StdScale As Double
            Get
                Return S.StdScale
            End Get
        End Property
        Public ReadOnly Property CustomPrintScale As CustomScale
            Get
                Return S.CustomScale
            End Get
        End Property
        Public ReadOnly Property PlotCentered As Boolean
            Get
                Return S.Centered
            End Get
        End Property
        Public ReadOnly Property PlotViewName As String
            Get
                Return S.ViewName
            End Get
        End Property
        Public ReadOnly Property PlotPaperSize As Point2d
            Get
                ' The size is found by media name on any device, whatever S.Device holds, unlike
                ' AutoCAD, which takes it from the set device's media.
                Dim size As Double() = PlotCatalogue.PaperSize(S.Media)
                Return New Point2d(size(0), size(1))
            End Get
        End Property
        Public ReadOnly Property PlotWindowArea As Extents2d
            Get
                Return New Extents2d(New Point2d(S.Window(0), S.Window(1)), New Point2d(S.Window(2), S.Window(3)))
            End Get
        End Property
        Public ReadOnly Property PlotOrigin As Point2d
            Get
                Return New Point2d(S.Origin(0), S.Origin(1))
            End Get
        End Property

        Public Property PlotPlotStyles As Boolean = True
        Public Property DrawViewportsFirst As Boolean = True
        Public Property PlotViewportBorders As Boolean
        Public Property PlotHidden As Boolean
        Public Property PlotTransparency As Boolean
        Public Property PrintLineweights As Boolean = True
        Public Property ScaleLineweights As Boolean
        Public Property ShadePlot As PlotSettingsShadePlotType
        Public Property ShadePlotResLevel As ShadePlotResLevel = ShadePlotResLevel.Normal
        Public Property ShadePlotCustomDpi As Short = 300

        Public Overloads Sub CopyFrom(source As PlotSettings)
            S = source.S.Copy()
            PlotSettingsName = source.PlotSettingsName
            PlotPlotStyles = source.PlotPlotStyles
            DrawViewportsFirst = source.DrawViewportsFirst
            PlotViewportBorders = source.PlotViewportBorders
            PlotHidden = source.PlotHidden
            PlotTransparency = source.PlotTransparency
            PrintLineweights = source.PrintLineweights
            ScaleLineweights = source.ScaleLineweights
            ShadePlot = source.ShadePlot
            ShadePlotResLevel = source.ShadePlotResLevel
            ShadePlotCustomDpi = source.ShadePlotCustomDpi
        End Sub

        ''' <summary>
        ''' Reading and writing JSON exist only in this stub, because AutoCAD's PlotSettings has no
        ''' such members and its values are changed through PlotSettingsValidator.
        ''' </summary>
        Friend Sub ReadJson(o As JObject)
            Dim t As JToken
            t = o("device") : If t IsNot Nothing Then S.Device = CStr(t) : S.Media = PlotCatalogue.DefaultMedia(S.Device)
            t = o("media") : If t IsNot Nothing Then S.Media = CStr(t)
            t = o("styleSheet") : If t IsNot Nothing Then S.StyleSheet = CStr(t)
            t = o("rotation") : If t IsNot Nothing Then S.Rotation = CType(CInt(t) And 3, PlotRotation)
            t = o("plotType") : If t IsNot Nothing Then S.Type = ParseEnum(Of PlotType)(t)
            t = o("paperUnits") : If t IsNot Nothing Then S.PaperUnits = ParseEnum(Of PlotPaperUnit)(t)
            t = o("window") : If t IsNot Nothing Then S.Window = t.Select(Function(v) CDbl(v)).ToArray()
            t = o("origin") : If t IsNot Nothing Then S.Origin = t.Select(Function(v) CDbl(v)).ToArray()
            t = o("scaleToFit")
            If t IsNot Nothing Then
                S.UseStdScale = True
                S.StdScaleType = If(CBool(t), StdScaleType.ScaleToFit, StdScaleType.StdScale1To1)
            End If
            t = o("customScale")
            If t IsNot Nothing Then
                S.UseStdScale = False
                S.CustomScale = New CustomScale(CDbl(t(0)), CDbl(t(1)))
            End If
            t = o("centered") : If t IsNot Nothing Then S.Centered = CBool(t)
            t = o("viewName") : If t IsNot Nothing Then S.ViewName = CStr(t)
            t = o("plotStyles") : If t IsNot Nothing Then PlotPlotStyles = CBool(t)
            t = o("lineweights") : If t IsNot Nothing Then PrintLineweights = CBool(t)
        End Sub

        Friend Sub WriteJson(o As JObject)
            o("device") = S.Device
            o("media") = S.Media
            o("styleSheet") = S.StyleSheet
            o("rotation") = CInt(S.Rotation)
            o("plotType") = S.Type.ToString()
            o("paperUnits") = S.PaperUnits.ToString()
            o("window") = JArray.FromObject(S.Window)
            o("origin") = JArray.FromObject(S.Origin)
            If S.UseStdScale Then
                o("scaleToFit") = (S.StdScaleType = StdScaleType.ScaleToFit)
            Else
                o("customScale") = New JArray(S.CustomScale.Numerator, S.CustomScale.Denominator)
            End If
            o("centered") = S.Centered
            o("viewName") = S.ViewName
            o("plotStyles") = PlotPlotStyles
            o("lineweights") = PrintLineweights
        End Sub

        Private Shared Function ParseEnum(Of T As Structure)(v As JToken) As T
            If v.Type = JTokenType.Integer Then Return CType([Enum].ToObject(GetType(T), CInt(v)), T)
            Return CType([Enum].Parse(GetType(T), CStr(v), True), T)
        End Function

    End Class

End Namespace
