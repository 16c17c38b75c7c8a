''' <summary>
''' Random draws and quantiles for the Monte Carlo in ProZES.RunProZES. Every draw takes the run's
''' own Random, so a run with the same seed repeats.
''' </summary>
Module sampling

    ''' <summary>
    ''' Standard normal deviate by the Box-Muller transform. 1 - NextDouble lies in (0, 1], so the
    ''' logarithm stays finite.
    ''' </summary>
    Private Function standard_normal(rnd As Random) As Double
        Dim u1 As Double = 1.0 - rnd.NextDouble()
        Dim u2 As Double = rnd.NextDouble()
        Return Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Cos(2.0 * Math.PI * u2)
    End Function

    Public Function gaussian(rnd As Random, mean As Double, sd As Double) As Double
        Return mean + sd * standard_normal(rnd)
    End Function

    ''' <summary>
    ''' Log-normal draw with the given median and geometric standard deviation (gsd ≥ 1), e.g.
    ''' median 100 and gsd 1.5 give 100·1.5^z for a standard normal z.
    ''' </summary>
    Public Function lognormal(rnd As Random, median As Double, gsd As Double) As Double
        Return median * Math.Exp(Math.Log(gsd) * standard_normal(rnd))
    End Function

    ''' <summary>
    ''' Triangular draw between min and max with its peak at mode, by inverting the distribution
    ''' function. Its mean is (min + max + mode)/3.
    ''' </summary>
    Public Function triangle(rnd As Random, min As Double, max As Double, mode As Double) As Double
        Dim u As Double = rnd.NextDouble()
        Dim width As Double = max - min
        If u * width < mode - min Then
            Return min + Math.Sqrt(u * width * (mode - min))
        End If
        Return max - Math.Sqrt((1.0 - u) * width * (max - mode))
    End Function

    ''' <summary>
    ''' Multivariate normal draw mean + L·z, where L is the Cholesky factor of cov (cov = L·Lᵀ) and z
    ''' is a vector of standard normal deviates. A parameter whose remaining variance is zero (a
    ''' fixed coefficient) gets a zero column of L and stays at its mean.
    ''' </summary>
    Public Function gaussianmv(rnd As Random, mean As Double(), cov As Double(,)) As Double()
        Dim n As Integer = mean.Length
        Dim L(n - 1, n - 1) As Double
        For j As Integer = 0 To n - 1
            Dim d As Double = cov(j, j)
            For k As Integer = 0 To j - 1
                d -= L(j, k) * L(j, k)
            Next
            L(j, j) = If(d > 0, Math.Sqrt(d), 0.0)
            For i As Integer = j + 1 To n - 1
                Dim s As Double = cov(i, j)
                For k As Integer = 0 To j - 1
                    s -= L(i, k) * L(j, k)
                Next
                L(i, j) = If(L(j, j) > 0, s / L(j, j), 0.0)
            Next
        Next
        Dim z(n - 1) As Double
        For i As Integer = 0 To n - 1
            z(i) = standard_normal(rnd)
        Next
        Dim x(n - 1) As Double
        For i As Integer = 0 To n - 1
            x(i) = mean(i)
            For k As Integer = 0 To i
                x(i) += L(i, k) * z(k)
            Next
        Next
        Return x
    End Function

    ''' <summary>
    ''' Poisson count with mean lambda by transformed rejection (Hörmann's PTRS, 1993), which is exact
    ''' and takes a few uniforms whatever lambda is; it needs lambda ≥ 10, and RunProZES calls it
    ''' above 50.
    ''' </summary>
    Public Function poisson(rnd As Random, lambda As Double) As Double
        Dim slam As Double = Math.Sqrt(lambda)
        Dim loglam As Double = Math.Log(lambda)
        Dim b As Double = 0.931 + 2.53 * slam
        Dim a As Double = -0.059 + 0.02483 * b
        Dim invalpha As Double = 1.1239 + 1.1328 / (b - 3.4)
        Dim vr As Double = 0.9277 - 3.6224 / (b - 2)
        Do
            Dim u As Double = rnd.NextDouble() - 0.5
            Dim v As Double = rnd.NextDouble()
            Dim us As Double = 0.5 - Math.Abs(u)
            Dim k As Double = Math.Floor((2 * a / us + b) * u + lambda + 0.43)
            If us >= 0.07 AndAlso v <= vr Then Return k
            If k < 0 OrElse (us < 0.013 AndAlso v > us) Then Continue Do
            If Math.Log(v) + Math.Log(invalpha) - Math.Log(a / (us * us) + b) <= -lambda + k * loglam - IncGamma.gammln(k + 1) Then Return k
        Loop
    End Function

    ''' <summary>
    ''' Inverse of the standard normal distribution function, by Acklam's rational approximation
    ''' (relative error below 1.2e-9). p = 0 and p = 1 give minus and plus infinity.
    ''' </summary>
    Private Function inverse_normal(p As Double) As Double
        Dim a = {-39.69683028665376, 220.9460984245205, -275.9285104469687, 138.357751867269, -30.66479806614716, 2.506628277459239}
        Dim b = {-54.47609879822406, 161.5858368580409, -155.6989798598866, 66.80131188771972, -13.28068155288572}
        Dim c = {-0.007784894002430293, -0.3223964580411365, -2.400758277161838, -2.549732539343734, 4.374664141464968, 2.938163982698783}
        Dim d = {0.007784695709041462, 0.3224671290700398, 2.445134137142996, 3.754408661907416}
        Const plow As Double = 0.02425
        If p <= 0 Then Return Double.NegativeInfinity
        If p >= 1 Then Return Double.PositiveInfinity
        If p < plow OrElse p > 1 - plow Then
            Dim q As Double = Math.Sqrt(-2 * Math.Log(Math.Min(p, 1 - p)))
            Dim x As Double = (((((c(0) * q + c(1)) * q + c(2)) * q + c(3)) * q + c(4)) * q + c(5)) /
                              ((((d(0) * q + d(1)) * q + d(2)) * q + d(3)) * q + 1)
            Return If(p < plow, x, -x)
        End If
        Dim r As Double = p - 0.5
        Dim s As Double = r * r
        Return (((((a(0) * s + a(1)) * s + a(2)) * s + a(3)) * s + a(4)) * s + a(5)) * r /
               (((((b(0) * s + b(1)) * s + b(2)) * s + b(3)) * s + b(4)) * s + 1)
    End Function

    ''' <summary>
    ''' The p-quantile of the log-normal distribution with the given median and geometric standard
    ''' deviation: median·gsd^Φ⁻¹(p). p = 0.5 gives the median.
    ''' </summary>
    Public Function invlognorm(p As Double, median As Double, gsd As Double) As Double
        Return median * Math.Exp(Math.Log(gsd) * inverse_normal(p))
    End Function

    ''' <summary>
    ''' The q-quantile (0 ≤ q ≤ 1) of an ascending-sorted sample, interpolated linearly between the
    ''' two neighbouring values at position q·(n − 1): q = 0 gives the smallest, q = 1 the largest.
    ''' </summary>
    Public Function quantile(sorted As Double(), q As Double) As Double
        Dim h As Double = (sorted.Length - 1) * q
        Dim lo As Integer = CInt(Math.Floor(h))
        Dim hi As Integer = Math.Min(lo + 1, sorted.Length - 1)
        Return sorted(lo) + (h - lo) * (sorted(hi) - sorted(lo))
    End Function

End Module
