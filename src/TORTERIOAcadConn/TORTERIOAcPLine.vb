Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn
    ''' <summary>
    ''' Lightweight polylines of the same shape as other curves, in world coordinates; new objects
    ''' outside the database. Arcs become segments with bulge tan(sweep/4).
    ''' </summary>
    Public NotInheritable Class TORTERIOAcPLine

        Public Shared Function createLwPolyWCS(A As Arc) As Polyline
            Dim Sweep As Double = A.EndAngle - A.StartAngle
            ' Brings the sweep into [0, 2π): start 350°, end 10° gives -340°; Floor(-340/360) =
            ' -1, so 360° is added, which gives 20°.
            Sweep -= 2 * Math.PI * Math.Floor(Sweep / (2 * Math.PI))
            Dim Pl As New Polyline
            ' Only X and Y are kept. The bulge sits on the first vertex and shapes the segment to
            ' the next: a quarter arc gives tan(π/8) ≈ 0.414, counter-clockwise as the arc runs.
            Pl.AddVertexAt(0, New Point2d(A.StartPoint.X, A.StartPoint.Y), Math.Tan(Sweep / 4), 0, 0)
            Pl.AddVertexAt(1, New Point2d(A.EndPoint.X, A.EndPoint.Y), 0, 0, 0)
            Return Pl
        End Function

        ''' <summary>Two half circles, starting at angle 0.</summary>
        Public Shared Function createLwPolyWCS(C As Circle) As Polyline
            Dim Pl As New Polyline
            ' Bulge 1 is tan(π/4), a half circle. Radius 2 around the origin runs from (2,0) to
            ' (-2,0) and closes back counter-clockwise.
            Pl.AddVertexAt(0, New Point2d(C.Center.X + C.Radius, C.Center.Y), 1, 0, 0)
            Pl.AddVertexAt(1, New Point2d(C.Center.X - C.Radius, C.Center.Y), 1, 0, 0)
            Pl.Closed = True
            Return Pl
        End Function

        Public Shared Function createLwPolyWCS(L As Line) As Polyline
            Dim Pl As New Polyline
            Pl.AddVertexAt(0, New Point2d(L.StartPoint.X, L.StartPoint.Y), 0, 0, 0)
            Pl.AddVertexAt(1, New Point2d(L.EndPoint.X, L.EndPoint.Y), 0, 0, 0)
            Return Pl
        End Function

        Public Shared Function createLwPolyWCS(P2d As Polyline2d) As Polyline
            Dim Pl As New Polyline
            For I As Integer = 0 To P2d.NumberOfVertices - 1
                ' Each vertex keeps its own bulge. Copying Closed keeps the last vertex's bulge
                ' for the closing segment.
                Pl.AddVertexAt(I, New Point2d(P2d.GetPoint3dAt(I).X, P2d.GetPoint3dAt(I).Y), P2d.GetBulgeAt(I), 0, 0)
            Next
            Pl.Closed = P2d.Closed
            Return Pl
        End Function

    End Class
End Namespace
