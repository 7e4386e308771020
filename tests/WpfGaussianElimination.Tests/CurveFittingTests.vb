Imports System.Windows
Imports Xunit

Public Class CurveFittingTests

    <Fact>
    Public Sub PolynomialFitSolvesTheNormalEquations()
        ' Least squares through (0,0), (1,1), (2,0), (3,1): y = 1/5 + x/5, residuals -0.2, 0.6,
        ' -0.6, 0.2, so sigma = Sqrt(0.8 / (4 - 2)).
        Dim sigma As Double
        Dim c = CurveFitting.PolynomialFit({New Point(0, 0), New Point(1, 1), New Point(2, 0), New Point(3, 1)}, 1, sigma)
        Assert.Equal("1/5", c(0, 0).ToString())
        Assert.Equal("1/5", c(1, 0).ToString())
        Assert.Equal(Math.Sqrt(0.4), sigma, 12)
    End Sub

    <Fact>
    Public Sub ParametricSplineSamplesWholeSegments()
        ' Three points on a line: every tangent is (1, 0), so the curve is the line itself, sampled
        ' at quarters of each chord.
        Dim r = CurveFitting.Spline({New Point(0, 0), New Point(1, 0), New Point(2, 0)}, 3)
        Assert.Equal({0, 0.25, 0.5, 0.75, 1, 1.25, 1.5, 1.75, 2}, r.Select(Function(p) Math.Round(p.X, 12)))
        Assert.All(r, Sub(p) Assert.Equal(0.0, p.Y, 12))
    End Sub

    <Fact>
    Public Sub NaturalSplineSamplesBetweenThePoints()
        ' Knots -0.5, 0, 1, 2, 2.5 (the two outer ones added by Splines) give second derivatives
        ' 1.2, -3.6, 1.2 at 0, 1 and 2, so the curve passes through 0.65 at x = 0.5 and x = 1.5.
        Dim r = CurveFitting.Splines({New Point(0, 0), New Point(1, 1), New Point(2, 0)}, 1)
        Assert.Equal({0, 0.5, 1, 1.5, 2}, r.Select(Function(p) p.X))
        Assert.Equal(0.0, r(0).Y)
        Assert.Equal(0.65, r(1).Y, 12)
        Assert.Equal(1.0, r(2).Y)
        Assert.Equal(0.65, r(3).Y, 12)
        Assert.Equal(0.0, r(4).Y)

        Dim ys = CurveFitting.Spline({-0.5, 0, 1, 2, 2.5}, {-0.5, 0, 1, 0, -0.5}, {0.5, 1.5})
        Assert.Equal(0.65, ys(0), 12)
        Assert.Equal(0.65, ys(1), 12)

        ' Without the added knots the ends are natural: second derivatives 0, -3, 0.
        Dim closed = CurveFitting.Splines({New Point(0, 0), New Point(1, 1), New Point(2, 0)}, 1, True)
        Assert.Equal(0.6875, closed(1).Y, 12)
        Assert.Equal(0.6875, closed(3).Y, 12)
    End Sub

End Class
