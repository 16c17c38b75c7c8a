''' <summary>
''' Defines radon exposure models: each RadonModel pairs a weight, a type label, coefficients with
''' standard errors and a covariance matrix, plus a delegate that maps a, y, d and a coefficient
''' array b to a three-element result. build_wismut and build_darby each return a one-model list
''' that wires fixed coefficients to the wismut or darby function. The b passed to a delegate must
''' hold at least as many entries as that function indexes: five for wismut, one for darby.
''' </summary>
Module C34_radon_models

    Public Class RadonModel
        Public Property weight() As Double
        Public Property type() As String
        Public Property Coefficients() As Double()
        Public Property errbeta() As Double()
        Public Property CovarianceMatrix As Double(,)
        Public Property [Function]() As radon_func_pointer

        ''' <summary>
        ''' Starts empty, with weight 0, no coefficients, a 1-by-0 covariance array and no delegate,
        ''' so Function must be assigned before it is invoked.
        ''' </summary>
        Public Sub New(t As String)
            weight = 0.0
            type = t
            Coefficients = {}
            errbeta = {}
            ReDim CovarianceMatrix(0 To 0, 0 To -1)
            [Function] = Nothing
        End Sub

    End Class

    '
    ' jede Funktion jedes Models berechnet Int. Konzentration (Bq h / m3), Exposition (J h m-3) und Equilibriumsfaktor (-)
    '
    Public Delegate Function radon_func_pointer(
        a As Double,
        y As Double,
        d As Double,
        b As Double()) As Double()

    Public Function wismut(a As Double, y As Double, d As Double, b As Double()) As Double()

        Dim exposition As Double = 0.0
        ' Clamped at zero, so the squared term only contributes when a exceeds 60; for a = 120, s3
        ' = ln 2 ≈ 0.693 and s3 squared ≈ 0.48.
        Dim s3 = Math.Max(0.0, Math.Log(a / 60.0))
        Dim conc As Double = Math.Exp(b(0) + b(1) * (y - 1973.0) + b(2) * Math.Log(a / 70.0) + b(3) * s3 * s3)
        exposition = conc * b(4) * d
        conc = conc * 100000.0
        exposition = exposition * 100000.0
        ' Both values were scaled by the same 100000, so this reduces to b(4) * d; with the wismut
        ' coefficients and d = 1 it is 0.01297.
        Dim equilibriumfactor As Double = exposition / conc

        Return {conc, exposition, equilibriumfactor}

    End Function

    Public Function darby(a As Double, y As Double, d As Double, b As Double()) As Double()

        ' Only the third element is computed; the first two are NaN, so callers reading index 0 or
        ' 1 get NaN.
        Dim exposition As Double = b(0) * d ' convert from total exposure to binned exposures

        Return {Double.NaN, Double.NaN, exposition}

    End Function

    Public Function build_wismut() As List(Of RadonModel)

        Dim mods As New List(Of RadonModel)

        Dim model1 = New RadonModel("ERR")
        With model1
            .weight = 1.0
            .Coefficients = {-4.635, -0.0251, 7.65, -15.57, 0.01297}
            ' The covariance diagonal matches these errors squared, e.g. 0.2352 squared ≈ 0.0553
            ' and 0.006552 squared ≈ 0.0000429.
            .errbeta = {0.2352, 0.006552, 0.4266, 4.669, 0.003311}
            'covariance matrix
            .CovarianceMatrix = {
                {0.055333, -0.0012662, 0.071473, -0.52778, -0.0001846},
                {-0.0012662, 0.0000429, -0.0010133, 0.0048597, -0.00000211},
                {0.071473, -0.0010133, 0.18198, -1.1808, -0.00015493},
                {-0.52778, 0.0048597, -1.1808, 21.801, 0.0021139},
                {-0.0001846, -0.00000211, -0.00015493, 0.0021139, 0.000011}}
            .[Function] = New radon_func_pointer(AddressOf wismut)
        End With
        mods.Add(model1)

        Return mods

    End Function

    Public Function build_darby() As List(Of RadonModel)

        Dim mods As New List(Of RadonModel)

        Dim model1 = New RadonModel("ERR")
        Dim time_factor As Double = 157788.0
        ' Both values are divided by time_factor, giving beta0 ≈ 1.014e-8 and errbeta0 ≈ 4.20e-9.
        Dim beta0 As Double = 0.0016 / time_factor
        Dim errbeta0 As Double = 0.0026 / (3.92 * time_factor)
        With model1
            .weight = 1.0
            .Coefficients = {beta0}
            ' The 1-by-1 covariance below is this standard error squared.
            .errbeta = {errbeta0}
            'covariance matrix
            .CovarianceMatrix = {{errbeta0 * errbeta0}}
            .[Function] = New radon_func_pointer(AddressOf darby)
        End With
        mods.Add(model1)

        Return mods

    End Function

End Module
