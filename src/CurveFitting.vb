''' <summary>
''' Fits curves to arrays of WPF points in three independent ways. PolynomialFit builds the
''' least-squares normal equations from Fraction sums, solves them through FractionsMatrix, and
''' returns the residual standard deviation through the ByRef Sigma. The first Spline overload
''' treats X and Y as functions of chord length, solves one system for the tangent at every point,
''' and samples a cubic Hermite segment between each pair. Splines samples a natural cubic spline of
''' Y over X. Each of its samples calls the scalar Spline, which calls SecondDerivatives and then
''' Tridiagonal again.
''' </summary>
Module CurveFitting

#Region "Polynomial Curve Fitting"

    Public Function PolynomialFit(ByVal Points() As System.Windows.Point, ByVal PolynomialDegree As Integer, ByRef Sigma As Double) As FractionsMatrix
        ' From here on PolynomialDegree counts coefficients, not the degree: degree 2 gives
        ' unknowns c0 to c2 and a 3x3 system.
        PolynomialDegree = PolynomialDegree + 1
        Dim A As New FractionsMatrix(PolynomialDegree, PolynomialDegree)
        Dim B As New FractionsMatrix(PolynomialDegree, 1)
        Dim numberOfPoints As Integer = Points.Length
        For i As Integer = 0 To PolynomialDegree - 1
            B(i, 0) = 0

            For j As Integer = 0 To numberOfPoints - 1
                ' B(i) is the sum of x^i*y over all points, which is the right side of the normal
                ' equation for coefficient i.
                B(i, 0) += (New Fraction(Points(j).X)) ^ i * (New Fraction(Points(j).Y))
            Next
        Next

        For i As Integer = 0 To PolynomialDegree - 1
            For j As Integer = 0 To PolynomialDegree - 1
                A(i, j) = 0

                For k As Integer = 0 To numberOfPoints - 1
                    ' A(i,j) is the sum of x^(i+j), so A is symmetric; for points at x=1 and x=2
                    ' with degree 1, A is [[2,3],[3,5]].
                    A(i, j) += New Fraction(Points(k).X) ^ (i + j)
                Next
            Next
        Next

        Dim C As FractionsMatrix
        ' C is a single column, and C(j,0) is the coefficient of x^j.
        C = A.GaussElimination(B)

        Dim Sum As Double = 0
        Dim X As Double
        For i As Integer = 0 To numberOfPoints - 1
            X = 0
            For j As Integer = 0 To PolynomialDegree - 1
                X += C(j, 0).todouble * (Math.Pow(Points(i).X, j))
            Next
            Sum += (Points(i).Y - X) * (Points(i).Y - X)
        Next

        ' The residual sum of squares is divided by points minus coefficients, so 5 points with
        ' degree 2 divide by 2. With as many points as coefficients the divisor is zero, and
        ' Double division then yields NaN or infinity rather than throwing.
        Sigma = Math.Sqrt(Sum / (numberOfPoints - PolynomialDegree))
        Return C
    End Function

#End Region

#Region "Spline"

    Public Function Spline(ByVal Points() As System.Windows.Point, ByVal NumberOfSplinePerLineSegment As Integer) As System.Windows.Point()
        Dim L As New List(Of Fraction)
        ' L(i) is the straight distance from Points(i) to Points(i+1), so L has one entry fewer
        ' than Points. At least two points are required, because row 0 reads Points(1).
        L = GetDistanceList(Points)
        Dim RHS As New FractionsMatrix(Points.Length, 2)
        Dim LHS As New FractionsMatrix(Points.Length, Points.Length)
        For i As Integer = 0 To Points.Length - 1
            If (i = 0) Then
                ' Row 0 fixes a zero second derivative at the start: D0 + D1/2 = 3(P1-P0)/(2*L0).
                ' RHS columns 0 and 1 carry X and Y, so both coordinates share one solve.
                RHS(i, 0) = ((New Fraction(3, 2)) / (L(i))) * New Fraction(Points(i + 1).X - Points(i).X)
                RHS(i, 1) = ((New Fraction(3, 2)) / L(i)) * New Fraction(Points(i + 1).Y - Points(i).Y)
            ElseIf (i = Points.Length - 1) Then
                ' The last row, 2*D(n-2) + 4*D(n-1) = 6(P(n-1)-P(n-2))/L, is the same natural end
                ' condition with its coefficients doubled.
                RHS(i, 0) = ((New Fraction(6) / L(i - 1))) * New Fraction(Points(i).X - Points(i - 1).X)
                RHS(i, 1) = ((New Fraction(6) / L(i - 1))) * New Fraction(Points(i).Y - Points(i - 1).Y)
            Else
                ' Interior rows make the second derivative match on both sides of Points(i) under
                ' chord-length parameters. Their left side is L(i)*D(i-1) + 2(L(i-1)+L(i))*D(i) +
                ' L(i-1)*D(i+1).
                RHS(i, 0) = ((New Fraction(3)) / (L(i - 1) * L(i))) * (L(i - 1) ^ 2 * New Fraction(Points(i + 1).X - Points(i).X) + (L(i) ^ 2) * New Fraction(Points(i).X - Points(i - 1).X))
                RHS(i, 1) = ((New Fraction(3)) / (L(i - 1) * L(i))) * (L(i - 1) ^ 2 * New Fraction(Points(i + 1).Y - Points(i).Y) + (L(i) ^ 2) * New Fraction(Points(i).Y - Points(i - 1).Y))
            End If
        Next
        For i As Integer = 0 To Points.Length - 1
            If (i = 0) Then
                LHS(0, 0) = 1
                LHS(0, 1) = 0.5
            ElseIf (i = Points.Length - 1) Then
                LHS(Points.Length - 1, Points.Length - 2) = 2
                LHS(Points.Length - 1, Points.Length - 1) = 4
            Else
                LHS(i, i - 1) = L(i)
                LHS(i, i) = New Fraction(2) * (L(i - 1) + L(i))
                LHS(i, i + 1) = L(i - 1)
            End If
        Next

        Dim Der As FractionsMatrix
        ' Der(i,0) and Der(i,1) are the X and Y tangents at Points(i), taken with respect to chord
        ' length.
        Der = LHS.Inverse * RHS
        Dim PointsL As New List(Of System.Windows.Point)
        For i As Integer = 0 To Points.Length - 2
            Dim P1, P2, C1, C2 As New System.Windows.Point
            P1 = Points(i)
            ' P2 holds a tangent, not a point; it is the linear coefficient of the segment cubic.
            P2.X = Der(i, 0).todouble
            P2.Y = Der(i, 1).todouble
            Dim f As New Fraction
            ' C1 and C2 are the quadratic and cubic coefficients. They make P1 + P2*t + C1*t^2 +
            ' C2*t^3 reach Points(i+1) with tangent Der(i+1) at t = L(i).
            f = (New Fraction(3 * (Points(i + 1).X - Points(i).X)) / L(i) ^ 2) - (New Fraction(2) * (Der(i, 0) / L(i))) - (Der(i + 1, 0) / L(i))
            C1.X = f.ToDouble
            f = (New Fraction(3 * (Points(i + 1).Y - Points(i).Y)) / L(i) ^ 2) - (New Fraction(2) * (Der(i, 1) / L(i))) - (Der(i + 1, 1) / L(i))
            C1.Y = f.ToDouble
            f = ((New Fraction(2) * (New Fraction(Points(i).X - Points(i + 1).X))) / (L(i) ^ 3)) + ((Der(i, 0)) / (L(i) ^ 2)) + ((Der(i + 1, 0)) / (L(i) ^ 2))
            C2.X = f.ToDouble
            f = ((New Fraction(2) * (New Fraction(Points(i).Y - Points(i + 1).Y))) / (L(i) ^ 3)) + ((Der(i, 1)) / (L(i) ^ 2)) + ((Der(i + 1, 1)) / (L(i) ^ 2))
            C2.Y = f.ToDouble
            ' Each segment emits N+1 samples but never its own end point. After the final append,
            ' n points therefore give (n-1)(N+1)+1 results; 3 points with N=3 give 9.
            For j As Integer = 0 To NumberOfSplinePerLineSegment
                ' t runs from 0 to N/(N+1) of L, and t=0 reproduces Points(i). For example,
                ' N=3 gives 0, L/4, L/2 and 3L/4.
                Dim t As New Fraction(j, NumberOfSplinePerLineSegment + 1)
                t *= (L(i))
                Dim XX As Double
                XX = (P1.X + (P2.X * t.ToDouble)) + (C1.X * (t ^ 2).todouble) + (C2.X * (t ^ 3).todouble)
                Dim YY As Double
                YY = (P1.Y + (P2.Y * t.ToDouble)) + (C1.Y * (t ^ 2).todouble) + (C2.Y * (t ^ 3).todouble)
                PointsL.Add(New System.Windows.Point(XX, YY))
            Next
        Next
        ' The end of the last segment is appended as the original point, not evaluated from the
        ' cubic.
        PointsL.Add(Points(Points.Length - 1))

        Return PointsL.ToArray
    End Function

    Private Function GetDistanceList(ByVal points() As System.Windows.Point) As List(Of Fraction)
        Dim distanceL As New List(Of Fraction)
        For i As Integer = 0 To points.Length - 2
            distanceL.Add(New Fraction(GetDistance(points(i), points(i + 1))))
        Next
        Return distanceL
    End Function

    Private Function GetDistance(ByVal p1 As System.Windows.Point, ByVal p2 As System.Windows.Point) As Double
        Dim X As Double = Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2))
        Return X
    End Function

#End Region

#Region "Spline 2"

    Public Function ShiftXY(ByVal Points() As System.Windows.Point) As System.Windows.Point()
        Dim l As New List(Of System.Windows.Point)
        For Each P As System.Windows.Point In Points
            ' Swaps X and Y of every point, so applying it twice restores the input.
            l.Add(New System.Windows.Point(P.Y, P.X))
        Next
        Return l.ToArray
    End Function

    Public Function Splines(ByVal p() As System.Windows.Point, ByVal n As Integer, Optional ByVal polygon As Boolean = False) As System.Windows.Point()
        Dim px As New List(Of Double)
        Dim py As New List(Of Double)
        Dim mx As New List(Of Double)
        Dim my As New List(Of Double)
        Dim r As New List(Of System.Windows.Point)

        ' The added points lie half a step beyond each end; for example p(0)=(0,0) and p(1)=(2,4)
        ' give (-1,-2). The natural zero second derivative then falls on them, not on the first
        ' and last real points.
        If (polygon = False) Then '簡易メソッドでは必要
            px.Add(p(0).X - (p(1).X - p(0).X) / 2)
            py.Add(p(0).Y - (p(1).Y - p(0).Y) / 2)
        End If

        For Each pp As System.Windows.Point In p
            px.Add(pp.X)
            py.Add(pp.Y)
        Next

        If (polygon = False) Then
            px.Add(p(p.Length - 1).X + (p(p.Length - 1).X - p(p.Length - 2).X) / 2)
            py.Add(p(p.Length - 1).Y + (p(p.Length - 1).Y - p(p.Length - 2).Y) / 2)
        End If

        ' The samples lie strictly between p(i).X and p(i+1).X at equal steps; with X values 0 and
        ' 4 and n=3 they fall at 1, 2 and 3.
        For i As Integer = 0 To p.Length - 2
            r.Add(p(i))
            For j As Integer = 1 To n
                ' If a sample X falls outside every rising interval of px, the scalar Spline
                ' leaves NaN as its Y.
                r.Add(New System.Windows.Point(((p(i + 1).X - p(i).X) * j) / (n + 1) + p(i).X, Spline(px.ToArray(), py.ToArray(), ((p(i + 1).X - p(i).X) * j) / (n + 1) + p(i).X)))
            Next
        Next
        ' The result holds (p.Length-1)(n+1)+1 points.
        r.Add(p(p.Length - 1))
        Return r.ToArray
    End Function

    '配列データのスプライン補間値を求める
    Public Function Spline(ByVal xarray() As Double, _
                           ByVal yarray() As Double, _
                           ByVal x() As Double) As Double()

        Dim ret((x.Length - 1)) As Double

        For i As Integer = 0 To x.Length - 1
            ret(i) = Spline(xarray, yarray, x(i))
        Next

        Return ret

    End Function


    '配列データのスプライン補間値を求める
    Public Function Spline(ByVal xarray() As Double, _
                           ByVal yarray() As Double, _
                           ByVal x As Double) As Double
        Dim A As Double                'x0-x
        Dim B As Double                ' x-x0
        Dim M2() As Double             '第2次微分係数
        Dim h() As Double            ' x0-x1
        Dim i As Integer
        Const NANValue As Double = Double.NaN   '無効な値

        ' NaN remains the result when x lies below xarray(0), at or beyond the last xarray value,
        ' or when only one point is given.
        Spline = NANValue

        i = xarray.Length              'i=NumOf_Ma


        '補間区間の幅を求める
        ReDim h((i - 1))
        ' M2 holds second derivatives only for the interior points xarray(1) to xarray(n-2), in
        ' entries 0 to n-3. With two points the solver returns Nothing, and M2 is never indexed.
        M2 = SecondDerivatives(xarray, yarray)

        For j As Integer = 1 To i - 1
            h(j) = xarray(j) - xarray(j - 1)
        Next

        '近傍が見つかるまでループ
        For j As Integer = 0 To i - 2           ' jは配列添字
            ' The search does not stop at a match; when xarray rises, exactly one interval
            ' matches.
            If (x >= xarray(j)) AndAlso (x < xarray(j + 1)) Then

                '補間点がxとx0の間にあるとき

                A = x - xarray(j)
                B = xarray(j + 1) - x
                ' M2 is shifted by one: M2(j-1) is the second derivative at xarray(j) and M2(j)
                ' the one at xarray(j+1). The end points have none, as the spline is natural
                ' there, so 0 stands in. h(j+1) is the width of the interval from xarray(j) to
                ' xarray(j+1).
                Dim M2Start As Double = If(j = 0, 0, M2((j - 1)))
                Dim M2End As Double = If(j = i - 2, 0, M2(j))
                ' At x = xarray(j) we have A = 0 and B = h, so the value reduces to M2Start*h^2/6
                ' + yarray(j) - M2Start*h^2/6, which equals yarray(j).
                Spline = M2Start * B * B * B / (6 * h(j + 1)) + _
                       M2End * A * A * A / (6 * h(j + 1)) + _
                       (yarray(j + 1) / h(j + 1) - M2End * h(j + 1) / 6) * A + _
                       (yarray(j) / h(j + 1) - M2Start * h(j + 1) / 6) * B

            End If
        Next

    End Function

    'スプライン補間法で使用する補完式の第2次微分係数を求める関数
    Private Function SecondDerivatives(ByVal xarray() As Double, _
                                      ByVal yarray() As Double) As Double()
        Dim lambda() As Double
        Dim mu() As Double
        Dim m() As Double
        Dim d() As Double
        Dim h() As Double
        Dim n As Integer
        n = xarray.Length

        '添字を一覧性の良いように調整
        ReDim lambda((n - 1))
        ReDim mu((n - 1))
        ReDim m((n - 1))
        ReDim h((n - 1))
        ReDim d((n - 1))

        '補間区間の幅hi
        '一階微分
        'i-1とiの間の一階微分値Δi
        For i As Integer = 1 To n - 1
            'x軸の刻み幅が異なる場合でも補間できる
            h(i) = xarray(i) - xarray(i - 1)
            ' d(i) is the slope of the chord from point i-1 to point i; h(0) and d(0) are left
            ' unset here.
            d(i) = (yarray(i) - yarray(i - 1)) / h(i)
        Next

        '連立方程式の読み替え
        'Eq.(21)

        For i As Integer = 1 To n - 2
            'x(i)-x(i-1)
            m(i - 1) = 2   'Eq.(21)
            ' Row i-1 stands for interior point i: mu*M(i-1) + 2*M(i) + lambda*M(i+1) = d. Here mu
            ' and lambda are the two neighbouring widths' shares of h(i)+h(i+1), and they sum to
            ' 1.
            lambda(i - 1) = h(i + 1) / (h(i) + h(i + 1))  'Eq.(24)
            mu(i - 1) = 1 - lambda(i - 1)
            ' Writing d(i-1) while reading d(i) and d(i+1) works because i rises, so each slope is
            ' read before its slot is overwritten.
            d(i - 1) = 6 * (d(i + 1) - d(i)) / (h(i) + h(i + 1))

        Next

        ' mu is the sub-diagonal, m the diagonal and lambda the super-diagonal. The end-point
        ' second derivatives are zero, which leaves n-2 unknowns.
        SecondDerivatives = Tridiagonal((n - 2), mu, m, lambda, d)
    End Function


    'ガウスの消去法
    Private Function Tridiagonal(ByVal n As Integer, _
                                 ByVal c1() As Double, _
                                 ByVal c2() As Double, _
                                 ByVal c3() As Double, _
                                 ByVal derivative() As Double) As Double()
        Const minimum As Double = 0.000000000001
        Dim i As Integer
        Dim zeroDiv As Boolean

        ' With rising x the first pivot is 2, and each later pivot is 2 minus a product of two
        ' shares below 1, divided by a pivot above 1, so pivots stay above 1. Only a system with
        ' no rows, where c2(0) is 0, trips this check.
        zeroDiv = (c2(0) < minimum)
        'はき出し法
        i = 1
        Do While (i < n) AndAlso Not zeroDiv
            ' Elimination overwrites c1, c2 and derivative in place, and the arrays are
            ' references, so the caller's arrays change too.
            c1(i) = c1(i) / c2((i - 1))
            c2(i) = c2(i) - c1(i) * c3((i - 1))
            zeroDiv = (c2(i) < minimum)
            derivative(i) = derivative(i) - c1(i) * derivative((i - 1))
            i += 1
        Loop

        '割り算できれば(ゼロでなければ)
        If Not zeroDiv Then
            '後退代入
            derivative((n - 1)) = derivative((n - 1)) / c2((n - 1))
            ' Back substitution runs from the last row upward, and each unknown uses the one just
            ' solved below it.
            For i = n - 2 To 0 Step -1
                derivative(i) = (derivative(i) - c3(i) * derivative((i + 1))) / c2(i)
            Next
            Return derivative
        Else
            ' Nothing is returned when any pivot falls below 1e-12.
            Return Nothing
        End If
    End Function



#End Region

End Module
