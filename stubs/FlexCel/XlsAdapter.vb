' Stand-in for FlexCel.XlsAdapter (FlexCel is not served by a registry): XlsFile keeps its sheets in
' memory, reads and writes .xls and .xlsx through NPOI, and reads and writes delimited text itself.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports FlexCel.Core
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace XlsAdapter

    Public Class TProtection
        ''' <summary>Kept, but nothing is decrypted: an encrypted file fails to open.</summary>
        Public Property OpenPassword As String
    End Class

    ''' <summary>
    ''' Rows and columns count from 1. A cell holds a Double (any number), a String or nothing, and
    ''' the index of its format (0, the default, when none was given).
    ''' </summary>
    Public Class XlsFile

        Private Class Sheet
            Public Name As String
            Public ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)
            Public ReadOnly Formats As New Dictionary(Of (Integer, Integer), Integer)
            Public ReadOnly ColWidths As New Dictionary(Of Integer, Integer)
        End Class

        Private sheets As New List(Of Sheet)
        Private formats As New List(Of TFlxFormat)

        Public ReadOnly Property Protection As New TProtection
        ''' <summary>The sheet that cell calls go to, from 1.</summary>
        Public Property ActiveSheet As Integer = 1

        ''' <summary>The argument (overwriting files on save) is accepted; Save always overwrites.</summary>
        Public Sub New(overwriteFiles As Boolean)
            NewFile(1)
        End Sub

        Public Sub NewFile(sheetCount As Integer)
            sheets = New List(Of Sheet)
            For i As Integer = 1 To sheetCount
                sheets.Add(New Sheet With {.Name = "Sheet" & i})
            Next
            formats = New List(Of TFlxFormat) From {New TFlxFormat}
            ActiveSheet = 1
        End Sub

        Private ReadOnly Property Current As Sheet
            Get
                Return sheets(ActiveSheet - 1)
            End Get
        End Property

        Public Property SheetName As String
            Get
                Return Current.Name
            End Get
            Set(value As String)
                Current.Name = value
            End Set
        End Property

        ''' <summary>Width in 1/256 of a character, for columns col1 to col2.</summary>
        Public Sub SetColWidth(col1 As Integer, col2 As Integer, width As Integer)
            For c As Integer = col1 To col2
                Current.ColWidths(c) = width
            Next
        End Sub

        Public Function GetDefaultFormat() As TFlxFormat
            Return formats(0).Copy()
        End Function

        Public Function AddFormat(format As TFlxFormat) As Integer
            formats.Add(format.Copy())
            Return formats.Count - 1
        End Function

        Public Function GetFormat(index As Integer) As TFlxFormat
            Return formats(index).Copy()
        End Function

        Public Sub SetCellValue(row As Integer, col As Integer, value As Object, Optional formatIndex As Integer = -1)
            If value Is Nothing OrElse TypeOf value Is String Then
                Current.Values((row, col)) = value
            Else
                ' Convert turns a Boolean into 1 or 0, so this stub stores no boolean cell, unlike
                ' FlexCel, which keeps booleans as booleans.
                Current.Values((row, col)) = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            End If
            If formatIndex >= 0 Then Current.Formats((row, col)) = formatIndex
        End Sub

        Public Sub SetCellFormat(row As Integer, col As Integer, formatIndex As Integer)
            Current.Formats((row, col)) = formatIndex
        End Sub

        ''' <summary>A Double, a String, or Nothing for an empty cell.</summary>
        Public Function GetCellValue(row As Integer, col As Integer) As Object
            Dim value As Object = Nothing
            Current.Values.TryGetValue((row, col), value)
            Return value
        End Function

        ''' <summary>Opens an .xls or .xlsx file; every sheet is read into memory.</summary>
        Public Sub Open(fileName As String)
            ' Only values are read here. Formulas keep just their cached result, boolean and error
            ' cells are dropped, and the file's formats and column widths are lost, whereas
            ' FlexCel loads all of these.
            Dim workbook As IWorkbook
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                workbook = WorkbookFactory.Create(stream)
            End Using
            NewFile(workbook.NumberOfSheets)
            For i As Integer = 0 To workbook.NumberOfSheets - 1
                Dim source = workbook.GetSheetAt(i)
                sheets(i).Name = source.SheetName
                For Each r As IRow In source
                    For Each cell As ICell In r.Cells
                        Dim type = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
                        If type = CellType.Numeric Then
                            sheets(i).Values((cell.RowIndex + 1, cell.ColumnIndex + 1)) = cell.NumericCellValue
                        ElseIf type = CellType.String AndAlso cell.StringCellValue <> "" Then
                            sheets(i).Values((cell.RowIndex + 1, cell.ColumnIndex + 1)) = cell.StringCellValue
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Opens delimited text into one sheet, its first field at (firstRow, firstCol). A field that
        ''' parses as a number in the current culture becomes a Double; an empty field an empty cell.
        ''' </summary>
        Public Sub Open(fileName As String, fileFormat As TFileFormats, delimiter As Char, firstRow As Integer, firstCol As Integer, columnFormats As ColumnImportType())
            ' fileFormat and columnFormats are ignored, so every column is imported as general.
            ' FlexCel instead applies the ColumnImportType given for each column, for example
            ' keeping a column as text or skipping it.
            NewFile(1)
            Dim row As Integer = firstRow
            For Each line In File.ReadAllLines(fileName)
                Dim col As Integer = firstCol
                For Each field In SplitFields(line, delimiter)
                    Dim number As Double
                    If Double.TryParse(field, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
                        Current.Values((row, col)) = number
                    ElseIf field <> "" Then
                        Current.Values((row, col)) = field
                    End If
                    col += 1
                Next
                row += 1
            Next
        End Sub

        ''' <summary>A field in quotes may hold the delimiter; a doubled quote in it stands for one.</summary>
        Private Shared Function SplitFields(line As String, delimiter As Char) As List(Of String)
            Dim fields As New List(Of String)
            Dim field As New StringBuilder()
            Dim quoted As Boolean = False
            Dim i As Integer = 0
            While i < line.Length
                Dim ch = line(i)
                If quoted Then
                    If ch = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        field.Append(ch) : i += 1
                    ElseIf ch = """"c Then
                        quoted = False
                    Else
                        field.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    quoted = True
                ElseIf ch = delimiter Then
                    fields.Add(field.ToString()) : field.Clear()
                Else
                    field.Append(ch)
                End If
                i += 1
            End While
            fields.Add(field.ToString())
            Return fields
        End Function

        Public Sub Save(fileName As String, fileFormat As TFileFormats, Optional delimiter As Char = ","c)
            If fileFormat = TFileFormats.Text Then
                SaveText(fileName, delimiter)
                Return
            End If
            Dim workbook As IWorkbook = If(fileFormat = TFileFormats.Xls, CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
            Dim styles As New Dictionary(Of Integer, ICellStyle)
            For Each s In sheets
                Dim target = workbook.CreateSheet(s.Name)
                For Each w In s.ColWidths
                    target.SetColumnWidth(w.Key - 1, w.Value)
                Next
                For Each key In s.Values.Keys.Union(s.Formats.Keys)
                    Dim r = If(target.GetRow(key.Item1 - 1), target.CreateRow(key.Item1 - 1))
                    Dim cell = r.CreateCell(key.Item2 - 1)
                    Dim value As Object = Nothing
                    If s.Values.TryGetValue(key, value) Then
                        If TypeOf value Is Double Then cell.SetCellValue(CDbl(value)) Else If value IsNot Nothing Then cell.SetCellValue(CStr(value))
                    End If
                    Dim index As Integer
                    If s.Formats.TryGetValue(key, index) AndAlso index > 0 Then
                        If Not styles.ContainsKey(index) Then styles(index) = MakeStyle(workbook, formats(index))
                        cell.CellStyle = styles(index)
                    End If
                Next
            Next
            Using stream As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                workbook.Write(stream, False)
            End Using
        End Sub

        ''' <summary>
        ''' Only the font name, size, charset, bold flag and colour, and a solid fill colour, are
        ''' carried into the style. Number formats, borders, alignment, italic and other fill
        ''' patterns are lost, which FlexCel would write.
        ''' </summary>
        Private Shared Function MakeStyle(workbook As IWorkbook, format As TFlxFormat) As ICellStyle
            Dim style = workbook.CreateCellStyle()
            Dim font = workbook.CreateFont()
            font.FontName = format.Font.Name
            font.FontHeight = format.Font.Size20
            font.Charset = CShort(format.Font.CharSet)
            font.IsBold = (format.Font.Style And TFlxFontStyles.Bold) <> 0
            Dim solid = format.FillPattern.Pattern = TFlxPatternStyle.Solid
            If solid Then style.FillPattern = FillPattern.SolidForeground
            Dim hssf = TryCast(workbook, HSSFWorkbook)
            If hssf IsNot Nothing Then
                Dim palette = hssf.GetCustomPalette()
                font.Color = palette.FindSimilarColor(format.Font.Color.R, format.Font.Color.G, format.Font.Color.B).Indexed
                If solid Then style.FillForegroundColor = palette.FindSimilarColor(format.FillPattern.FgColor.R, format.FillPattern.FgColor.G, format.FillPattern.FgColor.B).Indexed
            Else
                CType(font, XSSFFont).SetColor(ToXSSFColor(format.Font.Color))
                If solid Then CType(style, XSSFCellStyle).SetFillForegroundColor(ToXSSFColor(format.FillPattern.FgColor))
            End If
            style.SetFont(font)
            Return style
        End Function

        Private Shared Function ToXSSFColor(color As TUIColor) As XSSFColor
            Dim c As New XSSFColor()
            c.SetRgb(New Byte() {color.R, color.G, color.B})
            Return c
        End Function

        ''' <summary>
        ''' Writes the active sheet, one line a row up to its last cell. Numbers are written in the
        ''' current culture; text holding the delimiter, a quote or a line break is quoted.
        ''' </summary>
        Private Sub SaveText(fileName As String, delimiter As Char)
            Dim lastRow = If(Current.Values.Count = 0, 0, Current.Values.Keys.Max(Function(k) k.Item1))
            Dim text As New StringBuilder()
            For r As Integer = 1 To lastRow
                Dim thisRow = r
                Dim inRow = Current.Values.Keys.Where(Function(k) k.Item1 = thisRow).ToList()
                Dim lastCol = If(inRow.Count = 0, 0, inRow.Max(Function(k) k.Item2))
                For c As Integer = 1 To lastCol
                    If c > 1 Then text.Append(delimiter)
                    Dim value = GetCellValue(r, c)
                    If TypeOf value Is Double Then
                        text.Append(CDbl(value).ToString(CultureInfo.CurrentCulture))
                    ElseIf value IsNot Nothing Then
                        Dim s = CStr(value)
                        If s.IndexOfAny({delimiter, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                        text.Append(s)
                    End If
                Next
                text.AppendLine()
            Next
            File.WriteAllText(fileName, text.ToString())
        End Sub

    End Class

End Namespace
