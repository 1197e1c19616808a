' Stand-in for the CAD host's API (not the real program): plot-settings enumerations.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum PlotRotation
        Degrees000 = 0
        Degrees090 = 1
        Degrees180 = 2
        Degrees270 = 3
    End Enum

    ''' <summary>
    ''' Only millimetres here, while AutoCAD also has inches and pixels.
    ''' </summary>
    Public Enum PlotPaperUnit
        Millimeters = 1
    End Enum

    Public Enum PlotType
        Extents = 1
        Window = 4
        Layout = 5
    End Enum

    Public Enum StdScaleType
        ScaleToFit = 0
        StdScale1To1 = 16
    End Enum

    Public Enum ShadePlotResLevel
        Normal = 2
    End Enum

    Public Enum PlotSettingsShadePlotType
        AsDisplayed = 0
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
