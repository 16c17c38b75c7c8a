Imports Xunit

Public Class CheckDoseParamsTests

    <Theory>
    <InlineData("U", 5.0, 1.0, 0.0, "Fehler 101")>
    <InlineData("U", -1.0, 5.0, 0.0, "Fehler 102")>
    <InlineData("U", 0.0, 100.0, 0.0, "OK")>
    <InlineData("T", 5.0, 5.0, 10.0, "Fehler 201")>
    <InlineData("T", -1.0, 2.0, 5.0, "Fehler 202")>
    <InlineData("T", 0.0, 6.0, 5.0, "Fehler 203")>
    <InlineData("T", 0.0, 2.0, 5.0, "OK")>
    <InlineData("N", 100.0, -1.0, 0.0, "Fehler 301")>
    <InlineData("N", 100.0, 0.0, 0.0, "OK")>
    <InlineData("LN", -1.0, 1.5, 0.0, "Fehler 401")>
    <InlineData("LN", 100.0, 0.5, 0.0, "Fehler 402")>
    <InlineData("LN", 100.0, 1.5, 0.0, "OK")>
    Public Sub ValidateDose_returns_the_first_failing_check(type As String, p1 As Double, p2 As Double, p3 As Double, expected As String)
        ' The hundreds digit of each error code follows the type (U 1, T 2, N 3, LN 4) and the
        ' last digit the check that failed. Each row trips only one check, so a change in check
        ' order shows up here.
        Assert.Equal(expected, check_dose_params.ValidateDose(type, {p1, p2, p3}))
    End Sub

End Class
