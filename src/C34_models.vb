Module C34_models

    ''' <summary>
    ''' One fitted lung cancer model. Coefficients and the rows and columns of CovarianceMatrix
    ''' follow the same parameter order, and [Function] reads Coefficients in that order:
    ''' {radiation ERR per Gy at age 70 after exposure at 30, its modifier (per decade of age at
    ''' exposure below 30, or power of attained age/70), smoking ERR at 20 cigarettes a day for 40
    ''' years, power of cigarettes per day/20, power of years smoked/40, fall per decade since
    ''' quitting}.
    ''' </summary>
    Public Class Lung_model
        Public Property weight() As Double
        Public Property Coefficients() As Double()
        Public Property CovarianceMatrix As Double(,)
        Public Property [Function]() As lung_func_pointer
    End Class

    '
    ' every function returns {radiation ERR term, smoking ERR}: RunProZES divides the first by
    ' 1 + the second. a attained age, ax age at exposure, dose in Gy, pe 1 for a smoker and 0 for a
    ' never-smoker, cpd cigarettes per day, tts years smoked, ttq years since quitting, u1 and u2
    ' the model's own uniform random numbers.
    '
    Public Delegate Function lung_func_pointer(
        a As Double,
        ax As Double,
        dose As Double,
        gender As Integer,
        pe As Integer,
        cpd As Double,
        tts As Double,
        ttq As Double,
        b As Double(),
        u1 As Double,
        u2 As Double) As Double()

    ''' <summary>
    ''' Smoking ERR, 0 for a never-smoker. The reported intensity and duration are uncertain: they
    ''' are taken at the u1 and u2 quantiles of log-normal distributions around the given values
    ''' (geometric standard deviations 1.3 and 1.2, illustrative).
    ''' </summary>
    Private Function smoking_err(pe As Integer, cpd As Double, tts As Double, ttq As Double, b As Double(), u1 As Double, u2 As Double) As Double
        If pe = 0 Then
            Return 0.0
        End If
        Dim c As Double = invlognorm(u1, cpd, 1.3)
        Dim s As Double = invlognorm(u2, tts, 1.2)
        Return b(2) * Math.Pow(c / 20.0, b(3)) * Math.Pow(s / 40.0, b(4)) * Math.Exp(-b(5) * ttq / 10.0)
    End Function

    Private Function radiation_err_e(a As Double, ax As Double, dose As Double, b As Double()) As Double
        Return b(0) * dose * Math.Exp(b(1) * (Math.Min(ax, 30.0) - 30.0) / 10.0)
    End Function

    Private Function radiation_err_a(a As Double, ax As Double, dose As Double, b As Double()) As Double
        Return b(0) * dose * Math.Pow(a / 70.0, b(1))
    End Function

    ' multiplicative: the radiation ERR applies to the smoker's rate, so RunProZES' division by
    ' 1 + smoking ERR gives back the radiation ERR
    Public Function multiplicative_e(a As Double, ax As Double, dose As Double, gender As Integer, pe As Integer, cpd As Double, tts As Double, ttq As Double, b As Double(), u1 As Double, u2 As Double) As Double()
        Dim s As Double = smoking_err(pe, cpd, tts, ttq, b, u1, u2)
        Return {radiation_err_e(a, ax, dose, b) * (1.0 + s), s}
    End Function

    Public Function multiplicative_a(a As Double, ax As Double, dose As Double, gender As Integer, pe As Integer, cpd As Double, tts As Double, ttq As Double, b As Double(), u1 As Double, u2 As Double) As Double()
        Dim s As Double = smoking_err(pe, cpd, tts, ttq, b, u1, u2)
        Return {radiation_err_a(a, ax, dose, b) * (1.0 + s), s}
    End Function

    ' additive: the radiation excess is relative to the never-smoker's rate, so its share of a
    ' smoker's rate is the radiation ERR / (1 + smoking ERR)
    Public Function additive_e(a As Double, ax As Double, dose As Double, gender As Integer, pe As Integer, cpd As Double, tts As Double, ttq As Double, b As Double(), u1 As Double, u2 As Double) As Double()
        Return {radiation_err_e(a, ax, dose, b), smoking_err(pe, cpd, tts, ttq, b, u1, u2)}
    End Function

    Public Function additive_a(a As Double, ax As Double, dose As Double, gender As Integer, pe As Integer, cpd As Double, tts As Double, ttq As Double, b As Double(), u1 As Double, u2 As Double) As Double()
        Return {radiation_err_a(a, ax, dose, b), smoking_err(pe, cpd, tts, ttq, b, u1, u2)}
    End Function

    Private Function new_model(weight As Double, beta As Double(), errbeta As Double(), fun As lung_func_pointer) As Lung_model
        Dim covm(beta.Length - 1, beta.Length - 1) As Double
        For i As Integer = 0 To beta.Length - 1
            covm(i, i) = errbeta(i) * errbeta(i)
        Next
        Return New Lung_model With {.weight = weight, .Coefficients = beta, .CovarianceMatrix = covm, .[Function] = fun}
    End Function

    ''' <summary>
    ''' Returns two lists of two candidate models each: list 0 combines radiation and smoking
    ''' multiplicatively, list 1 additively; in each list candidate 0 modifies the radiation ERR by
    ''' age at exposure and candidate 1 by attained age, and RunProZES takes candidate 0 with
    ''' probability list(k)(0).weight. gender 1 or 2 chooses the sex-specific radiation ERR. The
    ''' never-smoker (smk = 0) and smoker (smk = 1) sets do not differ here, and aa does not change
    ''' them.
    ''' 
    ''' Forms after the joint analysis of radiation and smoking in the atomic-bomb survivors'
    ''' lung cancer incidence (Furukawa et al. 2010, Radiat. Res. 174:72–82), with women's radiation
    ''' ERR higher than men's and a larger radiation ERR in the additive than in the multiplicative
    ''' form. All figures are only illustrative of their magnitude. No covariances are at hand, so
    ''' the covariance matrices hold the squared standard errors on the diagonal.
    ''' </summary>
    Public Function build(gender As Integer, smk As Integer, aa As Double) As List(Of Lung_model)()

        Dim m As Boolean = (gender = 1)
        Dim smoking = {7.0, 0.8, 1.5, 0.6}
        Dim errsmoking = {1.5, 0.1, 0.2, 0.1}
        Dim mult As Double = If(m, 0.25, 0.85)
        Dim add As Double = If(m, 0.5, 1.5)

        Dim multiplicative As New List(Of Lung_model) From {
            new_model(0.5, {mult, -0.3}.Concat(smoking).ToArray(), {0.4 * mult, 0.2}.Concat(errsmoking).ToArray(), AddressOf multiplicative_e),
            new_model(0.5, {mult, -1.5}.Concat(smoking).ToArray(), {0.4 * mult, 0.5}.Concat(errsmoking).ToArray(), AddressOf multiplicative_a)}
        Dim additive As New List(Of Lung_model) From {
            new_model(0.5, {add, -0.3}.Concat(smoking).ToArray(), {0.4 * add, 0.2}.Concat(errsmoking).ToArray(), AddressOf additive_e),
            new_model(0.5, {add, -1.5}.Concat(smoking).ToArray(), {0.4 * add, 0.5}.Concat(errsmoking).ToArray(), AddressOf additive_a)}

        Return {multiplicative, additive}

    End Function

End Module
