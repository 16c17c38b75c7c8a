' Stand-in for OxyPlot.Wpf's PlotView (OxyPlot.Wpf is not served by a registry): a WPF element
' that shows its Model as an image rendered by OxyPlot.SkiaSharp at the element's size.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

<Assembly: System.Windows.Markup.XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")>

Public Class PlotView
    Inherits FrameworkElement

    Public Shared ReadOnly ModelProperty As DependencyProperty = DependencyProperty.Register(
        "Model", GetType(PlotModel), GetType(PlotView), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Model As PlotModel
        Get
            Return CType(GetValue(ModelProperty), PlotModel)
        End Get
        Set(value As PlotModel)
            SetValue(ModelProperty, value)
        End Set
    End Property

    ' Called again when Model changes (AffectsRender) and when the arranged size changes.
    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim w = CInt(ActualWidth), h = CInt(ActualHeight)
        If Model Is Nothing OrElse w < 1 OrElse h < 1 Then Return
        Using png As New MemoryStream()
            Dim exporter As New SkiaSharp.PngExporter With {.Width = w, .Height = h}
            exporter.Export(Model, png)
            png.Position = 0
            Dim image As New BitmapImage()
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            image.StreamSource = png
            image.EndInit()
            dc.DrawImage(image, New Rect(0, 0, ActualWidth, ActualHeight))
        End Using
    End Sub

End Class
