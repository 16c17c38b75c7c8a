Imports Xunit

''' <summary>
''' The expected means, covariances and quantiles are worked out by hand. Fixed seeds keep the
''' tolerances from failing at random.
''' </summary>
Public Class SamplingTests

    ''' <summary>
    ''' The number of draws per check. The ± bounds in each test are wide enough for sampling error
    ''' at this count.
    ''' </summary>
    Private Const n As Integer = 20000

    <Fact>
    Public Sub Gaussianmv_draws_have_the_given_mean_and_covariance()
        Dim rnd As New Random(1)
        Dim mean = {1.0, -2.0, 0.5}
        Dim cov = New Double(,) {{4.0, 1.2, -0.6}, {1.2, 1.0, 0.3}, {-0.6, 0.3, 1.0}}
        ' Each draw is one three-element vector. The list is kept so that means and covariances
        ' come from the same draws.
        Dim draws = Enumerable.Range(0, n).Select(Function(i) sampling.gaussianmv(rnd, mean, cov)).ToList()
        Dim means = Enumerable.Range(0, 3).Select(Function(i) draws.Average(Function(d) d(i))).ToArray()
        For i As Integer = 0 To 2
            Assert.InRange(means(i), mean(i) - 0.05, mean(i) + 0.05)
            For j As Integer = 0 To 2
                ' The lambdas below capture these per-iteration copies, not the loop control
                ' variables.
                Dim a = i, b = j
                Dim cij = draws.Sum(Function(d) (d(a) - means(a)) * (d(b) - means(b))) / (n - 1)
                Assert.InRange(cij, cov(i, j) - 0.1, cov(i, j) + 0.1)
            Next
        Next
        ' a parameter without variance stays at its mean
        Assert.Equal({3.0}, sampling.gaussianmv(rnd, {3.0}, New Double(,) {{0.0}}))
    End Sub

    <Fact>
    Public Sub Lognormal_draws_fall_below_the_invlognorm_quantile_with_its_probability()
        ' The median of a lognormal is its scale, so p = 0.5 returns 100 whatever the spread.
        Assert.Equal(100.0, sampling.invlognorm(0.5, 100, 1.5), 9)
        ' the 97.5% point of the standard normal is 1.959964
        Assert.Equal(100 * 1.5 ^ 1.959964, sampling.invlognorm(0.975, 100, 1.5), 3)
        Dim rnd As New Random(2)
        ' Check 1.5 ^ 1.281552 above: invlognorm works as scale · spread^z. About 90% of lognormal
        ' draws should then lie below q.
        Dim q = sampling.invlognorm(0.9, 100, 1.5)
        Dim below = Enumerable.Range(0, n).Count(Function(i) sampling.lognormal(rnd, 100, 1.5) < q)
        Assert.InRange(below / n, 0.89, 0.91)
        Dim mean = Enumerable.Range(0, n).Average(Function(i) sampling.gaussian(rnd, 5, 2))
        Assert.InRange(mean, 4.95, 5.05)
    End Sub

    <Fact>
    Public Sub Triangle_draws_stay_in_bounds_with_the_triangle_mean()
        Dim rnd As New Random(3)
        ' The arguments are min 5, max 30 and mode 10. The mean is (5 + 30 + 10) / 3 = 15.
        Dim draws = Enumerable.Range(0, n).Select(Function(i) sampling.triangle(rnd, 5, 30, 10)).ToList()
        Assert.InRange(draws.Min(), 5.0, 30.0)
        Assert.InRange(draws.Max(), 5.0, 30.0)
        Assert.InRange(draws.Average(), 15 - 0.15, 15 + 0.15)
        ' the share below the mode is (mode - min)/(max - min) = 0.2
        Assert.InRange(draws.Where(Function(d) d < 10).Count() / n, 0.19, 0.21)
    End Sub

    <Fact>
    Public Sub Poisson_draws_are_counts_with_mean_and_variance_lambda()
        Dim rnd As New Random(4)
        Dim draws = Enumerable.Range(0, n).Select(Function(i) sampling.poisson(rnd, 80)).ToList()
        ' Every Poisson draw must be a whole number, even though it is returned as a Double.
        Assert.All(draws, Sub(d) Assert.Equal(Math.Floor(d), d))
        Dim mean = draws.Average()
        Assert.InRange(mean, 80 - 0.3, 80 + 0.3)
        ' For a Poisson distribution the variance equals lambda, so 80 ± 4.
        Assert.InRange(draws.Sum(Function(d) (d - mean) ^ 2) / (n - 1), 76.0, 84.0)
    End Sub

    <Fact>
    Public Sub Quantile_interpolates_between_neighbouring_sorted_values()
        Dim sorted = {1.0, 2.0, 4.0, 8.0, 16.0}
        Assert.Equal(1.0, sampling.quantile(sorted, 0))
        Assert.Equal(16.0, sampling.quantile(sorted, 1))
        ' Position 0.5 · 4 = 2 falls exactly on the third element, so there is no interpolation.
        Assert.Equal(4.0, sampling.quantile(sorted, 0.5))
        ' position 0.6 * 4 = 2.4 lies 0.4 of the way from 4 to 8
        Assert.Equal(5.6, sampling.quantile(sorted, 0.6), 12)
    End Sub

    ''' <summary>P(a, x) for a whole number a: 1 − exp(−x)·Σ_{k<a} x^k/k!.</summary>
    Private Shared Function gammp_whole(a As Integer, x As Double) As Double
        ' term is x^k/k!, built step by step by multiplying by x/k. For example, with a = 2 the
        ' sum is 1 + x.
        Dim term As Double = 1, sum As Double = 0
        For k As Integer = 0 To a - 1
            If k > 0 Then term *= x / k
            sum += term
        Next
        Return 1 - Math.Exp(-x) * sum
    End Function

    <Theory>
    <InlineData(1, 0.3)>
    <InlineData(1, 0.99)>
    <InlineData(2, 0.05)>
    <InlineData(30, 0.5)>
    <InlineData(30, 0.999)>
    Public Sub Inverse_gamma_inverts_the_incomplete_gamma_function(a As Integer, p As Double)
        ' inverse_gamma should return the x at which the regularized lower incomplete gamma of
        ' shape a reaches p.
        Dim x = IncGamma.inverse_gamma(a, p)
        Assert.Equal(p, gammp_whole(a, x), 7)
        ' Shape 1 is the exponential distribution, with P = 1 − e^−x. So x = −ln(1 − p), which is
        ' about 0.3567 for p = 0.3.
        If a = 1 Then Assert.Equal(-Math.Log(1 - p), x, 7)
    End Sub

    <Theory>
    <InlineData(0.1)>
    <InlineData(0.8)>
    Public Sub Inverse_gamma_for_a_below_one_matches_the_normal_distribution(p As Double)
        ' Z²/2 has a gamma distribution with shape 1/2 for a standard normal Z, so its p-quantile
        ' is z²/2 with z the (1 + p)/2 quantile of Z.
        Dim z = Math.Log(sampling.invlognorm((1 + p) / 2, 1, Math.E))
        Assert.Equal(z * z / 2, IncGamma.inverse_gamma(0.5, p), 6)
        Assert.Equal(0.0, IncGamma.inverse_gamma(0.5, 0))
    End Sub

End Class
