' Drives the main WPF window of a calculator. The window collects a person's sex, birth year,
' diagnosis year, cancer site, smoking history and a list of radiation exposures, runs
' ProZES.RunProZES with a sample size and random seed, and shows the result as a plot and a
' report. The window is its own DataContext, so its public properties and lists feed the XAML
' bindings, and the nested person, cancer, RadiationType and exposure types carry per-item data
' with change notification. Control handlers keep derived values such as age at diagnosis, default
' smoking values and exposure numbering in step, and call ShowRed to mark the plot and report as
' out of date; a run ends in ShowGreen when it reports no errors. The shared ixLang index (0
' German, 1 English) picks every displayed text, and Input_Data and Save_Data move a case to and
' from a fixed spreadsheet layout through FlexCel.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports OxyPlot

''' <summary>
''' Interaction logic for top.xaml
''' </summary>
Partial Public Class Top
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' zusammenfassendes Objekt für Personendaten
    ''' </summary>
    Public Class person
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' Plain auto-properties with no notification; only cpd below raises PropertyChanged.
        ''' </summary>
        Property Id As String
        Property Name As String
        Property gender As Integer
        Property BirthYear As Integer
        Property DiagnoseYear As Integer
        Property Diagnose As cancer
        Property Exposures As List(Of exposure)
        Property smoker As Boolean
        Private Property _cpd As Double
        ''' <summary>
        ''' Clamps to 0..60 cigarettes per day before storing, so 75 is stored as 60 and -3 as 0,
        ''' then notifies. The window-level CigarettesPerDay clamps against cpd_max instead of this
        ''' fixed 60.
        ''' </summary>
        Property cpd As Double
            Get
                Return _cpd
            End Get
            Set
                If Value > 60 Then Value = 60
                If Value < 0 Then Value = 0
                _cpd = Value
                NotifyPropertyChanged("cpd")
            End Set
        End Property
        Property SmokingStartAge As Double
        Property SmokingQuitAge As Double
        ''' <summary>
        ''' Fills a default record: gender 1, born 1940, diagnosed 2010, cancer code 18, non-smoker
        ''' with all smoking values zero. The cpd assignment goes through the clamping setter.
        ''' </summary>
        Public Sub New()
            Id = "A0000"
            Name = "Max Mustermann"
            gender = 1
            BirthYear = 1940
            DiagnoseYear = 2010
            Diagnose = New cancer With {.Icd10Code = 18, .descr = "Darmkrebs (ICD10:C18)", .status = True}
            smoker = False
            cpd = 0.0
            SmokingStartAge = 0.0
            SmokingQuitAge = 0.0
        End Sub
        Private Sub NotifyPropertyChanged(info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class
    ''' <summary>
    ''' Krebsbereichen mit ICD10 Kod
    ''' </summary>
    Public Structure cancer
        ''' <summary>
        ''' Numeric cancer code held by the window as cancod. Values such as 101, 1031 or 205 are
        ''' program codes for grouped sites, and the readable ICD-10 range sits after the '|' in
        ''' descr.
        ''' </summary>
        Property Icd10Code As Integer
        Property descr As String
        ''' <summary>
        ''' Kept per entry; in both language lists the code 205 entry is the only one set to False.
        ''' </summary>
        Property status As Boolean
    End Structure
    ''' <summary>
    ''' Die Liste von all krebsbereichen zum anzeigen auf GUI
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Cancers As List(Of cancer)
        Get
            ' Builds a new list on every read in the language picked by ixLang. Raising
            ' PropertyChanged for Cancers therefore makes the combo box rebind to the translated
            ' texts. Both branches hold the same codes in the same order, so
            ' selectCancer.SelectedIndex maps to the same code in either language. Save_Data
            ' splits descr at '|' and reads both halves, so every descr needs that separator.
            Dim _cancers As List(Of cancer) = New List(Of cancer)
            ' 0 gives German texts; any other index gives English.
            If ixLang = 0 Then   ' Sprache check
                _cancers.Add(New cancer With {.Icd10Code = 16, .descr = "Magenkrebs | ICD10:C16", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 18, .descr = "Darmkrebs | ICD10:C18", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 34, .descr = "Lungen-, Bronchien- u. Luftröhrenkrebs | ICD10:C33,34", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 50, .descr = "Weiblicher Brustkrebs | ICD10:C50", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 73, .descr = "Schilddrüsenkrebs | ICD10:C73", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 101, .descr = "Krebs von sonst. Verdauungsorganen | ICD10:C00-15,17,19-26,48", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 105, .descr = "Krebs von Harnorganen | ICD10:C64-C68", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 1031, .descr = "Gebärmutterhalskrebs | ICD10:C53", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 1032, .descr = "Krebs von Gebärmutterkörper, Eierstöcken und sonst. | ICD10:C51,52,54-58", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 104, .descr = "Krebs von männlichen Geschlechtsorganen | ICD10:C60,61,63", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 106, .descr = "Krebs von Gehirn, Zentrales Nervensystem u. Augen | ICD10:C69,70-72", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 107, .descr = "Nicht-melanotischer Hautkrebs | ICD10:C44", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 102, .descr = "Solider Krebs von restlichen Organen | ICD10:C30-32,37-41,43,45-47,49,62,74-76,80", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 201, .descr = "Akute lymphatische Leukämie (ALL) u. sonst. | ICD10:C91.0,91.3,91.9", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 202, .descr = "Chronische lymphatische Leukämie (CLL) u. Lymphome | ICD10:C81-86,88,91.1,91.4", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 203, .descr = "Akute myeloische Leukämie (AML) u. sonst. | ICD10:C92.0,92.2-92.5,93-96", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 204, .descr = "Chronische myeloische Leukämie (CML) | ICD10:C92.1", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 205, .descr = "Plasmozytom | ICD10:C90", .status = False})
            Else
                _cancers.Add(New cancer With {.Icd10Code = 16, .descr = "Stomach cancer | ICD10:C16", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 18, .descr = "Colon cancer | ICD10:C18", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 34, .descr = "Cancer of lung, bronchi and trachea | ICD10:C33,34", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 50, .descr = "Female breast cancer | ICD10:C50", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 73, .descr = "Thyroid cancer | ICD10:C73", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 101, .descr = "Cancer of other digestive organs | ICD10:C00-15,17,19-26,48", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 105, .descr = "Cancer of urinary organs | ICD10:C64-C68", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 1031, .descr = "Cervical cancer | ICD10:C53", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 1032, .descr = "Cancer of uterus, ovary and other female genital organs | ICD10:C51,52,54-58", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 104, .descr = "Cancer of male genital organs | ICD10:C60,61,63", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 106, .descr = "Cancer of brain, central nervous system and eye | ICD10:C69,70-72", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 107, .descr = "Non-melanoma skin cancer | ICD10:C44", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 102, .descr = "Solid cancers of remaining organs | ICD10:C30-32,37-41,43,45-47,49,62,74-76,80", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 201, .descr = "Acute lymphoblastic leukaemia (ALL) and other | ICD10:C91.0,91.3,91.9", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 202, .descr = "Chronic lymphoblastic leukaemia (CLL) and lymphomas | ICD10:C81-86,88,91.1,91.4", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 203, .descr = "Acute myeloid leukaemia (AML) and other | ICD10:C92.0,92.2-92.5,93-96", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 204, .descr = "Chronic myeloid leukemia (CML) | ICD10:C92.1", .status = True})
                _cancers.Add(New cancer With {.Icd10Code = 205, .descr = "Multiple myeloma | ICD10:C90", .status = False})
            End If
            Return _cancers
        End Get
    End Property
    ''' <summary>
    ''' Strahlungsart
    ''' </summary>
    Public Class RadiationType
        Implements INotifyPropertyChanged
        Private Sub NotifyPropertyChanged(info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Property Index As Integer
        ''' <summary>
        ''' One text per language index; descr reads descr_all(_lang), so the array needs an entry
        ''' for every index that LanguageIndex may receive (0 and 1 here).
        ''' </summary>
        Property descr_all As String()
        ReadOnly Property descr As String
            Get
                Return descr_all(_lang)
            End Get
        End Property
        Property Unit As String
        Private Property _lang As Integer
        ''' <summary>
        ''' Stores the index and raises PropertyChanged for descr, so bound labels re-read the text
        ''' in the new language without the object being replaced.
        ''' </summary>
        WriteOnly Property LanguageIndex As Integer
            Set
                _lang = Value
                NotifyPropertyChanged("descr")
            End Set
        End Property
        Private _status As Boolean

        ''' <summary>
        ''' Raises PropertyChanged so bound items follow. selectDiagnoseyear_SelectionChanged sets
        ''' it to True for the two radon entries only when the cancer code is 34, and to False
        ''' otherwise.
        ''' </summary>
        Property status As Boolean
            Get
                Return _status
            End Get
            Set
                _status = Value
                NotifyPropertyChanged("status")
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Die Strahlenexpositionsinformation
    ''' </summary>
    Public Class exposure
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' Row number shown in the table; changeindex rewrites it as 1..n after rows are inserted
        ''' or deleted.
        ''' </summary>
        Property Number As Integer
            Set
                _ix = Value
                NotifyPropertyChanged("Number")
            End Set
            Get
                Return _ix
            End Get
        End Property
        Private _ix As Integer
        Private _t0 As Integer
        ''' <summary>
        ''' A negative year is mirrored to positive. The setter then rebuilds StartYearText through
        ''' format_t0str, which does nothing while _rt is still Nothing; the constructor sets
        ''' StartYear before Radiation, so that case occurs.
        ''' </summary>
        Property StartYear As Integer
            Set
                If Value < 0 Then Value = -Value
                _t0 = Value
                format_t0str(_rt)
                NotifyPropertyChanged("StartYear")
            End Set
            Get
                Return _t0
            End Get
        End Property
        Private _t0str As String
        Property StartYearText As String
            Set
                _t0str = Value
                NotifyPropertyChanged("StartYearText")
            End Set
            Get
                Return _t0str
            End Get
        End Property
        ''' <summary>
        ''' A negative time is mirrored to positive. DoseRate is also notified because it is dmean
        ''' divided by WorkTime.
        ''' </summary>
        Property WorkTime As Double
            Set
                If Value < 0 Then Value = -Value
                _dt = Value
                NotifyPropertyChanged("WorkTime")
                NotifyPropertyChanged("DoseRate")
            End Set
            Get
                Return _dt
            End Get
        End Property
        Private _dt As Double
        ''' <summary>
        ''' Assigning a type resets the three distribution parameters to defaults picked by the
        ''' current distribution code _dd and the type index. For example, "LN" with index 2 gives
        ''' 70 and 2.3, and "U" with index 2 gives 0 and 200. While _dd is Nothing, as in the
        ''' constructor, no case matches and the parameters keep their values. The private fields
        ''' are written directly, which skips the sign and NaN checks of Parameter1..3.
        ''' </summary>
        Property Radiation As RadiationType
            Set
                _rt = Value
                ' Holds the same table of defaults as the DoseDistribution setter, so a change to
                ' one default needs the same change there. Under "T" an index outside 0..2 leaves
                ' all three values as they were.
                Select Case _dd
                    Case "U"
                        Select Case _rt.Index
                            Case 0 ' Low-LET
                                _dp1 = 0.0
                                _dp2 = 100.0
                            Case 1 ' Radon-Mine
                                _dp1 = 0.0
                                _dp2 = 100.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 0.0
                                _dp2 = 200.0
                        End Select
                        _dp3 = 0.0
                    Case "T"
                        Select Case _rt.Index
                            Case 0 ' Low-LET
                                _dp1 = 0.0
                                _dp2 = 50.0
                                _dp3 = 100.0
                            Case 1 ' Radon-Mine
                                _dp1 = 0.0
                                _dp2 = 50.0
                                _dp3 = 100.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 0.0
                                _dp2 = 100.0
                                _dp3 = 200.0
                        End Select
                    Case "N"
                        Select Case _rt.Index
                            Case 0 ' Low-LET
                                _dp1 = 100.0
                                _dp2 = 0.0
                            Case 1 ' Radon-Mine
                                _dp1 = 50.0
                                _dp2 = 0.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 100.0
                                _dp2 = 0.0
                        End Select
                        _dp3 = 0.0
                    Case "LN"
                        Select Case _rt.Index
                            Case 0 ' Low-LET
                                _dp1 = 100.0
                                _dp2 = 1.5
                            Case 1 ' Radon-Mine
                                _dp1 = 50.0
                                _dp2 = 1.5
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 70.0
                                _dp2 = 2.3
                        End Select
                        _dp3 = 0.0
                End Select
                NotifyPropertyChanged("Radiation")
                NotifyPropertyChanged("StartYear")
                NotifyPropertyChanged("DoseDistribution")
                NotifyPropertyChanged("Parameter1")
                NotifyPropertyChanged("Parameter2")
                NotifyPropertyChanged("Parameter3")
                ' Runs after the parameters are reset, so the low-LET label shows the mean dose of
                ' the new defaults.
                format_t0str(_rt)
                NotifyPropertyChanged("StartYearText")
            End Set
            Get
                Return _rt
            End Get
        End Property
        ''' <summary>
        ''' Builds the short label for a row. For low-LET (index 0) it shows the mean dose with one
        ''' decimal and the start year right-aligned in four places: dmean 100 and StartYear 1990
        ''' give "| 100.0 mSv (1990)", with the decimal mark of the current UI culture. Indices 1
        ''' and 2 give a fixed radon text in the ixLang language, and any other index gives "?".
        ''' Nothing is done while no type is set. The parameter shadows the field of the same name,
        ''' and reading dmean also raises a dmean notification.
        ''' </summary>
        Public Sub format_t0str(_rt As RadiationType)
            If Not IsNothing(_rt) Then
                If _rt.Index = 0 Then
                    StartYearText = String.Format(CultureInfo.CurrentUICulture, "| {0:F1} mSv ({1,4:D})", dmean, StartYear)
                ElseIf _rt.Index = 1 Then
                    StartYearText = New String() {"|Rn (Bergbau)", "|Rn (mines)"}(ixLang)
                ElseIf _rt.Index = 2 Then
                    StartYearText = New String() {"|Rn (Gebäude)", "|Rn (indoor)"}(ixLang)
                Else
                    StartYearText = "?"
                End If
            End If
        End Sub

        Private _rt As RadiationType
        ''' <summary>
        ''' Mean dose per work hour: dmean 100 mSv over a WorkTime of 4 h gives 25. A WorkTime of 0
        ''' gives infinity by floating-point division, or NaN when dmean is also 0.
        ''' </summary>
        ReadOnly Property DoseRate As Double
            Get
                Return dmean / WorkTime
            End Get
        End Property
        ''' <summary>
        ''' Stores the code (U, T, N or LN) and resets the parameters to the defaults for that code
        ''' and the current radiation type. The setter reads Radiation.Index, so a type must already
        ''' be set, as the constructor ensures. Any other code leaves the parameters untouched, and
        ''' dmean then keeps returning its last cached value.
        ''' </summary>
        Property DoseDistribution As String
            Set
                _dd = Value
                Select Case _dd
                    Case "U"
                        Select Case Radiation.Index
                            Case 0 ' Low-LET
                                _dp1 = 0.0
                                _dp2 = 100.0
                            Case 1 ' Radon-Mine
                                _dp1 = 0.0
                                _dp2 = 100.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 0.0
                                _dp2 = 200.0
                        End Select
                        _dp3 = 0.0
                    Case "T"
                        Select Case Radiation.Index
                            Case 0 ' Low-LET
                                _dp1 = 0.0
                                _dp2 = 50.0
                                _dp3 = 100.0
                            Case 1 ' Radon-Mine
                                _dp1 = 0.0
                                _dp2 = 50.0
                                _dp3 = 100.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 0.0
                                _dp2 = 100.0
                                _dp3 = 200.0
                        End Select
                    Case "N"
                        Select Case Radiation.Index
                            Case 0 ' Low-LET
                                _dp1 = 100.0
                                _dp2 = 0.0
                            Case 1 ' Radon-Mine
                                _dp1 = 50.0
                                _dp2 = 0.0
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 100.0
                                _dp2 = 0.0
                        End Select
                        _dp3 = 0.0
                    Case "LN"
                        Select Case Radiation.Index
                            Case 0 ' Low-LET
                                _dp1 = 100.0
                                _dp2 = 1.5
                            Case 1 ' Radon-Mine
                                _dp1 = 50.0
                                _dp2 = 1.5
                            Case 2 ' Radon-Gebaeude
                                _dp1 = 70.0
                                _dp2 = 2.3
                        End Select
                        _dp3 = 0.0
                End Select
                NotifyPropertyChanged("Parameter1")
                NotifyPropertyChanged("Parameter2")
                NotifyPropertyChanged("Parameter3")
                NotifyPropertyChanged("DoseRate")
                format_t0str(_rt)
                NotifyPropertyChanged("StartYearText")
            End Set
            Get
                Return _dd
            End Get
        End Property
        Private _dd As String
        Private Property _dp1 As Double
        ''' <summary>
        ''' NaN sets the window-wide InputErrors flag and throws before anything is stored. Any
        ''' other value loses its sign (-50 is stored as 50), the dose rate and row label are
        ''' refreshed, and InputErrors is cleared. Because the flag is shared, a valid entry here
        ''' also clears a flag that an earlier NaN in another field had set.
        ''' </summary>
        Property Parameter1 As Double
            Set(value As Double)
                If Double.IsNaN(value) Then
                    InputErrors = True
                    Throw New ApplicationException("Non-numeric input error")
                End If
                If value < 0 Then value = -value
                _dp1 = value
                NotifyPropertyChanged("Parameter1")
                NotifyPropertyChanged("DoseRate")
                format_t0str(_rt)
                NotifyPropertyChanged("StartYearText")
                InputErrors = False
            End Set
            Get
                Return _dp1
            End Get
        End Property
        Private Property _dp2 As Double
        ''' <summary>
        ''' Same checks and refresh as Parameter1. Its meaning depends on the distribution: upper
        ''' bound for U, second point for T, unused for N, and the factor whose logarithm is the
        ''' spread for LN.
        ''' </summary>
        Property Parameter2 As Double
            Set(value As Double)
                If Double.IsNaN(value) Then
                    InputErrors = True
                    Throw New ApplicationException("Non-numeric input error")
                End If
                If value < 0 Then value = -value
                _dp2 = value
                NotifyPropertyChanged("Parameter2")
                NotifyPropertyChanged("DoseRate")
                format_t0str(_rt)
                NotifyPropertyChanged("StartYearText")
                InputErrors = False
            End Set
            Get
                Return _dp2
            End Get
        End Property
        Private Property _dp3 As Double
        ''' <summary>
        ''' Same checks and refresh as Parameter1; only the T distribution reads this third value in
        ''' dmean.
        ''' </summary>
        Property Parameter3 As Double
            Set(value As Double)
                If Double.IsNaN(value) Then
                    InputErrors = True
                    Throw New ApplicationException("Non-numeric input error")
                End If
                If value < 0 Then value = -value
                _dp3 = value
                NotifyPropertyChanged("Parameter3")
                NotifyPropertyChanged("DoseRate")
                format_t0str(_rt) : NotifyPropertyChanged("StartYearText")
                InputErrors = False
            End Set
            Get
                Return _dp3
            End Get
        End Property
        Private Property _dmean As Double
        ''' <summary>
        ''' Derives the mean dose from the parameters. U averages two values and T averages three. N
        ''' takes Parameter1. LN uses Parameter1 times exp(ln(Parameter2)²/2), the lognormal mean
        ''' for median Parameter1 and geometric standard deviation Parameter2. Example for LN with
        ''' 100 and 1.5: ln 1.5 ≈ 0.405, squared and halved ≈ 0.082, exp ≈ 1.086, giving about
        ''' 108.6. Each read stores the result in _dmean and raises a dmean notification.
        ''' </summary>
        ReadOnly Property dmean As Double
            Get
                Select Case _dd
                    Case "U"
                        _dmean = (_dp1 + _dp2) / 2.0
                    Case "T"
                        _dmean = (_dp1 + _dp2 + _dp3) / 3.0
                    Case "N"
                        _dmean = _dp1
                    Case "LN"
                        Dim sig As Double = Math.Log(_dp2)
                        _dmean = _dp1 * Math.Exp(0.5 * sig * sig)
                End Select
                NotifyPropertyChanged("dmean")
                Return _dmean
            End Get
        End Property

        ''' <summary>
        ''' The order matters. StartYear and WorkTime come first. Radiation must be set before
        ''' DoseDistribution, because that setter reads Radiation.Index. The explicit Parameter1..3
        ''' assignments then override the defaults those setters chose, leaving a normal
        ''' distribution with mean 100. The radiation type created here is a separate object, not an
        ''' entry of the window's RadiationTypeList.
        ''' </summary>
        Public Sub New(ix As Integer)
            Me.Number = ix
            StartYear = 1990
            WorkTime = 1.0
            Radiation = New RadiationType With {.Index = 0,
                .descr_all = New String() {"Niedrig-Let (Photonen und Electronen)", "TODO"},
                .LanguageIndex = ixLang,
                .Unit = "mSv",
                .status = True
                }
            DoseDistribution = "N"
            Parameter1 = 100.0
            Parameter2 = 0.0
            Parameter3 = 0.0
            NotifyPropertyChanged("StartYear")
            NotifyPropertyChanged("Parameter1")
            NotifyPropertyChanged("Parameter2")
            NotifyPropertyChanged("Parameter3")
            NotifyPropertyChanged("DoseRate")
            NotifyPropertyChanged("Radiation")
        End Sub
        Private Sub NotifyPropertyChanged(info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class
    ''' <summary>
    ''' Builds data and lists before DataContext is set, and makes the selections afterwards. Each
    ''' selection fires its SelectionChanged handler, and those handlers find cancod, the year
    ''' lists, the radiation types and the exposure list already in place.
    ''' </summary>
    Public Sub New() 'konstructor der main-window
        ' The first cultures copy the current ones; after the language check below they are
        ' replaced with cultures built from the UI culture name and applied to the thread.
        APculture = New CultureInfo(CultureInfo.CurrentCulture.Name, False)
        UIculture = New CultureInfo(CultureInfo.CurrentUICulture.Name, False)
        RandomSeed = 64
        OutputDistribution = False
        cpd_max = 50.0
        lang_list = New List(Of String) From {
            "Deutsch", "English", "Français", "Español", "Русский"
            }
        DistributionList = New List(Of String) From {"U", "T", "N", "LN"}
        ' The probability levels at which results are requested, 25 of them from 0 to 1.
        ' QuantileEstimates and QuantileZValues get one slot per level; they are passed to
        ' RunProZES with Quantiles, and make_plot later reads them.
        Quantiles = New Double() {0, 0.01, 0.025, 0.05, 0.1, 0.15, 0.2, 0.25, 0.3, 0.35, 0.4, 0.45, 0.5, 0.55, 0.6, 0.65, 0.7, 0.75, 0.8, 0.85, 0.9, 0.95, 0.975, 0.99, 1.0}
        Dim nq As Integer = Quantiles.Count
        QuantileEstimates = New Double(0 To nq - 1) {}
        QuantileZValues = New Double(0 To nq - 1) {}
        InitializeComponent()
        Dim pzuiculture As String = UIculture.Name
        Dim langIndex As Integer
        ' Only the exact name de-DE selects German. Every other UI culture, including other German
        ' regions, falls back to English (index 1).
        Select Case pzuiculture
            Case "de-DE"
                langIndex = 0
            Case "en-US"
                langIndex = 1
            Case Else
                langIndex = 1
        End Select

        pzver = VersionNumber & pzvername(langIndex)
        APculture = New CultureInfo(pzuiculture, False)
        UIculture = New CultureInfo(pzuiculture, False)
        Thread.CurrentThread.CurrentCulture = APculture
        Thread.CurrentThread.CurrentUICulture = UIculture
        ' The incidence table must exist before the cancer selection below, whose handler scans it
        ' for the earliest diagnosis year of the chosen code and sex.
        data0.incidence_data = data0.build_incidence_data()
        data0.population_data = data0.build_population_data()
        ' Birth years run from 1900 and diagnosis years from 1980, each up to the current year.
        by_list = BirthYears(1900)
        dy_list = DiagnoseYears(1980)
        ' Built while ixLang is still at its shared default, 0; ChangeUILanguage later resets each
        ' type's language index.
        RadiationTypeList = GetRadiationTypes()
        ' The exposure list, too, must exist before the cancer selection, whose handler reads it. All
        ' lists, lang_list among them, exist before the DataContext is set, so that their bindings
        ' see them before anything is selected in them.
        exposure_list = New ObjectModel.ObservableCollection(Of exposure)
        exposure_list.Add(New exposure(1))
        Me.DataContext = Me
        ' Fires LanguageSelect_SelectionChanged, which sets ixLang, the thread cultures and every
        ' text before the other selections are made.
        LanguageSelect.SelectedIndex = langIndex
        ' IndexOf returns -1 for a year missing from the list, which leaves the combo box without
        ' a selection.
        selectBirthyear.SelectedIndex = by_list.IndexOf(1940)
        selectDiagnoseyear.SelectedIndex = dy_list.IndexOf(2010)
        xRT.SelectedIndex = 0
        ' Selects the first cancer entry (code 16), which runs the cancer handler. That handler
        ' narrows the diagnosis-year list and hides the smoking controls.
        selectCancer.SelectedIndex = 0
        SmkHist.Minimum = 0
        ' Replaces the maximum that the diagnosis-year handler set from the age at diagnosis; the
        ' next year change sets it from the age again.
        SmkHist.Maximum = 100
        SmkHist.TickFrequency = 10
        chkMale.IsChecked = True
        SmkInfoStatus.Content = New String() {"Rauchverhalten", "Smoking habits"}(ixLang)
        chkSmkKnown.IsChecked = False
        chkSmkUnknown.IsChecked = True
        ' Fires RadioButton3_Checked, which sets smkstatus to -1 and loads the median cigarettes
        ' per day and start and quit ages for the current person.
        RadioButton3.IsChecked = True  ' smoker status unknown
        ' Fires SampleSize_ValueChanged, which copies the value into SimulationSampleSize.
        SampleSize.Value = 5000
        ExposureTable.SelectedIndex = 0

        ' No result yet: the plot shows every quantile level at Z = 0, the report is empty, and
        ' the status marks start green.
        result = Nothing
        init_plotarea(Quantiles)
        Report.Document = New FlowDocument  ' empty report
        runIndicator.Value = 0  ' progressbar
        InputErrors = False
        ShowGreen() ' initial all is fine
    End Sub

    Private Shared _pzver As String
    ''' <summary>
    ''' Version label made from VersionNumber and the per-language name; it is rebuilt on every
    ''' language change and passed to RunProZES.
    ''' </summary>
    Public Shared Property pzver As String
        Get
            Return _pzver
        End Get
        Set
            _pzver = Value
        End Set
    End Property
    Public Shared Property VersionNumber As String = "2.3h"
    Public Shared Property pzvername As String() = New String() {" ""Winter 2017/2018""", " ""Winter 2017/2018"""}

    Private _APculture As CultureInfo
    Property APculture As CultureInfo                                                      ' Anwendungssprache
        Get
            Return _APculture
        End Get
        Set
            _APculture = Value
        End Set
    End Property
    Private _UIculture As CultureInfo
    Property UIculture As CultureInfo                                                      ' Interfaces- und Berichtssprache
        Get
            Return _UIculture
        End Get
        Set
            _UIculture = Value
        End Set
    End Property
    Private _RandomSeed As Integer
    Property RandomSeed As Integer ' Random Seed
        Get
            Return _RandomSeed
        End Get
        Set
            _RandomSeed = Value
        End Set
    End Property
    Private _OutputDistribution As Boolean
    Property OutputDistribution As Boolean ' Output ZdischDistribution? Yes/No
        Get
            Return _OutputDistribution
        End Get
        Set
            _OutputDistribution = Value
        End Set
    End Property


    Private Shared _ixLang As Integer
    Public Shared Property ixLang As Integer 'Sprachenindex: 0=Deutsch, 1=englisch (auch für alle anderen Sprachen)
        Get
            Return _ixLang
        End Get
        Set
            _ixLang = Value
        End Set
    End Property

    Private Shared _InputErrors As Boolean = False
    ''' <summary>
    ''' Set by the exposure parameter setters on NaN input and by runbtn_Click when an exposure year
    ''' lies after the diagnosis year. runbtn_Click skips the calculation while it is True and
    ''' resets it after showing the message.
    ''' </summary>
    Public Shared Property InputErrors As Boolean ' override if any error in input data
        Get
            Return _InputErrors
        End Get
        Set
            _InputErrors = Value
        End Set
    End Property

    Private Shared _InputErrorsMessage As String
    Public Shared Property InputErrorsMessage As String ' store input error message here
        Get
            Return _InputErrorsMessage
        End Get
        Set
            _InputErrorsMessage = Value
        End Set
    End Property
    Private _ID As String
    Public Property ID As String                                                  ' Personenkennzahl
        Get
            Return _ID
        End Get
        Set
            _ID = Value
        End Set
    End Property
    Private _cancod As Integer
    Public Property cancod As Integer                                           ' Krebskode (1000/INCA standard)
        Get
            Return _cancod
        End Get
        Set
            _cancod = Value
        End Set
    End Property
    Private _candescr As String
    Public Property candescr As String                                          ' Krebsdiagnose
        Get
            Return _candescr
        End Get
        Set
            _candescr = Value
        End Set
    End Property
    Private _by As Integer
    Public Property BirthYear As Integer                                                   ' Geburtsjahr
        Get
            Return _by
        End Get
        Set
            _by = Value
        End Set
    End Property
    Private Shared _cy As Integer
    Public Shared Property DiagnoseYear As Integer                                                   ' Diagnosejahr
        Get
            Return _cy
        End Get
        Set
            _cy = Value
        End Set
    End Property
    Private _gender As Integer
    Public Property gender As Integer                                           ' Geschlecht: 1=Männlich; 2=weiblich
        Get
            Return _gender
        End Get
        Set
            _gender = Value
        End Set
    End Property
    Private _aa As Double
    ''' <summary>
    ''' Diagnosis year minus birth year in whole years. The year and gender handlers recompute it,
    ''' and it bounds the smoking-history slider.
    ''' </summary>
    Public Property AgeAtDiagnosis As Double                                    ' Alter bei Erkrankung
        Get
            Return _aa
        End Get
        Set
            _aa = Value
        End Set
    End Property
    Private _smkstatus As Integer
    Public Property smkstatus As Integer  ' Rauchstatus: -1=unbekannt; 0=nier; 1= je
        Get
            Return _smkstatus
        End Get
        Set
            _smkstatus = Value
        End Set
    End Property
    Private _smkinfo As Boolean
    Public Property smkinfo As Boolean ' Is necessary information available for smoking history?
        Get
            Return _smkinfo
        End Get
        Set
            _smkinfo = Value
        End Set
    End Property
    Private _cpd_max As Double
    Public Property cpd_max As Double ' explicitly constrain cpd values
        Get
            Return _cpd_max
        End Get
        Set
            _cpd_max = Value
        End Set
    End Property
    Private __cpd As Double
    Private Property _cpd As Double                                        ' durchschnittliche Rauchintensität [Zigaretten pro Tag]
        Get
            Return __cpd
        End Get
        Set
            __cpd = Value
        End Set
    End Property
    ''' <summary>
    ''' Clamped to 0..cpd_max, which the constructor sets to 50, so 65 becomes 50 and -2 becomes 0.
    ''' </summary>
    Public Property CigarettesPerDay As Double                                        ' durchschnittliche Rauchintensität [Zigaretten pro Tag]
        Get
            Return _cpd
        End Get
        Set
            If Value > cpd_max Then Value = cpd_max
            If Value < 0.0 Then Value = 0.0
            _cpd = Value
            NotifyPropertyChanged("CigarettesPerDay")
        End Set
    End Property
    Private __tts As Double
    Private Property _tts As Double   ' Dauer zwischen Einstieg und Ausstieg
        Get
            Return __tts
        End Get
        Set
            __tts = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter ignores the assigned value. It recomputes the duration as quit age minus start
    ''' age, and YearsSinceQuit as age at diagnosis minus quit age, both from the SmkHist range. For
    ''' example, a range of 20–55 at age 70 gives 35 and 15, whatever value was assigned.
    ''' </summary>
    Public Property SmokingDuration As Double                                        ' Dauer zwischen Einstieg und Ausstieg
        Get
            Return _tts
        End Get
        Set
            _tts = SmkHist.UpperValue - SmkHist.LowerValue
            _ttq = AgeAtDiagnosis - SmkHist.UpperValue
            NotifyPropertyChanged("SmokingDuration")
            NotifyPropertyChanged("YearsSinceQuit")
        End Set
    End Property
    Private __ttq As Double
    Private Property _ttq As Double  ' Abstand zwischen Ausstiegalter und Erkrankung
        Get
            Return __ttq
        End Get
        Set
            __ttq = Value
        End Set
    End Property
    ''' <summary>
    ''' Same recomputation as SmokingDuration; the assigned value is ignored and both values come
    ''' from the slider range and AgeAtDiagnosis.
    ''' </summary>
    Public Property YearsSinceQuit As Double  ' Abstand zwischen Ausstiegalter und Erkrankung
        Get
            Return _ttq
        End Get
        Set
            _tts = SmkHist.UpperValue - SmkHist.LowerValue
            _ttq = AgeAtDiagnosis - SmkHist.UpperValue
            NotifyPropertyChanged("SmokingDuration")
            NotifyPropertyChanged("YearsSinceQuit")
        End Set
    End Property
    Private _zsize As Integer
    Public Property SimulationSampleSize As Integer ' Stichprobengroesse
        Get
            Return _zsize
        End Get
        Set
            _zsize = Value
        End Set
    End Property
    Private _by_list As ObjectModel.ObservableCollection(Of Integer)
    Public Property by_list As ObjectModel.ObservableCollection(Of Integer)
        Get
            Return _by_list
        End Get
        Set
            _by_list = Value
        End Set
    End Property
    Private _dy_list As ObjectModel.ObservableCollection(Of Integer)
    Public Property dy_list As ObjectModel.ObservableCollection(Of Integer)
        Get
            Return _dy_list
        End Get
        Set
            _dy_list = Value
        End Set
    End Property
    Private _lang_list As List(Of String)
    Public Property lang_list As List(Of String)
        Get
            Return _lang_list
        End Get
        Set
            _lang_list = Value
        End Set
    End Property
    Private _exposure_list As ObjectModel.ObservableCollection(Of exposure)
    Public Property exposure_list As ObjectModel.ObservableCollection(Of exposure)
        Get
            Return _exposure_list
        End Get
        Set
            _exposure_list = Value
        End Set
    End Property
    Private _DistributionList As List(Of String)
    Public Property DistributionList As List(Of String)
        Get
            Return _DistributionList
        End Get
        Set
            _DistributionList = Value
        End Set
    End Property
    Private _RadiationTypeList As ObjectModel.ObservableCollection(Of RadiationType)
    Public Property RadiationTypeList As ObjectModel.ObservableCollection(Of RadiationType)
        Get
            Return _RadiationTypeList
        End Get
        Set
            _RadiationTypeList = Value
        End Set
    End Property
    Private _qx As Double()
    Public Property Quantiles As Double()
        Get
            Return _qx
        End Get
        Set
            _qx = Value
        End Set
    End Property
    Private _qe As Double()
    Public Property QuantileEstimates As Double()
        Get
            Return _qe
        End Get
        Set
            _qe = Value
        End Set
    End Property
    Private _qz As Double()
    Public Property QuantileZValues As Double()
        Get
            Return _qz
        End Get
        Set
            _qz = Value
        End Set
    End Property
    Private _ZPlot As PlotModel
    Public Property ZPlot As PlotModel
        Get
            Return _ZPlot
        End Get
        Set
            _ZPlot = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the last calculation result. It stays Nothing until the first run that passes the
    ''' input check, and MenuOptionSaveReport_Click tests for that before writing the PDF.
    ''' </summary>
    Private result As Results

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Uses the size of the first layout as the minimum, so the window cannot be shrunk below
        ' it.
        Me.MinHeight = Me.ActualHeight
        Me.MinWidth = Me.ActualWidth
    End Sub

    ''' <summary>
    ''' Recomputes the age at diagnosis from both combo boxes and limits the smoking slider to it.
    ''' For lung cancer (code 34) with ever-smoker status and unknown habits, it reloads the median
    ''' start and quit ages. The two radon types are enabled only for code 34.
    ''' </summary>
    Private Sub selectDiagnoseyear_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles selectDiagnoseyear.SelectionChanged
        DiagnoseYear = selectDiagnoseyear.SelectedItem
        AgeAtDiagnosis = DiagnoseYear - CInt(selectBirthyear.SelectedItem)
        SmkHist.Maximum = AgeAtDiagnosis
        ' And evaluates every operand, and an IsChecked of Nothing makes the comparison with True
        ' not succeed, so the block runs only when both boxes are actually checked.
        If (cancod = 34 And RadioButton1.IsChecked = True) And chkSmkUnknown.IsChecked = True Then
            SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
            SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
            SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        End If
        If cancod = 34 Then
            ' Entries 1 and 2 of RadiationTypeList are the two radon types built by
            ' GetRadiationTypes.
            RadiationTypeList(1).status = True
            RadiationTypeList(2).status = True
        Else
            RadiationTypeList(1).status = False
            RadiationTypeList(2).status = False
        End If
        ShowRed()
    End Sub

    ''' <summary>
    ''' Like the diagnosis-year handler, but it takes the diagnosis year from the shared
    ''' DiagnoseYear property and also reloads the median cigarettes per day for the new age.
    ''' </summary>
    Private Sub selectBirthyear_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles selectBirthyear.SelectionChanged
        BirthYear = selectBirthyear.SelectedItem
        AgeAtDiagnosis = DiagnoseYear - BirthYear
        SmkHist.Maximum = AgeAtDiagnosis
        If (cancod = 34 And RadioButton1.IsChecked = True) And chkSmkUnknown.IsChecked = True Then
            CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
            SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
            SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
            SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        End If
        ShowRed()
    End Sub

    ''' <summary>
    ''' Takes the code and text of the chosen entry and fixes the sex for sex-specific sites: 50,
    ''' 1031 and 1032 force female, and 104 forces male. It narrows the diagnosis-year list to years
    ''' with incidence data for this code and sex. The smoking controls are shown only for lung
    ''' cancer; for every other site, all radon exposures are removed.
    ''' </summary>
    Private Sub selectCancer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles selectCancer.SelectionChanged
        ' Rebinding Cancers clears the selection (-1) until ChangeUILanguage restores it.
        If selectCancer.SelectedIndex < 0 Then Exit Sub
        cancod = Cancers(selectCancer.SelectedIndex).Icd10Code
        candescr = Cancers(selectCancer.SelectedIndex).descr
        chkFemale.IsEnabled = True
        chkMale.IsEnabled = True
        If (cancod = 50) Or (cancod = 1031) Or (cancod = 1032) Then
            chkFemale.IsChecked = True
            chkMale.IsEnabled = False
        ElseIf (cancod = 104) Then
            chkMale.IsChecked = True
            chkFemale.IsEnabled = False
        End If
        ' 2200 stands for "no year found". DiagnoseYears caps it at the current year, so a code
        ' with no matching rows leaves a list with just the current year.
        Dim first_cy As Integer = 2200
        Dim xgender As Integer
        If chkMale.IsChecked Then xgender = 1 Else xgender = 2
        For Each ice As data0.incidence_rate In data0.incidence_data
            If ice.CancerCode = cancod And ice.Sex = xgender And ice.Year < first_cy Then first_cy = ice.Year   ' determine the earliest available year of diagnosis
        Next
        ' Keeps the chosen year so it can be reselected after the list is replaced; a year outside
        ' the new list cannot be reselected.
        Dim k As Integer = CInt(selectDiagnoseyear.SelectedItem)
        dy_list = DiagnoseYears(first_cy)
        NotifyPropertyChanged("dy_list")
        selectDiagnoseyear.SelectedItem = k
        ' A new lung-cancer selection always starts from the unknown smoking status, which loads
        ' the median values.
        If (cancod = 34) Then   ' Lung cancer case: smoking status is asked
            SmokingStatus.Visibility = Visibility.Visible
            RadioButton1.IsChecked = False
            RadioButton2.IsChecked = False
            RadioButton3.IsChecked = True
        Else                               ' other case: don't ask
            SmokingStatus.Visibility = Visibility.Collapsed
            SmokingHabits.Visibility = Visibility.Collapsed
            ExposureTable.SelectedIndex = 0
            ' Walks backwards, so RemoveAt does not shift rows still to be visited. When a radon
            ' row is the only row, a default low-LET exposure is appended first, so the list never
            ' becomes empty.
            For k = exposure_list.Count - 1 To 0 Step -1
                If exposure_list(k).Radiation.Index > 0 Then ' if not low let then remove for other situations: only low let is appropriate
                    If exposure_list.Count = 1 Then
                        exposure_list.Add(New exposure(exposure_list.Count + 1))
                        ExposureTable.SelectedIndex = exposure_list.Count - 1
                        xRT.SelectedIndex = 0 : NotifyPropertyChanged("Radiation")
                        changeindex() : ShowRed()
                    End If
                    exposure_list.RemoveAt(k)
                End If
            Next
            changeindex() : xRT.SelectedIndex = 0 : NotifyPropertyChanged("Radiation")
        End If
        ShowRed()
    End Sub

    ''' <summary>
    ''' Disables the inputs and shows the wait cursor while RunProZES runs on the UI thread;
    ''' runIndicator is passed so the calculation can move the progress bar.
    ''' </summary>
    Private Sub runbtn_Click(sender As Object, e As RoutedEventArgs) Handles runbtn.Click
        runbtn.IsEnabled = False : runbtn.Focusable = False : MainGrid.IsEnabled = False
        Me.Cursor = Cursors.Wait
        Report.Document = New FlowDocument  ' empty report
        ' One slot per exposure in each parallel array, so index k in every array describes the
        ' same row.
        Dim ne As Integer = exposure_list.Count ' Anzahl Bestrahlungsfälle
        Dim xt0 As Double() = New Double(0 To ne - 1) {} ' Episodenstadium
        Dim xnx As Double() = New Double(0 To ne - 1) {} ' Clustervariable (Bestrahlungstyp 0 bis 7)
        Dim xdr As Double() = New Double(0 To ne - 1) {} ' Dosisrate [mSv/St]
        Dim xdmean As Double() = New Double(0 To ne - 1) {} ' Äquivalentdosis [mSv]
        Dim xdd As String() = New String(0 To ne - 1) {} ' Dosisdistribution: U=uniform, T=triangle, N=normal, LN=log-normal
        Dim xdpar As Double(,) = New Double(0 To ne - 1, 0 To 2) {} ' distribution parameters
        For k As Integer = 0 To ne - 1
            ' Compares against SelectedItem, which is an Object, so the comparison is late-bound.
            ' An exposure year after the diagnosis year sets the flag and message, and the loop
            ' goes on, so the message names the last such year.
            If exposure_list(k).StartYear > selectDiagnoseyear.SelectedItem Then
                InputErrors = True : InputErrorsMessage = New String() {"Das Expositionsjahr soll nicht das Diagnosejahr überschreiten: ", "Year of exposure must not exceed the year of diagnosis: "}(ixLang) & exposure_list(k).StartYear.ToString
            End If
            ' Only low-LET rows get an age at exposure: StartYear 1990 with birth year 1940 gives
            ' 50. Radon rows get negative infinity instead.
            If exposure_list(k).Radiation.Index = 0 Then
                xt0(k) = exposure_list(k).StartYear - CDbl(selectBirthyear.SelectedItem)
            Else
                xt0(k) = Double.NegativeInfinity
            End If
            xnx(k) = exposure_list(k).Radiation.Index
            xdr(k) = exposure_list(k).DoseRate
            xdmean(k) = exposure_list(k).dmean
            xdd(k) = exposure_list(k).DoseDistribution
            xdpar(k, 0) = exposure_list(k).Parameter1
            xdpar(k, 1) = exposure_list(k).Parameter2
            xdpar(k, 2) = exposure_list(k).Parameter3
        Next
        If Not InputErrors Then
            ' The Results made here is replaced at once by the object that RunProZES returns.
            result = New Results(ixLang, ne)  ' reset results
            result = ProZES.RunProZES(runIndicator, cancod, candescr, DiagnoseYear, gender, AgeAtDiagnosis, SimulationSampleSize, xt0, xnx, xdr, xdmean, xdd, xdpar, smkstatus, CigarettesPerDay, SmokingDuration, YearsSinceQuit, Quantiles, QuantileEstimates, QuantileZValues, RandomSeed, ixLang, pzver, OutputDistribution)
            Report.Document = result.make_flow_document(ixLang) ' create report
            NotifyPropertyChanged("Report")  ' update the GUI
            make_plot(Quantiles, QuantileEstimates, QuantileZValues)
            NotifyPropertyChanged("ZPlot")  ' update the GUI
            ' Green only when the returned result carries no error messages.
            If result.error_message.Count > 0 Then ShowRed() Else ShowGreen()
        Else
            ' Arrays of one element (value 0) and no estimates draw a single point at the origin,
            ' since make_plot reads only the first and third arrays.
            make_plot(New Double(0) {}, Nothing, New Double(0) {}) 'empty plot if data error!
            NotifyPropertyChanged("ZPlot")  ' update the GUI
            ShowRed()
            MessageBox.Show(InputErrorsMessage, "Input error", MessageBoxButton.OKCancel, MessageBoxImage.Warning)
            ' Cleared after the message so the next run checks the input again.
            InputErrors = False
            InputErrorsMessage = ""
        End If
        Me.Cursor = Cursors.Arrow
        runbtn.IsEnabled = True : runbtn.Focusable = True : MainGrid.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Turns a date into a fractional year using the day of year over 365.25. For example, day 183
    ''' of 2000 gives about 2000.501.
    ''' </summary>
    Private Function year2double(d As Date) As Double
        Dim y As Double = d.Year
        Dim r As Double = d.DayOfYear
        Return y + r / 365.25
    End Function

    ''' <summary>
    ''' Takes the whole part as the year and adds the fraction times 365.25, rounded to whole days,
    ''' to 1 January. For example, 2000.5 gives 182.625, rounded to 183 days, which is 2 July 2000.
    ''' </summary>
    Private Function double2year(y As Double) As Date
        Dim yy As Integer = Math.Floor(y)
        Dim r As Integer = CInt((y - yy) * 365.25)
        Return New Date(yy, 1, 1) + New TimeSpan(r, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Sets gender 1. For lung cancer with ever-smoker status and unknown habits, it rereads birth
    ''' year and age from the combo boxes, because the median functions below depend on both.
    ''' </summary>
    Private Sub chkMale_Checked(sender As Object, e As RoutedEventArgs) Handles chkMale.Checked
        gender = 1
        If (cancod = 34 And RadioButton1.IsChecked = True) And chkSmkUnknown.IsChecked = True Then
            BirthYear = CInt(selectBirthyear.SelectedItem) : AgeAtDiagnosis = CInt(selectDiagnoseyear.SelectedItem) - BirthYear
            CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
            SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
            SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
            SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        End If
        ShowRed()
    End Sub

    ''' <summary>
    ''' Female counterpart of chkMale_Checked, with gender 2 selecting the female median tables.
    ''' </summary>
    Private Sub chkFemale_Checked(sender As Object, e As RoutedEventArgs) Handles chkFemale.Checked
        gender = 2
        If (cancod = 34 And RadioButton1.IsChecked = True) And chkSmkUnknown.IsChecked = True Then
            BirthYear = CInt(selectBirthyear.SelectedItem) : AgeAtDiagnosis = CInt(selectDiagnoseyear.SelectedItem) - BirthYear
            CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
            SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
            SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
            SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        End If
        ShowRed()
    End Sub

    Private Sub SampleSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SampleSize.ValueChanged
        ' The slider's Double is converted to Integer by rounding.
        SimulationSampleSize = SampleSize.Value : ShowRed()
    End Sub

    ''' <summary>
    ''' Consecutive years from by0, raised to 1900 if lower, up to and including the current year Y,
    ''' giving Y − by0 + 1 entries.
    ''' </summary>
    Private Function BirthYears(by0 As Integer) As ObjectModel.ObservableCollection(Of Integer)
        Dim _by_list = New ObjectModel.ObservableCollection(Of Integer)
        If by0 < 1900 Then by0 = 1900
        Dim nn = Date.Today.Year - by0
        For k As Integer = 0 To nn
            _by_list.Add(by0 + k)
        Next
        Return _by_list
    End Function
    ''' <summary>
    ''' dy0 is raised to 1980 or lowered to the current year, so the list always holds at least one
    ''' year. For example, dy0 1995 gives 1995 through the current year.
    ''' </summary>
    Private Function DiagnoseYears(dy0 As Integer) As ObjectModel.ObservableCollection(Of Integer)
        Dim dy1 = Date.Today.Year : If dy0 < 1980 Then dy0 = 1980 Else dy0 = Math.Min(dy0, dy1)
        Dim _dy_list = New ObjectModel.ObservableCollection(Of Integer)
        For k As Integer = 0 To dy1 - dy0
            _dy_list.Add(dy0 + k)
        Next
        Return _dy_list
    End Function
    ''' <summary>
    ''' Each type's Index equals its position in the list. Callers rely on this when they index the
    ''' list with Radiation.Index or with a value read from a file. The radon types start disabled
    ''' and use the units WLM and Bq/m3 instead of mSv.
    ''' </summary>
    Private Function GetRadiationTypes() As ObjectModel.ObservableCollection(Of RadiationType)
        Dim _RadiationTypeList As New ObjectModel.ObservableCollection(Of RadiationType) From {
            New RadiationType With {.Index = 0, .descr_all = New String() {"Niedrig-LET (Photonen und Electronen)", "Low-LET (photons and electrons)"}, .LanguageIndex = ixLang, .Unit = "mSv", .status = True},
            New RadiationType With {.Index = 1, .descr_all = New String() {"Hoch-LET (Radon/Bergbau)", "High-LET (Radon/Mines)"}, .LanguageIndex = ixLang, .Unit = "WLM", .status = False},
            New RadiationType With {.Index = 2, .descr_all = New String() {"Hoch-LET (Radon/Gebäude)", "High-LET (Radon/indoor)"}, .LanguageIndex = ixLang, .Unit = "Bq/m3", .status = False}
            }
        Return _RadiationTypeList
    End Function

    ''' <summary>
    ''' Syncs the radiation-type combo box to the selected row, falling back to row 0 when nothing
    ''' is selected.
    ''' </summary>
    Private Sub ExposureTable_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ExposureTable.SelectionChanged
        Dim ix As Integer
        If ExposureTable.SelectedItems.Count > 0 Then ix = ExposureTable.SelectedIndex Else ix = 0
        xRT.SelectedIndex = exposure_list(ix).Radiation.Index
        NotifyPropertyChanged("Radiation")
        NotifyPropertyChanged("xDD")
    End Sub

    ''' <summary>
    ''' A new row copies the previous row. Radiation is copied first, then DoseDistribution, which
    ''' resets the parameters to defaults, then the parameters themselves, so the copied values win.
    ''' The radiation object is shared by reference with the previous row.
    ''' </summary>
    Private Sub addXposure_Click(sender As Object, e As RoutedEventArgs) Handles addXposure.Click
        Dim nn = exposure_list.Count : Dim ee As exposure = New exposure(nn + 1)
        If nn > 0 Then
            ee.Radiation = exposure_list(nn - 1).Radiation
            ee.DoseDistribution = exposure_list(nn - 1).DoseDistribution
            ee.WorkTime = exposure_list(nn - 1).WorkTime
            ee.Parameter1 = exposure_list(nn - 1).Parameter1
            ee.Parameter2 = exposure_list(nn - 1).Parameter2
            ee.Parameter3 = exposure_list(nn - 1).Parameter3
            ee.StartYear = exposure_list(nn - 1).StartYear
            ee.StartYearText = exposure_list(nn - 1).StartYearText
        End If
        exposure_list.Add(ee)
        ExposureTable.SelectedIndex = exposure_list.Count - 1
        NotifyPropertyChanged("Radiation")
        NotifyPropertyChanged("Parameter1")
        NotifyPropertyChanged("Parameter2")
        NotifyPropertyChanged("Parameter3")
        NotifyPropertyChanged("DoseRate")
        NotifyPropertyChanged("StartYear")
        NotifyPropertyChanged("StartYearText")
        changeindex() : ShowRed()
    End Sub

    ''' <summary>
    ''' Moves the selection off the row before deleting it: to the previous row, or to the next one
    ''' when the first row is deleted. The last remaining row is never removed, and with no
    ''' selection (-1) nothing is deleted.
    ''' </summary>
    Private Sub delXposure_Click(sender As Object, e As RoutedEventArgs) Handles delXposure.Click
        Dim ix = ExposureTable.SelectedIndex
        If ix > 0 Then
            ExposureTable.SelectedIndex = ix - 1
            exposure_list.RemoveAt(ix)
        ElseIf ix = 0 And exposure_list.Count > 1 Then
            ExposureTable.SelectedIndex = ix + 1
            exposure_list.RemoveAt(ix)
        End If
        xRT.SelectedIndex = 0 : NotifyPropertyChanged("Radiation")
        changeindex() : ShowRed()
    End Sub

    ''' <summary>
    ''' Delete removes the selected row while more than one exists and keeps the selection at the
    ''' same position, or at the new last row when the deleted row was at the end. Insert appends a
    ''' default low-LET exposure and selects it.
    ''' </summary>
    Private Sub Keydownlb(sender As Object, e As KeyEventArgs) Handles ExposureTable.KeyDown
        If e.Key = Key.Delete Then
            If exposure_list.Count > 1 Then
                Dim selectedindex As Integer = ExposureTable.SelectedIndex
                exposure_list.RemoveAt(selectedindex)
                If selectedindex < exposure_list.Count - 1 Then ExposureTable.SelectedIndex = selectedindex Else ExposureTable.SelectedIndex = exposure_list.Count - 1
                ShowRed() : changeindex() : Exit Sub
            End If
        ElseIf e.Key = Key.Insert Then
            exposure_list.Add(New exposure(exposure_list.Count + 1))
            ExposureTable.SelectedIndex = exposure_list.Count - 1
            xRT.SelectedIndex = 0 : NotifyPropertyChanged("Radiation")
            changeindex() : ShowRed()
        End If
    End Sub

    ''' <summary>
    ''' Renumbers rows 1..n in list order, so numbers stay consecutive after any insert or delete.
    ''' </summary>
    Private Sub changeindex()
        For k As Integer = 0 To exposure_list.Count - 1
            exposure_list(k).Number = k + 1
        Next
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Base plot used by both make_plot and init_plotarea. Z runs on the bottom axis from 0 to 1,
    ''' and probability on the left axis from 0 to 1.01. Zoom and pan are disabled on both axes, and
    ''' titles follow ixLang.
    ''' </summary>
    Private Function generic_plot() As PlotModel
        Dim z_plot As New OxyPlot.PlotModel
        z_plot.Title = New String() {"Zusammenhangswahrscheinlichkeit", "Assigned share of radiation"}(ixLang)
        z_plot.IsLegendVisible = False
        z_plot.TitleFontSize = 16
        '********************************************************
        Dim ax_z As New OxyPlot.Axes.LinearAxis
        ax_z.IsZoomEnabled = False : ax_z.IsPanEnabled = False
        ax_z.TickStyle = OxyPlot.Axes.TickStyle.Inside
        ax_z.Position = OxyPlot.Axes.AxisPosition.Bottom
        ax_z.Title = "Z" : ax_z.TitleFontSize = 14
        ax_z.Maximum = 1.0 : ax_z.Minimum = 0.0 : ax_z.MajorStep = 0.1
        ax_z.MajorGridlineStyle = OxyPlot.LineStyle.Solid
        ax_z.MinorGridlineStyle = OxyPlot.LineStyle.Dot
        z_plot.Axes.Add(ax_z)
        '********************************************************
        Dim ax_q As New OxyPlot.Axes.LinearAxis
        ax_q.IsZoomEnabled = False : ax_q.IsPanEnabled = False
        ax_q.TickStyle = OxyPlot.Axes.TickStyle.Inside
        ax_q.Position = OxyPlot.Axes.AxisPosition.Left
        ax_q.Title = New String() {"Wahrscheinlichkeit", "Probability"}(ixLang) : ax_q.TitleFontSize = 14
        ax_q.Maximum = 1.01 : ax_q.Minimum = 0.0 : ax_q.MajorStep = 0.1
        ax_q.MajorGridlineStyle = OxyPlot.LineStyle.Solid
        ax_q.MinorGridlineStyle = OxyPlot.LineStyle.Dot
        z_plot.Axes.Add(ax_q)
        Return z_plot
    End Function

    ''' <summary>
    ''' Adds one point per quantile level, with Z on the x axis and the level on the y axis. qz must
    ''' therefore have at least as many entries as qx. The new model replaces ZPlot, and callers
    ''' raise the ZPlot notification.
    ''' </summary>
    Private Sub make_plot(qx As Double(), qe As Double(), qz As Double())
        Dim z_plot As PlotModel = generic_plot()
        '********************************************************
        Dim s As New OxyPlot.Series.LineSeries
        s.Title = ""
        s.Color = OxyColors.Navy
        s.MarkerType = MarkerType.Circle
        s.MarkerSize = 4.0
        s.MarkerFill = OxyColors.SkyBlue
        s.MarkerStroke = OxyColors.Navy
        For k As Integer = 0 To qx.Count - 1
            s.Points.Add(New DataPoint(qz(k), qx(k)))
        Next
        z_plot.Series.Add(s)
        ZPlot = z_plot
    End Sub
    ''' <summary>
    ''' Before any run, places every quantile level at Z = 0, which draws a vertical column of
    ''' points on the probability axis. It notifies by itself, unlike make_plot.
    ''' </summary>
    Private Sub init_plotarea(qx As Double())
        Dim z_plot As PlotModel = generic_plot()
        Dim init_series As New OxyPlot.Series.LineSeries
        init_series.Title = "initial case"
        init_series.Color = OxyColors.Navy
        init_series.MarkerType = MarkerType.Circle
        init_series.MarkerSize = 4.0
        init_series.MarkerFill = OxyColors.SkyBlue
        init_series.MarkerStroke = OxyColors.Navy
        For k As Integer = 0 To qx.Count - 1
            init_series.Points.Add(New DataPoint(0.0, qx(k)))
        Next
        z_plot.Series.Add(init_series)
        ZPlot = z_plot
        NotifyPropertyChanged("ZPlot")
    End Sub

    ''' <summary>
    ''' Known habits keep whatever cpd and ages the user enters; the unknown box is cleared to
    ''' match.
    ''' </summary>
    Private Sub SmkInfoKnown_Checked(sender As Object, e As RoutedEventArgs) Handles chkSmkKnown.Checked
        smkinfo = True
        chkSmkUnknown.IsChecked = False
        ShowRed()
    End Sub

    ''' <summary>
    ''' Going back to unknown habits reloads the median cigarettes per day, start age and quit age
    ''' for the current age, birth year and sex.
    ''' </summary>
    Private Sub SmkInfoKnown_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSmkKnown.Unchecked
        smkinfo = False
        chkSmkUnknown.IsChecked = True
        CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
        SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
        SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
        SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        ShowRed()
    End Sub
    ''' <summary>
    ''' Pushes the text to the bound source on every keystroke instead of waiting for focus to
    ''' leave. sender is an Object, so the call is resolved late-bound.
    ''' </summary>
    Private Sub cpd_inp_TextChanged(sender As Object, e As RoutedEventArgs) Handles cpd_inp.TextChanged
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource()
        ShowRed()
    End Sub
    Private Sub cpd_inp_EnterPressed(sender As Object, e As KeyEventArgs) Handles cpd_inp.KeyDown
        If e.Key = Key.Enter Then
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource()  'rebind,because otherwise wrong cpd will be set!
            ShowRed()
        End If
    End Sub
    ''' <summary>
    ''' Both setters ignore the assigned values and recompute duration and years since quitting from
    ''' the slider range, so these two assignments only trigger that recomputation and its
    ''' notifications.
    ''' </summary>
    Private Sub SmkHist_changed(sender As Object, e As RoutedEventArgs) Handles slider1.ValueChanged, slider2.ValueChanged
        YearsSinceQuit = SmkHist.UpperValue
        SmokingDuration = YearsSinceQuit - SmkHist.LowerValue
        ShowRed()
    End Sub

    ''' <summary>
    ''' Ever-smoker: shows the habit controls and starts them at the median values for the person.
    ''' </summary>
    Private Sub RadioButton1_Checked(sender As Object, e As RoutedEventArgs) Handles RadioButton1.Checked
        smkstatus = 1
        SmokingHabits.Visibility = Visibility.Visible
        CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
        SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
        SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
        SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        ShowRed()
    End Sub

    ''' <summary>
    ''' Never-smoker: cigarettes per day becomes 0. The two duration setters still compute their
    ''' values from the current slider range.
    ''' </summary>
    Private Sub RadioButton2_Checked(sender As Object, e As RoutedEventArgs) Handles RadioButton2.Checked
        smkstatus = 0
        SmokingHabits.Visibility = Visibility.Collapsed
        CigarettesPerDay = 0
        SmokingDuration = 0
        YearsSinceQuit = 0
        ShowRed()
    End Sub

    ''' <summary>
    ''' Unknown status hides the habit controls but still loads the median values, and those are
    ''' what runbtn_Click passes on.
    ''' </summary>
    Private Sub RadioButton3_Checked(sender As Object, e As RoutedEventArgs) Handles RadioButton3.Checked
        smkstatus = -1
        SmokingHabits.Visibility = Visibility.Collapsed
        CigarettesPerDay = GermanMedianCPD(AgeAtDiagnosis, gender)
        SmkHist.UpperValue = GermanMedianAusstieg(BirthYear, gender)
        SmkHist.LowerValue = GermanMedianEinstieg(BirthYear, gender)
        SmokingDuration = SmkHist.UpperValue - SmkHist.LowerValue
        ShowRed()
    End Sub
    ''' <summary>
    ''' Median cigarettes per day by age. Below 18.5 and above 75 the end values of the table apply;
    ''' in between, interpolate.linear is used. The result is scaled by 1.13 for men and 0.87 for
    ''' women, so age 80 gives 9.7 × 1.13 ≈ 10.96 for a man. A gender other than 1 or 2 throws.
    ''' </summary>
    Private Function GermanMedianCPD(a As Double, g As Integer) As Double
        'initialisation of the Datenlage!!
        Dim aa = {18.5, 25.0, 35.0, 45.0, 55.0, 65.0, 75.0}                 ' Alter bei Ausstieg
        Dim cc = {11.8, 13.8, 16.4, 17.9, 16.5, 14.4, 9.7}                    ' zugehörige cpd
        Dim m = cc.Count                                                                   ' Länge der Liste
        '_________________  median cpd___________________
        Dim cpdm As Double                                                                 ' Median cpd am examinierenden Alter!
        If a < aa(0) Then
            cpdm = cc(0)
        ElseIf a > aa(m - 1) Then                                                                  ' zu alt
            cpdm = cc(m - 1)
        Else
            cpdm = interpolate.linear(aa, cc, a)
        End If
        Select Case g
            Case 1  ' male
                GermanMedianCPD = 1.13 * cpdm
            Case 2  ' female
                GermanMedianCPD = 0.87 * cpdm
            Case Else
                Throw New ApplicationException("in GermanMedianCPD: wrong gender")
        End Select
    End Function

    ''' <summary>
    ''' Median starting age by birth year, with separate tables for men and women at the cohorts
    ''' 1923, 1943, 1963 and 1978. Years outside that span take the end values, so a woman born 1920
    ''' gets 22 and a man born 1985 gets 16. Years in between go through interpolate.linear. A
    ''' gender other than 1 or 2 throws.
    ''' </summary>
    Private Function GermanMedianEinstieg(b As Integer, g As Integer) As Double
        'initialisation der Datenlage!!
        Dim bb, tt As Double()
        Select Case g
            Case 1  ' male
                tt = New Double() {20.0, 19.0, 17.0, 16.0}                                    ' Einstieg: mittl./med. Alter
            Case 2 ' female
                tt = New Double() {22.0, 20.5, 16.5, 16.0}
            Case Else
                Throw New ApplicationException("in GermanMedianEinstieg: wrong gender")
        End Select
        bb = New Double() {1923.0, 1943.0, 1963.0, 1978.0}              ' Jahrgang
        Dim m = bb.Count
        If b < bb(0) Then
            GermanMedianEinstieg = tt(0)
        ElseIf b > bb(m - 1) Then
            GermanMedianEinstieg = tt(m - 1)
        Else
            GermanMedianEinstieg = interpolate.linear(bb, tt, b)
        End If
    End Function

    ''' <summary>
    ''' Men always get 55, whatever the birth year. Women get 63 before 1943 and 55 after 1963, with
    ''' a straight line in between that falls 0.4 per year; born 1953 gives 63 − 10 × 0.4 = 59. The
    ''' line meets both end values at 1943 and 1963.
    ''' </summary>
    Private Function GermanMedianAusstieg(b As Integer, g As Integer) As Double
        'initialisation der Datenlage!! Ausstiegalter: mittl./med. Alter
        Select Case g
            Case 1  ' male
                Return 55.0
            Case 2  ' female
                If b < 1943 Then
                    Return 63.0
                ElseIf b > 1963 Then
                    Return 55.0
                Else
                    Return 63.0 - (b - 1943) * 0.4
                End If
            Case Else
                Throw New ApplicationException("in GermanMedianAusstieg: wrong gender")
        End Select
    End Function


    ''' <summary>
    ''' Marks the plot and report as out of date: red indicator shapes, warning tooltips and red
    ''' save menu entries, in the ixLang language. Each block is skipped while its tab element is
    ''' Nothing.
    ''' </summary>
    Private Sub ShowRed()
        If PlotTab Is Nothing = False Then
            dchg1.Fill = Brushes.OrangeRed : dchg1.Stroke = Brushes.DarkRed
            Tab1hdr.ToolTip = New String() {"Eingabedaten sind geändert." & vbCrLf & "Die Abbildung ist nicht aktuell!", "Input data are changed." & vbCrLf & "The plot is not uptodate!"}(ixLang)
            MenuOptionSaveFigure.Foreground = Brushes.Red
            MenuOptionSaveFigure.ToolTip = New String() {"Die Abbildung ist nicht aktuell" & vbCrLf & "Zur Aktualisierung Berechnung neu starten", "The plot is not uptodate" & vbCrLf & "Calculate again to update"}(ixLang)
        End If
        If ReportTab Is Nothing = False Then
            dchg2.Fill = Brushes.OrangeRed : dchg2.Stroke = Brushes.DarkRed
            Tab2hdr.ToolTip = New String() {"Eingabedaten sind geändert." & vbCrLf & "Der Bericht ist nicht aktuell!", "Input data are changed." & vbCrLf & "The report is not uptodate!"}(ixLang)
            MenuOptionSaveReport.Foreground = Brushes.Red
            MenuOptionSaveReport.ToolTip = New String() {"Der Bericht ist nicht aktuell" & vbCrLf & "Zur Aktualisierung Berechnung neu starten", "The report is not uptodate" & vbCrLf & "Calculate again to update"}(ixLang)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ShowRed: green indicators and up-to-date tooltips, and the save menu entries
    ''' get black text with no tooltip.
    ''' </summary>
    Private Sub ShowGreen()
        If PlotTab Is Nothing = False Then
            dchg1.Fill = Brushes.LightGreen : dchg1.Stroke = Brushes.DarkGreen
            Tab1hdr.ToolTip = New String() {"Die Abbildung ist aktuell", "The plot is uptodate"}(ixLang)
            MenuOptionSaveFigure.Foreground = Brushes.Black
            MenuOptionSaveFigure.ToolTip = Nothing
        End If
        If ReportTab Is Nothing = False Then
            dchg2.Fill = Brushes.LightGreen : dchg2.Stroke = Brushes.DarkGreen
            Tab2hdr.ToolTip = New String() {"Der Bericht ist aktuell", "The report is uptodate"}(ixLang)
            MenuOptionSaveReport.Foreground = Brushes.Black
            MenuOptionSaveReport.ToolTip = Nothing
        End If
    End Sub
    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Suggests 64 as the text. Input that does not parse as an Integer keeps the current seed,
        ' and any outcome marks the results as out of date.
        Dim sSeed As String = InputBox(New String() {"Neuen Wert eingeben", "Input new value"}(ixLang), New String() {"Startwert des Zufallsgenerators", "Random seed"}(ixLang), "64")
        Dim iSeed As Integer = RandomSeed
        If Not Integer.TryParse(sSeed, iSeed) Then iSeed = RandomSeed
        RandomSeed = iSeed : ShowRed()
    End Sub

    ''' <summary>
    ''' Rewrites every visible text from paired German/English arrays indexed by x. The numeric text
    ''' boxes get the XmlLanguage of UIculture, so they parse and format numbers in that culture.
    ''' </summary>
    Private Sub ChangeUILanguage(x As Integer)
        Dim xmlLanguage As Markup.XmlLanguage = Markup.XmlLanguage.GetLanguage(UIculture.Name)
        pzver = VersionNumber & pzvername(x)
        MenuFile.Header = New String() {"Daten", "Files"}(x)
        MenuFileOpen.Header = New String() {"Öffnen...", "Open"}(x)
        MenuFileSave.Header = New String() {"Speichern", "Save"}(x)
        MenuFileQuit.Header = New String() {"Beenden", "Quit"}(x)
        MenuOption.Header = New String() {"Optionen", "Options"}(x)
        MenuOptionParameters.Header = New String() {"Modelparameter", "Model parameters"}(x)
        MenuOptionSaveFigure.Header = New String() {"Graphik speichern", "Save plot"}(x)
        MenuOptionSaveReport.Header = New String() {"Bericht speichern", "Save report"}(x)
        MenuOptionRNG.Header = New String() {"Startwert des Zufallsgenerators", "Random seed"}(x)
        MenuHelp.Header = New String() {"Hilfe", "Help"}(x)
        MenuHelpHelp.Header = New String() {"Hilfe", "Help"}(x)
        MenuHelpLicense.Header = New String() {"Lizenzbedingungen", "License agreement"}(x)
        MenuHelpAbout.Header = New String() {"Über ProZES", "About"}(x)

        PersonalDataGroup.Header = New String() {"Persönliche Daten", "Personal Data"}(x)  ' header to base group
        GenderSelection.Content = New String() {"Geschlecht", "Gender"}(x)
        chkMale.Content = New String() {"männlich", "male"}(x)
        chkFemale.Content = New String() {"weiblich", "female"}(x)
        BY_selection.Content = New String() {"Geburtsjahr", "Birth year"}(x)
        BY_selection.ToolTip = New String() {"Geburtsjahr auswählen", "Select birth year"}(x)
        selectBirthyear.ToolTip = New String() {"Geburtsjahr auswählen", "Select birth year"}(x)
        CY_selection.Content = New String() {"Erkrankungsjahr", "Year of diagnosis"}(x)
        CY_selection.ToolTip = New String() {"Erkrankungsjahr auswählen", "Select year of diagnosis"}(x)
        selectDiagnoseyear.ToolTip = New String() {"Erkrankungsjahr auswählen", "Select year of diagnosis"}(x)
        Diagnose_selection.Content = New String() {"Diagnose", "Diagnosis"}(x)
        Diagnose_selection.ToolTip = New String() {"Erkrankungsdiagnose auswählen", "Select diagnosis"}(x)
        selectCancer.ToolTip = New String() {"Erkrankungsdiagnose auswählen", "Select diagnosis"}(x)
        SmokingStatus.Header = New String() {"Rauchstatus", "Smoking status"}(x)  ' header to group smoker
        RadioButton1.Content = New String() {"Jemalsraucher", "Current- or past-smoker"}(x)
        RadioButton2.Content = New String() {"Nieraucher", "Never-smoker"}(x)
        RadioButton3.Content = New String() {"unbekannt", "Unknown"}(x)
        SmkInfoStatus.Content = New String() {"Rauchverhalten", "Smoking habits"}(x)
        chkSmkKnown.Content = New String() {"bekannt", "known"}(ixLang)
        chkSmkUnknown.Content = New String() {"unbekannt", "unknown"}(ixLang)
        SmkIntensity.Content = New String() {"Rauchintensität", "Smoking intensity"}(x)
        IntensityUnits.Content = New String() {"[Zigaretten pro Tag]", "(Cigarettes per day)"}(x) ' UnitsOfRauchintensité
        cpd_inp.Language = xmlLanguage
        SmkHistory.Content = New String() {"Rauchverlauf (Lebensalter unten auswählen)", "Smoking history (select ages below)"}(x)
        SmkPeriod.Content = New String() {"Rauchdauer", "Smoking period"}(x)
        DurationUnits.Content = New String() {"[Jahren]", "(years)"}(x) ' UnitsOfRauchdauerTitle
        SliderVon.Text = New String() {"von:", "from:"}(x)
        SliderBis.Text = New String() {"bis:", "to:"}(x)
        slider1.ToolTip = New String() {"Raucheinstiegsalter", "Age of start smoking"}(x)
        slider2.ToolTip = New String() {"Rauchausstiegsalter", "Age of quit smoking"}(x)
        ExposureBox.Header = New String() {"Strahlenexpositionen", "Radiation exposure"}(x)
        xDataTitle.Content = New String() {"Bestrahlung Nr.", "Exposure case #"}(x)
        xExposureYear.Content = New String() {"Expositionsjahr", "Exposure year"}(x)
        xT0.Language = xmlLanguage
        xPeriod.Content = New String() {"Arbeitszeit [Std]", "Work time (hr)"}(x)
        xDT.Language = xmlLanguage
        xType.Content = New String() {"Strahlungsart", "Radiation type"}(x)
        ' Builds the list on demand if it does not exist yet, so the loop below has entries to
        ' update.
        If RadiationTypeList Is Nothing Then RadiationTypeList = GetRadiationTypes()
        For Each rt As RadiationType In RadiationTypeList ' refresh language in rad types
            rt.LanguageIndex = x
        Next
        If exposure_list IsNot Nothing Then
            ' An exposure's radiation object need not be an entry of RadiationTypeList (the
            ' exposure constructor makes its own), so each one gets the new index and its label is
            ' rebuilt here.
            For Each e As exposure In exposure_list ' refresh language in xex dates
                e.Radiation.LanguageIndex = x
                e.format_t0str(e.Radiation)
            Next
        End If
        xRate.Content = New String() {"Dosisrate [mSv/St]", "Dose rate (mSv/h)"}(x)
        xRate.ToolTip = New String() {"Mittlere Äquivalentdosisrate (automatisch berechnet)", "Mean equivalent dose rate (calculated automatically)"}(x)
        xPeriod.ToolTip = New String() {"Expositionsdauer in Arbeit-Stunden", "Duration of exposure in working hours"}(x)
        xDR.Language = xmlLanguage
        xDoseDistr.Content = New String() {"Dosisverteilung", "Dose distribution"}(x)
        xDD.ToolTip = New String() {"Äquivalentdosisverteilung wählen:" & vbCrLf & "U - Rechteck" & vbCrLf & "T - Dreieck" & vbCrLf & "N - Gauß" & vbCrLf & "LN - Log-Normal", "Select equivalent dose distribution:" & vbCrLf & "U - Uniform" & vbCrLf & "T - Triangle" & vbCrLf & "N - Normal" & vbCrLf & "LN - Log-Normal"}(x)
        xDT.ToolTip = New String() {"Expositionsdauer in Arbeit-Stunden", "Duration of exposure in working hours"}(x)
        xDR.ToolTip = New String() {"Mittlere Äquivalentdosisrate (automatisch berechnet)", "Mean equivalent dose rate (calculated automatically)"}(x)
        xLP1.Language = xmlLanguage
        xLP2.Language = xmlLanguage
        xLP3.Language = xmlLanguage
        P1.Language = xmlLanguage
        P2.Language = xmlLanguage
        P3.Language = xmlLanguage
        NotifyPropertyChanged("xDD")  ' to update the combo box datacontext!

        Expander1.Header = New String() {"Zusätzliche Parameter", "Additional parameters"}(x)
        Tab1Name.Text = New String() {" Abbildung", " Figure"}(x)
        Tab2Name.Text = New String() {" Bericht", " Report"}(x)
        SampleSizeText.Content = New String() {"Stichprobenumfang", "Random sample size "}(x)
        OutputZdistr.Content = New String() {"Detaillierte Z-Verteilung", "Detailed distribution of Z"}(x)
        ' Redraws so the plot title and axis titles follow the language. Before the first run
        ' QuantileZValues holds zeros, so the redraw matches the initial column at Z = 0.
        make_plot(Quantiles, QuantileEstimates, QuantileZValues) : NotifyPropertyChanged("ZPlot")
        runbtn.Content = New String() {"ProZESsieren", "ProZES it"}(x)
        ProgressBarText.Text = New String() {"% vollendet", "% completed"}(x)
        BRABEZA1Text.Text = New String() {"Musterinstitut Nordstadt", "Sample Institute Northtown"}(x)
        BRABEZA2Text.Text = New String() {"Beispieleinrichtung Wissenschaft", "Example Science Institution"}(x)
        BRABEZA3Inst.Text = New String() {"Musterabteilung, Beispielstadt, 2009—" & Date.Now.Year.ToString("D4"), "Sample Department, Exampletown, 2009—" & Date.Now.Year.ToString("D4")}(x)
        ' Raising Cancers rebinds the combo box to the new list, which clears its selection; the
        ' saved index is set again so the same code stays selected.
        Dim sc As Integer = selectCancer.SelectedIndex
        NotifyPropertyChanged("Cancers")
        selectCancer.SelectedIndex = sc
    End Sub

    Private Sub MenuOptionSaveFigure_Click(sender As Object, e As RoutedEventArgs) Handles MenuOptionSaveFigure.Click
        Dim s As New Microsoft.Win32.SaveFileDialog
        s.Filter = "PNG Graphic (*.png)|*.png"
        s.FilterIndex = 1
        If s.ShowDialog Then
            ' Exports the current plot model as a PNG of 3200 × 3200 pixels on white, with 600 as
            ' the resolution argument. A dialog that is not confirmed writes nothing.
            OxyPlot.Wpf.PngExporter.Export(Me.ZPlot, s.FileName, 3200, 3200, OxyPlot.OxyColors.White, 600)
        End If
    End Sub

    Private Sub OutputZdistr_Checked(sender As Object, e As RoutedEventArgs) Handles OutputZdistr.Checked
        ' The flag is passed to RunProZES as its last argument on the next run.
        OutputDistribution = True
    End Sub

    Private Sub OutputZdistr_UnChecked(sender As Object, e As RoutedEventArgs) Handles OutputZdistr.Unchecked
        OutputDistribution = False
    End Sub

    Private Sub LanguageSelect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LanguageSelect.SelectionChanged
        ' Only German and English have texts, so every other entry shows English (ixLang 1),
        ' while the thread cultures follow the entry chosen.
        ixLang = Math.Min(LanguageSelect.SelectedIndex, 1)
        Dim cultureName As String
        ' The thread cultures follow the exact entry chosen, so number formats can be French,
        ' Spanish or Russian while the texts stay English.
        Select Case LanguageSelect.SelectedIndex
            Case 0 : cultureName = "de-DE"
            Case 1 : cultureName = "en-US"
            Case 2 : cultureName = "fr-FR"
            Case 3 : cultureName = "es-ES"
            Case 4 : cultureName = "ru-RU"
            Case Else : cultureName = "en-US"
        End Select
        APculture = New CultureInfo(cultureName, False)
        UIculture = New CultureInfo(cultureName, False)
        Thread.CurrentThread.CurrentCulture = APculture
        Thread.CurrentThread.CurrentUICulture = UIculture
        ' The report and plot were built in the old language, so they are marked out of date.
        ChangeUILanguage(ixLang) : ShowRed()
    End Sub

    Private Sub MenuOptionSaveReport_Click(sender As Object, e As RoutedEventArgs) Handles MenuOptionSaveReport.Click
        ' Nothing to write until a run has produced a result.
        If Not IsNothing(result) Then
            result.write_pdf_report(ixLang)
        End If
    End Sub

    Private Sub MenuHelpLicense_Click(sender As Object, e As RoutedEventArgs) Handles MenuHelpLicense.Click
        Dim lic = New LicenseViewer(UIculture.Name)
        lic.Show()
    End Sub

    Private Sub MenuHelpAbout_Click(sender As Object, e As RoutedEventArgs) Handles MenuHelpAbout.Click
        ' The text is picked by ixLang and includes the version label and the current year.
        Dim ss = New String() {"ProZES " & pzver & vbCrLf & "Programm zur Berechnung der Zusammenhangswahrscheinlichkeit einer Erkrankung und einer Strahlenexposition" & vbCrLf & "Copyright © 2009-" & Date.Now.Year.ToString("D4") & " Musterinstitut Nordstadt und Beispielbehörde." & vbCrLf & "Alle Rechte vorbehalten.", "ProZES " & pzver & vbCrLf & "Program for calculation of probability of association between disease and radiation exposure" & vbCrLf & "Copyright © 2009-" & Date.Now.Year.ToString("D4") & " Sample Institute Northtown and Example Agency." & vbCrLf & "All Rights Reserved."}(ixLang)

        MessageBox.Show(ProZES_Main_Window, ss, New String() {"Über ProZES", "About ProZES"}(ixLang), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub xT0_EnterPressed(sender As Object, e As KeyEventArgs) Handles xT0.KeyDown
        If e.Key = Key.Enter Then
            ' Enter forces the same source update that TextChanged already does for each
            ' keystroke.
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
        End If
    End Sub

    Private Sub xT0_TextChanged(sender As Object, e As RoutedEventArgs) Handles xT0.TextChanged
        ' Writes every keystroke of the exposure year straight to StartYear, whose setter mirrors
        ' negative values and rebuilds the row label.
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
    End Sub

    Private Sub xDT_EnterPressed(sender As Object, e As KeyEventArgs) Handles xDT.KeyDown
        If e.Key = Key.Enter Then
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
        End If
    End Sub

    Private Sub xDT_TextChanged(sender As Object, e As RoutedEventArgs) Handles xDT.TextChanged
        ' Writes every keystroke to WorkTime, which refreshes the dose rate bound next to it.
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
    End Sub

    Private Sub P1_EnterPressed(sender As Object, e As KeyEventArgs) Handles P1.KeyDown
        If e.Key = Key.Enter Then
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
        End If
    End Sub

    Private Sub P1_TextChanged(sender As Object, e As RoutedEventArgs) Handles P1.TextChanged
        ' Writes every keystroke to Parameter1; a NaN reaching the setter sets InputErrors and
        ' throws inside the binding update.
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
    End Sub

    Private Sub P2_EnterPressed(sender As Object, e As KeyEventArgs) Handles P2.KeyDown
        If e.Key = Key.Enter Then
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
        End If
    End Sub

    Private Sub P2_TextChanged(sender As Object, e As RoutedEventArgs) Handles P2.TextChanged
        ' Same immediate update for Parameter2.
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
    End Sub

    Private Sub P3_EnterPressed(sender As Object, e As KeyEventArgs) Handles P3.KeyDown
        If e.Key = Key.Enter Then
            sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
        End If
    End Sub

    Private Sub P3_TextChanged(sender As Object, e As RoutedEventArgs) Handles P3.TextChanged
        ' Same immediate update for Parameter3.
        sender.GetBindingExpression(TextBox.TextProperty).UpdateSource() : ShowRed()
    End Sub

    Private Sub MenuHelpHelp_Click(sender As Object, e As RoutedEventArgs) Handles MenuHelpHelp.Click
        Dim help As New HelpViewer(UIculture.Name) : help.Show()
    End Sub

    Public Sub Input_Data(sender As Object, e As RoutedEventArgs)
        ' Loads a case from a sheet with a fixed layout. Column B, rows 2–5, holds sex, birth
        ' year, diagnosis year and cancer code. Column F, rows 3–7, holds smoking status, the
        ' habits flag, cigarettes per day, and start and quit ages. Exposures start at row 9, one
        ' per row. A failed read sets fail to a code naming the field, and the load stops with
        ' that code shown.
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        ofd.Filter = "Microsoft Excel 2007-2010 (*.xlsx)|*.xlsx|" &
            "Microsoft Excel 97-2003 (*.xls)|*.xls|" &
            "Comma-separated (*.csv)|*.csv|" &
            "Tab-delimited text (*.prn)|*.prn|" &
            "Space-delimited text (*.txt)|*.txt"
        ofd.FilterIndex = 1 : ofd.Multiselect = False
        If ofd.ShowDialog Then
            Dim fail As Integer = 0
            Dim xls As New FlexCel.XlsAdapter.XlsFile(True)
            Dim fn As String = ofd.FileName
            'open file first
            Select Case IO.Path.GetExtension(fn).ToLower
                Case ".xls", ".xlsx"
                    xls.Open(fn)
                Case ".csv"
                    Dim sep As String = CultureInfo.CurrentCulture.TextInfo.ListSeparator  ' list separator of the current culture
                    ' Text import with an eight-entry ColumnImportType array, matching the eight
                    ' columns A–H of the layout.
                    xls.Open(fn, FlexCel.Core.TFileFormats.Text, sep, 1, 1, New FlexCel.Core.ColumnImportType(7) {})
                Case ".prn"
                    xls.Open(fn, FlexCel.Core.TFileFormats.Text, ControlChars.Tab, 1, 1, New FlexCel.Core.ColumnImportType(7) {})
                Case ".txt"
                    xls.Open(fn, FlexCel.Core.TFileFormats.Text, " "c, 1, 1, New FlexCel.Core.ColumnImportType(7) {})
                Case Else
                    xls.Open(fn)
            End Select
            ' Every value is read from sheet 1, whatever the file holds.
            xls.ActiveSheet = 1 'first sheet always!
            ' Every value is read into a local first and taken over only when the whole file has
            ' been read without a failure, so a bad file leaves the case as it was.
            Dim gender_inp, by_inp, dy_inp, cancod_inp, smkstatus_inp As Integer, smkinfo_inp As Boolean
            'personal_data:
            If xls.GetCellValue(2, 2).ToString.ToUpper = "M" Then gender_inp = 1 Else If xls.GetCellValue(2, 2).ToString.ToUpper = "F" Then gender_inp = 2 Else fail = 1
            Try
                ' Implicit conversion of the cell value to Integer. A cell that cannot be
                ' converted throws and is recorded as fail 2; codes 3 and 4 below work the same
                ' way.
                by_inp = xls.GetCellValue(3, 2)
            Catch ex As Exception
                fail = 2
            End Try
            Try
                dy_inp = xls.GetCellValue(4, 2)
            Catch ex As Exception
                fail = 3
            End Try
            Try
                cancod_inp = xls.GetCellValue(5, 2)
            Catch ex As Exception
                fail = 4
            End Try
            ' Lung cancer data
            Try
                smkstatus_inp = xls.GetCellValue(3, 6)
            Catch ex As Exception
                fail = 61
            End Try
            Try
                ' The cell is converted to Boolean, so 0 reads as unknown and any other number as
                ' known; Save_Data writes 1 for known.
                smkinfo_inp = xls.GetCellValue(4, 6)
            Catch ex As Exception
                fail = 62
            End Try
            Dim cpd_inp As Double
            Try
                cpd_inp = xls.GetCellValue(5, 6)
            Catch ex As Exception
                fail = 63
            End Try
            Dim ds1_inp As Integer
            Try
                ' The start and quit ages are converted to Integer, so a fractional age saved from
                ' the slider comes back rounded to whole years.
                ds1_inp = xls.GetCellValue(6, 6)
            Catch ex As Exception
                fail = 64
            End Try
            Dim ds2_inp As Integer
            Try
                ds2_inp = xls.GetCellValue(7, 6)
            Catch ex As Exception
                fail = 65
            End Try
            'exposures:
            Dim sn As Integer = 9
            Dim exposure_inp As New ObjectModel.ObservableCollection(Of exposure)
            Dim ix As Integer = 0
            ' Reads rows while column A holds a number. Save_Data ends the block with the text
            ' [Stop], and that text or an empty cell fails the Double test and ends the loop.
            While TypeOf xls.GetCellValue(sn, 1) Is Double
                Try
                    ix += 1
                    Dim ee As exposure = New exposure(ix)
                    ' Column B indexes RadiationTypeList, so loaded rows share those list objects,
                    ' and an index outside 0..2 throws as fail 50. Radiation is set before
                    ' StartYear and DoseDistribution, and the parameters last, so the file's
                    ' values replace the defaults those setters choose.
                    ee.Radiation = RadiationTypeList(CInt(xls.GetCellValue(sn, 2)))
                    ee.StartYear = xls.GetCellValue(sn, 3)
                    ee.WorkTime = xls.GetCellValue(sn, 4)
                    ee.DoseDistribution = xls.GetCellValue(sn, 5)
                    ee.Parameter1 = xls.GetCellValue(sn, 6)
                    ee.Parameter2 = xls.GetCellValue(sn, 7)
                    ee.Parameter3 = xls.GetCellValue(sn, 8)
                    exposure_inp.Add(ee)
                    sn += 1
                Catch ex As Exception
                    fail = 50
                    ' One bad row abandons the rest; the fail code makes the whole load be dropped
                    ' below.
                    Exit While
                End Try
            End While
            ' A case needs at least one exposure row.
            If exposure_inp.Count = 0 Then fail = 50
            If fail > 0 Then
                MessageBox.Show(New String() {"Eingabedaten Fehler in Datei: ", "Input data error in file: "}(ixLang) & IO.Path.GetFileName(ofd.FileName) & vbNewLine & fail.ToString("D"), "Input", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
            Else
                MessageBox.Show(New String() {"Eingabedaten aus Datei: ", "Input data from the file: "}(ixLang) & IO.Path.GetFileName(ofd.FileName), "Input", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            ' The values are taken over only here, after every read succeeded.
            gender = gender_inp : BirthYear = by_inp : DiagnoseYear = dy_inp : cancod = cancod_inp
            smkstatus = smkstatus_inp : smkinfo = smkinfo_inp : exposure_list = exposure_inp

            ' Checking a box runs its handler, which sets gender again and may reload median
            ' smoking values.
            If gender = 1 Then chkMale.IsChecked = True Else chkFemale.IsChecked = True
            ' A year that is not in the list gives IndexOf -1 and leaves the combo box without a
            ' selection.
            selectBirthyear.SelectedIndex = by_list.IndexOf(BirthYear)
            selectDiagnoseyear.SelectedIndex = dy_list.IndexOf(DiagnoseYear)
            Dim scx As Integer = selectCancer.SelectedIndex
            Dim scflag As Boolean = False
            ' Finds the list position of the loaded code, because the combo box is driven by
            ' position, not by code.
            For k As Integer = 0 To Cancers.Count - 1
                If Cancers(k).Icd10Code = cancod Then
                    scflag = True : scx = k
                    Exit For
                End If
            Next
            If scflag Then
                selectCancer.SelectedIndex = scx
            Else
                ' The message shows the raw cell text. The other values read from the file stay
                ' applied, and the cancer selection keeps its previous entry.
                MessageBox.Show(New String() {"Eingabedaten Fehler in Datei: ", "Input data error in file: "}(ixLang) & IO.Path.GetFileName(ofd.FileName) & vbNewLine & New String() {"Ungültiger Krebskode", "Invalid cancod"}(ixLang) & xls.GetCellValue(5, 2).ToString, "Input", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' Negative means unknown, positive ever-smoker and zero never-smoker, the same coding
            ' Save_Data writes in F3.
            If smkstatus < 0 Then
                RadioButton3.IsChecked = True
            ElseIf smkstatus > 0 Then
                RadioButton1.IsChecked = True
            Else
                RadioButton2.IsChecked = True
            End If
            If smkinfo Then chkSmkKnown.IsChecked = True Else chkSmkKnown.IsChecked = False
            ' Set after the radio and check boxes, whose handlers may have loaded median values,
            ' so the file's cigarettes per day and ages take precedence.
            CigarettesPerDay = cpd_inp
            SmkHist.LowerValue = ds1_inp
            SmkHist.UpperValue = ds2_inp

            ' exposure_list now refers to a new collection, so its binding must be told to pick up
            ' the replacement.
            NotifyPropertyChanged("exposure_list")
            ExposureTable.SelectedIndex = 0
            ' The previous report and plot no longer match the loaded case, so both are reset.
            Report.Document = New FlowDocument  ' empty report
            init_plotarea(Quantiles)
            NotifyPropertyChanged("ZPlot")
        End If
    End Sub
    ''' <summary>
    ''' Personendaten auf Xlsx speichern, Auch für andere Testfälle. 
    ''' </summary>
    Public Sub Save_Data(sender As Object, e As RoutedEventArgs)
        ' Writes the case in the same fixed layout that Input_Data reads: labels in columns A and
        ' E, values in columns B and F, remarks in columns C and G, and exposure rows from row 9
        ' ending in a [Stop] marker. fail collects a code for any cell that could not be written;
        ' the file is still saved, and the code is shown afterwards.
        Dim sfd As New Microsoft.Win32.SaveFileDialog
        sfd.Filter = "Microsoft Excel 2007-2010 (*.xlsx)|*.xlsx|" &
            "Microsoft Excel 97-2003 (*.xls)|*.xls|" &
            "CSV (*.csv)|*.csv|" &
            "Tab-delimited (*.prn)|*.prn|" &
            "Space-delimited (*.txt)|*.txt"
        sfd.FilterIndex = 1
        If sfd.ShowDialog Then
            Dim fn As String = sfd.FileName
            Dim fail As Integer = 0
            Dim xls As New FlexCel.XlsAdapter.XlsFile(True)
            xls.NewFile(1)
            xls.ActiveSheet = 1 'first sheet always!
            xls.SheetName = "ProZES"
            ' Columns A–H get a width of 20 characters, given in 1/256 of a character width.
            xls.SetColWidth(1, 8, 20 * 256)
            Dim fmt As FlexCel.Core.TFlxFormat = xls.GetDefaultFormat
            'font
            fmt.Font.Name = "Calibri"
            ' Size20 is in twentieths of a point, so 11 × 20 gives an 11-point font.
            fmt.Font.Size20 = 11 * 20
            fmt.Font.Family = 2
            fmt.Font.CharSet = 204
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(0, 0, 0)
            ' AddFormat registers the current settings and returns their index, so fmt can be
            ' changed and added again for each colour. The results are black labels, blue values,
            ' purple lung-cancer values, green remarks and two bold header styles.
            Dim hdr0 As Integer = xls.AddFormat(fmt)
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(54, 96, 146) '#366092 nn <- 
            Dim nn As Integer = xls.AddFormat(fmt)
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(112, 48, 160) '#7030a0 t0 <-
            Dim t0 As Integer = xls.AddFormat(fmt)
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(118, 147, 60) '#76933c remarks <-
            Dim remarks As Integer = xls.AddFormat(fmt)
            'Header
            fmt.Font.Style = FlexCel.Core.TFlxFontStyles.Bold
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(79, 98, 40)
            fmt.FillPattern.Pattern = FlexCel.Core.TFlxPatternStyle.Solid
            fmt.FillPattern.FgColor = FlexCel.Core.TUIColor.FromArgb(235, 241, 222)
            Dim hd As Integer = xls.AddFormat(fmt)
            fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(112, 48, 160) '#7030a0
            fmt.FillPattern.FgColor = FlexCel.Core.TUIColor.FromArgb(228, 223, 236)
            Dim hdt As Integer = xls.AddFormat(fmt)
            xls.SetCellValue(1, 1, New String() {"Kennwert", "Parameter"}(ixLang), hd)
            xls.SetCellValue(1, 2, New String() {"Wert", "Value"}(ixLang), hd)
            xls.SetCellValue(1, 3, New String() {"Kommentar", "Comment"}(ixLang), hd)
            xls.SetCellFormat(1, 4, hd) ' reset border
            xls.SetCellValue(1, 5, New String() {"Extradaten nur für Lungenkrebs (ICD10:C34)", "Additional data for lung cancer (ICD10:C34)"}(ixLang), hdt)
            xls.SetCellFormat(1, 6, hdt) : xls.SetCellFormat(1, 7, hdt) : xls.SetCellFormat(1, 8, hdt)
            xls.SetCellValue(2, 5, New String() {"Kennwert", "Parameter"}(ixLang), hdt)
            xls.SetCellValue(2, 6, New String() {"Wert", "Value"}(ixLang), hdt)
            xls.SetCellValue(2, 7, New String() {"Kommentar", "Comment"}(ixLang), hdt)
            xls.SetCellFormat(2, 8, hdt) 'reset border
            xls.SetCellValue(3, 5, New String() {"Rauchstatus", "Smoking status"}(ixLang), hdr0)
            xls.SetCellValue(4, 5, New String() {"Rauchverhalten", "Smoking habits"}(ixLang), hdr0)
            xls.SetCellValue(5, 5, New String() {"Rauchintensität", "Smoking intensity"}(ixLang), hdr0)
            xls.SetCellValue(6, 5, New String() {"Raucheinstiegsalter", "Age smoking began"}(ixLang), hdr0)
            xls.SetCellValue(7, 5, New String() {"Rauchausstiegsalter", "Age smoking quit"}(ixLang), hdr0)
            xls.SetCellValue(3, 7, New String() {"(unbekannt: -1; nie-Raucher: 0; je-Raucher: 1)", "(unknown: -1; never-smoker: 0; ever-smoker: 1)"}(ixLang), remarks)
            xls.SetCellValue(4, 7, New String() {"(unbekannt: 0; bekannt: 1)", "(unknown: 0; known: 1)"}(ixLang), remarks)
            xls.SetCellValue(5, 7, New String() {"[Zigaretten pro Tag]", "[cigaretts per day]"}(ixLang), remarks)
            xls.SetCellValue(6, 7, New String() {"[Lebensjahr]", "[age]"}(ixLang), remarks)
            xls.SetCellValue(7, 7, New String() {"[Lebensjahr]", "[age]"}(ixLang), remarks)
            xls.SetCellValue(2, 1, New String() {"Geschlecht", "Gender"}(ixLang), hdr0)
            xls.SetCellValue(2, 3, New String() {"(M - männlich, F - weiblich)", "(M - male, F - female)"}(ixLang), remarks)
            xls.SetCellValue(3, 1, New String() {"Geburtsjahr", "Birth year"}(ixLang), hdr0)
            xls.SetCellValue(4, 1, New String() {"Diagnosejahr", "Year of diagnosis"}(ixLang), hdr0)
            xls.SetCellValue(5, 1, New String() {"Krebskode", "Cancer code"}(ixLang), hdr0)
            xls.SetCellValue(5, 3, New String() {"", ""}(ixLang), remarks)
            xls.SetCellValue(6, 1, New String() {"ICD10 Kode", "ICD10 code"}(ixLang), hdr0)
            xls.SetCellValue(6, 3, New String() {"nicht verbindlich", "optional"}(ixLang), remarks)
            xls.SetCellValue(7, 1, New String() {"Diagnose", "Diagnosis"}(ixLang), hdr0)
            xls.SetCellValue(7, 3, New String() {"nicht verbindlich", "optional"}(ixLang), remarks)

            xls.SetCellValue(8, 1, New String() {"Bestrahlung Nr.", "Exposure #"}(ixLang), hd)
            xls.SetCellValue(8, 2, New String() {"Strahlungstyp", "Radiation type"}(ixLang), hd)
            xls.SetCellValue(8, 3, New String() {"Expositionsjahr", "Exposure year"}(ixLang), hd)
            xls.SetCellValue(8, 4, New String() {"Dauer (Arbeit-St)", "Duration (work-hr)"}(ixLang), hd)
            xls.SetCellValue(8, 5, New String() {"Dosisverteilung", "Dose distribution"}(ixLang), hd)
            xls.SetCellValue(8, 6, New String() {"1.Parameter", "1st parameter"}(ixLang), hd)
            xls.SetCellValue(8, 7, New String() {"2.Parameter", "2nd parameter"}(ixLang), hd)
            xls.SetCellValue(8, 8, New String() {"3.Parameter", "3rd parameter"}(ixLang), hd)

            ' A gender other than 1 or 2 aborts before anything is saved.
            If gender = 1 Then
                xls.SetCellValue(2, 2, "M", nn)
            ElseIf gender = 2 Then
                xls.SetCellValue(2, 2, "F", nn)
            Else
                fail = 1
                MessageBox.Show(New String() {"Fehler bei speichern Eingabedaten - falsche Geschlecht: ", "Failed to save input data - wrong gender"}(ixLang) & fn & vbNewLine, "Output", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Try
                xls.SetCellValue(3, 2, BirthYear, nn)
            Catch xe As Exception
                fail = 2
            End Try
            Try
                xls.SetCellValue(4, 2, DiagnoseYear, nn)
            Catch xe As Exception
                fail = 3
            End Try
            Try
                xls.SetCellValue(5, 2, cancod, nn)
            Catch xe As Exception
                fail = 4
            End Try

            ' The cancer's descr is split at '|': the ICD-10 range goes to B6 and the name to B7.
            ' Input_Data does not read these two cells back.
            Try
                For Each c In Cancers
                    If c.Icd10Code = cancod Then
                        Dim ss() As String = c.descr.Split("|"c)
                        xls.SetCellValue(6, 2, ss(1).Trim)
                        xls.SetCellValue(7, 2, ss(0).Trim)
                        Exit For
                    End If
                Next
            Catch xe As Exception
                fail = 41
            End Try
            ' Lung cancer data
            If cancod = 34 Then
                xls.SetCellValue(3, 6, smkstatus, t0) ' Rauchstatus
                ' CInt(True) is -1 in Visual Basic, so negating it writes 1 for known and 0 for
                ' unknown, matching the remark in G4.
                xls.SetCellValue(4, 6, -CInt(smkinfo), t0) ' info
                xls.SetCellValue(5, 6, CigarettesPerDay, t0) ' int
                xls.SetCellValue(6, 6, SmkHist.LowerValue, t0) ' dur
                xls.SetCellValue(7, 6, SmkHist.UpperValue, t0) ' dur
            End If
            'exposures:
            Try
                Dim ix As Integer = 0
                Dim r As Integer = 9
                ' Rows start at 9 with numbers 1..n in column A, so each exposure row passes the
                ' Double test that Input_Data uses to keep reading.
                For Each ee In exposure_list
                    ix += 1
                    xls.SetCellValue(r, 1, ix, nn)
                    xls.SetCellValue(r, 2, ee.Radiation.Index, nn)
                    xls.SetCellValue(r, 3, ee.StartYear, nn)
                    xls.SetCellValue(r, 4, ee.WorkTime, nn)
                    xls.SetCellValue(r, 5, ee.DoseDistribution, nn)
                    xls.SetCellValue(r, 6, ee.Parameter1, nn)
                    xls.SetCellValue(r, 7, ee.Parameter2, nn)
                    xls.SetCellValue(r, 8, ee.Parameter3, nn)
                    r += 1
                Next
                fmt = xls.GetFormat(hd)
                fmt.Font.Color = FlexCel.Core.TUIColor.FromArgb(255, 0, 0)
                ' Text in column A ends the reading loop in Input_Data. It is written in red with
                ' the header style.
                xls.SetCellValue(r, 1, "[Stop]", xls.AddFormat(fmt)) ' end
            Catch xe As Exception
                fail = 5
            End Try
            Dim ext = IO.Path.GetExtension(fn)
            ' A name without an extension is saved as xlsx.
            If ext = "" Then ext = ".xlsx"
            Try
                Select Case ext.ToLower
                    Case ".xls"
                        xls.Save(fn, FlexCel.Core.TFileFormats.Xls)
                    Case ".xlsx"
                        xls.Save(fn, FlexCel.Core.TFileFormats.Xlsx)
                    Case ".csv"
                        ' Semicolons where the culture's list separator is one and commas otherwise,
                        ' as Input_Data splits CSV with the current culture's list separator.
                        If CultureInfo.CurrentCulture.TextInfo.ListSeparator = ";" Then
                            xls.Save(fn, FlexCel.Core.TFileFormats.Text, ";"c)
                        Else
                            xls.Save(fn, FlexCel.Core.TFileFormats.Text, ","c)
                        End If
                    Case ".prn"
                        xls.Save(fn, FlexCel.Core.TFileFormats.Text, ControlChars.Tab)
                    Case ".txt"
                        xls.Save(fn, FlexCel.Core.TFileFormats.Text, " "c)
                    Case Else
                        xls.Save(fn, FlexCel.Core.TFileFormats.Xlsx)
                End Select
                ' The file has already been written when a fail code is reported.
                If fail > 0 Then MessageBox.Show(New String() {"Fehler bei speichern Dateien in: ", "Failed to save the data in: "}(ixLang) & fn & vbNewLine & fail.ToString("D"), "Output", MessageBoxButton.OK, MessageBoxImage.Error)
            Catch file As System.IO.IOException
                ' An IOException while saving, for example when the file is open in another
                ' program, is shown as a message instead of being thrown on.
                MessageBox.Show(New String() {"Datei konnte nicht gespeichert: " & fn & vbNewLine & "Ist es in anderen Anwendung geöffnet?", "File cannot be saved: " & fn & vbNewLine & "Is it opened in another application"}(ixLang), "Output", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
End Class
