Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>mmath's plane geometry and the arc division it rests on.</summary>
Public Class GeometryTests
    Private Shared Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ''' <summary>Signed shoelace area (positive counter-clockwise).</summary>
    Private Shared Function Shoelace(c As Point3dCollection) As Double
        Return Enumerable.Range(0, c.Count).Sum(Function(i) c(i).X * c((i + 1) Mod c.Count).Y - c((i + 1) Mod c.Count).X * c(i).Y) / 2
    End Function

    ''' <summary>An L: the square 0..10 less its upper right quarter.</summary>
    Private Shared ReadOnly L As Point3dCollection = Pts(0, 0, 10, 0, 10, 5, 5, 5, 5, 10, 0, 10)

    <Theory>
    <InlineData(2, 8, True, False)>
    <InlineData(7, 2, True, False)>
    <InlineData(7, 7, False, False)>
    <InlineData(20, 2, False, False)>
    <InlineData(7.5, 5, False, True)>
    <InlineData(5, 5, False, True)>
    <InlineData(0, 3, False, True)>
    Public Sub PointInOnArea(x As Double, y As Double, inside As Boolean, onEdge As Boolean)
        If Not onEdge Then
            Assert.Equal(If(inside, 1, 0), mmath.PointInArea(P(x, y), L))
            Dim l2d As New Point2dCollection
            l2d.AddRange(L.Select(Function(q) New Point2d(q.X, q.Y)))
            Assert.Equal(inside, mmath.PointInArea(P(x, y), l2d))
        End If
        Assert.Equal(onEdge, mmath.PointOnArea(L, P(x, y)))
        Assert.Equal(inside OrElse onEdge, mmath.PointInOnArea(P(x, y), L))
    End Sub

    ''' <summary>Rings as GenIslands passes them (the start not repeated): every inner vertex counts.</summary>
    <Fact>
    Public Sub IsCompInArea()
        Assert.True(mmath.IsCompInArea(L, Pts(1, 1, 3, 1, 3, 3, 1, 3)))
        Assert.False(mmath.IsCompInArea(L, Pts(4, 4, 6, 4, 6, 6, 4, 6)))
        Assert.False(mmath.IsCompInArea(L, Pts(0, 1, 3, 1, 3, 3, 1, 3)))
        Assert.False(mmath.IsCompInArea(L, Pts(1, 1, 3, 1, 3, 3, 7, 7)))
    End Sub

    <Theory>
    <InlineData(1, 0, 0)>
    <InlineData(1, 1, 0.25)>
    <InlineData(0, 1, 0.5)>
    <InlineData(-1, 1, 0.75)>
    <InlineData(-1, 0, 1)>
    <InlineData(-1, -1, 1.25)>
    <InlineData(0, -1, 1.5)>
    <InlineData(1, -1, 1.75)>
    <InlineData(0, 0, 0)>
    Public Sub AngleFromXAxis(dx As Double, dy As Double, turnsOfPi As Double)
        Assert.Equal(turnsOfPi * Math.PI, mmath.AngleFromXAxis(P(3, 4), P(3 + dx, 4 + dy)), 9)
        Assert.Equal(turnsOfPi * Math.PI, mmath.AngleFromXAxis(New Point2d(3, 4), New Point2d(3 + dx, 4 + dy)), 9)
    End Sub

    <Fact>
    Public Sub LineGeometry()
        Dim v As Point3d
        Assert.Equal(4, mmath.NormalDist(P(0, 0), P(10, 0), P(3, 4), v), 9)
        Assert.Equal(P(3, 0), v)
        Assert.Equal(3, mmath.NormalDist(P(0, 0), P(0, 10), P(3, 4), v), 9)
        Assert.Equal(P(0, 4), v)
        Assert.Equal(-1, mmath.NormalDist(P(0, 0), P(10, 0), P(12, 4), v))
        Assert.True(mmath.PointOnLine(P(0, 0), P(10, 10), P(5, 5)))
        Assert.True(mmath.PointOnLine(P(0, 0), P(0, 10), P(0, 5)))
        Assert.False(mmath.PointOnLine(P(0, 0), P(10, 10), P(5, 6)))
        Assert.False(mmath.PointOnLine(P(0, 0), P(10, 10), P(11, 11)))
        Dim r As Point3d = mmath.RotateVector(P(1, 1), P(2, 1), Math.PI / 2)
        Assert.Equal(1, r.X, 9) : Assert.Equal(2, r.Y, 9)
        r = mmath.Polarpoint(P(1, 1), Math.PI, 2)
        Assert.Equal(-1, r.X, 9) : Assert.Equal(1, r.Y, 9)
        Assert.Equal(5, mmath.GetDist2d(New Point3d(0, 0, 7), P(3, 4)))
        Assert.Equal(P(2, 2), mmath.getMidPoint(New Dictionary(Of String, Point3d) From {{"a", P(0, 0)}, {"b", P(4, 0)}, {"c", P(2, 6)}}))
        Assert.True(mmath.CmpVal(1.005, 1))
        Assert.False(mmath.CmpVal(1.01, 1))
        Assert.True(mmath.CmpBE(5, 1, 5.005))
        Assert.False(mmath.CmpBE(1, 5, 0.98))
        Assert.True(mmath.CmpPoint(P(1, 1), P(1.005, 1.005)))
        Assert.False(mmath.CmpPoint(P(1, 1), P(1.01, 1)))
        Assert.Equal({1, 0, 3, 2}, {mmath.CountUp(0, 4), mmath.CountUp(3, 4), mmath.CountDown(0, 4), mmath.CountDown(3, 4)})
    End Sub

    ''' <summary>Segment (0,0)-(2,0) against a second segment, bounded or extended; NaN: none.</summary>
    <Theory>
    <InlineData(1, -1, 1, 1, False, False, 1)>
    <InlineData(2.005, -1, 2.005, 1, False, False, 2.005)>
    <InlineData(5, -1, 5, 1, True, False, 5)>
    <InlineData(5, -1, 5, 1, False, False, Double.NaN)>
    <InlineData(1, 1, 1, 2, False, False, Double.NaN)>
    <InlineData(1, 1, 1, 2, False, True, 1)>
    <InlineData(0, 1, 2, 1, True, True, Double.NaN)>
    Public Sub IntersectionVector(x1 As Double, y1 As Double, x2 As Double, y2 As Double, ext1 As Boolean, ext2 As Boolean, x As Double)
        Dim none As New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Assert.Equal(If(Double.IsNaN(x), none, P(x, 0)), mmath.IntersectionVector(P(0, 0), P(2, 0), P(x1, y1), P(x2, y2), ext1, ext2))
        ' The first line vertical: solved through Y.
        Assert.Equal(If(Double.IsNaN(x), none, P(0, x)), mmath.IntersectionVector(P(0, 0), P(0, 2), P(-y1, x1), P(-y2, x2), ext1, ext2))
    End Sub

    ''' <summary>The hole runs against the outline whichever way it is given: area 100 - 4.</summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub CombinePolys(holeClockwise As Boolean)
        Dim hole As Point3dCollection = If(holeClockwise, Pts(2, 2, 2, 4, 4, 4, 4, 2), Pts(2, 2, 4, 2, 4, 4, 2, 4))
        Dim first As Point3d = hole(1)
        Dim res As Point3dCollection = mmath.CombinePolys(Pts(0, 0, 10, 0, 10, 10, 0, 10), hole)
        Assert.Equal(10, res.Count)
        Assert.Equal(96, Shoelace(res), 9)
        Assert.Equal(first, hole(1))
        ' Its edges at the bridge vertex on both sides of +X (at 352.9° and 92.9°, the outline's at 0° and 90°).
        Dim straddling As Point3dCollection = If(holeClockwise, Pts(2, 2, 1.8, 6, 6, 6, 6, 1.5), Pts(2, 2, 6, 1.5, 6, 6, 1.8, 6))
        Assert.Equal(82.6, Shoelace(mmath.CombinePolys(Pts(0, 0, 10, 0, 10, 10, 0, 10), straddling)), 9)
        Dim outer As Point3dCollection = Pts(0, 0, 1, 0, 1, 1)
        Assert.Same(outer, mmath.CombinePolys(outer, New Point3dCollection))
    End Sub

    ''' <summary>A holds B, B holds C, D holds nothing: A less B and B less C, one level at a time.</summary>
    <Fact>
    Public Sub GenIslands()
        Dim db As New Database(True, True)
        Dim sq = Function(x0 As Double, x1 As Double) PL(True, x0, x0, 0, x1, x0, 0, x1, x1, 0, x0, x1, 0)
        Dim ents As Entity() = {sq(1, 7), sq(0, 10), sq(2, 3), sq(20, 22)}
        Add(db, "0", ents)
        Dim res As DBObjectCollection = mmath.GenIslands(New DBObjectCollection From {ents(0), ents(1), ents(2), ents(3)})
        Assert.Equal({64.0, 35.0}, res.Cast(Of Polyline).Select(Function(x) Math.Round(x.Area, 9)))
        Assert.All(res.Cast(Of Polyline), Sub(x) Assert.True(x.Closed))
        Dim room As Polyline = sq(0, 10), column As New Circle(New Point3d(5, 5, 0), 2)
        Add(db, "0", room, column)
        res = mmath.GenIslands(New DBObjectCollection From {room, column})
        Assert.Equal(100 - 4 * Math.PI, CType(res(0), Polyline).Area, 2)
    End Sub

    <Fact>
    Public Sub GetBoundingPoly()
        ' Without lines: the convex hull, counter-clockwise from the lowest point.
        Dim hull As Point3dCollection = mmath.GetBoundingPoly(New DBObjectCollection From {
            PL(True, 0, 0, 0, 2, 0, 0, 2, 2, 0, 0, 2, 0), PL(True, 5, 1, 0, 6, 1, 0, 6, 3, 0, 5, 3, 0), New Arc(P(0, 0), 50, 0, 1)})
        Assert.Equal(Pts(0, 0, 2, 0, 6, 1, 6, 3, 5, 3, 0, 2), hull)
        Assert.Equal(Pts(1, 0, 2, 1, 1, 2, 0, 1), mmath.GetBoundingPoly(New DBObjectCollection From {PL(True, 1, 0, 0, 2, 1, 0, 1, 2, 0, 0, 1, 0)}))
        ' With lines: the points in order, a start repeating the last end left out.
        Dim chain As Point3dCollection = mmath.GetBoundingPoly(New DBObjectCollection From {
            New Line(P(0, 0), P(10, 0)), New Line(P(10, 0.005), P(10, 5)), New Line(P(10, 5), P(0, 5)), New Line(P(3, 3), P(4, 4))})
        Assert.Equal(Pts(0, 0, 10, 0, 10, 5, 0, 5, 3, 3, 4, 4), chain)
    End Sub

    ''' <summary>
    ''' The room (square with a half circle of radius 5 on top): straight parts keep their vertices,
    ''' the arc gets as few chords as keep within MaxDeviation, none shorter than MinChord; the
    ''' start is not repeated at the end.
    ''' </summary>
    <Theory>
    <InlineData(0.01, 0.001, 25)>
    <InlineData(0.01, 2, 7)>
    <InlineData(10, 0.001, 1)>
    Public Sub ArcsDividedIntoPoints(maxDeviation As Double, minChord As Double, chords As Integer)
        Dim res As Point3dCollection = Room().CurveToPoints_SegArcsOnly(maxDeviation, minChord)
        Assert.Equal(chords + 3, res.Count)
        Assert.Equal(Pts(0, 0, 10, 0, 10, 10), res.Take(3))
        Assert.Equal(P(0, 10), res.Last)
        Dim arc As List(Of Point3d) = res.Skip(2).Take(chords + 1).ToList
        For i As Integer = 0 To chords
            Assert.Equal(5, arc(i).DistanceTo(P(5, 10)), 9)
            Assert.True(arc(i).Y >= 10)
            If i > 0 Then Assert.Equal(2 * 5 * Math.Sin(Math.PI / chords / 2), arc(i).DistanceTo(arc(i - 1)), 9)
        Next
    End Sub
End Class
