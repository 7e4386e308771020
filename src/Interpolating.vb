' Smooths a polyline or closed polygon into a denser point list by sampling uniform Catmull-Rom
' segments between consecutive input points. CatmullRomSpline picks four neighbouring knots per
' segment, wrapping around for polygons and adding invented end knots for open curves, and passes
' each set to PointOnCurve for every step of t. The output passes through every input point.
Imports System.Windows
Imports System.Windows.Media

Module Interpolating

    ''' <summary>
    ''' Evaluates the segment from p1 to p2 (t=0 gives p1, t=1 gives p2), with p0 and p3 only
    ''' shaping the tangents.
    ''' </summary>
    Private Function PointOnCurve(ByVal p0 As Point, ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal t As Double) As Point
        Dim p As New Point
        Dim Tt As Single = t * t
        Dim Ttt As Single = Tt * t
        p.X = 0.5 * (((2 * p1.X) + ((-p0.X + p2.X) * t) + ((2 * p0.X - 5 * p1.X + 4 * p2.X - p3.X) * Tt) + ((-p0.X + 3 * p1.X - 3 * p2.X + p3.X) * Ttt)))
        p.Y = 0.5 * (((2 * p1.Y) + ((-p0.Y + p2.Y) * t) + ((2 * p0.Y - 5 * p1.Y + 4 * p2.Y - p3.Y) * Tt) + ((-p0.Y + 3 * p1.Y - 3 * p2.Y + p3.Y) * Ttt)))
        Return p
    End Function

    Public Function CatmullRomSpline(ByVal Points As PointCollection, Optional ByVal InterpolationStep As Double = 0.1, Optional ByVal IsPolygon As Boolean = False) As PointCollection
        Dim InterpolatedPoints As New PointCollection
        ' Two or fewer points cannot form a four-knot segment, so the input collection itself is
        ' returned rather than a new one.
        If Points.Count <= 2 Then
            Return Points
        Else
            ' Segment i runs from Points(i) to the next point, with indices wrapping past the end
            ' to 0 and 1. For 3 points, segment 1 uses P0,P1,P2,P0.
            If IsPolygon Then
                For i As Integer = 0 To Points.Count - 1 Step 1
                    If i = 0 Then
                        'First Knot
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            InterpolatedPoints.Add(PointOnCurve(Points(Points.Count - 1), Points(i), Points(i + 1), Points(i + 2), t))
                        Next
                    ElseIf i = Points.Count - 1 Then
                        'Last Knot
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            InterpolatedPoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(0), Points(1), t))
                        Next
                    ElseIf i = Points.Count - 2 Then
                        'From last Knot to start
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            InterpolatedPoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(i + 1), Points(0), t))
                        Next
                    Else
                        For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                            InterpolatedPoints.Add(PointOnCurve(Points(i - 1), Points(i), Points(i + 1), Points(i + 2), t))
                        Next
                    End If
                Next
                ' Closes the loop by repeating the first point.
                InterpolatedPoints.Add(Points(0))
            Else
                Dim y As New List(Of Double)
                Dim x As New List(Of Double)
                ' The invented knot mirrors half of the first step, so P0=(0,0) and P1=(4,2) give
                ' (-2,-1).
                x.Add(Points(0).X - (Points(1).X - Points(0).X) / 2) 'Adding fictitious start knot
                y.Add(Points(0).Y - (Points(1).Y - Points(0).Y) / 2) 'Adding fictitious start knot
                For Each p As Point In Points
                    x.Add(p.X)
                    y.Add(p.Y)
                Next
                x.Add(Points(Points.Count - 1).X + (Points(Points.Count - 1).X - Points(Points.Count - 2).X) / 2) 'Adding fictitious end knot
                y.Add(Points(Points.Count - 1).Y + (Points(Points.Count - 1).Y - Points(Points.Count - 2).Y) / 2) 'Adding fictitious end knot

                Dim NewPoints As New List(Of Point)
                For i As Integer = 0 To y.Count - 1 Step 1
                    NewPoints.Add(New Point(x(i), y(i)))
                Next

                ' Every window of four knots yields one segment, from NewPoints(i-2) to
                ' NewPoints(i-1). That gives Count-1 segments in total.
                For i As Integer = 3 To NewPoints.Count - 1 Step 1
                    For t As Double = 0 To 1 - InterpolationStep Step InterpolationStep
                        InterpolatedPoints.Add(PointOnCurve(NewPoints(i - 3), NewPoints(i - 2), NewPoints(i - 1), NewPoints(i), t))
                    Next
                Next
                ' Adds the final point, which no segment's t range reaches.
                InterpolatedPoints.Add(Points(Points.Count - 1))
            End If
            Return InterpolatedPoints
        End If
    End Function

End Module
