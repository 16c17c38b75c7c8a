Imports Xunit

Public Class CancerModelsTests

    <Theory>
    <InlineData(16, "LSS")>
    <InlineData(18, "LSS")>
    <InlineData(73, "LSS")>
    <InlineData(101, "LSS")>
    <InlineData(102, "LSS")>
    <InlineData(104, "LSS")>
    <InlineData(105, "LSS")>
    <InlineData(106, "LSS")>
    <InlineData(107, "LSS")>
    <InlineData(1031, "LSS")>
    <InlineData(1032, "LSS")>
    <InlineData(201, "LSS")>
    <InlineData(202, "LSS")>
    <InlineData(203, "LSS")>
    <InlineData(204, "LSS")>
    <InlineData(50, "non-LSS")>
    Public Sub Every_site_has_models_whose_excess_is_zero_without_dose_and_rises_with_it(cancod As Integer, kind As String)
        For gender As Integer = 1 To 2
            Dim mods = cancer_models.build(cancod, gender, kind)
            ' At least one model for each site and sex must carry weight, so a weighted
            ' combination of them is never empty.
            Assert.Contains(mods, Function(m) m.weight > 0)
            For Each m In mods
                Assert.Contains(m.type, {"ERR", "EAR"})
                ' The covariance matrix has one row for each coefficient in beta.
                Assert.Equal(m.beta.Length, m.covm.GetLength(0))
                ' fun takes the sex, attained age 60, age at exposure 25, the dose, the
                ' coefficients and the model type, and the test reads slots 0, 1 and 2 of its
                ' result.
                Dim none = m.fun(gender, 60, 25, 0, m.beta, m.type)
                Dim some = m.fun(gender, 60, 25, 1, m.beta, m.type)
                Assert.Equal(0.0, none(1))
                Assert.True(some(1) > 0, m.descr)
                ' Slot 2 is the excess over the baseline, so it must equal slot 1 divided by slot
                ' 0 for ERR and EAR models alike.
                Assert.Equal(some(1) / some(0), some(2), 12)
                ' the model's baseline is a rate per 1e5 person-years that does not depend on dose
                Assert.Equal(none(0), some(0))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Leukaemia_models_stand_at_the_indices_RunProZES_pairs()
        ' Builds the male LSS models for a code and lists their descriptions in order, so tests
        ' can check which model sits at which position.
        Dim names = Function(c As Integer) cancer_models.build(c, 1, "LSS").Select(Function(m) m.descr).ToList()
        Assert.Equal("L1-ERR-QDR", names(201)(0))
        Assert.Contains("L1-EAR-QDR", names(201))
        Assert.Equal({"L3-ERR-QDR", "L3-EAR-QDR"}, names(203).Take(2))
        Assert.Equal({"L4-ERR-t-QEXP", "L4-EAR-t-QEXP", "L4-ERR-e-QEXP", "L4-EAR-e-QEXP"}, names(204).Take(4))
    End Sub

    <Fact>
    Public Sub Unknown_codes_and_kinds_have_no_model()
        ' A code past the leukaemia codes, or an unknown kind, gives an empty list rather than an
        ' error.
        Assert.Empty(cancer_models.build(205, 1, "LSS"))
        Assert.Empty(cancer_models.build(16, 1, "unknown"))
    End Sub

    <Fact>
    Public Sub Solid_risk_falls_with_age_at_exposure_only_before_30()
        Dim m = cancer_models.build(16, 2, "LSS")(0)
        Dim at = Function(e As Double) m.fun(2, 70, e, 1, m.beta, m.type)(2)
        ' ERR at 70 after exposure at 30 is the risk per Gy, beta(2)
        Assert.Equal(m.beta(2), at(30), 12)
        Assert.Equal(at(30), at(45), 12)
        ' Exposure at 20, ten years before 30, scales the risk per Gy by exp(-beta(3)).
        Assert.Equal(m.beta(2) * Math.Exp(-m.beta(3)), at(20), 12)
    End Sub

End Class
