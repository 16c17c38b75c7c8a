''' <summary>
''' The regularized lower incomplete gamma function P(a, x) and its inverse in x, after the
''' algorithms of Numerical Recipes (3rd ed., ch. 6.2): a series below x = a + 1, a continued
''' fraction above it, and Halley's method for the inverse.
''' </summary>
Module IncGamma

    ''' <summary>ln Γ(x) for x > 0 by Lanczos' approximation (about 15 significant digits).</summary>
    Friend Function gammln(x As Double) As Double
        Dim cof = {57.156235665862923, -59.597960355475493, 14.136097974741746, -0.49191381609762019,
                   0.000033994649984811891, 0.000046523628927048578, -0.000098374475304879565, 0.00015808870322491249,
                   -0.00021026444172410488, 0.00021743961811521265, -0.00016431810653676389, 0.000084418223983852742,
                   -0.000026190838401581408, 0.0000036899182659531625}
        Dim tmp As Double = x + 5.2421875
        tmp = (x + 0.5) * Math.Log(tmp) - tmp
        Dim ser As Double = 0.99999999999999709
        Dim y As Double = x
        For Each c In cof
            y += 1
            ser += c / y
        Next
        Return tmp + Math.Log(2.5066282746310007 * ser / x)
    End Function

    ''' <summary>P(a, x) = γ(a, x)/Γ(a), rising from 0 at x = 0 to 1 as x grows.</summary>
    Private Function gammp(a As Double, x As Double) As Double
        If x <= 0 Then Return 0
        Dim gln As Double = gammln(a)
        If x < a + 1 Then
            ' series
            Dim ap As Double = a
            Dim del As Double = 1 / a
            Dim sum As Double = del
            Do
                ap += 1
                del *= x / ap
                sum += del
            Loop While Math.Abs(del) >= Math.Abs(sum) * 1.0E-15
            Return sum * Math.Exp(-x + a * Math.Log(x) - gln)
        End If
        ' continued fraction for Q(a, x) by the modified Lentz method
        Const fpmin As Double = 1.0E-300
        Dim b As Double = x + 1 - a
        Dim c As Double = 1 / fpmin
        Dim d As Double = 1 / b
        Dim h As Double = d
        Dim i As Integer = 1
        Do
            Dim an As Double = -i * (i - a)
            b += 2
            d = an * d + b
            If Math.Abs(d) < fpmin Then d = fpmin
            c = b + an / c
            If Math.Abs(c) < fpmin Then c = fpmin
            d = 1 / d
            Dim del As Double = d * c
            h *= del
            i += 1
            If Math.Abs(del - 1) < 1.0E-15 Then Exit Do
        Loop
        Return 1 - Math.Exp(-x + a * Math.Log(x) - gln) * h
    End Function

    ''' <summary>
    ''' The x at which P(a, x) = p: the p-quantile of a gamma distribution with shape a > 0 and scale
    ''' 1. For a = 1 it is -ln(1 − p). p ≤ 0 gives 0.
    ''' </summary>
    Public Function inverse_gamma(a As Double, p As Double) As Double
        Dim x, err, t, u, lna1, afac As Double
        Dim a1 As Double = a - 1
        Dim gln As Double = gammln(a)
        If p <= 0 Then Return 0
        If p >= 1 Then Return Math.Max(100, a + 100 * Math.Sqrt(a))
        ' starting guess
        If a > 1 Then
            lna1 = Math.Log(a1)
            afac = Math.Exp(a1 * (lna1 - 1) - gln)
            Dim pp As Double = If(p < 0.5, p, 1 - p)
            t = Math.Sqrt(-2 * Math.Log(pp))
            x = (2.30753 + t * 0.27061) / (1 + t * (0.99229 + t * 0.04481)) - t
            If p < 0.5 Then x = -x
            x = Math.Max(0.001, a * Math.Pow(1 - 1 / (9 * a) - x / (3 * Math.Sqrt(a)), 3))
        Else
            t = 1 - a * (0.253 + a * 0.12)
            If p < t Then x = Math.Pow(p / t, 1 / a) Else x = 1 - Math.Log(1 - (p - t) / (1 - t))
        End If
        ' Halley's method
        For j As Integer = 1 To 12
            If x <= 0 Then Return 0
            err = gammp(a, x) - p
            If a > 1 Then
                t = afac * Math.Exp(-(x - a1) + a1 * (Math.Log(x) - lna1))
            Else
                t = Math.Exp(-x + a1 * Math.Log(x) - gln)
            End If
            u = err / t
            t = u / (1 - 0.5 * Math.Min(1, u * ((a - 1) / x - 1)))
            x -= t
            If x <= 0 Then x = 0.5 * (x + t)
            If Math.Abs(t) < 1.0E-8 * x Then Exit For
        Next
        Return x
    End Function

End Module
