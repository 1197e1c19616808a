' Stand-in for the CAD host's API (not the real program): plot-settings enumerations.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum PlotRotation
        Degrees000 = 0
        Degrees090 = 1
        Degrees180 = 2
        Degrees270 = 3
    End Enum

    Public Enum PlotPaperUnit
        Inches = 0
        Millimeters = 1
        Pixels = 2
    End Enum

    Public Enum PlotType
        Display = 0
        Extents = 1
        Limits = 2
        View = 3
        Window = 4
        Layout = 5
    End Enum

    Public Enum StdScaleType
        ScaleToFit = 0
        StdScale1To1 = 16
    End Enum

    Public Enum ShadePlotResLevel
        Draft = 0
        Preview = 1
        Normal = 2
        Presentation = 3
        Maximum = 4
        Custom = 5
    End Enum

    Public Enum PlotSettingsShadePlotType
        AsDisplayed = 0
        Wireframe = 1
        Hidden = 2
        Rendered = 3
    End Enum

    Public Class CustomScale

        Public Sub New(numerator As Double, denominator As Double)
            Me.Numerator = numerator
            Me.Denominator = denominator
        End Sub

        Public ReadOnly Property Numerator As Double
        Public ReadOnly Property Denominator As Double

    End Class

End Namespace
