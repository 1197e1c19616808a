' Stand-in for the CAD host's API (not the real program): the plot engine (writes PDF pages with PDFsharp) and its progress dialog.
Imports Autodesk.AutoCAD.DatabaseServices
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Autodesk.AutoCAD.PlottingServices

    Public Enum ProcessPlotState
        NotPlotting = 0
        ForegroundPlotting = 2
    End Enum

    Public Enum PlotMessageIndex
        DialogTitle = 0
        CancelJobButtonMessage = 1
        CancelSheetButtonMessage = 2
        SheetSetProgressCaption = 3
        SheetProgressCaption = 4
    End Enum

    Public NotInheritable Class PlotFactory

        Public Shared ReadOnly Property ProcessPlotState As ProcessPlotState

        Friend Shared Sub SetState(state As ProcessPlotState)
            _ProcessPlotState = state
        End Sub

        Public Shared Function CreatePublishEngine() As PlotEngine
            Return New PlotEngine
        End Function

    End Class

    Public Class PlotPageInfo
    End Class

    ' Holds what a real progress window would show; no window is opened.
    Public Class PlotProgress
        Implements IDisposable

        Private ReadOnly _messages As New Dictionary(Of PlotMessageIndex, String)

        Public Property PlotMsgString(index As PlotMessageIndex) As String
            Get
                Dim s As String = Nothing
                _messages.TryGetValue(index, s)
                Return s
            End Get
            Set(value As String)
                _messages(index) = value
            End Set
        End Property

        Public Property LowerPlotProgressRange As Integer
        Public Property UpperPlotProgressRange As Integer
        Public Property PlotProgressPos As Integer
        Public Property LowerSheetProgressRange As Integer
        Public Property UpperSheetProgressRange As Integer
        Public Property SheetProgressPos As Integer
        Public Property IsVisible As Boolean

        Public Sub OnBeginPlot()
        End Sub

        Public Sub OnBeginSheet()
        End Sub

        Public Sub OnEndSheet()
        End Sub

        Public Sub OnEndPlot()
            IsVisible = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            IsVisible = False
        End Sub

    End Class

    Public Class PlotProgressDialog
        Inherits PlotProgress

        ''' <summary>
        ''' All three arguments are ignored here, while AutoCAD's dialog uses them for preview mode,
        ''' the sheet count and whether a cancel-sheet button appears.
        ''' </summary>
        Public Sub New(isPreview As Boolean, numberOfSheets As Integer, showCancelSheetButton As Boolean)
        End Sub

    End Class

    Public Class PlotEngine
        Implements IDisposable

        Private _pdf As PdfDocument
        Private _text As Text.StringBuilder
        Private _fileName As String
        Private _docName As String
        Private _page As PlotInfo

        Public Sub BeginPlot(progress As PlotProgress, parameters As Object)
            PlotFactory.SetState(ProcessPlotState.ForegroundPlotting)
        End Sub

        ''' <summary>
        ''' Copies is ignored here, so a file always holds one set of pages, unlike AutoCAD, which
        ''' passes the count to the device.
        ''' </summary>
        Public Sub BeginDocument(info As PlotInfo, documentName As String, parameters As Object, copies As Integer, plotToFile As Boolean, fileName As String)
            If Not info.IsValidated Then Throw New Runtime.Exception("eInvalidInput: plot info is not validated")
            Dim device As PlotDevice = info.ValidatedConfig.Device
            If device.Name = "None" Then Throw New Runtime.Exception("eNoPlotDevice: no plot device is set")
            If device.MustPlotToFile AndAlso Not plotToFile Then Throw New Runtime.Exception("eInvalidInput: " & device.Name & " must plot to a file")
            _docName = documentName
            _fileName = If(plotToFile, fileName, Nothing)
            ' Without a file nothing is produced here, where AutoCAD would send the job to the
            ' device.
            If _fileName Is Nothing Then Return
            If device.Driver.ToUpperInvariant().Contains("PDF") Then
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
                _pdf = New PdfDocument
            Else
                _text = New Text.StringBuilder
            End If
        End Sub

        Public Sub BeginPage(pageInfo As PlotPageInfo, info As PlotInfo, lastPage As Boolean, parameters As Object)
            If Not info.IsValidated Then Throw New Runtime.Exception("eInvalidInput: plot info is not validated")
            _page = info
        End Sub

        Public Sub BeginGenerateGraphics(parameters As Object)
        End Sub

        Public Sub EndGenerateGraphics(parameters As Object)
        End Sub

        ' A sheet is drawn as its paper with the layout and drawing names: no renderer stands behind it.
        Public Sub EndPage(parameters As Object)
            Dim ps As PlotSettings = _page.ValidatedSettings
            Dim size As Double() = PlotCatalogue.PaperSize(ps.CanonicalMediaName)
            Dim w As Double = size(0), h As Double = size(1)
            If ps.PlotRotation = PlotRotation.Degrees090 OrElse ps.PlotRotation = PlotRotation.Degrees270 Then
                w = size(1) : h = size(0)
            End If
            Dim layout As Layout = _page.LayoutObject()
            Dim layoutName As String = If(layout Is Nothing, "", layout.LayoutName)
            Dim drawing As String = If(layout Is Nothing OrElse layout.ObjectId.Database.Filename = "", _docName, layout.ObjectId.Database.Filename)
            If _pdf IsNot Nothing Then
                Dim page As PdfPage = _pdf.AddPage()
                page.Width = XUnit.FromMillimeter(w)
                page.Height = XUnit.FromMillimeter(h)
                Using g As XGraphics = XGraphics.FromPdfPage(page)
                    Dim font As New XFont("Arial", 12)
                    g.DrawRectangle(XPens.Black, XUnit.FromMillimeter(5).Point, XUnit.FromMillimeter(5).Point, XUnit.FromMillimeter(w - 10).Point, XUnit.FromMillimeter(h - 10).Point)
                    g.DrawString("Layout: " & layoutName, font, XBrushes.Black, 40, 50)
                    g.DrawString("Drawing: " & drawing, font, XBrushes.Black, 40, 70)
                End Using
            ElseIf _text IsNot Nothing Then
                _text.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "PAGE {0} x {1} mm; layout {2}; drawing {3}; style {4}", w, h, layoutName, drawing, ps.CurrentStyleSheet))
            End If
            _page = Nothing
        End Sub

        Public Sub EndDocument(parameters As Object)
            If _pdf IsNot Nothing Then
                _pdf.Save(_fileName)
                _pdf.Dispose()
            ElseIf _text IsNot Nothing Then
                System.IO.File.WriteAllText(_fileName, _text.ToString())
            End If
            _pdf = Nothing
            _text = Nothing
        End Sub

        Public Sub EndPlot(parameters As Object)
            PlotFactory.SetState(ProcessPlotState.NotPlotting)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _pdf IsNot Nothing Then _pdf.Dispose()
            _pdf = Nothing
            PlotFactory.SetState(ProcessPlotState.NotPlotting)
        End Sub

    End Class

End Namespace
