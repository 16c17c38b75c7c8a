Imports Xunit

Public Class C34ModelsTests

    ' arguments: attained age, age at exposure, dose (Gy), gender, smoker, cpd, years smoked, years since quitting
    Private Shared Function eval(m As C34_models.Lung_model, dose As Double, pe As Integer, cpd As Double) As Double()
        Return m.Function(70, 30, dose, 2, pe, cpd, 40, 5, m.Coefficients, 0.5, 0.5)
    End Function

    <Fact>
    Public Sub Build_gives_two_lists_of_two_candidates()
        For Each smk In {0, 1}
            Dim lists = C34_models.build(1, smk, 70)
            Assert.Equal(2, lists.Length)
            For Each l In lists
                Assert.Equal(2, l.Count)
                Assert.InRange(l(0).weight, 0.0, 1.0)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Radiation_term_is_zero_without_dose_and_rises_with_it()
        For Each l In C34_models.build(2, 1, 70)
            For Each m In l
                Assert.Equal(0.0, eval(m, 0, 1, 20)(0))
                Assert.True(eval(m, 0.5, 1, 20)(0) > 0)
                Assert.True(eval(m, 1, 1, 20)(0) > eval(m, 0.5, 1, 20)(0))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Smoking_ERR_is_zero_for_never_smokers_and_rises_with_cigarettes_per_day()
        Dim m = C34_models.build(2, 1, 70)(0)(0)
        Assert.Equal(0.0, eval(m, 1, 0, 20)(1))
        Assert.True(eval(m, 1, 1, 10)(1) > 0)
        Assert.True(eval(m, 1, 1, 30)(1) > eval(m, 1, 1, 10)(1))
        ' the model's own random numbers move the smoking history it reads
        Dim heavier = m.Function(70, 30, 1, 2, 1, 20, 40, 5, m.Coefficients, 0.9, 0.9)
        Assert.True(heavier(1) > eval(m, 1, 1, 20)(1))
    End Sub

    <Fact>
    Public Sub Multiplicative_and_additive_lists_combine_radiation_and_smoking_as_their_forms_say()
        Dim lists = C34_models.build(1, 1, 70)
        For k As Integer = 0 To 1
            Dim never = eval(lists(0)(k), 1, 0, 0)
            Dim mult = eval(lists(0)(k), 1, 1, 20)
            ' multiplicative: the radiation ERR of a never-smoker, whatever the smoking ERR
            Assert.Equal(never(0), mult(0) / (1 + mult(1)), 12)
            Dim addNever = eval(lists(1)(k), 1, 0, 0)
            Dim add = eval(lists(1)(k), 1, 1, 20)
            ' additive: the radiation excess stays, so its share shrinks by 1 + smoking ERR
            Assert.Equal(addNever(0), add(0), 12)
            Assert.True(add(0) / (1 + add(1)) < addNever(0))
        Next
    End Sub

End Class
