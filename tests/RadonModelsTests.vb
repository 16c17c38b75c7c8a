Imports Xunit

Public Class RadonModelsTests

    <Fact>
    Public Sub Wismut_gives_concentration_exposition_and_equilibrium_factor()
        Dim model = C34_radon_models.build_wismut()(0)
        Dim b = model.Coefficients
        ' at age 70 the squared age term acts, ln(70/60) > 0, and the age-70 term vanishes
        Dim conc = Math.Exp(b(0) + b(1) * (1980 - 1973) + b(3) * Math.Log(70 / 60.0) ^ 2)
        Dim r = model.Function(70, 1980, 10, b)
        Assert.Equal(conc * 100000.0, r(0), 9)
        Assert.Equal(conc * b(4) * 10 * 100000.0, r(1), 9)
        Assert.Equal(0.1297, r(2), 12)
        ' up to age 60 the squared term is zero
        Dim young = model.Function(50, 1973, 1, b)
        Assert.Equal(Math.Exp(b(0) + b(2) * Math.Log(50 / 70.0)) * 100000.0, young(0), 9)
    End Sub

    <Fact>
    Public Sub Darby_fills_only_the_third_slot()
        Dim model = C34_radon_models.build_darby()(0)
        Dim r = model.Function(70, 2000, 200, model.Coefficients)
        Assert.True(Double.IsNaN(r(0)) And Double.IsNaN(r(1)))
        Assert.Equal(0.0016 / 157788.0 * 200, r(2), 15)
    End Sub

End Class
