Imports Xunit

Public Class InterpolateTests

    Private ReadOnly x As Double() = {0.0, 1, 2, 3, 4, 5, 6, 7, 8}

    <Fact>
    Public Sub Spline_passes_through_the_knots_and_follows_the_curve_between_them()
        Dim y = x.Select(Function(v) Math.Sin(v / 2)).ToArray()
        Dim y2 = interpolate.splcoeff(x, y)
        For i As Integer = 0 To x.Length - 1
            Assert.Equal(y(i), interpolate.splint(y2, x, y, x(i)), 12)
        Next
        Assert.Equal(Math.Sin(1.75), interpolate.splint(y2, x, y, 3.5), 3)
        Assert.Equal(Math.Sin(2.25), interpolate.splint(y2, x, y, 4.5), 3)
    End Sub

    <Fact>
    Public Sub Below_the_first_point_a_line_through_the_origin_and_above_the_last_the_last_value()
        Dim xa = {2.0, 4, 6}
        Dim ya = {10.0, 30, 20}
        Dim y2 = interpolate.splcoeff(xa, ya)
        ' through (0, 0) and (xa(1), ya(1)): 1 * 30 / 4
        Assert.Equal(7.5, interpolate.linear(xa, ya, 1.0), 12)
        Assert.Equal(7.5, interpolate.splint(y2, xa, ya, 1.0), 12)
        Assert.Equal(20.0, interpolate.linear(xa, ya, 9.0), 12)
        Assert.Equal(20.0, interpolate.splint(y2, xa, ya, 9.0), 12)
        Assert.Equal(25.0, interpolate.linear(xa, ya, 5.0), 12)
        Assert.Equal(30.0, interpolate.linear(xa, ya, 4.0), 12)
    End Sub

    <Fact>
    Public Sub Splintegral_integrates_a_known_function_and_needs_three_points()
        ' The natural spline through a straight line is the line itself, and left of the table it
        ' goes on as that line.
        Dim f = x.Select(Function(v) 2 * v + 1).ToArray()
        ' integral of 2x + 1 is x^2 + x
        Assert.Equal(12.25 + 3.5 - 0.25 - 0.5, interpolate.splintegral(x, f, 0.5, 3.5), 9)
        Assert.Equal(12.25 + 3.5 - 1 + 1, interpolate.splintegral(x, f, -1.0, 3.5), 9)
        Assert.Equal(-(12.25 + 3.5 - 0.25 - 0.5), interpolate.splintegral(x, f, 3.5, 0.5), 9)
        ' and right of the table too: from 7 to 10
        Assert.Equal(110.0 - 56, interpolate.splintegral(x, f, 7, 10), 9)
        ' a smooth curve: integral of sin(x/2) from 0 to 8 is 2 - 2 cos 4
        Dim s = x.Select(Function(v) Math.Sin(v / 2)).ToArray()
        Assert.Equal(2 - 2 * Math.Cos(4), interpolate.splintegral(x, s, 0, 8), 2)
        ' beyond 8 it goes on with the value and slope of the spline at 8
        Dim y2 = interpolate.splcoeff(x, s)
        Dim slope = (s(8) - interpolate.splint(y2, x, s, 8 - 0.000001)) / 0.000001
        Assert.Equal(interpolate.splintegral(x, s, 0, 8) + s(8) + slope / 2, interpolate.splintegral(x, s, 0, 9), 5)
        Assert.Equal(0.0, interpolate.splintegral({0.0, 1}, {1.0, 3}, 0, 1))
    End Sub

End Class
