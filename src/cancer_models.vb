Module cancer_models

    ''' <summary>
    ''' One fitted risk model for a cancer site other than lung. beta and the rows and columns of
    ''' covm follow the same parameter order, and fun reads beta in that order. weight is the model's
    ''' share among the models of its site.
    ''' </summary>
    Public Class Model
        Public Property weight() As Double
        Public Property descr() As String
        Public Property type() As String
        Public Property beta() As Double()
        Public Property covm As Double(,)
        Public Property fun() As model_func_pointer
    End Class

    '
    ' every model function returns {L0, h, ERR}: the model's own baseline rate L0 and the excess
    ' rate h, both per 100000 person-years, and ERR = h / L0. Dose d is in Gy, ages a (attained)
    ' and e (at exposure) in years. beta(0) and beta(1) always give the baseline,
    ' L0 = exp(beta(0) + beta(1)*(a - 70)/10), so that its uncertainty is sampled with the risk.
    '
    Public Delegate Function model_func_pointer(
        gender As Integer,
        a As Double,
        e As Double,
        d As Double,
        b As Double(),
        type As String) As Double()

    ''' <summary>
    ''' r is the risk per person: an ERR for type "ERR", an EAR per 10^4 person-years for "EAR",
    ''' which is 10·r per 10^5 person-years.
    ''' </summary>
    Private Function excess(a As Double, b As Double(), r As Double, type As String) As Double()
        Dim L0 As Double = Math.Exp(b(0) + b(1) * (a - 70.0) / 10.0)
        Dim h As Double = If(type = "ERR", r * L0, 10.0 * r)
        Return {L0, h, h / L0}
    End Function

    ''' <summary>
    ''' Solid cancers, linear in dose: b(2)·d·exp(b(3)·(e − 30)/10)·(a/70)^b(4), where e is taken as
    ''' 30 for exposure at 30 or later.
    ''' </summary>
    Public Function solid(gender As Integer, a As Double, e As Double, d As Double, b As Double(), type As String) As Double()
        Dim r As Double = b(2) * d * Math.Exp(b(3) * (Math.Min(e, 30.0) - 30.0) / 10.0) * Math.Pow(a / 70.0, b(4))
        Return excess(a, b, r, type)
    End Function

    ''' <summary>
    ''' Leukaemias, linear-quadratic in dose (QDR): (b(2)·d + b(3)·d²)·exp(b(4)·(e − 30)/10)·(a/70)^b(5).
    ''' </summary>
    Public Function qdr(gender As Integer, a As Double, e As Double, d As Double, b As Double(), type As String) As Double()
        Dim r As Double = (b(2) * d + b(3) * d * d) * Math.Exp(b(4) * (e - 30.0) / 10.0) * Math.Pow(a / 70.0, b(5))
        Return excess(a, b, r, type)
    End Function

    ''' <summary>
    ''' Linear-quadratic with an exponential fall at high dose (QEXP), modified by time since
    ''' exposure t = a − e: (b(2)·d + b(3)·d²)·exp(−b(4)·d)·exp(b(5)·(t − 25)/10).
    ''' </summary>
    Public Function qexp_t(gender As Integer, a As Double, e As Double, d As Double, b As Double(), type As String) As Double()
        Dim r As Double = (b(2) * d + b(3) * d * d) * Math.Exp(-b(4) * d) * Math.Exp(b(5) * (a - e - 25.0) / 10.0)
        Return excess(a, b, r, type)
    End Function

    ''' <summary>
    ''' QEXP modified by age at exposure: (b(2)·d + b(3)·d²)·exp(−b(4)·d)·exp(b(5)·(e − 30)/10).
    ''' </summary>
    Public Function qexp_e(gender As Integer, a As Double, e As Double, d As Double, b As Double(), type As String) As Double()
        Dim r As Double = (b(2) * d + b(3) * d * d) * Math.Exp(-b(4) * d) * Math.Exp(b(5) * (e - 30.0) / 10.0)
        Return excess(a, b, r, type)
    End Function

    ''' <summary>
    ''' No covariances are at hand, so covm holds the squared standard errors on its diagonal.
    ''' </summary>
    Private Function new_model(descr As String, type As String, weight As Double, beta As Double(), errbeta As Double(), fun As model_func_pointer) As Model
        Dim covm(beta.Length - 1, beta.Length - 1) As Double
        For i As Integer = 0 To beta.Length - 1
            covm(i, i) = errbeta(i) * errbeta(i)
        Next
        Return New Model With {.descr = descr, .type = type, .weight = weight, .beta = beta, .covm = covm, .fun = fun}
    End Function

    ''' <summary>
    ''' An ERR model (weight wERR) and an EAR model (weight 1 − wERR) for a solid site; a weight of 0
    ''' leaves that model out. L70 is the baseline rate at age 70 per 10^5 PY and slope its log
    ''' increase per decade of age.
    ''' </summary>
    Private Sub add_solid(mods As List(Of Model), site As String, L70 As Double, slope As Double, wERR As Double,
                          errERR As Double, gammaERR As Double, etaERR As Double, errEAR As Double)
        ' standard errors (illustrative): 0.05 on ln L70 and the slope, 40% of the risk per Gy,
        ' 0.1 on the age-at-exposure and 0.5 on the attained-age coefficient
        If wERR > 0 Then
            mods.Add(new_model(site & "-ERR", "ERR", wERR, {Math.Log(L70), slope, errERR, gammaERR, etaERR},
                               {0.05, 0.05, 0.4 * errERR, 0.1, 0.5}, AddressOf solid))
        End If
        If wERR < 1 Then
            mods.Add(new_model(site & "-EAR", "EAR", 1 - wERR, {Math.Log(L70), slope, errEAR, -0.41, 2.8},
                               {0.05, 0.05, 0.4 * errEAR, 0.1, 0.5}, AddressOf solid))
        End If
    End Sub

    ''' <summary>
    ''' Models of one cancer code for one gender (1 male, 2 female); several models of a code are
    ''' chosen in proportion to their weights. Any other code, or kind "unknown", gives an empty
    ''' list.
    ''' 
    ''' Solid cancers follow the preferred models of BEIR VII (National Research Council 2006,
    ''' table 12-5), fitted to the atomic-bomb survivors' incidence: ERR and EAR per Gy by site and
    ''' sex, ERR modifiers γ = −0.30 per decade of age at exposure below 30 and attained-age power
    ''' η = −1.4, EAR modifiers −0.41 and 2.8, ERR weighted 0.7 and EAR 0.3; thyroid ERR only
    ''' (γ = −0.83, no attained-age effect) and female breast EAR only (the pooled non-LSS analysis).
    ''' BEIR VII states the attained-age effect relative to age 60; here it is relative to 70 with
    ''' the BEIR VII figures carried over unchanged, so the risk at a given age is only near that of
    ''' BEIR VII. Sites that BEIR VII does not give (other digestive,
    ''' brain and CNS, non-melanoma skin, cervix, other female genital) and all baselines are only
    ''' illustrative. Leukaemias take the BEIR VII leukaemia model (ERR 1.1 per Gy for men, 1.2 for
    ''' women, quadratic share 0.87; EAR 1.62 and 0.93 per 10^4 PY Gy, quadratic share 0.88, with
    ''' γ = −0.40 for the ERR and 0.29 for the EAR) for each subtype; its split into subtypes, the
    ''' attained-age powers, the fall at high dose and the time-since-exposure coefficients are only
    ''' illustrative.
    ''' </summary>
    Public Function build(cancod As Integer, gender As Integer, kind As String) As List(Of Model)

        Dim mods As New List(Of Model)
        If kind = "unknown" Then
            Return mods
        End If
        Dim m As Boolean = (gender = 1)

        Select Case cancod
            Case 16 ' stomach
                add_solid(mods, "stomach", If(m, 80, 40), 0.5, 0.7, If(m, 0.21, 0.48), -0.3, -1.4, 4.9)
            Case 18 ' colon
                add_solid(mods, "colon", If(m, 150, 100), 0.6, 0.7, If(m, 0.63, 0.43), -0.3, -1.4, If(m, 3.2, 1.6))
            Case 73 ' thyroid
                add_solid(mods, "thyroid", If(m, 8, 15), 0.1, 1.0, If(m, 0.53, 1.05), -0.83, 0.0, 0.0)
            Case 101 ' other digestive organs (illustrative, near the BEIR VII liver figures)
                add_solid(mods, "digestive", If(m, 250, 130), 0.5, 0.7, If(m, 0.32, 0.4), -0.3, -1.4, If(m, 2.2, 1.0))
            Case 102 ' remaining solid cancers (BEIR VII "other")
                add_solid(mods, "remaining", If(m, 60, 40), 0.4, 0.7, If(m, 0.27, 0.45), -0.3, -1.4, If(m, 6.2, 4.8))
            Case 104 ' male genital organs (BEIR VII prostate)
                add_solid(mods, "male-genital", 500, 0.6, 0.7, 0.12, -0.3, -1.4, 0.11)
            Case 105 ' urinary organs (BEIR VII bladder)
                add_solid(mods, "urinary", If(m, 120, 40), 0.6, 0.7, If(m, 0.5, 1.65), -0.3, -1.4, If(m, 1.2, 0.75))
            Case 106 ' brain and CNS (illustrative)
                add_solid(mods, "brain-CNS", If(m, 15, 11), 0.2, 0.7, 0.62, -0.3, -1.4, 0.5)
            Case 107 ' non-melanoma skin (illustrative, ERR only)
                add_solid(mods, "skin", If(m, 300, 200), 0.8, 1.0, 0.17, -0.3, -1.4, 0.0)
            Case 1031 ' cervix (illustrative, BEIR VII uterus)
                add_solid(mods, "cervix", 15, 0.0, 0.7, 0.055, -0.3, -1.4, 1.2)
            Case 1032 ' uterus, ovary and other female genital organs (illustrative, BEIR VII ovary)
                add_solid(mods, "female-genital", 60, 0.2, 0.7, 0.38, -0.3, -1.4, 0.7)
            Case 50 ' female breast: EAR only; attained-age power 1.1 as BEIR VII gives above age 50
                mods.Add(new_model("breast-EAR", "EAR", 1.0, {Math.Log(300), 0.15, 9.4, -0.5, 1.1},
                                   {0.05, 0.05, 0.4 * 9.4, 0.1, 0.5}, AddressOf solid))
            Case 201 ' ALL and other
                mods.Add(new_model("L1-ERR-QDR", "ERR", 0.5, {Math.Log(If(m, 2, 1.5)), 0.3, If(m, 1.1, 1.2), If(m, 0.96, 1.04), -0.4, -0.48},
                                   {0.05, 0.05, 0.4, 0.4, 0.1, 0.2}, AddressOf qdr))
                mods.Add(new_model("L1-EAR-QDR", "EAR", 0.5, {Math.Log(If(m, 2, 1.5)), 0.3, If(m, 1.62, 0.93), If(m, 1.43, 0.82), 0.29, 0.0},
                                   {0.05, 0.05, 0.5, 0.5, 0.1, 0.2}, AddressOf qdr))
            Case 202 ' CLL and lymphomas (illustrative, a weak linear ERR)
                mods.Add(new_model("L2-ERR-QDR", "ERR", 1.0, {Math.Log(If(m, 60, 40)), 0.5, 0.1, 0.0, 0.0, 0.0},
                                   {0.05, 0.05, 0.1, 0.0, 0.0, 0.0}, AddressOf qdr))
            Case 203 ' AML and other
                mods.Add(new_model("L3-ERR-QDR", "ERR", 0.5, {Math.Log(If(m, 15, 10)), 0.6, If(m, 1.1, 1.2), If(m, 0.96, 1.04), -0.4, -0.48},
                                   {0.05, 0.05, 0.4, 0.4, 0.1, 0.2}, AddressOf qdr))
                mods.Add(new_model("L3-EAR-QDR", "EAR", 0.5, {Math.Log(If(m, 15, 10)), 0.6, If(m, 1.62, 0.93), If(m, 1.43, 0.82), 0.29, 0.0},
                                   {0.05, 0.05, 0.5, 0.5, 0.1, 0.2}, AddressOf qdr))
            Case 204 ' CML
                Dim L70 As Double = Math.Log(If(m, 4, 3))
                mods.Add(new_model("L4-ERR-t-QEXP", "ERR", 0.25, {L70, 0.4, If(m, 1.1, 1.2), If(m, 0.96, 1.04), 0.1, -0.3},
                                   {0.05, 0.05, 0.4, 0.4, 0.05, 0.1}, AddressOf qexp_t))
                mods.Add(new_model("L4-EAR-t-QEXP", "EAR", 0.25, {L70, 0.4, If(m, 1.62, 0.93), If(m, 1.43, 0.82), 0.1, 0.0},
                                   {0.05, 0.05, 0.5, 0.5, 0.05, 0.1}, AddressOf qexp_t))
                mods.Add(new_model("L4-ERR-e-QEXP", "ERR", 0.25, {L70, 0.4, If(m, 1.1, 1.2), If(m, 0.96, 1.04), 0.1, -0.4},
                                   {0.05, 0.05, 0.4, 0.4, 0.05, 0.1}, AddressOf qexp_e))
                mods.Add(new_model("L4-EAR-e-QEXP", "EAR", 0.25, {L70, 0.4, If(m, 1.62, 0.93), If(m, 1.43, 0.82), 0.1, 0.29},
                                   {0.05, 0.05, 0.5, 0.5, 0.05, 0.1}, AddressOf qexp_e))
        End Select

        Return mods

    End Function

End Module
