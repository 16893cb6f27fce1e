Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn
    Public Module TORTERIOCurveSegmented

        ''' <summary>
        ''' The points along Crv from its start to its end, a closed curve's start not repeated at its
        ''' end (its callers close the outline themselves): straight parts keep their vertices, arcs
        ''' are divided into chords that stray at most MaxDeviation from the arc, none shorter than
        ''' MinChord (so an arc shorter than MinChord keeps only its ends). Lines, arcs, circles and 2D
        ''' polylines are walked as their lightweight polyline; a 3D polyline has straight parts only.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function CurveToPoints_SegArcsOnly(Crv As Curve, MaxDeviation As Double, MinChord As Double) As Point3dCollection
            Dim Res As New Point3dCollection
            Dim Pl As Polyline
            If TypeOf Crv Is Polyline Then
                Pl = CType(Crv, Polyline)
            ElseIf TypeOf Crv Is Arc Then
                Pl = TORTERIOAcPLine.createLwPolyWCS(CType(Crv, Arc))
            ElseIf TypeOf Crv Is Circle Then
                Pl = TORTERIOAcPLine.createLwPolyWCS(CType(Crv, Circle))
            ElseIf TypeOf Crv Is Line Then
                Pl = TORTERIOAcPLine.createLwPolyWCS(CType(Crv, Line))
            ElseIf TypeOf Crv Is Polyline2d Then
                Pl = TORTERIOAcPLine.createLwPolyWCS(CType(Crv, Polyline2d))
            Else
                Crv.GetStretchPoints(Res)
                Return Res
            End If
            Dim N As Integer = Pl.NumberOfVertices
            If N = 0 Then Return Res
            Res.Add(Pl.GetPoint3dAt(0))
            For I As Integer = 0 To If(Pl.Closed, N, N - 1) - 1
                Dim P1 As Point3d = Pl.GetPoint3dAt(I), P2 As Point3d = Pl.GetPoint3dAt((I + 1) Mod N)
                Dim D As Double = P1.DistanceTo(P2)
                If Pl.GetBulgeAt(I) <> 0 AndAlso D > 0 Then
                    ' The arc from P1 to P2 turns by Sweep, counter-clockwise when positive; its centre
                    ' lies on the chord's perpendicular bisector.
                    Dim Sweep As Double = 4 * Math.Atan(Pl.GetBulgeAt(I))
                    Dim H As Double = D / 2 / Math.Tan(Sweep / 2)
                    Dim Cx As Double = (P1.X + P2.X) / 2 - (P2.Y - P1.Y) / D * H
                    Dim Cy As Double = (P1.Y + P2.Y) / 2 + (P2.X - P1.X) / D * H
                    Dim R As Double = Math.Sqrt((P1.X - Cx) ^ 2 + (P1.Y - Cy) ^ 2)
                    Dim A0 As Double = Math.Atan2(P1.Y - Cy, P1.X - Cx)
                    Dim K As Integer = ArcDivisions(R, Math.Abs(Sweep), MaxDeviation, MinChord)
                    For J As Integer = 1 To K - 1
                        Res.Add(New Point3d(Cx + R * Math.Cos(A0 + Sweep * J / K), Cy + R * Math.Sin(A0 + Sweep * J / K), P1.Z))
                    Next
                End If
                If I + 1 < N Then Res.Add(P2)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' Chords for an arc of radius R over Sweep: as few as keep within MaxDeviation, but not so
        ''' many that they get shorter than MinChord; at least one. A chord over the angle a strays
        ''' R·(1 - cos(a/2)) from the arc and is 2R·sin(a/2) long.
        ''' </summary>
        Private Function ArcDivisions(R As Double, Sweep As Double, MaxDeviation As Double, MinChord As Double) As Integer
            Dim ByDeviation As Double = If(MaxDeviation >= 2 * R, 1, Math.Ceiling(Sweep / (2 * Math.Acos(1 - MaxDeviation / R))))
            Dim ByChord As Double = If(MinChord >= 2 * R, 1, Math.Floor(Sweep / (2 * Math.Asin(MinChord / (2 * R)))))
            Return CInt(Math.Max(1, Math.Min(ByDeviation, ByChord)))
        End Function

    End Module
End Namespace
