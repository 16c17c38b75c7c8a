' Stand-in for OxyPlot.Wpf's PngExporter (OxyPlot.Wpf is not served by a registry): writes a PNG
' of a plot through OxyPlot.SkiaSharp.
Public Class PngExporter

    ''' <summary>
    ''' Writes model as a PNG of width × height pixels on the given background, drawn at resolution
    ''' dpi. The model's own background is restored afterwards.
    ''' </summary>
    Public Shared Sub Export(model As PlotModel, fileName As String, width As Integer, height As Integer, background As OxyColor, resolution As Double)
        Dim own = model.Background
        model.Background = background
        Try
            SkiaSharp.PngExporter.Export(model, fileName, width, height, CSng(resolution))
        Finally
            model.Background = own
        End Try
    End Sub

End Class
