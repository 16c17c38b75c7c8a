Module interpolate

    ''' <summary>
    ''' Integrates the natural cubic spline through (xtab, ftab) from a to b. Beyond the table the
    ''' curve continues as a straight line. Fewer than 3 points, or x values that are not strictly
    ''' increasing, print a message and return 0.
    ''' </summary>
    Public Function splintegral(ByVal xtab As Double(), ByVal ftab As Double(), ByVal a As Double, ByVal b As Double) As Double

        Dim n As Integer = xtab.Count
        Dim h As Double()
        Dim f As Double()
        Dim c As Double(,)
        ReDim h(n - 1),
        f(n - 1),
        c(2, n - 1)
        If n < 3 Then
            Console.WriteLine("CSPINT: x-vector must have at least 3 elements")
            Return 0
        End If

        For i As Integer = 0 To n - 2
            If xtab(i + 1) <= xtab(i) Then
                Console.WriteLine("CSPINT: x-vector must be monotonically increasing")
                Return 0
            End If
        Next

        ' Preparation for computation of coefficients
        Dim s As Double = 0
        For i As Integer = 0 To n - 2
            Dim t As Double = (ftab(i + 1) - ftab(i)) / (xtab(i + 1) - xtab(i))
            c(1, i) = t - s
            s = t
        Next

        ' Computation of coefficients
        Dim temp As Double = 0
        s = 0
        Dim rinte As Double = 0
        Dim k As Integer
        Dim l As Double = 0
        ' Zero curvature at both ends gives the natural spline boundary conditions.
        c(1, 0) = 0
        c(1, n - 1) = 0
        For j As Integer = 1 To n - 2
            c(1, j) = c(1, j) + s * c(1, j - 1)
            h(j) = 2 * (xtab(j - 1) - xtab(j + 1)) - s * temp
            temp = xtab(j + 1) - xtab(j)
            s = temp / h(j)
        Next
        For j As Integer = 1 To n - 2
            k = n - 1 - j
            c(1, k) = ((xtab(k + 1) - xtab(k)) * c(1, k + 1) - c(1, k)) / h(k)
        Next
        ' After this loop, segment k is ftab(k) + c(0,k)*t + c(1,k)*t^2 + c(2,k)*t^3, with t
        ' measured from xtab(k).
        For k = 0 To n - 2
            temp = xtab(k + 1) - xtab(k)
            s = c(1, k + 1) - c(1, k)
            c(2, k) = s / temp
            c(1, k) = 3 * c(1, k)
            c(0, k) = (ftab(k + 1) - ftab(k)) / temp - (c(1, k) + s) * temp
        Next

        ' Computation of the integrals at xtab[I+1]
        f(0) = 0
        Dim r As Double
        For k = 0 To n - 2
            temp = xtab(k + 1) - xtab(k)
            r = ((c(2, k) * 0.25 * temp + c(1, k) / 3) * temp + c(0, k) * 0.5) * temp + ftab(k)
            r *= temp
            f(k + 1) = f(k) + r
        Next

        ' Calculation of the integral Iba
        rinte = 0
        s = a
        l = 1
        ' The first pass subtracts the antiderivative at a (l = 1), and the second adds it at b (l
        ' = -1). The result is F(b) - F(a), so a > b gives a negative value.
        For m As Integer = 1 To 2
            If s <= xtab(0) Then
                ' Extrapolation to the left of xtab[0]
                r = ((s - xtab(0)) * c(0, 0) * 0.5 + ftab(0)) * (s - xtab(0))
                rinte -= l * r
            Else
                If s >= xtab(n - 1) Then
                    ' Extrapolation to the right of xtab[n-1]
                    r = (s - xtab(n - 1)) * (ftab(n - 1) + 0.5 * (c(0, n - 2) + (xtab(n - 1) - xtab(n - 2)) * c(1, n - 2)) * (s - xtab(n - 1)))
                    rinte -= l * (f(n - 1) + r)

                Else

                    ' Interpolation between xtab[0] and xtab[n-1]
                    For j As Integer = 0 To n - 2
                        If s <= xtab(j + 1) Then
                            s = s - xtab(j)
                            r = (((c(2, j) * 0.25 * s + c(1, j) / 3) * s + c(0, j) * 0.5) * s + ftab(j)) * s
                            rinte -= l * (f(j) + r)
                            Exit For
                        End If
                    Next
                End If

            End If
            ' Interval b
            l = -1
            s = b

        Next m

        Return rinte

    End Function

    ''' <summary>
    ''' Needs at least 2 points in ascending order. Below xa(0) it returns the line through the
    ''' origin and (xa(1), ya(1)). Above the last point the value is clamped to ya(n-1).
    ''' </summary>
    Public Function linear(ByVal xa As Double(), ByVal ya As Double(), ByVal x As Double) As Double

        Dim n As Integer = xa.Count
        ' check if x outside range
        Dim i, k As Integer
        If x < xa(0) Then
            Return x * ya(1) / xa(1)
        End If

        If x > xa(n - 1) Then
            x = xa(n - 1)
        End If

        ' k ends at the first point above x, or at n-1 when x equals the last point. In both cases
        ' k-1 and k bracket x.
        For i = 1 To n - 1

            k = i
            If x < xa(i) Then
                Exit For
            End If
        Next

        Return ya(k - 1) + (x - xa(k - 1)) * (ya(k) - ya(k - 1)) / (xa(k) - xa(k - 1))

    End Function

    ''' <summary>
    ''' Needs x strictly increasing, because equal neighbours divide by zero. The returned array
    ''' feeds splint together with the same x and y.
    ''' </summary>
    Public Function splcoeff(ByVal x As Double(), ByVal y As Double()) As Double()

        ' calculates the second derivatives of the tabulated function
        ' (x[0...n-1], y[0...n-1]) and writes them to (y2[0...n-1]). These
        ' values provide - together with the mentioned table - an
        ' interpolation function with guaranteed continuous first and
        ' second derivative.
        ' NOTE The lower and upper limit of the second derivative at x[0] and
        ' x[n-1] is explicitly set to 0.

        Dim n As Integer = x.Count
        Dim i, k As Integer
        Dim y2 As Double()
        ReDim y2(n - 1)
        Dim s As Double
        Dim p As Double
        Dim u As Double()
        ReDim u(n - 1)

        ' lower boundary condition
        y2(0) = 0.0
        u(0) = 0.0

        ' decomposition of the tridiagonal matrix and suppression of the left
        ' off-diagonal elements (M is symmetric). Calculation of the upper
        ' triangular matrix in the second derivative field and the righthand side
        ' in u.
        For i = 1 To n - 2
            s = (x(i) - x(i - 1)) / (x(i + 1) - x(i - 1))
            p = s * y2(i - 1) + 2.0
            y2(i) = (s - 1.0) / p
            u(i) = (6.0 * ((y(i + 1) - y(i)) / (x(i + 1) - x(i)) - (y(i) - y(i - 1)) / (x(i) - x(i - 1))) / (x(i + 1) - x(i - 1)) - s * u(i - 1)) / p
        Next i

        ' upper boundary conditions
        Dim qn As Double = 0.0
        Dim un As Double = 0.0
        ' With qn and un both 0, y2(n-1) becomes 0, which is the natural upper end.
        y2(n - 1) = (un - qn * u(n - 2)) / (qn * y2(n - 2) + 1.0)

        ' backsubstitution of the tridiagonal problem
        k = n - 2
        Do While k >= 0

            y2(k) = y2(k) * y2(k + 1) + u(k)
            k -= 1
        Loop

        Return y2
    End Function

    ''' <summary>
    ''' Outside the table this uses the same rules as linear: a line through the origin below xa(0),
    ''' and clamping above xa(n-1).
    ''' </summary>
    Public Function splint(ByVal y2a As Double(), ByVal xa As Double(), ByVal ya As Double(), ByVal x As Double) As Double

        ' calculates a cubically interpolated function value y for the given
        ' intermediate value x out of the two vectors of data ya and xa and
        ' their second derivative values in y2a. The n values are assumed as
        ' tabulated. The left and right interval limit is called khi and klo,
        ' the left and right difference dif_xlo and dif_xhi, the normalized
        ' intermediate value inter x.
        ' NOTE The points in xa must be distinct and in ascending order!
        Dim n As Integer = xa.Count
        Dim k, khi, klo As Integer
        Dim dif_xhi, dif_xlo, norm_dif_x, inter_x As Double

        ' check if x outside number range
        If x < xa(0) Then
            Return x * ya(1) / xa(1)
        End If

        If x > xa(n - 1) Then
            x = xa(n - 1)
        End If

        ' value out of range. replace by last value
        ' search the interval points bounding x with bisection: khi is the
        ' right index, klo the left index.
        klo = 0
        khi = n - 1
        While (khi - klo > 1)

            ' CInt rounds halves to even, but for khi - klo > 1 the result still lies strictly
            ' between klo and khi, so the bisection always narrows and stops.
            k = CInt((khi + klo) / 2.0)
            If xa(k) > x Then
                khi = k
            Else
                klo = k
            End If

        End While

        ' Calculate the second derivative interpolation
        dif_xhi = xa(khi) - xa(klo)
        ' khi and klo must be different !!
        If dif_xhi = 0 Then
            Console.WriteLine("bad xa input in splint2")
            Return 0

        End If

        ' normalize difference x-value
        dif_xlo = (xa(khi) - x) / dif_xhi
        norm_dif_x = (x - xa(klo)) / dif_xhi

        ' calculate the interpolation
        inter_x = dif_xlo * ya(klo) + norm_dif_x * ya(khi)
        inter_x += ((Math.Pow(dif_xlo, 3) - dif_xlo) * y2a(klo) + (Math.Pow(norm_dif_x, 3) - norm_dif_x) * y2a(khi)) * (dif_xhi * dif_xhi) / 6.0

        Return inter_x
    End Function

End Module
