' Holds the inputs and results of one ProZES probability-of-causation run and renders them in
' German or English, either as a WPF FlowDocument for the screen or as a one-page PDF written with
' FlexCel. The constructor fills every property with defaults and builds three private lookup
' tables in the chosen language. The caller then sets the run's values, including clearing
' error_message, before calling either output method. Both output methods walk the same sections
' in order: disease data, other parameters, exposure history, an optional radon warning, the Z
' summary and a footer. Both turn coded exposure rows into text through the shared lookup tables.
' The language index passed to an output method is separate from the constructor's, so
' exposure-table names follow the constructor's choice.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Imports FlexCel.Pdf
Imports Microsoft.Win32


Public Class Results
    Public Property Title() As String
    Public Property SubTitle() As String
    Public Property Inf_Diagnose() As String
    Public Property Inf_PZ_code() As String
    Public Property Inf_CY() As Integer
    Public Property Inf_AA() As Integer
    Public Property Inf_GG() As String
    Public Property extrapolated_incidence() As Boolean
    Public Property extrapolated_population() As Boolean
    Public Property radon_model_warning() As Boolean
    ''' <summary>
    ''' Read by both output methods only when Inf_PZ_code is 34. A negative value prints unknown and
    ''' zero prints never-smoker. A positive value prints ever-smoker plus the three smoking figures
    ''' below it.
    ''' </summary>
    Public Property smk_status() As Integer
    Public Property smk_cpd() As Double
    Public Property smk_time_smoked() As Integer
    Public Property smk_time_quit() As Integer
    Public Property sample_size() As Integer
    Public Property random_seed() As Integer
    Public Property Nx() As Integer
    ''' <summary>
    ''' The per-row arrays are index-aligned, so row i is read from x_AX(i), x_dT(i), x_RT(i),
    ''' x_DD(i) and x_P1 to x_P3 at i. A negative x_AX value prints as a dash in the Age column.
    ''' </summary>
    Public Property x_AX() As Double()
    Public Property x_dT() As Double()
    ''' <summary>
    ''' x_RT(i) indexes both rtout and dunit, so it must be 0, 1 or 2. x_DD(i) must be one of the
    ''' ddistr keys U, T, N or LN, or the dictionary lookup throws KeyNotFoundException while
    ''' rendering.
    ''' </summary>
    Public Property x_RT() As Integer()
    Public Property x_DD() As String()
    Public Property x_P1() As Double()
    Public Property x_P2() As Double()
    Public Property x_P3() As Double()
    ''' <summary>
    ''' zz holds the Z value for the cumulative probability at the same index of qz. The two are
    ''' printed as pairs in the percentile table.
    ''' </summary>
    Public Property qz() As Double()
    Public Property zz() As Double()
    Public Property z50() As Double
    ''' <summary>
    ''' Index 0 of each interval is printed as the lower bound and index 1 as the upper bound, on
    ''' either side of z50.
    ''' </summary>
    Public Property zci68() As Double()
    Public Property zci95() As Double()
    ''' <summary>
    ''' Only make_flow_document reads this flag; when True it appends the qz/zz percentile table.
    ''' </summary>
    Public Property z_distr() As Boolean
    ''' <summary>
    ''' Any non-empty text makes both output methods stop early: the flow document shows only this
    ''' text, and the PDF writer returns False. Set it to an empty string, not Nothing, because both
    ''' methods read its Length.
    ''' </summary>
    Public Property error_message() As String
    Public Property prozes_version() As String
    Public Property run_date_time() As Date
    Public Property runtime() As Double
    ''' <summary>
    ''' Filled once in the constructor's language: rtout and dunit are indexed by the x_RT codes,
    ''' and ddistr is keyed by the x_DD codes.
    ''' </summary>
    Private rtout As String()
    Private dunit As String()
    Private ddistr As Dictionary(Of String, String)

    ' language: Deutsch(0) / English(1)
    Public Sub New(x As Integer, n As Integer)

        ' Every bilingual string here is picked by indexing a two-element array with x. Any x
        ' other than 0 or 1 throws IndexOutOfRangeException.
        Title = {"ProZES", "ProZES"}(x)
        SubTitle = {"Programm zur Berechnung der Zusammenhangswahrscheinlichkeit einer Erkrankung und einer Strahlenexposition", "Program for calculation of probability of association between disease and radiation exposure"}(x)

        Inf_Diagnose = {"", ""}(x)
        Inf_PZ_code = 0
        Inf_CY = 2010
        Inf_AA = 70
        Inf_GG = {"", ""}(x)
        extrapolated_incidence = False
        extrapolated_population = False
        radon_model_warning = False

        ' -1 falls into the Case < 0 branch, which prints the smoking status as unknown.
        smk_status = -1
        smk_cpd = 0.0
        smk_time_smoked = 0
        smk_time_quit = 0

        sample_size = 0
        random_seed = 0

        ' n fixes the exposure row count, and each of the seven per-row arrays gets exactly n
        ' elements (upper bound n - 1). With n = 0 the arrays are empty and the exposure table has
        ' only its header.
        Nx = n

        x_AX = New Double(n - 1) {}
        x_dT = New Double(n - 1) {}
        x_RT = New Integer(n - 1) {}
        x_DD = New String(n - 1) {}
        x_P1 = New Double(n - 1) {}
        x_P2 = New Double(n - 1) {}
        x_P3 = New Double(n - 1) {}

        ' Twenty-five probability levels from 0 to 1. zz below is allocated with upper bound 24 to
        ' give the same 25 slots.
        qz = {0.0, 0.01, 0.025, 0.05, 0.1, 0.15, 0.2, 0.25, 0.3, 0.35, 0.4, 0.45, 0.5, 0.55, 0.6, 0.65, 0.7, 0.75, 0.8, 0.85, 0.9, 0.95, 0.975, 0.99, 1.0}
        zz = New Double(24) {}
        z50 = 0.0
        zci68 = New Double(1) {}
        zci95 = New Double(1) {}
        z_distr = False

        ' Because this starts non-empty, an object whose results were never filled in renders only
        ' this notice.
        error_message = {"noch nicht berechnet...", "not calculated yet..."}(x)
        prozes_version = {"", ""}(x)
        run_date_time = Date.Now
        ' Stays NaN until set, in which case both footers print NaN as the runtime.
        runtime = Double.NaN

        ' Position must match the x_RT code and the matching unit in dunit. For example, code 1
        ' gives High-LET (Rn/mines) with the unit WLM, and code 2 gives the indoor entry with
        ' Bq/m3.
        rtout = {{"Niedrig-LET", "Low-LET"}(x), {"Hoch-LET (Rn/Bergbau)", "High-LET (Rn/mines)"}(x), {"Hoch-LET (Rn/Gebäude)", "High-LET (Rn/indoor"}(x)}
        dunit = {{"mSv", "mSv"}(x), {"WLM", "WLM"}(x), {"Bq/m3", "Bq/m3"}(x)}

        ' Maps the short distribution codes stored in x_DD to display names; codes are
        ' case-sensitive string keys.
        ddistr = New Dictionary(Of String, String)()
        ddistr.Add("U", {"Rechteck", "Uniform"}(x))
        ddistr.Add("T", {"Dreieck", "Triangular"}(x))
        ddistr.Add("N", {"Gauß", "Normal"}(x))
        ddistr.Add("LN", {"Log-Normal", "Log-normal"}(x))

    End Sub


    ''' <summary>
    ''' Builds the screen report as stacked Paragraphs, each section with its own font and size. x
    ''' picks the label language, while the exposure-table names use the constructor's language.
    ''' Monospaced paragraphs keep the padded labels and the ASCII interval brackets lined up.
    ''' </summary>
    Public Function make_flow_document(x As Integer) As FlowDocument

        Dim output = New FlowDocument()
        Dim p As Paragraph
        Dim s As String

        ' Each FontFamily string is a comma-separated fallback list, and WPF uses the first
        ' installed face.
        Dim fonti = New FontFamily("Consolas, Lucida Console, Courier New")
        Dim fontk = New FontFamily("Calibri, Arial")
        Dim fonts = New FontFamily("Cambria, Times New Roman")

        ' Returning here means only the message paragraph is produced. None of the later splits
        ' and lookups, which need filled-in data, run.
        If error_message.Length > 0 Then
            p = New Paragraph()
            p.FontFamily = New FontFamily("Calibri, Arial")
            p.FontSize = 12
            p.Foreground = New SolidColorBrush(Colors.Crimson)
            p.Inlines.Add(New Run(error_message))
            output.Blocks.Add(p)
            Return output
        End If

        p = New Paragraph()
        p.FontFamily = New FontFamily("Calibri, Arial")
        p.FontSize = 14
        p.Foreground = New SolidColorBrush(Colors.Black)
        ' The three runs build the title word with a larger crimson middle letter between two bold
        ' serif parts.
        p.Inlines.Add(New Bold(New Run("Pro") With {.FontSize = 16, .FontFamily = fonts}))
        p.Inlines.Add(New Bold(New Run("Z") With {.Foreground = New SolidColorBrush(Colors.Crimson), .FontSize = 20, .FontFamily = fonts}))
        p.Inlines.Add(New Bold(New Run("ES" & vbCrLf) With {.FontSize = 16, .FontFamily = fonts}))
        p.Inlines.Add(New Run(SubTitle))

        output.Blocks.Add(p)


        p = New Paragraph()
        p.FontFamily = fonti
        p.FontSize = 12
        p.Inlines.Add(New Bold(New Run({"Erkrankungsdaten:", "Disease information:"}(x) & vbCrLf)))
        ' Inf_Diagnose needs at least one "|" and a ":" inside the second field. For "X|code:C34",
        ' field(0) is "X" and the ICD10 line shows "C34". Without both separators, the indexing
        ' throws IndexOutOfRangeException.
        Dim field() = Inf_Diagnose.Split(New [Char]() {"|"c})
        p.Inlines.Add(New Run({"             Diagnose = ", "            Diagnosis = "}(x) & field(0) & vbCrLf))
        p.Inlines.Add(New Run({"           ICD10-Kode = ", "           ICD10-code = "}(x) & field(1).Split(New [Char]() {":"c})(1) & vbCrLf))
        p.Inlines.Add(New Run({"           Geschlecht = ", "               Gender = "}(x) & Inf_GG & vbCrLf))
        p.Inlines.Add(New Run({"         Kalenderjahr = ", "        Calendar year = "}(x) & Inf_CY.ToString("D") & vbCrLf))
        ' F1 on the integer age adds one decimal, so 70 prints as 70.0.
        p.Inlines.Add(New Run({" Alter bei Erkrankung = ", "     Age at diagnosis = "}(x) & Inf_AA.ToString("F1")))

        output.Blocks.Add(p)


        ' The flags only decide whether each note appears. The years printed are read from data0,
        ' not from this object.
        If extrapolated_incidence Or extrapolated_population Then

            p = New Paragraph()
            p.FontFamily = fontk
            p.FontSize = 11
            If extrapolated_incidence = True Then
                p.Inlines.Add(New Run({"(Notiz: Inzidenzdaten für das Jahr ", "(Note: incidence data for year "}(x) & data0.ExtrapolatedIncidenceYear.ToString("D") & ")" & vbCrLf))
            End If
            If extrapolated_population = True Then
                p.Inlines.Add(New Run({"(Notiz: Bevölkerungsdaten für das Jahr ", "(Note: population data for year "}(x) & data0.ExtrapolatedPopulationYear.ToString("D") & ")" & vbCrLf))
            End If
            output.Blocks.Add(p)

        End If


        p = New Paragraph()
        p.FontFamily = fonti
        p.FontSize = 10
        p.Inlines.Add(New Bold(New Run({"Weitere Parameter:", "Other parameters:"}(x) & vbCrLf)))

        ' The smoking lines appear only for this code. The three Case arms cover every integer, so
        ' exactly one status line is printed.
        If Inf_PZ_code = 34 Then
            Select Case smk_status

                Case < 0
                    p.Inlines.Add(New Run({"                 Rauchverhalten = unbekannt", "                 Smoking status = unknown"}(x) & vbCrLf))

                Case 0
                    p.Inlines.Add(New Run({"                 Rauchverhalten = nie-Raucher", "                 Smoking status = never-smoker"}(x) & vbCrLf))

                Case > 0
                    p.Inlines.Add(New Run({"                 Rauchverhalten = jemals-Raucher", "                 Smoking status = ever-smoker"}(x) & vbCrLf))
                    p.Inlines.Add(New Run({"          Rauchintensität [ZpT] = ", "        Smoking intensity [cpd] = "}(x) & smk_cpd.ToString("F1") & vbCrLf))
                    p.Inlines.Add(New Run({"              Rauchdauer [Jahr] = ", "             Time smoked [year] = "}(x) & smk_time_smoked.ToString("F0") & vbCrLf))
                    p.Inlines.Add(New Run({"  Zeit als nicht-Raucher [Jahr] = ", " Time since quit smoking [year] = "}(x) & smk_time_quit.ToString("F0") & vbCrLf))

            End Select

        End If
        ' Sample size and seed are printed for every run, after any smoking lines.
        p.Inlines.Add(New Run({"              Stichprobenumfang = ", "          Size of random sample = "}(x) & sample_size.ToString("D") & vbCrLf))
        p.Inlines.Add(New Run({"Startwert des Zufallsgenerators = ", "                    Random seed = "}(x) & random_seed.ToString("D")))

        output.Blocks.Add(p)

        p = New Paragraph()
        p.FontFamily = fonti
        p.FontSize = 10
        p.Inlines.Add(New Bold(New Run({"Expositionsgeschichte:", "Exposure history: "}(x) & vbCrLf)))
        p.Inlines.Add(New Run({"Nr. Alter Dauer(St) Strahlungsart   Dosiseinheit  Dosisverteilung Par1    Par2    Par3", "No. Age   Time(hr)  Radiation type  Dose unit     Dose distr.     Par1    Par2    Par3"}(x) & vbCrLf))

        For i As Integer = 0 To Nx - 1
            Dim a As String
            ' The dash is five characters wide to match the {0,5:F1} field used for real ages; for
            ' example, 42 becomes " 42.0".
            If x_AX(i) < 0.0 Then
                a = "  -  "
            Else
                a = String.Format("{0,5:F1}", x_AX(i))
            End If

            ' Alignment widths pad each field under the header columns. -2 left-aligns the row
            ' number, 9:G right-aligns the duration, and -22, -5 and -10 left-align type, unit and
            ' distribution. 7:G right-aligns the three parameters, and longer values push later
            ' columns right.
            s = "{0,-2:d} {1,5} {2,9:G}  {3,-22} {4,-5} {5,-10}   {6,7:G} {7,7:G} {8,7:G} "
            ' x_RT(i) is used for both the radiation type and the dose unit, so the two always
            ' come from the same code.
            s = String.Format(s, i + 1, a, x_dT(i), rtout(x_RT(i)), dunit(x_RT(i)), ddistr(x_DD(i)),
                            x_P1(i), x_P2(i), x_P3(i))
            p.Inlines.Add(New Run(s & vbCrLf))
        Next
        output.Blocks.Add(p)


        If radon_model_warning = True Then

            p = New Paragraph()
            p.FontFamily = fontk
            p.FontSize = 11
            p.Foreground = New SolidColorBrush(Colors.OrangeRed)
            p.Inlines.Add(New Run({"Warnung! Z-Werte für Lungenkrebs nach (beruflicher) Radonexposition im Wismut-Bergbau" & vbCrLf &
        "sind nur gültig für Lungenkrebsfälle, die erstmals 1960 oder später bei der Wismut beschäftigt" & vbCrLf &
        "waren und deren Lungenkrebs-Diagnose spätestens 15 Jahre nach letzter Exposition gestellt wurden.",
        "Warning! Z values for lung cancer after (occupational) radon exposure in the Wismut mining" & vbCrLf &
        "company are only valid for the cases first hired by Wismut AG in 1960 or later and diagnosed" & vbCrLf &
        "at latest 15 years after the last exposure"}(x) & vbCrLf))
            output.Blocks.Add(p)

        End If


        p = New Paragraph()
        p.FontFamily = fonti
        p.FontSize = 12
        p.Inlines.Add(New Bold(New Run({"Zusammenhangswahrscheinlichkeit", "Assigned share (probability of causation)"}(x) & vbCrLf)))
        p.Inlines.Add(New Bold(New Run({"                    Median (50%-ile)", "                    Median (50%-ile)"}(x) & vbCrLf)))

        ' The five values print left to right: 95% lower, 68% lower, the median in bold, 68% upper
        ' and 95% upper. Each sits in a 10-character left-aligned G2 field, so 0.4567 shows as
        ' 0.46, and the ASCII brackets below span those columns.
        p.Inlines.Add(New Run(String.Format(" {0,-10:G2} {1,-10:G2}", zci95(0), zci68(0))))
        p.Inlines.Add(New Bold(New Run(String.Format(" {0,-10:G2}", z50))))
        p.Inlines.Add(New Run(String.Format(" {0,-10:G2} {1,-10:G2}", zci68(1), zci95(1)) & vbCrLf))

        ' German labels use KI for the interval, English uses CI.
        If x = 0 Then
            s = "  |          +-------- 68%KI ------+          |" & vbCrLf &
            "  +------------------- 95%KI -----------------+" & vbCrLf
        Else
            s = "  |          +-------- 68%CI ------+          |" & vbCrLf &
            "  +------------------- 95%CI -----------------+" & vbCrLf
        End If

        p.Inlines.Add(New Run(s))

        output.Blocks.Add(p)

        If z_distr = True Then
            p = New Paragraph()
            p.FontFamily = fonti
            p.FontSize = 11
            p.Inlines.Add(New Run({"(generierte Verteilung)", "(generated distribution)"}(x) & vbCrLf))
            p.Inlines.Add(New Run({"Perzentile" & vbTab & "Z", "Percentile" & vbTab & "Z"}(x) & vbCrLf))

            ' zz is indexed by the same j, so it must have at least as many entries as qz. P1
            ' multiplies the level by 100 with one decimal; for example, 0.025 shows as 2.5 plus
            ' the culture's percent sign.
            For j As Integer = 0 To qz.Count() - 1
                p.Inlines.Add(New Run(qz(j).ToString("P1") & vbTab & vbTab & zz(j).ToString("F3") & vbCrLf))
            Next

            output.Blocks.Add(p)
        End If


        p = New Paragraph()
        p.FontFamily = fontk
        p.FontSize = 10
        p.Foreground = New SolidColorBrush(Colors.SlateGray)
        p.Inlines.Add(New Run("ProZES v." & prozes_version & ", "))
        ' Stamps DateTime.Now at the moment the document is built; run_date_time is not read here.
        p.Inlines.Add(New Run(String.Format({"ausgeführt am: {0}", "run at: {0}"}(x) & vbCrLf, DateTime.Now)))
        p.Inlines.Add(New Run({"Laufzeit: " & runtime.ToString("F3") & " Sekunden", "Runtime: " & runtime.ToString("F3") & " seconds"}(x) & vbCrLf))

        output.Blocks.Add(p)


        Return output

    End Function


    ''' <summary>
    ''' Writes the report as a single PDF page to a file the user picks. It returns False if an
    ''' error message is set, the dialog is cancelled or the file cannot be opened, and True once
    ''' the document is finished and the stream closed. x picks the labels and the paper: A4 with
    ''' German, Letter with English.
    ''' </summary>
    Public Function write_pdf_report(x As Integer) As Boolean

        Dim OK = False

        ' Checked before any dialog is shown, so an unfinished result never prompts for a file.
        If error_message.Length <> 0 Then
            Return OK
        End If

        Dim pdfWriter = New PdfWriter()

        Dim saveFileDialog As New SaveFileDialog()
        saveFileDialog.Filter = "Adobe Acrobat PDF (*.pdf)|*.pdf"
        saveFileDialog.FilterIndex = 1

        ' ShowDialog returns a nullable Boolean. Cancelling yields False, and the method returns
        ' without creating a file.
        If saveFileDialog.ShowDialog().Value = False Then
            Return OK
        End If

        pdfWriter.Compress = True

        pdfWriter.PageSize = New FlexCel.Core.TPaperDimensions({FlexCel.Core.TPaperSize.A4, FlexCel.Core.TPaperSize.Letter}(x))

        ' With the Y axis growing down, each increase of cy moves the next line further down the
        ' page.
        pdfWriter.YAxisGrowsDown = True

        ' PDF layout
        Dim startx = {72, 60}(x)
        ' startx and starty are the left and top margins in points: 72 and 36 for A4, 60 and 31
        ' for Letter. columnwidth is 72 * 7 = 504 points, the width of every band filled below.
        Dim starty = {36, 31}(x)
        Dim columnwidth = 72 * 7

        Dim fileoutput As IO.FileStream
        ' Only IOException and UnauthorizedAccessException become a message box and a False
        ' result. Any other exception from opening the file propagates to the caller.
        Try
            fileoutput = New IO.FileStream(saveFileDialog.FileName, IO.FileMode.Create)
        Catch ex As Exception When TypeOf ex Is IO.IOException Or TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show({"Fehler bei Öffnung die Datei: ", "Cannot open file: "}(x) & saveFileDialog.FileName &
            {"Ist die Datei in andere Programme geöffnet?", "Is it opened in other application?"}(x), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return OK
        End Try

        ' From here on, any exception inside the following Try reaches the Catch, which closes and
        ' deletes the partly written file.
        pdfWriter.BeginDoc(fileoutput)
        Try

            ' define fonts for the PDF file
            Dim Font1 = FlexCel.Core.TUIFont.Create("Consolas", 10)
            Dim Font2 = FlexCel.Core.TUIFont.Create("Consolas", 10, FlexCel.Core.TUIFontStyle.Bold)
            Dim Font3 = FlexCel.Core.TUIFont.Create("Consolas", 9)
            Dim Font4 = FlexCel.Core.TUIFont.Create("Consolas", 9, FlexCel.Core.TUIFontStyle.Bold)
            Dim Font4a = FlexCel.Core.TUIFont.Create("Calibri", 11)
            Dim Font5 = FlexCel.Core.TUIFont.Create("Calibri", 11, FlexCel.Core.TUIFontStyle.Bold)
            Dim Font6 = FlexCel.Core.TUIFont.Create("Calibri", 9)
            Dim Font7 = FlexCel.Core.TUIFont.Create("Calibri", 10, FlexCel.Core.TUIFontStyle.Bold)
            Dim Font7a = FlexCel.Core.TUIFont.Create("Times New Roman", 12)
            Dim Font8 = FlexCel.Core.TUIFont.Create("Calibri", 14)

            Dim brushBlack = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.Black)
            Dim brushGray = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.Gray)
            Dim brushBlue = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.LightSteelBlue)
            Dim brushDBlue = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.DarkBlue)
            Dim brushDRed = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.IndianRed)
            Dim brushDGreen = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.DarkSeaGreen)
            Dim brushDGyellowgreen = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.DarkOliveGreen)
            Dim brushLGray = FlexCel.Core.TUISolidBrush.Create(FlexCel.Core.Colors.LightGray)

            ' The images are loaded by relative file name, so they resolve against the process's
            ' current directory. A failure here lands in the Catch below.
            Dim PicA4 = FlexCel.Core.TUIImage.FromFile("a.dat")
            Dim PicA4A = FlexCel.Core.TUIImage.FromFile("b.dat")
            Dim PicA4B = FlexCel.Core.TUIImage.FromFile("cd.dat")
            Dim PicA4BR = FlexCel.Core.TUIImage.FromFile("ce.dat")

            ' cx indents text 12 points inside the bands that start at startx. cy is the running
            ' baseline, and dy is the line step, changed per section to 14, 12, 10, then 14 and 10
            ' again.
            Dim cx = startx + 12
            Dim cy = starty + 12

            Dim dy = 14

            ' Logotype:
            pdfWriter.DrawImage(PicA4, New FlexCel.Core.TUIRectangle(startx, cy, 77, 31), Nothing)

            Dim s0, s1, s2 As String
            If x = 0 Then
                s0 = "Programm zur Berechnung der Zusammenhangswahrscheinlichkeit"
                s1 = "einer Erkrankung und einer Strahlenexposition"
                s2 = ""
            Else
                s0 = "Program for calculation of probability of association"
                s1 = "between disease and radiation exposure"
                s2 = ""
            End If

            ' cy and dy are Integers, so fractional steps further down are rounded back to whole
            ' points. With dy = 14, the step 0.7 * dy is 9.8 and adds 10.
            cy += dy
            pdfWriter.DrawString(s0, Font8, brushBlack, startx + 90, cy)
            cy += dy
            pdfWriter.DrawString(s1, Font8, brushBlack, startx + 90, cy)
            cy += dy
            pdfWriter.DrawString(s2, Font8, brushBlack, startx + 90, cy)

            ' Separate line:
            cy += dy
            pdfWriter.FillRectangle(brushBlue, startx, cy, columnwidth, 15)

            ' Disease information:
            cy += 0.7 * dy
            pdfWriter.DrawString({"Erkrankungsdaten:", "Disease information:"}(x), Font5, brushDBlue, cx, cy)
            dy = 12
            ' dy is changed to 12 just before this step, so 1.5 * dy moves down 18 points.
            cy += 1.5 * dy
            Dim field() = Inf_Diagnose.Split(New [Char]() {"|"c})
            pdfWriter.DrawString({"             Diagnose: ", "            Diagnosis: "}(x) & field(0), Font1, brushBlack, cx, cy)
            cy += dy
            pdfWriter.DrawString({"           ICD10-Kode: ", "           ICD10-code: "}(x) & field(1).Split(New [Char]() {":"c})(1), Font1, brushBlack, cx, cy)
            cy += dy
            pdfWriter.DrawString({"           Geschlecht: ", "               Gender: "}(x) & Inf_GG, Font1, brushBlack, cx, cy)
            cy += dy
            pdfWriter.DrawString({"         Kalenderjahr: ", "        Calendar year: "}(x) & Inf_CY.ToString("D"), Font1, brushBlack, cx, cy)
            cy += dy
            pdfWriter.DrawString({" Alter bei Erkrankung: ", "     Age at diagnosis: "}(x) & Inf_AA.ToString("F1"), Font1, brushBlack, cx, cy)
            cy += dy

            ' Separate line:
            pdfWriter.FillRectangle(brushBlue, startx, cy, columnwidth, 13)

            ' Other parameters:
            dy = 10
            cy += dy
            pdfWriter.DrawString({"Weitere Parameter", "Other parameters"}(x), Font7, brushDBlue, cx, cy)
            ' Half a line (5 points at dy = 10) separates the heading from the first parameter
            ' line.
            cy += 0.5 * dy
            ' Each branch advances cy before drawing, so lines stack without overlap whatever the
            ' smoking status.
            If Inf_PZ_code = 34 Then
                Select Case smk_status

                    Case < 0
                        cy += dy
                        pdfWriter.DrawString({"                 Rauchverhalten: unbekannt", "                 Smoking status: unknown"}(x), Font3, brushBlack, cx, cy)

                    Case 0
                        cy += dy
                        pdfWriter.DrawString({"                 Rauchverhalten: nie-Raucher", "                 Smoking status: never-smoker"}(x), Font3, brushBlack, cx, cy)

                    Case > 0
                        cy += dy
                        pdfWriter.DrawString({"                 Rauchverhalten: jemals-Raucher", "                 Smoking status: ever-smoker"}(x), Font3, brushBlack, cx, cy)
                        cy += dy
                        pdfWriter.DrawString({"          Rauchintensität [ZpT]: ", "        Smoking intensity [cpd]: "}(x) & smk_cpd.ToString("F1"), Font3, brushBlack, cx, cy)
                        cy += dy
                        pdfWriter.DrawString({"              Rauchdauer [Jahr]: ", "             Time smoked [year]: "}(x) & smk_time_smoked.ToString("F0"), Font3, brushBlack, cx, cy)
                        cy += dy
                        pdfWriter.DrawString({"  Zeit als nicht-Raucher [Jahr]: ", " Time since quit smoking [year]: "}(x) & smk_time_quit.ToString("F0"), Font3, brushBlack, cx, cy)

                End Select

            End If
            cy += dy
            pdfWriter.DrawString({"              Stichprobenumfang: ", "          Size of random sample: "}(x) & sample_size.ToString("D"), Font3, brushBlack, cx, cy)
            cy += dy
            pdfWriter.DrawString({"Startwert des Zufallsgenerators: ", "                    Random seed: "}(x) & random_seed.ToString("D"), Font3, brushBlack, cx, cy)
            cy += dy

            ' Exposure history:
            pdfWriter.FillRectangle(brushBlue, startx, cy, columnwidth, 13)
            cy += dy
            pdfWriter.DrawString({"Expositionsgeschichte", "Exposure history"}(x), Font7, brushDBlue, cx, cy)
            cy += 0.5 * dy

            cy += dy
            pdfWriter.DrawString({"Nr. Alter Dauer(St) Strahlungsart   Dosiseinheit  Dosisverteilung Par1    Par2    Par3", "No. Age   Time(hr)  Radiation type  Dose unit     Dose distr.     Par1    Par2    Par3"}(x), Font4, brushBlack, cx, cy)

            ' Each row adds 10 points to cy before drawing. The method never starts another page,
            ' so all rows share the single page.
            For i As Integer = 0 To Nx - 1

                Dim a As String
                If x_AX(i) < 0.0 Then
                    a = "  -  "
                Else
                    a = String.Format("{0,5:F1}", x_AX(i))
                End If

                ' This is the same format string as the screen report, so both outputs lay out
                ' columns identically.
                Dim s = "{0,-2:d} {1,5} {2,9:G}  {3,-22} {4,-5} {5,-10}   {6,7:G} {7,7:G} {8,7:G} "
                s = String.Format(s, i + 1, a, x_dT(i), rtout(x_RT(i)), dunit(x_RT(i)), ddistr(x_DD(i)),
                        x_P1(i), x_P2(i), x_P3(i))

                cy += dy
                pdfWriter.DrawString(s, Font3, brushBlack, cx, cy)

            Next

            ' The three warning lines are drawn one per line step because DrawString is given one
            ' line at a time here.
            If radon_model_warning = True Then
                cy += dy
                pdfWriter.DrawString({"Warnung! Z-Werte für Lungenkrebs nach (beruflicher) Radonexposition im Wismut-Bergbau", "Warning! Z values for lung cancer after (occupational) radon exposure in the Wismut mining"}(x), Font6, brushDRed, cx, cy)
                cy += dy
                pdfWriter.DrawString({"sind nur gültig für Lungenkrebsfälle, die erstmals 1960 oder später bei der Wismut beschäftigt", "company are only valid for the cases first hired by Wismut AG in 1960 or later and diagnosed"}(x), Font6, brushDRed, cx, cy)
                cy += dy
                pdfWriter.DrawString({"waren und deren Lungenkrebs-Diagnose spätestens 15 Jahre nach letzter Exposition gestellt wurden.", "at latest 15 years after the last exposure"}(x), Font6, brushDRed, cx, cy)
            End If


            ' Separate line:
            dy = 14
            cy += dy
            pdfWriter.FillRectangle(brushDGreen, startx, cy, columnwidth, 13)

            ' Probability of causation:
            cy += 0.7 * dy
            pdfWriter.DrawString({"Zusammenhangswahrscheinlichkeit", "Assigned share (probability of causation)"}(x), Font5, brushBlack, cx, cy)
            ' dx = 504 / 7 = 72 points. The five interval values sit at cx + dx through cx + 5 *
            ' dx, with the median at cx + 216.
            Dim dx As Integer = columnwidth / 7
            cy += dy
            pdfWriter.DrawString({"Median", "Median"}(x), Font2, brushBlack, cx + 3 * dx, cy)
            cy += 0.7 * dy
            ' This line is drawn 12 points left of "Median" because the text is longer.
            pdfWriter.DrawString({" (50%-ile)", " (50%-ile)"}(x), Font2, brushBlack, cx + 3 * dx - 12, cy)

            cy += dy
            pdfWriter.DrawString(String.Format("{0,-10:G2}", zci95(0)), Font1, brushBlack, cx + 1 * dx, cy)
            pdfWriter.DrawString(String.Format("{0,-10:G2}", zci68(0)), Font1, brushBlack, cx + 2 * dx, cy)
            pdfWriter.DrawString(String.Format("{0,-10:G2}", z50), Font2, brushBlack, cx + 3 * dx, cy)
            pdfWriter.DrawString(String.Format("{0,-10:G2}", zci68(1)), Font1, brushBlack, cx + 4 * dx, cy)
            pdfWriter.DrawString(String.Format("{0,-10:G2}", zci95(1)), Font1, brushBlack, cx + 5 * dx, cy)

            Dim lPenDGreen = FlexCel.Core.TUIPen.Create(FlexCel.Core.Colors.DarkOliveGreen)
            lPenDGreen.Width = 1.0
            cy += dy
            pdfWriter.DrawString("68%" & {"KI", "CI"}(x), Font1, brushBlack, cx + 3 * dx, cy)
            ' Bracket lines measure from startx, not cx. With dx = 72, the 68% bracket runs from
            ' startx + 166 (CInt(165.6)) to startx + 216 and from startx + 274 to startx + 306,
            ' leaving a gap for the label. Its ends rise dy / 2 = 7 points.
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(2.3 * dx), cy, startx + 3 * dx, cy)
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(3.8 * dx), cy, startx + CInt(4.25 * dx), cy)
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(2.3 * dx), cy, startx + CInt(2.3 * dx), cy - CInt(dy / 2))
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(4.25 * dx), cy, startx + CInt(4.25 * dx), cy - CInt(dy / 2))
            cy += dy
            pdfWriter.DrawString("95%" & {"KI", "CI"}(x), Font1, brushBlack, cx + 3 * dx, cy)
            ' The 95% bracket spans startx + 94 (CInt(93.6)) to startx + 378. Its ends rise
            ' CInt(1.5 * 14) = 21 points, reaching above the 68% row.
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(1.3 * dx), cy, startx + 3 * dx, cy)
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(3.8 * dx), cy, startx + CInt(5.25 * dx), cy)
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(1.3 * dx), cy, startx + CInt(1.3 * dx), cy - CInt(1.5 * dy))
            pdfWriter.DrawLine(lPenDGreen, startx + CInt(5.25 * dx), cy, startx + CInt(5.25 * dx), cy - CInt(1.5 * dy))

            ' Separate line:
            dy = 10
            cy += dy
            pdfWriter.FillRectangle(brushLGray, startx, cy, columnwidth, 13)

            ' Footer:
            cy += dy

            ' The footer is built as one string because it is drawn as a single line. Like the
            ' screen footer, it stamps DateTime.Now when the PDF is written.
            Dim footer = String.Join("", {"ProZES v.", prozes_version, ", ", String.Format({"ausgeführt am: {0},", "run at: {0},"}(x), DateTime.Now), {" Laufzeit: " & runtime.ToString("F3") & " Sekunden", " runtime: " & runtime.ToString("F3") & " seconds"}(x)})

            pdfWriter.DrawString(footer, Font6, brushGray, cx, cy)


            ' logotypes:
            cy += 2 * dy
            pdfWriter.DrawImage(PicA4A, New FlexCel.Core.TUIRectangle(cx, cy, 100, 37), Nothing)

            ' Only the second logo depends on the language index; the first is the same for both.
            If x = 0 Then
                pdfWriter.DrawImage(PicA4B, New FlexCel.Core.TUIRectangle(cx + 300, cy + 5, 169, 21), Nothing)
            Else
                pdfWriter.DrawImage(PicA4BR, New FlexCel.Core.TUIRectangle(cx + 300, cy + 5, 169, 21), Nothing)
            End If


            ' EndDoc is called inside the Try, so a failure while finishing the document also
            ' triggers the cleanup below.
            pdfWriter.EndDoc()
        Catch
            ' A report that could not be finished is closed and not left behind half written.
            fileoutput.Close() : IO.File.Delete(saveFileDialog.FileName)
            ' Throw rethrows the original exception after cleanup, so the caller sees it rather
            ' than a False result.
            Throw
        End Try
        ' This is reached only on success. The stream is closed here and in the Catch rather than
        ' in a Finally, because the Catch must close it before deleting the file.
        fileoutput.Close()
        Return True

    End Function


End Class
