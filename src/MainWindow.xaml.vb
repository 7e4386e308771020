' Reads a 3x3 matrix and a 3-vector from text boxes, then either solves the linear system with
' FractionsMatrix.GaussElimination or shows the matrix determinant. It also collects points
' clicked on the canvas and joins them with a blue spline from Interpolating.CatmullRomSpline.
' Clicked points build up in the shared collection lst until the clear button replaces it. The
' window also holds its own Catmull-Rom routines: CatmullRomSpline samples segments through
' PointOnCurve, and SplineCalculation densifies a polyline with CurveFitting.Spline and
' CurveFitting.ShiftXY.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Class MainWindow
    ''' <summary>
    ''' Holds clicked canvas points in click order. Canvas_MouseDown appends to it, btnClear_Click
    ''' replaces it with an empty collection, and btnSpling_Click reads it as the spline's control
    ''' points.
    ''' </summary>
    Dim lst As New PointCollection
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Dim A As New FractionsMatrix(3, 3)
        Dim B As New FractionsMatrix(3, 1)
        Dim X As FractionsMatrix = Nothing
        ' CDbl converts using the current culture and throws if a box is empty or not numeric, so
        ' the solve stops before anything is written to the result boxes.
        A(0, 0) = CDbl(MAtrix1_1.Text)
        A(0, 1) = CDbl(MAtrix1_2.Text)
        A(0, 2) = CDbl(MAtrix1_3.Text)
        A(1, 0) = CDbl(MAtrix2_1.Text)
        A(1, 1) = CDbl(MAtrix2_2.Text)
        A(1, 2) = CDbl(MAtrix2_3.Text)
        A(2, 0) = CDbl(Matrix3_1.Text)
        A(2, 1) = CDbl(MAtrix3_2.Text)
        A(2, 2) = CDbl(Matrix3_3.Text)

        B(0, 0) = CDbl(Vector1.Text)
        B(1, 0) = CDbl(Vector2.Text)
        B(2, 0) = CDbl(Vector3.Text)

        ' A holds the coefficients and B is the single right-hand column; the result X is read
        ' back as a 3x1 column, one unknown per row.
        X = A.GaussElimination(B)

        Results1.Text = X(0, 0).ToString()
        Result2.Text = X(1, 0).ToString()
        Results3.Text = X(2, 0).ToString()

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Private Sub btnSpling_Click(sender As Object, e As RoutedEventArgs) Handles btnSpling.Click

        ' draw new spline


        Dim newSpline As New PointCollection
        ' The points are passed with step 0.1 and the closed-curve flag, so the spline is meant to
        ' wrap from the last clicked point back to the first.
        newSpline = Interpolating.CatmullRomSpline(lst, 0.1, True)

        ' Draws Count - 1 straight segments between consecutive samples. With fewer than two
        ' samples the loop body never runs and nothing is drawn.
        For i = 0 To newSpline.Count - 2
            Dim line As New Shapes.Line
            line.StrokeThickness = 2
            line.Stroke = Brushes.Blue
            line.X1 = newSpline(i).X
            line.Y1 = newSpline(i).Y
            line.X2 = newSpline(i + 1).X
            line.Y2 = newSpline(i + 1).Y
            cnv.Children.Add(line)
        Next

    End Sub
    ''' <summary>
    ''' Evaluates a uniform Catmull-Rom segment that runs from p1 at t = 0 to p2 at t = 1. The
    ''' tangent at p1 is (p2 - p0) / 2, so p0 and p3 only shape the bend. Tracing t = 1 through the
    ''' X formula, the p0, p1 and p3 terms cancel and it returns p2.X.
    ''' </summary>
    Function PointOnCurve(ByVal p0 As Point, ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal t As Double) As Point

        Dim retpoint As Point = New Point
        Dim _tSquare As Single = t * t
        Dim _tCube As Single = _tSquare * t

        retpoint.X = 0.5 * (2 * p1.X + (-p0.X + p2.X) * t + (2 * p0.X - 5 * p1.X + 4 * p2.X - p3.X) * _tSquare + (-p0.X + 3 * p1.X - 3 * p2.X + p3.X) * _tCube)
        retpoint.Y = 0.5 * (2 * p1.Y + (-p0.Y + p2.Y) * t + (2 * p0.Y - 5 * p1.Y + 4 * p2.Y - p3.Y) * _tSquare + (-p0.Y + 3 * p1.Y - 3 * p2.Y + p3.Y) * _tCube)

        Return retpoint
    End Function

    ''' <summary>
    ''' Samples the spline as a list of points. With two or fewer points it returns the input list
    ''' itself rather than a copy. In every loop, t starts at 0 and stays below 1, so each segment
    ''' omits its end point, and the next segment's t = 0 sample supplies it.
    ''' </summary>
    Function CatmullRomSpline(ByVal Points As List(Of Point), Optional ByVal InterpolationStep As Double = 0.1, Optional ByVal IsPolygon As Boolean = False) As List(Of Point)

        Dim SplinePoints As New List(Of Point)
        'Return if the points are insufficient
        If Points.Count <= 2 Then Return Points

        'Different vector approach for closed polygons 
        If IsPolygon Then
            'Calculate the spline each 3 points
            For i As Integer = 0 To Points.Count - 1
                ' Each i starts a segment from Points(i) to the next point, with indices wrapping
                ' at both ends. With 4 points the neighbour sets are (P3,P0,P1,P2), (P0,P1,P2,P3),
                ' (P1,P2,P3,P0) and (P2,P3,P0,P1), which closes the loop.
                Select Case i
                    Case 0
                        'First point of the polygon
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            SplinePoints.Add(PointOnCurve(Points(Points.Count - 1), Points(i), Points(i + 1), Points(i + 2), t))
                        Next
                    Case Points.Count - 1
                        'Last point of the polygon
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            SplinePoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(0), Points(1), t))
                        Next
                    Case Points.Count - 2
                        'Second last point of the polygon
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            SplinePoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(i + 1), Points(0), t))
                        Next
                    Case Else
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            SplinePoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(i + 1), Points(i + 2), t))
                        Next
                End Select
            Next
        Else
            ' The open curve has no neighbour before the first point or after the last, so a
            ' phantom point is mirrored half a step outward at each end. For example, P0 = (0,0)
            ' and P1 = (10,0) give the phantom (-5,0).
            Dim y As New List(Of Double)
            Dim x As New List(Of Double)

            'Always add 2 reference points
            x.Add(Points(0).X - (Points(1).X - Points(0).X) / 2)
            y.Add(Points(0).Y - (Points(1).Y - Points(0).Y) / 2)
            For Each Point As Point In Points
                x.Add(Point.X)
                y.Add(Point.Y)
            Next
            x.Add(Points(Points.Count - 1).X + (Points(Points.Count - 1).X - Points(Points.Count - 2).X) / 2)
            y.Add(Points(Points.Count - 1).Y + (Points(Points.Count - 1).Y - Points(Points.Count - 2).Y) / 2)
            Dim SplinePts As New List(Of Point)
            For i As Integer = 0 To y.Count - 1
                SplinePts.Add(New Point(x(i), y(i)))
            Next
            ' Each window of four consecutive extended points draws the segment between its middle
            ' two. An input of n points becomes n + 2 extended points, which gives n - 1 segments.
            For i As Integer = 3 To SplinePts.Count - 1
                For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                    SplinePoints.Add(PointOnCurve(SplinePts(i - 3), SplinePts(i - 2), SplinePts(i - 1), SplinePts(i), t))
                Next
            Next
            ' No segment reaches t = 1, so the final input point is appended here to end the curve
            ' exactly on it.
            SplinePoints.Add(Points(Points.Count - 1))
        End If
        'Return the points of the spline
        Return SplinePoints
    End Function
    ''' <summary>
    ''' Returns the input points with m points added strictly between each pair. Only stretches
    ''' where three consecutive points (for the last pair, the last three) rise strictly in X, or
    ''' failing that in Y, get interpolated; any other stretch adds no points between its ends.
    ''' </summary>
    Function SplineCalculation(ByVal p() As Point) As Point()
        ' The output list, built in input order. xv and yv hold the knot coordinates passed to
        ' CurveFitting.Spline, extended with one mirrored phantom point at each end.
        Dim _p As New List(Of Point)
        Dim xv As New List(Of Double)
        Dim yv As New List(Of Double)
        ' Arrays with fewer than 3 points are returned as the same array.
        If p.Length < 3 Then Return p
        ' Add two extra center point to ref Points Lists
        ' for sharp bends especially in polylines
        xv.Add(p(0).X - (p(1).X - p(0).X) / 2)
        yv.Add(p(0).Y - (p(1).Y - p(0).Y) / 2)
        For Each pt As Point In p
            xv.Add(pt.X)
            yv.Add(pt.Y)
        Next
        xv.Add(p(p.Length - 1).X + (p(p.Length - 1).X - p(p.Length - 2).X) / 2)
        yv.Add(p(p.Length - 1).Y + (p(p.Length - 1).Y - p(p.Length - 2).Y) / 2)

        ' Number of points to be interpolated between each pair of original points
        Dim m As Integer = 20

        ' Each later input point is added after the points interpolated before it.
        _p.Add(p(0))

        ' Interpolate between all original points
        For i As Integer = 0 To p.Length - 1
            If i <= p.Length - 2 Then
                ' Clamps the three-point window so it stays in range at the last pair. With 5
                ' points, i = 3 gives k = 2, so p(2), p(3) and p(4) are tested.
                Dim k As Integer = Math.Min(i, p.Length - 3)
                'Calculation and Shifting (every 3 point calculation) 
                If p(k).X < p(k + 1).X And p(k + 1).X < p(k + 2).X Then
                    For j As Integer = 1 To m
                        ' The X values are spaced evenly strictly inside the stretch: p(i).X +
                        ' (p(i+1).X - p(i).X) * j / 21. For example, 0 to 21 gives X = 1 through
                        ' 20. Y comes from CurveFitting.Spline over the knot arrays.
                        _p.Add(New Point((p(i + 1).X - p(i).X) * j / (m + 1) + p(i).X, CurveFitting.Spline(xv.ToArray, yv.ToArray, (p(i + 1).X - p(i).X) * j / (m + 1) + p(i).X)))
                    Next
                ElseIf p(k).Y < p(k + 1).Y And p(k + 1).Y < p(k + 2).Y Then
                    ' p is reassigned to the ShiftXY result and the knots are rebuilt from it. The
                    ' sampled points also pass through ShiftXY before they are added.
                    p = CurveFitting.ShiftXY(p)
                    xv.Clear()
                    yv.Clear()
                    xv.Add(p(0).X - (p(1).X - p(0).X) / 2)
                    yv.Add(p(0).Y - (p(1).Y - p(0).Y) / 2)
                    For Each pt As Point In p
                        xv.Add(pt.X)
                        yv.Add(pt.Y)
                    Next
                    xv.Add(p(p.Length - 1).X + (p(p.Length - 1).X - p(p.Length - 2).X) / 2)
                    yv.Add(p(p.Length - 1).Y + (p(p.Length - 1).Y - p(p.Length - 2).Y) / 2)

                    Dim ptList As New List(Of Point)
                    For j As Integer = 1 To m
                        ptList.Add(New Point((p(i + 1).X - p(i).X) * j / (m + 1) + p(i).X, CurveFitting.Spline(xv.ToArray, yv.ToArray, (p(i + 1).X - p(i).X) * j / (m + 1) + p(i).X)))
                    Next
                    ptList = CurveFitting.ShiftXY(ptList.ToArray).ToList
                    For Each pt As Point In ptList
                        _p.Add(pt)
                    Next
                    ' ShiftXY is applied to p again and the knots are rebuilt, so later stretches
                    ' and the p(i+1) appended below use this returned array.
                    p = CurveFitting.ShiftXY(p)
                    xv.Clear()
                    yv.Clear()
                    xv.Add(p(0).X - (p(1).X - p(0).X) / 2)
                    yv.Add(p(0).Y - (p(1).Y - p(0).Y) / 2)
                    For Each pt As Point In p
                        xv.Add(pt.X)
                        yv.Add(pt.Y)
                    Next
                    xv.Add(p(p.Length - 1).X + (p(p.Length - 1).X - p(p.Length - 2).X) / 2)
                    yv.Add(p(p.Length - 1).Y + (p(p.Length - 1).Y - p(p.Length - 2).Y) / 2)
                End If
                ' The stretch's end point follows its interpolated points. The guard above limits
                ' this loop to i up to Length - 2, so p(i + 1) stays in range.
                _p.Add(p(i + 1))
            End If
        Next
        Return _p.ToArray
    End Function

    Private Sub Canvas_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' The position is taken relative to cnv, the same canvas the spline is later drawn on.
        lst.Add(Input.Mouse.GetPosition(cnv))

        Dim e1 As New Shapes.Ellipse
        e1.Height = 10
        e1.Width = 10
        e1.Fill = Brushes.Red
        e1.Stroke = Brushes.Black
        ' The ellipse is offset by half its height and width, so the 10x10 marker is centred on
        ' the click.
        Canvas.SetTop(e1, Input.Mouse.GetPosition(cnv).Y - e1.Height / 2)
        Canvas.SetLeft(e1, Input.Mouse.GetPosition(cnv).X - e1.Width / 2)
        cnv.Children.Add(e1)

    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        ' Replacing the collection empties the control points. Clearing the canvas removes both
        ' the markers and any drawn spline lines.
        lst = New PointCollection
        cnv.Children.Clear()
    End Sub

    Private Sub btnDet_Click(sender As Object, e As RoutedEventArgs) Handles btnDet.Click
        Dim A As New FractionsMatrix(3, 3)

        A(0, 0) = CDbl(MAtrix1_1.Text)
        A(0, 1) = CDbl(MAtrix1_2.Text)
        A(0, 2) = CDbl(MAtrix1_3.Text)
        A(1, 0) = CDbl(MAtrix2_1.Text)
        A(1, 1) = CDbl(MAtrix2_2.Text)
        A(1, 2) = CDbl(MAtrix2_3.Text)
        A(2, 0) = CDbl(Matrix3_1.Text)
        A(2, 1) = CDbl(MAtrix3_2.Text)
        A(2, 2) = CDbl(Matrix3_3.Text)

        ' Reuses the same nine text boxes as the solver. CStr formats whatever value Det returns.
        MessageBox.Show(CStr(A.Det))
    End Sub
End Class
