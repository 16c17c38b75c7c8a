' Estimates the distribution of a probability of causation for one cancer diagnosis by Monte Carlo
' sampling. RunProZES first checks the exposure list and the dose-distribution parameters, looks
' up the baseline incidence and population, and builds the risk models for the cancer code. It
' then draws zsize samples. Each sample picks model coefficients, a baseline rate and uncertain
' modifying factors, sums the excess risk over every exposure, and turns that sum into a
' probability ti/(rlam+ti). The sorted samples give the requested quantiles, the median, and the
' 68% and 95% intervals, which go into a Results object together with the inputs. A WPF
' ProgressBar is updated through its dispatcher while sampling, and stopping errors return the
' report with error_message set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
''' <summary>
''' Holds the single entry point RunProZES and the delegate type it uses to update the progress bar
''' from inside the sampling loop.
''' </summary>
Module ProZES
    ''' <summary>
    ''' Matches the signature of DependencyObject.SetValue(DependencyProperty, Object), so the bar's
    ''' own SetValue can be wrapped and passed to Dispatcher.Invoke.
    ''' </summary>
    Delegate Sub updateDelegate(ByVal depProperty As DependencyProperty, ByVal value As Object)
    ''' <summary>
    ''' xage, xtype, xrate, xmean, xdist and the rows of xpars each describe one exposure and must
    ''' have the same length Nx; xpars columns 0 to 2 hold the dose-distribution parameters. qe and
    ''' qz must have at least qx.Count elements, because they are filled with quantiles and the
    ''' caller sees those writes through the array references. gender must be 1 or 2 and ixLang 0 or
    ''' 1, because both are used as indices into two-entry arrays.
    ''' </summary>
    Public Function RunProZES(ByRef runIndicator As ProgressBar, cancod As Integer, candescr As String,
                              cy As Integer, gender As Integer, aa As Double, zsize As Integer, xage As Double(),
                              xtype As Double(), xrate As Double(), xmean As Double(), ByVal xdist() As String,
                              xpars(,) As Double,
                              ByVal smkstatus As Integer, ByVal cpd As Double, ByVal tts As Double, ByVal ttq As Double,
                              ByVal qx As Double(),
                              ByVal qe As Double(), ByVal qz As Double(),
                              ByVal seed As Integer,
                              ByVal ixLang As Integer,
                              ByVal pzver As String,
                              ByVal OutputDistribution As Boolean) As Results

        Dim lpt As Double
        Dim ax As Integer
        ' Bound to this particular bar. It is only ever called through the bar's Dispatcher, which
        ' runs SetValue on the thread that owns the control.
        Dim updateRunIndicator As New updateDelegate(AddressOf runIndicator.SetValue)

        ' Every random draw in the run comes from this one generator, so the same inputs and seed
        ' give the same result; adding, removing or reordering any rnd call changes the sample
        ' sequence for a given seed.
        Dim rnd As New Random(seed)

        Dim debug = False


        ' ixLang picks the German (0) or English (1) text here and in every message below; gender
        ' 1 maps to the first entry.
        Dim gender_desc = {(New String() {"Männlich", "Male"})(ixLang), (New String() {"Weiblich", "Female"})(ixLang)}
        Dim dose_unit = {"Sv", "WLM", "Bq/m3"}

        'number of exposures
        Dim Nx = xage.Count

        ' Created before any validation, so every early return still hands back a report, with
        ' error_message giving the reason it is incomplete.
        Dim report As New Results(ixLang, Nx)

        If Nx < 1 Then
            MessageBox.Show((New String() {"Fatal Fehler: leer Expositionsliste", "Fatal error: empty list of exposures"})(ixLang), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            report.error_message = (New String() {"Fatal Fehler: leer Expositionsliste", "Fatal error: empty list of exposures"})(ixLang)
            Return report
        End If

        ' Checks each exposure's distribution name and its three parameters before any sampling;
        ' the first failure stops the run and reports the exposure's 1-based number.
        For i = 0 To Nx - 1
            Dim pars = {xpars(i, 0), xpars(i, 1), xpars(i, 2)}
            Dim resultat As String
            resultat = check_dose_params.ValidateDose(xdist(i), pars)
            If resultat <> "OK" Then
                MessageBox.Show("Fehlerhaften Parameter der Doseverteilung: " + resultat + "(" + (i + 1).ToString + ")", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                report.error_message = (New String() {"Gestoppt wegen Fehlerhaften Parameter der Doseverteilung No.", "Stopped because of bad dose distribution parameter #"})(ixLang) + (i + 1).ToString + ". " + resultat
                Return report
            End If

        Next


        'number of internal steps
        Dim ipm As Integer
        ' Progress is refreshed every ipm samples, which gives about 20 updates. The Double
        ' quotient is rounded on assignment: zsize 1000 gives ipm 50, while zsize 30 gives 1.5,
        ' which rounds to 2.
        If zsize < 20 Then
            ipm = 1
        Else
            ipm = zsize / 20
        End If

        'proportions of smokers for unknown smoking status
        Dim smklevel = {0.65, 0.47}

        'lss kind
        Dim kind As String

        ' The cancer code fixes the branch for the whole run. LSS codes get a city factor drawn
        ' per sample, code 50 gets a factor of 1, and any other code is marked unknown with an
        ' error message.
        Select Case cancod
            Case 16, 18, 34, 73, 101, 102, 1031, 1032, 104, 105, 106, 107, 201, 202, 203, 204
                kind = "LSS"
            Case 50
                kind = "non-LSS"
            Case Else
                kind = "unknown"
                MessageBox.Show((New String() {"Unbekannter Krebskode: ", "Unknown cancer code: "})(ixLang) + cancod.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                report.error_message = (New String() {"Fehler: unbekannter Krebskode", "Error: unknown cancer code "})(ixLang)
        End Select

        ' Knots for a spline lookup: dose_bk are the abscissae and rr_bk, chosen by cancer code,
        ' are the ordinates. bkk_s holds the coefficients that splint needs together with both
        ' arrays at each call in the sampling loop.
        Dim dose_bk As Double() = {2, 5, 10, 20, 30, 50, 100}
        Dim rr_bk As Double() = Nothing
        Dim bkk_s As Double() = Nothing

        If kind = "LSS" Then

            Select Case cancod
                Case 16, 18, 34, 73, 101, 102, 104, 105, 106, 201, 202, 203, 204, 1031, 1032
                    rr_bk = {1.0303, 1.0171, 1, 0.9572, 0.9183, 0.8537, 0.7166}
                Case 50, 107
                    rr_bk = {1.1319, 1.0769, 1, 0.8681, 0.7582, 0.6154, 0.4066}
            End Select

            If Not rr_bk Is Nothing Then
                bkk_s = interpolate.splcoeff(dose_bk, rr_bk) 'initialize interpolation
            End If
        End If

        Dim start_timer, stop_timer As Double

        report.Title = (New String() {"ProZES", "ProZES"})(ixLang)
        report.Inf_Diagnose = candescr
        report.Inf_PZ_code = cancod
        ' gender - 1 indexes the two-entry description array, so only 1 and 2 are valid.
        report.Inf_GG = gender_desc(gender - 1)
        report.Inf_CY = cy
        report.Inf_AA = CInt(aa)
        ' Smoking inputs are recorded only for code 34, the only code whose models receive cpd,
        ' tts and ttq.
        If cancod = 34 Then
            report.smk_status = smkstatus
            report.smk_cpd = cpd
            report.smk_time_smoked = CInt(tts)
            report.smk_time_quit = CInt(ttq)
        End If
        report.sample_size = zsize

        report.random_seed = seed

        Nx = xage.Count
        ' The report's Nx must equal the exposure count before the per-exposure fields are filled
        ' by index below.
        If report.Nx <> Nx Then
            Throw New ApplicationException("the number of exposures is not equal to report.Nx")
        End If

        For i = 0 To Nx - 1
            report.x_AX(i) = xage(i)
            report.x_dT(i) = xmean(i) / xrate(i)
            report.x_RT(i) = CInt(xtype(i))
            report.x_DD(i) = xdist(i)
            report.x_P1(i) = xpars(i, 0)
            report.x_P2(i) = xpars(i, 1)
            report.x_P3(i) = xpars(i, 2)
        Next

        'baseline risks, rates per 1e5 PY
        start_timer = Timer
        ' res(0) is the baseline rate L0 and res(1) the population N. A negative value in either
        ' means there is no data, and the checks below end the run.
        Dim res = data0.get_L0_N0(cancod, cy, aa, gender)
        Dim L0 As Double = res(0)
        Dim N As Double = res(1)

        ' The extrapolation flags are read from data0 after the lookup and can only switch the
        ' report flags on.
        If data0.ExtrapolatedIncidence Then
            report.extrapolated_incidence = True
        End If

        If data0.ExtrapolatedPopulation Then
            report.extrapolated_population = True
        End If

        If L0 < 0 Then
            MessageBox.Show((New String() {"Es gibt keine Inzidenzdaten für abgegebene Diagnosejahr: ", "There are no incidence data for the selected year: "})(ixLang) & cy.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            report.error_message = (New String() {"Kritischer Fehler! Keine Inzidenzdaten für abgegebenes Diagnosejahr", "Critical error! No incidence data for the selected year"})(ixLang)
            Return report
        End If

        If N < 0 Then
            MessageBox.Show((New String() {"Es gibt keine Bevölkerungsdaten für abgegebene Diagnosejahr: ", "There are no population data for the selected year: "})(ixLang) & cy.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            report.error_message = (New String() {"Kritischer Fehler! Keine Bevölkerungsdaten für abgegebenes Diagnosejahr", "Critical error! No population data for the selected year"})(ixLang)
            Return report
        End If


        Dim model_weits_c = New Double() {}

        Dim model_lc As List(Of C34_models.Lung_model)() = Nothing
        Dim model_c_m As List(Of C34_models.Lung_model)() = Nothing
        Dim model_c_f As List(Of C34_models.Lung_model)() = Nothing
        Dim model_r_w As List(Of C34_radon_models.RadonModel) = Nothing
        Dim model_r_d As List(Of C34_radon_models.RadonModel) = Nothing
        Dim model_c As List(Of cancer_models.Model) = Nothing


        ' Lung cancer uses two lists built with flag 0 and flag 1, plus the first model from each
        ' radon list. Every other code uses one weighted list of generic models.
        If cancod = 34 Then
            model_c_m = C34_models.build(gender, 0, aa)
            model_c_f = C34_models.build(gender, 1, aa)
            model_r_w = C34_radon_models.build_wismut()
            model_r_d = C34_radon_models.build_darby()
        Else
            model_c = cancer_models.build(cancod, gender, kind)
            If model_c.Count = 0 Then
                Call MessageBox.Show((New String() {"Kein geeignete Krebsmodelle", "No suitable cancer model"})(ixLang), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                report.error_message = (New String() {"Kritischer Fehler: kein geeignete Krebsrisikomodelle", "Critical error: no suitable cancer risk model"})(ixLang)
                Return report
            End If

            ' model_weits_c becomes a normalized cumulative distribution of the model weights. For
            ' example, weights 2, 1, 1 give running sums 2, 3, 4 and then 0.5, 0.75, 1.0, which
            ' the per-sample draw below searches.
            ax = model_c.Count

            ReDim model_weits_c(ax - 1)
            Dim s As Double = 0

            For i = 0 To ax - 1
                s = s + model_c(i).weight
                model_weits_c(i) = s
            Next

            For i = 0 To ax - 1
                model_weits_c(i) = model_weits_c(i) / s
            Next
        End If

        ' Diagnostic only, and never runs while debug is False. When enabled, it evaluates each
        ' model at the first exposure with xmean(0)/1000 as the dose and shows Z = h/(h+L0) for
        ' each.
        If debug Then
            Dim msg_out As String
            msg_out = "Model debug print" + vbCrLf
            msg_out = msg_out + "cancod = " + cancod.ToString + vbCrLf
            msg_out = msg_out + "Baseline (1E-5 PY): " + L0.ToString("F3") + "( attained age " + aa.ToString("F1") + " yr)" + vbCrLf
            For Each mm In model_c
                Dim eLR = mm.fun(gender, aa, xage(0), xmean(0) / 1000, mm.beta, mm.type)
                Dim L0m As Double = eLR(0)
                Dim L1m As Double = eLR(1)
                Dim ERRm As Double = eLR(2)
                Dim Zm As Double = L1m / (L1m + L0m)
                msg_out = msg_out + "Model " + mm.descr + " (weight " + (100 * mm.weight).ToString("F2") + "%):" + vbCrLf
                msg_out = msg_out + " L0 = " + L0m.ToString("E4") + "; h = " + L1m.ToString("E4") + "; ERR = " + ERRm.ToString("F3") + "; Z = " + Zm.ToString("F3") + vbCrLf
            Next
            MessageBox.Show(msg_out, "Model debug report", MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        'array intializations
        Dim pc(zsize - 1) As Double ' array of probabilities of causation
        Dim zi(zsize - 1) As Double ' array of indicator random variable
        Dim ti(zsize - 1) As Double ' array of sum of excess relative risks

        'data for ERR modification

        Dim mu_city As Double = 1
        Dim sig_city As Double = 1.1
        Dim C As Double
        Dim B As Double

        Dim mu As Double

        Dim rp As Double
        Dim C_type As Double
        Dim LR_main, ERR_main, EAR_main As Double
        Dim model_main As cancer_models.Model
        Dim model_special As cancer_models.Model

        Dim EAR_rnd() As Double
        Dim beta_main() As Double
        Dim beta_special() As Double

        Dim lc_beta_m() As Double
        Dim lc_beta_f() As Double
        Dim lr_beta() As Double
        Dim ld_beta() As Double

        Dim lc_model_m As C34_models.Lung_model
        Dim lc_model_f As C34_models.Lung_model
        Dim lr_model As C34_radon_models.RadonModel
        Dim ld_model As C34_radon_models.RadonModel

        ' One pass per Monte Carlo sample i: draw the uncertain factors and model coefficients,
        ' draw a baseline rate, sum the excess risk over all exposures into ti(i) and zi(i), then
        ' set pc(i).
        For i = 0 To zsize - 1
            If i Mod ipm = 0 Then
                ' Background priority lets pending UI work run first. 100 * i / zsize is
                ' floating-point division, so the bar receives a percentage such as 12.5.
                runIndicator.Dispatcher.Invoke(updateRunIndicator, DispatcherPriority.Background, New Object() {ProgressBar.ValueProperty, 100 * i / zsize})
            End If
            'city

            Dim gcity = 0.0
            ' For LSS codes the factor is a lognormal draw times the spline value at a triangular
            ' dose draw, so both sources of uncertainty change with every sample.
            If kind = "LSS" Then
                gcity = lognormal(rnd, mu_city, sig_city)
                Dim dose_city = triangle(rnd, 5, 30, 10)
                Dim c_city = interpolate.splint(bkk_s, dose_bk, rr_bk, dose_city)
                gcity = gcity * c_city
            End If

            If kind = "non-LSS" Then
                gcity = 1
            End If

            ' C and B shape the time-since-exposure factor stpr used for each exposure. Codes
            ' above 200 draw C uniformly in [1.25, 1.75) with B 0.1305; the others draw C in [3,
            ' 4) with B 0.16.
            If cancod > 200 Then
                C = rnd.NextDouble * 0.5 + 1.25 'LSS
                B = 0.1305                      'LSS
            Else
                C = rnd.NextDouble + 3
                B = 0.16
            End If

            ' lpt, C_type and rp are each drawn once per sample and shared by all exposures in it,
            ' so the exposures of one sample move together rather than independently.
            lpt = rnd.NextDouble  'ERR and Tumor rates common ratio

            C_type = rnd.NextDouble 'probability for projection factor for model's type

            mu = 1


            rp = rnd.NextDouble()

            ' Reset every sample so that a model or coefficient vector picked in the previous
            ' sample cannot carry over into this one.
            model_main = Nothing
            model_special = Nothing

            beta_main = {}
            beta_special = {}

            lc_model_m = Nothing
            lc_model_f = Nothing

            lc_beta_m = {}
            lc_beta_f = {}

            lr_model = Nothing
            ld_model = Nothing

            lr_beta = {}
            ld_beta = {}

            Dim pe As Integer   'smoking status indicator (0 - nonsmoker, 1 - smoker)

            If cancod = 34 Then
                'random group of smoker

                If smkstatus < 0 Then
                    ' An unknown (negative) smoking status is resolved per sample. With
                    ' probability smklevel(gender-1) the sample uses the flag-1 list with pe = 1;
                    ' otherwise it uses the flag-0 list with pe = 0.
                    If rnd.NextDouble < smklevel(gender - 1) Then
                        model_lc = model_c_f
                        pe = 1
                    Else
                        model_lc = model_c_m
                        pe = 0
                    End If

                ElseIf smkstatus = 0 Then
                    model_lc = model_c_m
                    pe = 0
                Else
                    model_lc = model_c_f
                    pe = 1

                End If

                ' Only samples with pe = 1 pick a model from model_lc(0). The first model is
                ' chosen with probability equal to its weight, otherwise the second, and
                ' gaussianmv draws correlated coefficients from that model's covariance matrix.
                If pe > 0 Then
                    If rnd.NextDouble < model_lc(0)(0).weight Then
                        lc_model_m = model_lc(0)(0)
                    Else
                        lc_model_m = model_lc(0)(1)
                    End If
                    lc_beta_m = gaussianmv(rnd, lc_model_m.Coefficients, lc_model_m.CovarianceMatrix)

                End If

                ' model_lc(1) is sampled whatever the smoking state, using the same two-way
                ' weighted choice.
                If rnd.NextDouble < model_lc(1)(0).weight Then
                    lc_model_f = model_lc(1)(0)
                Else
                    lc_model_f = model_lc(1)(1)
                End If

                lc_beta_f = gaussianmv(rnd, lc_model_f.Coefficients, lc_model_f.CovarianceMatrix)

                'radon models

                lr_model = model_r_w(0)
                ld_model = model_r_d(0)

                lr_beta = gaussianmv(rnd, lr_model.Coefficients, lr_model.CovarianceMatrix)
                ld_beta = gaussianmv(rnd, ld_model.Coefficients, ld_model.CovarianceMatrix)

            Else

                Dim num_c As Integer

                ' A single model is used directly. Otherwise the first cumulative weight above the
                ' uniform draw picks the model: r = 0.6 against 0.5, 0.75, 1.0 selects index 1.
                If model_c.Count < 2 Then
                    num_c = 0
                Else
                    Dim r = rnd.NextDouble
                    num_c = 0
                    For ii = 0 To ax - 1
                        If r < model_weits_c(ii) Then
                            num_c = ii
                            Exit For
                        End If
                    Next
                End If

                model_main = model_c(num_c)
                beta_main = gaussianmv(rnd, model_main.beta, model_main.covm)

                'special correction for ESR/ERR mixed models
                model_special = Nothing

                ' For codes 201, 203 and 204, some main models are paired by description with a
                ' second model from a fixed list position. That model's coefficients are drawn
                ' too, and for each exposure the pair member with the larger ERR share is kept.
                If cancod = 201 Then
                    If model_main.descr = "L1-EAR-QDR" Then
                        model_special = model_c(0)
                    End If
                End If

                'special code for L3
                If cancod = 203 Then
                    If model_main.descr = "L3-EAR-QDR" Then
                        model_special = model_c(0)

                    ElseIf model_main.descr = "L3-ERR-QDR" Then
                        model_special = model_c(1)
                    End If
                End If

                'special code for L4
                If cancod = 204 Then
                    If model_main.descr = "L4-ERR-t-QEXP" Then
                        model_special = model_c(1)
                    ElseIf model_main.descr = "L4-ERR-e-QEXP" Then
                        model_special = model_c(3)

                    End If
                End If

                If Not IsNothing(model_special) Then
                    beta_special = gaussianmv(rnd, model_special.beta, model_special.covm)

                End If

            End If

            Dim rlam As Double
            ' numel is the expected case count L0 * N / 1e5. Above 50 a Poisson count is drawn;
            ' otherwise the inverse incomplete gamma of a uniform draw gives a continuous count,
            ' and either count is scaled back to a rate. For example, L0 200 and N 50000 give
            ' numel 100, so the Poisson branch is used.
            If L0 > 0.001 Then
                Dim numel = L0 * N / 100000.0
                If numel > 50 Then
                    rlam = poisson(rnd, numel) * 100000 / N
                Else
                    rlam = IncGamma.inverse_gamma(numel, rnd.NextDouble) * 100000 / N
                End If
            Else
                rlam = 0
            End If


            'cycle by Nx exposures
            For j = 0 To Nx - 1


                Dim edh As Double 'dose
                Dim ERR_rnd0, ERR_rnd1 As Double
                Dim stpr As Double
                Dim fd As Double      'shape of function for dose rate modification

                ' U is uniform between parameters 0 and 1, and N is a normal draw clipped at zero.
                ' T and LN pass the parameters to triangle and lognormal. Any other name ends the
                ' run.
                Select Case xdist(j)
                    Case "U"
                        edh = (rnd.NextDouble * (xpars(j, 1) - xpars(j, 0))) + xpars(j, 0)
                    Case "T"
                        edh = triangle(rnd, xpars(j, 0), xpars(j, 2), xpars(j, 1))
                    Case "N"
                        edh = Math.Max(0, gaussian(rnd, xpars(j, 0), xpars(j, 1)))
                    Case "LN"
                        edh = lognormal(rnd, xpars(j, 0), xpars(j, 1))
                    Case Else
                        MessageBox.Show("Unknown probability distribution for dose - " + xdist(j), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        report.error_message = (New String() {"Gestopt wegen Fehler: unbekannter Dosisverteilungstyp", "Stopped by error: unknown type of dose distribution"})(ixLang) + vbCrLf
                        Return report
                End Select

                'age of first exposure dependence
                If (aa - xage(j)) > 0 Then
                    stpr = 1 / (1 + (C / (aa - xage(j))) ^ (1 / B))
                Else
                    stpr = 0
                End If

                ' Only type-0 exposures are rescaled by 1/1000; doses of the other types are used
                ' as given.
                If xtype(j) = 0 Then
                    edh = edh / 1000 'mGy --> Gy
                End If


                edh *= mu

                'dose rate dependence
                If xrate(j) > 6 Or xtype(j) > 0 Then
                    ' No reduction applies for rates above 6 or for nonzero exposure types.
                    fd = 1
                Else
                    Dim sig1, mu1 As Double
                    mu1 = 1
                    ' sig1 grows as the rate falls: rate 1 gives 1.1803 and rate 6 gives about
                    ' 1.0. The Max keeps Log10 away from zero or negative rates, and the floor
                    ' below keeps sig1 at least 1.
                    sig1 = 1.1803 - 0.2317 * Math.Log10(Math.Max(xrate(j), 0.0001))
                    sig1 = Math.Max(1, sig1)
                    ' rp is drawn once per sample, so fd takes the same quantile of its
                    ' distribution for every exposure in the sample; the excess is divided by fd
                    ' later.
                    fd = invlognorm(rp, mu1, sig1)
                End If

                If cancod = 34 Then  'lung cancer

                    'lung models
                    Dim mlu, med, miu, muu As Double
                    Dim ERR_lc As Double

                    Select Case xtype(j)
                        Case 0
                            ' Nonsmoking samples set LR_main to negative infinity, so the Max
                            ' below always takes the model_lc(1) result. Smoking samples take
                            ' whichever of the two is larger.
                            If pe > 0 Then
                                mlu = rnd.NextDouble
                                med = rnd.NextDouble

                                Dim eLR_m = lc_model_m.[Function](aa, xage(j), edh, gender, pe, cpd, tts, ttq, lc_beta_m, mlu, med)
                                Dim elerr As Double = eLR_m(0)
                                Dim esrr As Double = eLR_m(1)

                                ' Both lung results are converted the same way: the first returned
                                ' value divided by one plus the second.
                                LR_main = elerr / (1 + esrr)
                            Else
                                LR_main = Double.NegativeInfinity

                            End If

                            miu = rnd.NextDouble
                            muu = rnd.NextDouble

                            Dim eLR_f = lc_model_f.[Function](aa, xage(j), edh, gender, pe, cpd, tts, ttq, lc_beta_f, miu, muu)
                            Dim eerr As Double = eLR_f(0)
                            Dim esrr_f As Double = eLR_f(1)

                            ERR_lc = eerr / (1 + esrr_f)
                            ' Setting EAR_main and ERR_main to NaN sends lung type 0 through the
                            ' rlam / bx branch below, so ERR_rnd0 is treated as a relative risk on
                            ' the sampled baseline.
                            EAR_main = Double.NaN
                            ERR_main = Double.NaN
                            ERR_rnd0 = Math.Max(LR_main, ERR_lc)
                        Case 1
                            ' The radon models return three values, unpacked in order as EAR_main,
                            ' ERR_main and ERR_rnd0, as the generic models below also do.
                            EAR_rnd = lr_model.[Function](aa, cy, edh, lr_beta)

                            EAR_main = EAR_rnd(0)
                            ERR_main = EAR_rnd(1)
                            ERR_rnd0 = EAR_rnd(2)

                            report.radon_model_warning = True

                        Case 2
                            ' The model from model_r_d receives xmean squared over xrate instead
                            ' of the sampled dose edh.
                            EAR_rnd = ld_model.[Function](aa, cy, xmean(j) * xmean(j) / xrate(j), ld_beta)

                            EAR_main = EAR_rnd(0)
                            ERR_main = EAR_rnd(1)
                            ERR_rnd0 = EAR_rnd(2)

                    End Select

                Else  'non lung
                    EAR_rnd = model_main.fun(gender, aa, xage(j), edh, beta_main, model_main.type)

                    EAR_main = EAR_rnd(0)
                    ERR_main = EAR_rnd(1)
                    ERR_rnd0 = EAR_rnd(2)

                    'special code for models with type of EAR/ERR mixed 
                    If cancod > 200 And Not IsNothing(model_special) Then

                        Dim mrr As Double()

                        mrr = model_special.fun(gender, aa, xage(j), edh, beta_special, model_special.type)

                        ' Keeps the special model's values only when its ERR share ERR/(ERR+EAR)
                        ' exceeds the main model's, for example 0.6 against 0.4.
                        If mrr(1) / (mrr(1) + mrr(0)) > ERR_main / (ERR_main + EAR_main) Then
                            EAR_main = mrr(0)
                            ERR_main = mrr(1)
                            ERR_rnd0 = mrr(2)
                        End If


                    End If

                End If

                Dim bxmax As Double = 3.0
                ' bx is log-uniform between 1/3 and 3: C_type 0.5 gives 1 and C_type 1 gives 3. It
                ' is replaced by rlam / EAR_main when both exceed 1e-6 or when that ratio already
                ' lies in [1/3, 3].
                Dim bx As Double = Math.Exp((2 * C_type - 1) * Math.Log(bxmax))  'ERR/EAR(population)

                If Not Double.IsNaN(EAR_main) AndAlso EAR_main > 0 Then
                    Dim bxr As Double = rlam / EAR_main
                    If (rlam > 0.000001 And EAR_main > 0.000001) Or (1 / bxmax <= bxr And bxr <= bxmax) Then
                        bx = bxr
                    End If
                End If

                ' There are three routes: use ERR_main directly, or scale ERR_rnd0 by EAR_main, or
                ' scale it by rlam / bx. Each result is multiplied by 1 - lpt + lpt * bx, which
                ' blends 1 and bx; lpt 0.5 and bx 3 give 2.
                If Not Double.IsNaN(ERR_main) Then
                    ERR_rnd1 = ERR_main * (1 - lpt + lpt * bx)
                ElseIf Not Double.IsNaN(ERR_rnd0) Then
                    If Not Double.IsNaN(EAR_main) Then
                        ERR_rnd1 = EAR_main * ERR_rnd0 * (1 - lpt + lpt * bx)
                    Else
                        ERR_rnd1 = (rlam / bx) * ERR_rnd0 * (1 - lpt + lpt * bx)
                    End If
                Else

                    ' Reached only when ERR_main and ERR_rnd0 are both NaN. The run ends with the
                    ' shown values, and the report is returned without quantiles.
                    Dim report_err = String.Format("Stop!" + vbCrLf +
                                     "Error in function ProZES: " + vbCrLf +
                                     "EAR(rnd) = {0}" + vbCrLf +
                                     "ERR(rnd) = {1}" + vbCrLf +
                                     "RLambda(model) = {2}" + vbCrLf +
                                     "RLambda(population) = {3}" + vbCrLf +
                                     "Bx = {4}" + vbCrLf + vbCrLf +
                                     "Check input parameters!", ERR_main, ERR_rnd0, EAR_main, rlam, bx)
                    MessageBox.Show(report_err, "Computation error", MessageBoxButton.OKCancel, MessageBoxImage.Warning)
                    report.error_message = report_err
                    Return report
                End If

                'dose-dependent modifications
                ERR_rnd1 = ERR_rnd1 * stpr * gcity / fd

                ' A diagnostic console line for very large ratios; it does not change the sample.
                If ERR_rnd1 / rlam > 1000000 Then
                    Console.WriteLine("aa {0}, ax {1}, gg {2}, base {3}, EAR {4}, ERR {5}, Mod.type {6}, rlam {7}", aa, xage(j), gender, EAR_main, ERR_main, ERR_rnd0, model_main?.type, rlam)
                End If

                ' After scaling by stpr, gcity and 1/fd, the exposure's excess is added to ti(i),
                ' and its ratio to rlam is added to zi(i).
                ti(i) = ti(i) + ERR_rnd1
                zi(i) = zi(i) + ERR_rnd1 / rlam
            Next

            ' A negative total excess gives probability 0. Otherwise pc = ti / (rlam + ti); for
            ' example, ti 30 with rlam 90 gives 0.25.
            If ti(i) < 0 Then
                pc(i) = 0
            Else
                pc(i) = ti(i) / (rlam + ti(i))
            End If

            'next sample

        Next


        ' Timer gives seconds since midnight, so runtime covers only the baseline lookup through
        ' the end of sampling.
        stop_timer = Timer

        Dim Nq = qx.Count

        ' Each array is sorted in place on its own, so after this zi(k) and pc(k) no longer belong
        ' to the same sample; only their separate distributions are used from here on.
        Array.Sort(zi)
        Array.Sort(pc)

        ' qe receives the zi quantiles and qz the pc quantiles at each level in qx. The report
        ' keeps qx and qz, while qe reaches the caller only through the array passed in.
        For k = 0 To Nq - 1
            qe(k) = quantile(zi, qx(k))
            qz(k) = quantile(pc, qx(k))
        Next

        report.qz = qx
        report.zz = qz


        ' These levels give the pc median and its central 68.26% and 95% intervals.
        Dim zconf = {0.025, 0.1587, 0.5, 0.8413, 0.975}
        Dim zci(4) As Double

        For j = 0 To 4
            zci(j) = quantile(pc, zconf(j))
        Next

        report.z50 = zci(2)
        report.zci68 = {zci(1), zci(3)}
        report.zci95 = {zci(0), zci(4)}

        report.z_distr = OutputDistribution

        report.prozes_version = pzver
        report.run_date_time = Date.Now

        report.runtime = stop_timer - start_timer
        report.error_message = ""
        ' The final update sets the bar to 100 even when zsize is not a multiple of ipm.
        runIndicator.Dispatcher.Invoke(updateRunIndicator, DispatcherPriority.Background, New Object() {ProgressBar.ValueProperty, CDbl(100)})


        Return report

    End Function
End Module
