''' <summary>
''' Loads incidence rates and population counts from two password-protected workbooks into
''' module-level lists, and answers lookups against them. build_incidence_data and
''' build_population_data must run first, because they empty and refill the lists that
''' query_incidence and query_population scan. get_L0_N0 combines the two queries for a cancer code,
''' calendar year, age and sex. It returns an interpolated rate and a population count. As a side
''' effect it records in the Extrapolated properties whether a later year's data stood in for the
''' requested year; sex is coded 1 for male and 2 for female throughout.
''' </summary>
Module data0

    Private _incidence_data As New List(Of incidence_rate)
    Private _population_data As New List(Of population)
    ''' <summary>
    ''' Translates the text label in column 1 of the incidence sheet into the integer CancerCode
    ''' stored on each row, which query_incidence uses as its lookup key; a label missing from this
    ''' table makes the whole read fail.
    ''' </summary>
    Private _Cancer_Code As New Dictionary(Of String, Integer) From {
        {"STOMACH", 16}, {"COLON", 18}, {"DIG", 101}, {"LUNG", 34}, {"REM", 102}, {"BREAST", 50},
        {"GNF1", 1031}, {"GNF2", 1032}, {"GNM", 104}, {"URI", 105}, {"BCNS", 106}, {"THYROID", 73},
        {"SKIN", 107}, {"HEM1", 201}, {"HEM2", 202}, {"HEM3", 203}, {"HEM4", 204}, {"HEM5", 205}}
    Private DataPassword As String = "<DATA_FILE_PASSWORD>"
    ''' <summary>
    ''' get_L0_N0 writes these four values on every call that finds data: True plus the year
    ''' actually used when the requested year was missing, or False plus 0 otherwise. They are left
    ''' untouched when no data is found.
    ''' </summary>
    Private _ExtrapolatedIncidence As Boolean = False
    Private _ExtrapolatedPopulation As Boolean = False
    Private _ExtrapolatedIncidenceYear As Integer
    Private _ExtrapolatedPopulationYear As Integer

    ''' <summary>
    ''' One row of the incidence sheet: rates for one cancer code, year and sex across 18 five-year
    ''' age bands.
    ''' </summary>
    Public Class incidence_rate

        Private _MorphologyCode As String
        Property MorphologyCode() As String
            Get
                Return _MorphologyCode
            End Get
            Set(ByVal set_MorphologyCode As String)
                _MorphologyCode = set_MorphologyCode
            End Set
        End Property

        Private _CancerCode As Integer
        Property CancerCode() As Integer
            Get
                Return _CancerCode
            End Get
            Set(ByVal set_CancerCode As Integer)
                _CancerCode = set_CancerCode
            End Set
        End Property

        Private _Year As Integer
        Property Year() As Integer
            Get
                Return _Year
            End Get
            Set(ByVal set_Year As Integer)
                _Year = set_Year
            End Set
        End Property

        Private _Sex As Integer
        Property Sex() As Integer
            Get
                Return _Sex
            End Get
            Set(ByVal set_Sex As Integer)
                _Sex = set_Sex
            End Set
        End Property

        Private _NormalizationFactor As Double
        Property NormalizationFactor() As Double
            Get
                Return _NormalizationFactor
            End Get
            Set(ByVal set_NormalizationFactor As Double)
                _NormalizationFactor = set_NormalizationFactor
            End Set
        End Property

        Private _extrapolated As Boolean
        Property extrapolated() As Boolean
            Get
                Return _extrapolated
            End Get
            Set(ByVal set_Extrapolated As Boolean)
                _extrapolated = set_Extrapolated
            End Set
        End Property

        Private _AgeMidpoints As Double()
        Property AgeMidpoints() As Double()
            Get
                Return _AgeMidpoints
            End Get
            Set(ByVal set_AgeMidpoints As Double())
                _AgeMidpoints = set_AgeMidpoints
            End Set
        End Property

        Private _Rates As Double()
        Property Rates() As Double()
            Get
                Return _Rates
            End Get
            Set(ByVal set_Rates As Double())
                _Rates = set_Rates
            End Set
        End Property

        Sub New(ByVal c As String, ByVal y As Integer, ByVal g As Integer)
            MorphologyCode = c
            ' Starts at 0; build_incidence_data fills it in after looking the label up in
            ' Cancer_Code.
            CancerCode = 0
            Year = y
            Sex = g
            NormalizationFactor = 100000
            extrapolated = False
            ' Midpoints run from 2.5 to 87.5 in steps of 5; get_L0_N0 relies on this fixed spacing
            ' to compute the band index directly instead of searching.
            AgeMidpoints = New Double() {2.5, 7.5, 12.5, 17.5, 22.5, 27.5, 32.5, 37.5, 42.5, 47.5, 52.5, 57.5, 62.5, 67.5, 72.5, 77.5, 82.5, 87.5}
            ' An upper bound of 17 gives 18 slots, one per midpoint, which build_incidence_data
            ' fills from columns 4 to 21.
            ReDim Rates(17)
        End Sub

    End Class

    Public Class population

        Private _Year As Integer
        Property Year() As Integer
            Get
                Return _Year
            End Get
            Set(ByVal set_Year As Integer)
                _Year = set_Year
            End Set
        End Property

        Private _Sex As Integer
        Property Sex() As Integer
            Get
                Return _Sex
            End Get
            Set(ByVal set_Sex As Integer)
                _Sex = set_Sex
            End Set
        End Property

        Private _AgeMidpoints As Double()
        Property AgeMidpoints() As Double()
            Get
                Return _AgeMidpoints
            End Get
            Set(ByVal set_AgeMidpoints As Double())
                _AgeMidpoints = set_AgeMidpoints
            End Set
        End Property

        Private _Populations As Double()
        Property Populations() As Double()
            Get
                Return _Populations
            End Get
            Set(ByVal set_Populations As Double())
                _Populations = set_Populations
            End Set
        End Property

        Private _extrapolated As Boolean
        Property extrapolated() As Boolean
            Get
                Return _extrapolated
            End Get
            Set(ByVal set_Extrapolated As Boolean)
                _extrapolated = set_Extrapolated
            End Set
        End Property


        Sub New(ByVal y As Integer, ByVal g As Integer)
            Year = y
            Sex = g
            extrapolated = False
            ' There are 19 values from 5 to 95; unlike incidence, get_L0_N0 does not interpolate
            ' these but picks the slot floor(age / 5).
            AgeMidpoints = New Double() {5, 10, 15, 20, 25, 30, 35, 40, 45, 50, 55, 60, 65, 70, 75, 80, 85, 90, 95}
            ' An upper bound of 18 gives 19 slots, which build_population_data fills from columns
            ' 3 to 21.
            ReDim Populations(18)
        End Sub

    End Class

    ''' <summary>
    ''' The build functions clear and refill this list in place and return it, so callers holding
    ''' the returned reference see later reloads; assigning a new list here replaces what the
    ''' queries scan.
    ''' </summary>
    Property incidence_data() As List(Of incidence_rate)
        Get
            Return _incidence_data
        End Get
        Set(ByVal set_incidence_data As List(Of incidence_rate))
            _incidence_data = set_incidence_data
        End Set
    End Property

    Property population_data() As List(Of population)
        Get
            Return _population_data
        End Get
        Set(ByVal set_population_data As List(Of population))
            _population_data = set_population_data
        End Set
    End Property

    Property Cancer_Code() As Dictionary(Of String, Integer)
        Get
            Return _Cancer_Code
        End Get
        Set(ByVal set_Cancer_Code As Dictionary(Of String, Integer))
            _Cancer_Code = set_Cancer_Code
        End Set
    End Property

    Property ExtrapolatedIncidence() As Boolean
        Get
            Return _ExtrapolatedIncidence
        End Get
        Set(ByVal set_ExtrapolatedIncidence As Boolean)
            _ExtrapolatedIncidence = set_ExtrapolatedIncidence
        End Set
    End Property

    Property ExtrapolatedPopulation() As Boolean
        Get
            Return _ExtrapolatedPopulation
        End Get
        Set(ByVal set_ExtrapolatedPopulation As Boolean)
            _ExtrapolatedPopulation = set_ExtrapolatedPopulation
        End Set
    End Property

    Property ExtrapolatedIncidenceYear() As Integer
        Get
            Return _ExtrapolatedIncidenceYear
        End Get
        Set(ByVal set_ExtrapolatedIncidenceYear As Integer)
            _ExtrapolatedIncidenceYear = set_ExtrapolatedIncidenceYear
        End Set
    End Property

    Property ExtrapolatedPopulationYear() As Integer
        Get
            Return _ExtrapolatedPopulationYear
        End Get
        Set(ByVal set_ExtrapolatedPopulationYear As Integer)
            _ExtrapolatedPopulationYear = set_ExtrapolatedPopulationYear
        End Set
    End Property


    Public Function build_incidence_data() As List(Of incidence_rate)
        Dim s As Integer
        Dim male As Integer = 1
        Dim female As Integer = 2

        Try
            ' Emptying first makes a reload replace rather than append, but if reading then fails,
            ' the list keeps only the rows read before the failure.
            incidence_data.RemoveRange(0, incidence_data.Count)
            Dim xls As New FlexCel.XlsAdapter.XlsFile(True)
            xls.Protection.OpenPassword = DataPassword
            xls.Open("./data/incidence.xlsx")
            Dim row As Integer = 2

            ' Rows are read from row 2 until column 1 holds the text [Stop]; that marker is the
            ' only end condition, so a sheet without it keeps reading past the data until an
            ' exception lands in the catch.
            While Not xls.GetCellValue(row, 1).ToString.Equals("[Stop]")
                Dim m As String = CStr(xls.GetCellValue(row, 1)) 'Vermerk
                ' Item throws for a label not in Cancer_Code, which ends the whole read through
                ' the catch and returns Nothing.
                Dim cancode As Integer = Cancer_Code.Item(m)
                Dim cy As Integer = CInt(xls.GetCellValue(row, 2)) 'Calender year for which data has to be read
                Dim g As String = CStr(xls.GetCellValue(row, 3)) 'Sex
                ' The comparison is exact and case-sensitive with lowercase words here, whereas
                ' the population sheet uses capitalised ones.
                If g.Equals("männlich") Then
                    s = male
                ElseIf g.Equals("weiblich") Then
                    s = female
                Else
                    MsgBox("While reading incidence data unknown gender found: " + g + " at row " + row.ToString)
                    ' Returns Nothing without removing rows already added, so incidence_data is
                    ' left holding a partial table.
                    build_incidence_data = Nothing
                    Exit Function
                End If
                Dim entry As New data0.incidence_rate(m, cy, s)
                entry.CancerCode = cancode
                For i As Integer = 0 To entry.AgeMidpoints.Count - 1
                    ' Columns 1 to 3 hold label, year and sex, so age band i sits in column i + 4.
                    entry.Rates(i) = CDbl(xls.GetCellValue(row, i + 4))
                Next
                incidence_data.Add(entry)
                row += 1
            End While

        Catch ex As Exception
            MsgBox("Error while reading incidence data..." + vbNewLine + "Missing [Stop] delimiter?" + ex.Message + vbNewLine + ex.StackTrace)
            Return Nothing
        End Try

        ' Returns the module list itself, the same object that query_incidence scans.
        Return incidence_data
    End Function

    Public Function build_population_data() As List(Of population)
        Dim s As Integer
        Dim male As Integer = 1
        Dim female As Integer = 2

        Try
            population_data.RemoveRange(0, population_data.Count)
            Dim xls As New FlexCel.XlsAdapter.XlsFile(True)
            xls.Protection.OpenPassword = DataPassword
            xls.Open("./data/population.xlsx")
            Dim row As Integer = 2

            ' Column 1 holds the sex in this sheet, so the [Stop] marker shares that column.
            While Not xls.GetCellValue(row, 1).Equals("[Stop]")
                Dim cy As Integer = CInt(xls.GetCellValue(row, 2)) 'Calender year for which data has to be read
                Dim g As String = CStr(xls.GetCellValue(row, 1)) 'Sex
                If g.Equals("Männlich") Then
                    s = male
                ElseIf g.Equals("Weiblich") Then
                    s = female
                Else
                    MsgBox("While reading population data unknown gender found: " + g + " at row " + row.ToString)
                    build_population_data = Nothing
                    Exit Function
                End If
                Dim entry As New population(cy, s)
                For i As Integer = 0 To entry.AgeMidpoints.Count - 1
                    ' Columns 1 and 2 hold sex and year, so band i sits in column i + 3.
                    entry.Populations(i) = CDbl(xls.GetCellValue(row, i + 3))
                Next
                population_data.Add(entry)
                row += 1
            End While

        Catch ex As Exception
            MsgBox("Error while reading population data..." + vbNewLine + ex.Message)
            Return Nothing
        End Try

        Return population_data
    End Function

    ''' <summary>
    ''' Returns {rate, population}, with -1 in a slot whose data is missing. Incidence is
    ''' interpolated linearly between band midpoints, while population is taken from a single slot.
    ''' </summary>
    Public Function get_L0_N0(ByVal cancode As Integer, ByVal cy As Integer, ByVal a As Double, ByVal s As Integer) As Double()
        Dim lam As Double
        Dim n As Double
        Dim count As Integer
        Dim inc As incidence_rate
        Dim pop As population
        Dim warning As String = ""

        inc = query_incidence(cancode, cy, s)
        If inc Is Nothing Then
            lam = -1
        Else
            If inc.extrapolated Then
                ExtrapolatedIncidence = True
                ExtrapolatedIncidenceYear = inc.Year
                warning += "No incidence data found for year " + cy.ToString + vbNewLine
                warning += "Will be calculated using incidence rate in " + inc.Year.ToString + vbNewLine
            Else
                ExtrapolatedIncidence = False
                ExtrapolatedIncidenceYear = 0
            End If
            Dim ages As Double() = inc.AgeMidpoints
            Dim rate As Double() = inc.Rates
            count = ages.Count - 1
            ' Below the first midpoint the rate is scaled linearly from 0 at age 0: age 1 gives 1
            ' * rate(0) / 2.5 = 0.4 * rate(0).
            If a < ages(0) Then
                lam = a * rate(0) / 2.5
            Else
                ' From the last midpoint (87.5) on, the last band's rate is held flat.
                If a >= ages(count) Then
                    lam = rate(count)
                Else
                    ' With midpoints at 2.5 + 5k, k is the band at or below a. For a = 10, k =
                    ' floor(7.5 / 5) = 1 with midpoint 7.5, so lam = rate(1) + 2.5 * (rate(2) -
                    ' rate(1)) / 5, halfway between bands 1 and 2. Because a < 87.5 here, k + 1 is
                    ' at most 17.
                    Dim k As Integer = CInt(Math.Floor((a - 2.5) / 5))
                    lam = rate(k) + (a - ages(k)) * (rate(k + 1) - rate(k)) / 5.0
                End If
            End If
        End If

        pop = query_population(cy, s)
        If pop Is Nothing Then
            n = -1
        Else
            If pop.extrapolated Then
                ExtrapolatedPopulation = True
                ExtrapolatedPopulationYear = pop.Year
                warning += "No population data found for year " + cy.ToString + vbNewLine
                warning += "Will be calculated using population in " + pop.Year.ToString + vbNewLine
            Else
                ExtrapolatedPopulation = False
                ExtrapolatedPopulationYear = 0
            End If

            Dim ages As Double() = pop.AgeMidpoints
            Dim d As Double() = pop.Populations
            count = ages.Count - 1
            If a >= ages(count) Then
                n = d(count)
            Else
                ' No interpolation is done here: age 12 gives k = 2, the slot whose midpoint is
                ' 15. Ages of 95 or more took the last slot above, and a negative age gives k < 0
                ' and the -1 marker.
                Dim k As Integer = CInt(Math.Floor(a / 5))
                If k >= 0 Then
                    n = d(k)
                Else
                    n = -1
                End If
            End If
        End If

        Return New Double() {lam, n}
    End Function

    ''' <summary>
    ''' Looks up the row for cancer code cc and sex ss in year cy, returning an exact match as
    ''' stored. Otherwise, if rows match code and sex and cy is after the latest year among them, it
    ''' returns a new object copying that latest row with extrapolated set; anything else gives
    ''' Nothing. Example: with years 2015 and 2017, cy 2020 gives the 2017 copy, while cy 2016 gives
    ''' Nothing.
    ''' </summary>
    Public Function query_incidence(ByVal cc As Integer, ByVal cy As Integer, ByVal ss As Integer) As incidence_rate
        Dim count As Integer = 0
        Dim warnflag As Boolean = False
        ' A fresh object means the extrapolated flag set below never touches a stored row; its
        ' AgeMidpoints and Rates arrays are assigned by reference, so they are the stored row's
        ' arrays.
        Dim latest As incidence_rate = New incidence_rate("", 0, 0) 'For Extrapolation

        For Each entry As incidence_rate In incidence_data
            If entry.CancerCode = cc And entry.Sex = ss Then
                warnflag = True
                If entry.Year = cy Then
                    'Only one dimension found; only one CC at a time
                    Return entry
                End If
                'For extrapolation
                If entry.Year > count Then
                    ' count tracks the latest year among matching rows, starting from 0.
                    count = entry.Year
                    latest.MorphologyCode = entry.MorphologyCode
                    latest.CancerCode = entry.CancerCode
                    latest.Year = entry.Year
                    latest.Sex = entry.Sex
                    latest.NormalizationFactor = entry.NormalizationFactor
                    latest.AgeMidpoints = entry.AgeMidpoints
                    latest.Rates = entry.Rates
                End If
                'End extrapolation
            End If
        Next
        ' warnflag separates "no rows for this code and sex" from "rows found but none for cy".
        If warnflag And (cy > count) Then
            latest.extrapolated = True
            Return latest
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as query_incidence, keyed by sex and year only. If no row has this sex, count
    ''' stays 0 and Nothing is returned.
    ''' </summary>
    Public Function query_population(ByVal cy As Integer, ByVal ss As Integer) As population
        ' count is the latest year seen for this sex; it staying at 0 is how the final check
        ' detects no match, which assumes years are positive.
        Dim count As Integer = 0
        ' As in query_incidence, the copy shares the stored Populations array, and only the copy
        ' is flagged as extrapolated.
        Dim latest As population = New population(0, 0) 'For Extrapolation

        For Each entry As population In population_data
            If entry.Sex = ss Then
                If entry.Year = cy Then
                    'Only one dimension present; only one year and one sex at a time 
                    Return entry
                End If
                'For extrapolation
                If entry.Year > count Then
                    count = entry.Year
                    latest.Year = entry.Year
                    latest.Sex = entry.Sex
                    latest.AgeMidpoints = entry.AgeMidpoints
                    latest.Populations = entry.Populations
                End If
            End If
        Next

        'No data for CY tool yet; take also CY population data for calculations
        If count > 0 And cy > count Then
            latest.extrapolated = True
            Return latest
        End If

        Return Nothing
    End Function

End Module
