' Stand-in for FlexCel.Core (FlexCel is not served by a registry): the formats, colours, fonts,
' brushes, pens, images and enums that the program's spreadsheet and PDF code uses.
Imports PdfSharpCore.Drawing

Namespace Core

    Public Enum TFileFormats
        Xls
        Xlsx
        Text
    End Enum

    Public Enum ColumnImportType
        General
    End Enum

    Public Enum TFlxFontStyles
        None = 0
        Bold = 1
    End Enum

    Public Enum TFlxPatternStyle
        None
        Solid
    End Enum

    Public Enum TUIFontStyle
        Regular = 0
        Bold = 1
    End Enum

    ''' <summary>
    ''' The members here count from 0 (A4 = 0, Letter = 1), unlike FlexCel, whose TPaperSize follows
    ''' Excel's paper codes (Letter = 1, A4 = 9). Code that stores or compares the numeric value
    ''' therefore gets different numbers in this stub.
    ''' </summary>
    Public Enum TPaperSize
        A4
        Letter
    End Enum

    ''' <summary>
    ''' Holds only red, green and blue with no alpha channel, unlike FlexCel's TUIColor, which also
    ''' carries alpha, so no colour here can be transparent.
    ''' </summary>
    Public Structure TUIColor
        Public ReadOnly R As Byte, G As Byte, B As Byte

        Private Sub New(r As Byte, g As Byte, b As Byte)
            Me.R = r : Me.G = g : Me.B = b
        End Sub

        Public Shared Function FromArgb(r As Integer, g As Integer, b As Integer) As TUIColor
            Return New TUIColor(CByte(r), CByte(g), CByte(b))
        End Function

        Friend Function ToXColor() As XColor
            Return XColor.FromArgb(R, G, B)
        End Function
    End Structure

    ''' <summary>The named colours of the PDF report (the standard web colours of the same names).</summary>
    Public NotInheritable Class Colors
        Public Shared ReadOnly Black As TUIColor = TUIColor.FromArgb(0, 0, 0)
        Public Shared ReadOnly Gray As TUIColor = TUIColor.FromArgb(128, 128, 128)
        Public Shared ReadOnly LightSteelBlue As TUIColor = TUIColor.FromArgb(176, 196, 222)
        Public Shared ReadOnly DarkBlue As TUIColor = TUIColor.FromArgb(0, 0, 139)
        Public Shared ReadOnly IndianRed As TUIColor = TUIColor.FromArgb(205, 92, 92)
        Public Shared ReadOnly DarkSeaGreen As TUIColor = TUIColor.FromArgb(143, 188, 143)
        Public Shared ReadOnly DarkOliveGreen As TUIColor = TUIColor.FromArgb(85, 107, 47)
        Public Shared ReadOnly LightGray As TUIColor = TUIColor.FromArgb(211, 211, 211)
    End Class

    Public Class TFlxFont
        Public Property Name As String = "Calibri"
        ''' <summary>Height in twentieths of a point.</summary>
        Public Property Size20 As Integer = 220
        Public Property Family As Integer
        Public Property CharSet As Integer
        Public Property Color As TUIColor = TUIColor.FromArgb(0, 0, 0)
        Public Property Style As TFlxFontStyles = TFlxFontStyles.None

        Friend Function Copy() As TFlxFont
            Return CType(MemberwiseClone(), TFlxFont)
        End Function
    End Class

    Public Class TFlxFillPattern
        Public Property Pattern As TFlxPatternStyle = TFlxPatternStyle.None
        Public Property FgColor As TUIColor = TUIColor.FromArgb(255, 255, 255)

        Friend Function Copy() As TFlxFillPattern
            Return CType(MemberwiseClone(), TFlxFillPattern)
        End Function
    End Class

    ''' <summary>A cell format. XlsFile keeps copies, so changing a format after AddFormat changes no cell.</summary>
    Public Class TFlxFormat
        Public Property Font As New TFlxFont
        Public Property FillPattern As New TFlxFillPattern

        Friend Function Copy() As TFlxFormat
            Return New TFlxFormat With {.Font = Font.Copy(), .FillPattern = FillPattern.Copy()}
        End Function
    End Class

    Public Structure TPaperDimensions
        ''' <summary>Page size in points.</summary>
        Public ReadOnly Width As Double, Height As Double

        Public Sub New(size As TPaperSize)
            If size = TPaperSize.A4 Then
                Width = 595.28 : Height = 841.89
            Else
                Width = 612 : Height = 792
            End If
        End Sub
    End Structure

    Public Structure TUIRectangle
        Public ReadOnly X As Double, Y As Double, Width As Double, Height As Double

        Public Sub New(x As Double, y As Double, width As Double, height As Double)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
    End Structure

    Public Class TUIFont
        Friend ReadOnly Font As XFont

        Private Sub New(font As XFont)
            Me.Font = font
        End Sub

        Public Shared Function Create(name As String, size As Single, Optional style As TUIFontStyle = TUIFontStyle.Regular) As TUIFont
            Return New TUIFont(New XFont(name, size, If(style = TUIFontStyle.Bold, XFontStyle.Bold, XFontStyle.Regular)))
        End Function
    End Class

    Public Class TUISolidBrush
        Friend ReadOnly Brush As XSolidBrush

        Private Sub New(color As TUIColor)
            Brush = New XSolidBrush(color.ToXColor())
        End Sub

        Public Shared Function Create(color As TUIColor) As TUISolidBrush
            Return New TUISolidBrush(color)
        End Function
    End Class

    Public Class TUIPen
        Friend ReadOnly Color As TUIColor
        Public Property Width As Double = 1.0

        Private Sub New(color As TUIColor)
            Me.Color = color
        End Sub

        Public Shared Function Create(color As TUIColor) As TUIPen
            Return New TUIPen(color)
        End Function
    End Class

    Public Class TUIImage
        Friend ReadOnly Image As XImage

        Private Sub New(image As XImage)
            Me.Image = image
        End Sub

        Public Shared Function FromFile(path As String) As TUIImage
            Return New TUIImage(XImage.FromFile(path))
        End Function
    End Class

End Namespace
