' Stand-in for the CAD host's .NET API: the plane geometry behind the curve members. Every curve is
' a chain of segments, each straight (bulge 0) or a circular arc (bulge = tan(sweep/4), positive
' counter-clockwise), as a lightweight polyline stores them.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Friend Structure Seg
        Public P1, P2 As Point3d
        Public Bulge As Double
        Public Sub New(p1 As Point3d, p2 As Point3d, bulge As Double)
            Me.P1 = p1 : Me.P2 = p2 : Me.Bulge = bulge
        End Sub
    End Structure

    ''' <summary>Vertices and bulges of a polyline; bulge i belongs to the segment after vertex i.</summary>
    <Serializable>
    Friend Class PolyData
        Public V As New List(Of Point3d)
        Public B As New List(Of Double)
        Public Closed As Boolean

        Public Function Segs() As List(Of Seg)
            Dim r As New List(Of Seg)
            For i As Integer = 0 To V.Count - 2
                r.Add(New Seg(V(i), V(i + 1), B(i)))
            Next
            If Closed AndAlso V.Count > 1 Then r.Add(New Seg(V(V.Count - 1), V(0), B(V.Count - 1)))
            Return r
        End Function

        Public Sub Transform(m As Matrix3d)
            For i As Integer = 0 To V.Count - 1
                V(i) = m.Apply(V(i), True)
                If m.Mirrors Then B(i) = -B(i)
            Next
        End Sub

        Public Function Copy() As PolyData
            Return New PolyData With {.V = New List(Of Point3d)(V), .B = New List(Of Double)(B), .Closed = Closed}
        End Function
    End Class

    Friend Module Geo
        Private Const Eps As Double = 0.000000001

        ''' <summary>Centre, radius, start angle and signed sweep of an arc segment; False when straight.</summary>
        Public Function ArcOf(s As Seg, ByRef c As Point3d, ByRef r As Double, ByRef a0 As Double, ByRef th As Double) As Boolean
            Dim d As Double = Dist2(s.P1, s.P2)
            If s.Bulge = 0 OrElse d = 0 Then Return False
            th = 4 * Math.Atan(s.Bulge)
            ' The centre lies on the chord's perpendicular, left of it for counter-clockwise sweeps
            ' under a half turn.
            Dim ux = (s.P2.X - s.P1.X) / d, uy = (s.P2.Y - s.P1.Y) / d
            Dim h As Double = d / 2 / Math.Tan(th / 2)
            c = New Point3d((s.P1.X + s.P2.X) / 2 - uy * h, (s.P1.Y + s.P2.Y) / 2 + ux * h, s.P1.Z)
            r = Dist2(c, s.P1)
            a0 = Math.Atan2(s.P1.Y - c.Y, s.P1.X - c.X)
            Return True
        End Function

        Public Function Dist2(p As Point3d, q As Point3d) As Double
            Return Math.Sqrt((q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2)
        End Function

        Public Function Polar(c As Point3d, r As Double, a As Double) As Point3d
            Return New Point3d(c.X + r * Math.Cos(a), c.Y + r * Math.Sin(a), c.Z)
        End Function

        ''' <summary>Is direction phi within the sweep th starting at a0?</summary>
        Public Function InSweep(a0 As Double, th As Double, phi As Double) As Boolean
            Dim d As Double = If(th > 0, phi - a0, a0 - phi)
            d -= 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
            Return d <= Math.Abs(th) + Eps OrElse d >= 2 * Math.PI - Eps
        End Function

        ''' <summary>Enclosed area (shoelace plus the arc caps), as if the chain were closed.</summary>
        Public Function Area(segs As List(Of Seg)) As Double
            Dim a As Double = 0
            For Each s As Seg In segs
                a += (s.P1.X * s.P2.Y - s.P2.X * s.P1.Y) / 2
                Dim c As Point3d, r, a0, th As Double
                If ArcOf(s, c, r, a0, th) Then a += r * r / 2 * (th - Math.Sin(th))
            Next
            If segs.Count > 0 Then
                Dim p1 As Point3d = segs(segs.Count - 1).P2, p2 As Point3d = segs(0).P1
                a += (p1.X * p2.Y - p2.X * p1.Y) / 2
            End If
            Return Math.Abs(a)
        End Function

        Public Function Length(segs As List(Of Seg)) As Double
            Dim l As Double = 0
            For Each s As Seg In segs
                Dim c As Point3d, r, a0, th As Double
                l += If(ArcOf(s, c, r, a0, th), r * Math.Abs(th), s.P1.DistanceTo(s.P2))
            Next
            Return l
        End Function

        Public Function Box(pts As IEnumerable(Of Point3d)) As Extents3d
            If Not pts.Any Then Throw New InvalidOperationException("Entity has no extents")
            Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function

        ''' <summary>End points plus the arcs' outermost points on each axis.</summary>
        Public Function ExtentPoints(segs As List(Of Seg)) As List(Of Point3d)
            Dim pts As New List(Of Point3d)
            For Each s As Seg In segs
                pts.Add(s.P1) : pts.Add(s.P2)
                Dim c As Point3d, r, a0, th As Double
                If ArcOf(s, c, r, a0, th) Then
                    For k As Integer = 0 To 3
                        If InSweep(a0, th, k * Math.PI / 2) Then pts.Add(Polar(c, r, k * Math.PI / 2))
                    Next
                End If
            Next
            Return pts
        End Function

        Public Function Closest(segs As List(Of Seg), p As Point3d) As Point3d
            Dim best As Point3d = p, bestD As Double = Double.MaxValue
            For Each s As Seg In segs
                Dim q As Point3d
                Dim c As Point3d, r, a0, th As Double
                If ArcOf(s, c, r, a0, th) Then
                    Dim phi As Double = Math.Atan2(p.Y - c.Y, p.X - c.X)
                    If InSweep(a0, th, phi) Then
                        q = Polar(c, r, phi)
                    Else
                        q = If(Dist2(p, s.P1) < Dist2(p, s.P2), s.P1, s.P2)
                    End If
                Else
                    Dim dx = s.P2.X - s.P1.X, dy = s.P2.Y - s.P1.Y, dz = s.P2.Z - s.P1.Z
                    Dim l2 As Double = dx * dx + dy * dy + dz * dz
                    Dim t As Double = If(l2 = 0, 0, ((p.X - s.P1.X) * dx + (p.Y - s.P1.Y) * dy + (p.Z - s.P1.Z) * dz) / l2)
                    t = Math.Max(0, Math.Min(1, t))
                    q = New Point3d(s.P1.X + t * dx, s.P1.Y + t * dy, s.P1.Z + t * dz)
                End If
                If p.DistanceTo(q) < bestD Then bestD = p.DistanceTo(q) : best = q
            Next
            Return best
        End Function

        ''' <summary>Crossings (in the XY plane) of the ray b + s·d, s >= 0, with the segments; each point once.</summary>
        Public Sub RayHits(segs As List(Of Seg), b As Point3d, d As Point3d, hits As Point3dCollection)
            Dim found As New List(Of Point3d)
            For Each s As Seg In segs
                Dim c As Point3d, r, a0, th As Double
                If ArcOf(s, c, r, a0, th) Then
                    ' |b + s·d - c|² = r²
                    Dim fx = b.X - c.X, fy = b.Y - c.Y
                    Dim qa = d.X * d.X + d.Y * d.Y, qb = 2 * (fx * d.X + fy * d.Y), qc = fx * fx + fy * fy - r * r
                    Dim disc As Double = qb * qb - 4 * qa * qc
                    If qa > 0 AndAlso disc >= 0 Then
                        For Each sg As Integer In {-1, 1}
                            Dim t As Double = (-qb + sg * Math.Sqrt(disc)) / (2 * qa)
                            Dim q As New Point3d(b.X + t * d.X, b.Y + t * d.Y, s.P1.Z)
                            If t >= -Eps AndAlso InSweep(a0, th, Math.Atan2(q.Y - c.Y, q.X - c.X)) Then found.Add(q)
                            If disc = 0 Then Exit For
                        Next
                    End If
                Else
                    Dim ex = s.P2.X - s.P1.X, ey = s.P2.Y - s.P1.Y
                    Dim den As Double = d.X * ey - d.Y * ex
                    If Math.Abs(den) > Eps Then
                        Dim wx = s.P1.X - b.X, wy = s.P1.Y - b.Y
                        Dim t As Double = (wx * ey - wy * ex) / den
                        Dim u As Double = (wx * d.Y - wy * d.X) / den
                        If t >= -Eps AndAlso u >= -Eps AndAlso u <= 1 + Eps Then
                            found.Add(New Point3d(s.P1.X + u * ex, s.P1.Y + u * ey, s.P1.Z + u * (s.P2.Z - s.P1.Z)))
                        End If
                    End If
                End If
            Next
            For Each q As Point3d In found
                If Not hits.Any(Function(h) h.DistanceTo(q) < 0.000001) Then hits.Add(q)
            Next
        End Sub

        ''' <summary>One Line or Arc per segment, in order.</summary>
        Public Sub Explode(segs As List(Of Seg), pieces As DBObjectCollection)
            For Each s As Seg In segs
                Dim c As Point3d, r, a0, th As Double
                If ArcOf(s, c, r, a0, th) Then
                    pieces.Add(If(th > 0, New Arc(c, r, a0, a0 + th), New Arc(c, r, a0 + th, a0)))
                Else
                    pieces.Add(New Line(s.P1, s.P2))
                End If
            Next
        End Sub
    End Module

End Namespace
