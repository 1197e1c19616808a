' Stand-in for the CAD host's API (not the real program): plot configurations, plot info and its validator.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.PlottingServices

    ''' <summary>
    ''' PlotConfig wraps one catalogue device, and PlotConfigManager holds the current
    ''' configuration. PlotInfoValidator takes a PlotInfo's override settings, or else its layout's,
    ''' and stores a validated copy together with its configuration. IsValidated then reports on
    ''' that stored pair.
    ''' </summary>
    Public Enum PlotToFileCapability
        NoPlotToFile = 0
        PlotToFileAllowed = 1
        MustPlotToFile = 2
    End Enum

    Public Enum MatchingPolicy
        MatchDisabled = 0
        MatchEnabled = 1
    End Enum

    Public Class PlotConfig

        Friend ReadOnly Device As PlotDevice

        Friend Sub New(device As PlotDevice)
            Me.Device = device
        End Sub

        Public ReadOnly Property DeviceName As String
            Get
                Return Device.Name
            End Get
        End Property

        Public ReadOnly Property DriverName As String
            Get
                Return Device.Driver
            End Get
        End Property

        Public ReadOnly Property PortName As String
            Get
                Return Device.Port
            End Get
        End Property

        Public ReadOnly Property PlotToFileCapability As PlotToFileCapability
            Get
                If Device.MustPlotToFile Then Return PlotToFileCapability.MustPlotToFile
                Return If(Device.Port = "", PlotToFileCapability.NoPlotToFile, PlotToFileCapability.PlotToFileAllowed)
            End Get
        End Property

        Friend Shared Function Find(deviceName As String) As PlotConfig
            Dim d As PlotDevice = PlotCatalogue.FindDevice(deviceName)
            If d Is Nothing Then Throw New Runtime.Exception("eInvalidInput: no plot device " & deviceName)
            Return New PlotConfig(d)
        End Function

    End Class

    Public NotInheritable Class PlotConfigManager

        Public Shared ReadOnly Property CurrentConfig As PlotConfig = PlotConfig.Find("None")

        Public Shared Function SetCurrentConfig(deviceName As String) As PlotConfig
            _CurrentConfig = PlotConfig.Find(deviceName)
            Return _CurrentConfig
        End Function

    End Class

    Public Class PlotInfo
        Implements IDisposable

        Public Property Layout As ObjectId
        Public Property OverrideSettings As PlotSettings
        Public ReadOnly Property ValidatedSettings As PlotSettings
        Public ReadOnly Property ValidatedConfig As PlotConfig

        Public ReadOnly Property IsValidated As Boolean
            Get
                Return _ValidatedConfig IsNot Nothing
            End Get
        End Property

        Friend Function LayoutObject() As Layout
            Return TryCast(Layout.Target(), Layout)
        End Function

        Friend Sub SetValidated(settings As PlotSettings, config As PlotConfig)
            _ValidatedSettings = settings
            _ValidatedConfig = config
        End Sub

        ''' <summary>
        ''' This does nothing in the stub. AutoCAD's PlotInfo wraps a native object, and its Dispose
        ''' releases that object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class PlotInfoValidator

        Public Property MediaMatchingPolicy As MatchingPolicy

        ' Checks the device and media of the settings (the override, else the layout's own) and gives
        ' PlotInfo a validated copy; media the device lacks are matched to its nearest size.
        Public Sub Validate(info As PlotInfo)
            Dim layout As Layout = info.LayoutObject()
            Dim source As PlotSettings = If(info.OverrideSettings, layout)
            If source Is Nothing Then Throw New Runtime.Exception("eInvalidInput: no layout or settings to validate")
            If layout IsNot Nothing AndAlso layout.ModelType <> source.ModelType Then
                Throw New Runtime.Exception("eInvalidInput: settings and layout differ in model type")
            End If
            Dim config As PlotConfig = PlotConfig.Find(source.PlotConfigurationName)
            Dim v As New PlotSettings(source.ModelType)
            v.CopyFrom(source)
            If config.Device.FindMedia(v.CanonicalMediaName) Is Nothing Then
                If MediaMatchingPolicy = MatchingPolicy.MatchDisabled Then
                    Throw New Runtime.Exception("eNoMatchingMedia: " & v.CanonicalMediaName)
                End If
                Dim size As Double() = PlotCatalogue.PaperSize(v.CanonicalMediaName)
                v.S.Media = config.Device.Media.OrderBy(Function(m) Math.Min(
                    Math.Abs(m.Width - size(0)) + Math.Abs(m.Height - size(1)),
                    Math.Abs(m.Width - size(1)) + Math.Abs(m.Height - size(0)))).First().Canonical
            End If
            info.SetValidated(v, config)
        End Sub

    End Class

End Namespace
