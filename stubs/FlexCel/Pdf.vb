' Stand-in for FlexCel.Pdf (FlexCel is not served by a registry): PdfWriter draws one page and
' hands the work on to PdfSharpCore.
Imports System.IO
Imports FlexCel.Core
Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Pdf

Namespace Pdf

    ''' <summary>
    ''' Coordinates are in points. With YAxisGrowsDown y is measured down from the top of the page;
    ''' otherwise up from its bottom. DrawString places the text's baseline at y.
    ''' </summary>
    Public Class PdfWriter
        Public Property Compress As Boolean
        Public Property PageSize As New TPaperDimensions(TPaperSize.A4)
        Public Property YAxisGrowsDown As Boolean

        Private document As PdfDocument
        Private graphics As XGraphics
        Private output As Stream

        Public Sub BeginDoc(stream As Stream)
            output = stream
            document = New PdfDocument()
            Dim page = document.AddPage()
            page.Width = XUnit.FromPoint(PageSize.Width)
            page.Height = XUnit.FromPoint(PageSize.Height)
            graphics = XGraphics.FromPdfPage(page)
        End Sub

        Private Function Top(y As Double, height As Double) As Double
            Return If(YAxisGrowsDown, y, PageSize.Height - y - height)
        End Function

        Public Sub DrawString(text As String, font As TUIFont, brush As TUISolidBrush, x As Double, y As Double)
            graphics.DrawString(text, font.Font, brush.Brush, x, Top(y, 0))
        End Sub

        Public Sub FillRectangle(brush As TUISolidBrush, x As Double, y As Double, width As Double, height As Double)
            graphics.DrawRectangle(brush.Brush, x, Top(y, height), width, height)
        End Sub

        Public Sub DrawLine(pen As TUIPen, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            graphics.DrawLine(New XPen(pen.Color.ToXColor(), pen.Width), x1, Top(y1, 0), x2, Top(y2, 0))
        End Sub

        ''' <summary>The third argument (image attributes) is not used.</summary>
        Public Sub DrawImage(image As TUIImage, rect As TUIRectangle, attributes As Object)
            graphics.DrawImage(image.Image, rect.X, Top(rect.Y, rect.Height), rect.Width, rect.Height)
        End Sub

        ''' <summary>Writes the PDF into the stream given to BeginDoc and leaves the stream open.</summary>
        Public Sub EndDoc()
            document.Options.CompressContentStreams = Compress
            graphics.Dispose()
            document.Save(output, False)
        End Sub
    End Class

End Namespace
