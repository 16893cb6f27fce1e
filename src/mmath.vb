' Provides planar geometry helpers on Teigha points: distances, angles, rotation, line
' intersection, point-in-polygon tests and tolerance comparisons. They read only X and Y, and any
' point they build has Z set to 0. GenIslands builds on them: FilterCurves samples the curves,
' SortBySize orders them, IsCompInArea finds the contained curves, SortbyShortestDist orders them
' and CombinePolys joins them into outer boundaries with bridge edges. GetBoundingPoly collects
' points from curves and then either chains the lines or falls back to ConvexHull. The public
' Tolerance field is the shared state read by the comparisons and by curve sampling, so set it
' before calling. SortBySize, SortbyShortestDist and ConvexHull remove items from the collections
' passed to them.
Option Explicit On
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn
Public Module mmath
    ''' <summary>
    ''' These three constants set the (-π, π] wrap range that PointInArea uses to normalise angle
    ''' steps, and PI2 is also used by the angle-difference lambda in CombinePolys.
    ''' </summary>
    Private Const PI2 As Double = Math.PI * 2
    Private Const PI2Neg As Double = -2 * Math.PI
    Private Const PINeg As Double = -Math.PI
    ''' <summary>
    ''' Used by CmpVal, CmpBE, CmpPoint, PointOnArea and GetBoundingPoly, and divided by 100 as the
    ''' TORTERIOCurve sampling argument; changing it at run time changes every comparison here.
    ''' </summary>
    Public Tolerance As Double = 0.01
    ''' <summary>
    ''' Rotates a Point using the given parameters
    ''' </summary>
    ''' <param name="FixPoint">Rotation Point</param>
    ''' <param name="Varpoint">Point to rotate</param>
    ''' <param name="Angle">Rotation angle (rad)</param>
    Public Function RotateVector(FixPoint As Point3d, Varpoint As Point3d, Angle As Double) As Point3d
        ' Rotation works on the offset from FixPoint and adds FixPoint back afterwards, so it
        ' turns about FixPoint; both Z values are dropped. Example: (2,1) about (1,1) by π/2 gives
        ' offset (1,0), which rotates to (0,1), so the result is (1,2).
        Dim vecPnt As New Point3d(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0.0)
        Dim solPnt As New Point3d

        ' If anything throws, solPnt keeps its default value and the origin is returned.
        Try
            'Calculating
            Dim x1 = vecPnt.X : Dim y1 = vecPnt.Y
            Dim x2 = x1 * (Math.Cos(Angle)) - y1 * (Math.Sin(Angle))
            Dim y2 = x1 * (Math.Sin(Angle)) + y1 * (Math.Cos(Angle))
            x2 = x2 + FixPoint.X
            y2 = y2 + FixPoint.Y
            solPnt = New Point3d(x2, y2, 0.0)
        Catch ex As Exception

        End Try

        Return solPnt
    End Function
    ''' <summary>
    ''' Returns the arithmetic mean of X and Y over all values and ignores the keys; with an empty
    ''' dictionary both coordinates become 0/0, which is NaN.
    ''' </summary>
    Public Function getMidPoint(pnts As Dictionary(Of String, Point3d)) As Point3d
        Dim SumX As Double = 0
        Dim SumY As Double = 0
        For Each p In pnts
            SumX += p.Value.X
            SumY += p.Value.Y
        Next
        Return New Point3d(SumX / pnts.Count, SumY / pnts.Count, 0.0)
    End Function
    ''' <summary>
    ''' Calculates the euclidian distance between two points
    ''' </summary>
    ''' <param name="P1">First Point</param>
    ''' <param name="P2">Second Point</param>
    ''' <returns>Distance as double</returns>
    Public Function GetDist2d(P1 As Point3d, P2 As Point3d) As Double
        Dim distance As Double
        ' Only X and Y count: (0,0,5) and (3,4,0) are 5 apart.
        distance = Math.Sqrt(((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y)))
        Return distance
    End Function
    ''' <summary>
    ''' Checks whether a point is in or on an area
    ''' </summary>
    Public Function PointInOnArea(tPoint As Point3d, Vertizes As Point3dCollection) As Boolean

        ' The winding test reports 1 for inside; the edge-distance test also accepts points lying
        ' within Tolerance of the boundary.
        Return PointInArea(tPoint, Vertizes) = 1 OrElse PointOnArea(Vertizes, tPoint)

    End Function
    ''' <summary>
    ''' Checks if a inner area is fully inside a outer area
    ''' </summary>
    Public Function IsCompInArea(OuterArea As Point3dCollection, InnerArea As Point3dCollection) As Boolean
        ' Only the inner vertices are tested, and each one must be strictly inside and not on the
        ' outer boundary; an empty InnerArea returns True.
        Dim solB As Boolean = True
        For j = 0 To InnerArea.Count - 1
            If PointInArea(InnerArea(j), OuterArea) = 1 AndAlso PointOnArea(OuterArea, InnerArea(j)) = False Then
            Else
                solB = False
                Exit For
            End If
        Next
        Return solB
    End Function

    ''' <summary>
    ''' Steps a cyclic index forward: CountUp(3, 4) wraps to 0 and CountUp(1, 4) gives 2.
    ''' </summary>
    Public Function CountUp(val As Integer, colCnt As Integer) As Integer
        val += 1
        If (val < colCnt) Then
        Else
            val = 0
        End If
        Return val
    End Function

    ''' <summary>
    ''' Steps a cyclic index backward: CountDown(0, 4) wraps to 3.
    ''' </summary>
    Public Function CountDown(val As Integer, colCnt As Integer) As Integer
        val -= 1
        If val > -1 Then
        Else
            val = colCnt - 1
        End If
        Return val
    End Function

    ''' <summary>
    ''' Joins an inner ring to an outer ring through their closest vertex pair, so one closed
    ''' outline goes around the hole. The two bridge vertices appear twice, giving outer + inner + 2
    ''' points. An empty InnerPoly returns the same OuterPoly object.
    ''' </summary>
    Public Function CombinePolys(OuterPoly As Point3dCollection, InnerPoly As Point3dCollection) As Point3dCollection

        ' Brute-force search over every vertex pair; with equal distances the first pair found is
        ' kept.
        Dim dist As Double = Double.MaxValue
        Dim iOut As Integer = -1
        Dim iIn As Integer = -1
        If InnerPoly.Count > 0 Then
            For i = 0 To OuterPoly.Count - 1
                For j = 0 To InnerPoly.Count - 1
                    Dim tdist As Double = GetDist2d(OuterPoly(i), InnerPoly(j))
                    If tdist < dist Then
                        dist = tdist
                        iOut = i
                        iIn = j
                    End If
                Next
            Next
            '#####################################
            'Check for clockwise or counter-clockwise
            '#####################################
            Dim oang1 As Double = AngleFromXAxis(OuterPoly(iOut), OuterPoly(CountDown(iOut, OuterPoly.Count)))
            Dim oang2 As Double = AngleFromXAxis(OuterPoly(iOut), OuterPoly(CountUp(iOut, OuterPoly.Count)))

            Dim iang1 As Double = AngleFromXAxis(InnerPoly(iIn), InnerPoly(CountDown(iIn, InnerPoly.Count)))
            Dim iang2 As Double = AngleFromXAxis(InnerPoly(iIn), InnerPoly(CountUp(iIn, InnerPoly.Count)))

            ' Two directions differ by the smaller angle between them: 352° and 8° are 16° apart.
            Dim angDif = Function(a As Double, b As Double) Math.Min(Math.Abs(a - b), PI2 - Math.Abs(a - b))
            ' These pairs compare the directions to the previous neighbours and to the next
            ' neighbours at the bridge vertices; the crossed pairs below compare previous with
            ' next.
            Dim minDif As Double = angDif(oang1, iang1)
            Dim maxDif As Double = angDif(oang2, iang2)

            Dim minDif2 As Double = angDif(oang1, iang2)
            Dim maxDif2 As Double = angDif(oang2, iang1)

            ' When the straight pairing fits better, both rings run the same way at the bridge, so
            ' the inner ring is reversed to run opposite; only the local copy is reversed, and the
            ' caller's collection is left as it was.
            If minDif + maxDif < minDif2 + maxDif2 Then
                '#################################
                'change order of Innerpoly as values are non clockwise
                Dim tPolywi As New Point3dCollection
                For k = InnerPoly.Count - 1 To 0 Step -1
                    tPolywi.Add(InnerPoly(k))
                Next
                ' Maps the bridge index into the reversed ring: with 4 points, index 1 becomes 2.
                iIn = InnerPoly.Count - 1 - iIn
                InnerPoly = tPolywi
                '#################################
            End If
            ' The order is outer 0..iOut, inner iIn..end, inner 0..iIn, then outer iOut..end.
            ' Example: outer 4 points with iOut 1 and inner 3 points with iIn 0 gives 2 + 3 + 1 +
            ' 3 = 9 points.
            Dim tPoly As New Point3dCollection
            For i = 0 To iOut
                tPoly.Add(OuterPoly(i))
            Next
            For j = iIn To InnerPoly.Count - 1
                tPoly.Add(InnerPoly(j))
            Next
            For L = 0 To iIn
                tPoly.Add(InnerPoly(L))
            Next
            For i = iOut To OuterPoly.Count - 1
                tPoly.Add(OuterPoly(i))
            Next
            Return tPoly
        Else
            Return OuterPoly
        End If
    End Function
    ''' <summary>
    ''' Returns the Angle of a Line against the X Axis
    ''' </summary>
    ''' <param name="p1">First Point</param>
    ''' <param name="p2">Second Point</param>
    ''' <returns>Angle as double (RAD)</returns>
    Public Function AngleFromXAxis(p1 As Point2d, p2 As Point2d) As Double
        ' Returns the direction from p1 to p2 in [0, 2π). For (-1,-1) Atan gives π/4, plus π makes
        ' 5π/4; for (1,-1) it gives -π/4 + 2π = 7π/4. A positive X direction and coincident points
        ' both fall through to the default 0.
        Dim tx As Double = p2.X - p1.X
        Dim ty As Double = p2.Y - p1.Y
        Dim Angle As Double
        If tx <> 0 Then Angle = Math.Atan(ty / tx)
        If (tx < 0 AndAlso ty > 0) Then Return Angle + Math.PI
        If (tx < 0 AndAlso ty < 0) Then Return Angle + Math.PI
        If (tx > 0 AndAlso ty < 0) Then Return Angle + PI2
        If (tx > 0 AndAlso ty > 0) Then Return Angle
        If (tx = 0 AndAlso ty > 0) Then Return Math.PI * 0.5
        If (tx = 0 AndAlso ty < 0) Then Return Math.PI * 1.5
        If (ty = 0 AndAlso tx < 0) Then Return Math.PI
    End Function
    ''' <summary>
    ''' Returns the Angle of a Line against the X Axis
    ''' </summary>
    ''' <param name="p1">First Point</param>
    ''' <param name="p2">Second Point</param>
    ''' <returns>Angle as double (RAD)</returns>
    Public Function AngleFromXAxis(p1 As Point3d, p2 As Point3d) As Double
        ' Same as the Point2d overload; Z is ignored.
        Dim tx As Double = p2.X - p1.X
        Dim ty As Double = p2.Y - p1.Y
        Dim Angle As Double
        If tx <> 0 Then Angle = Math.Atan(ty / tx)
        If (tx < 0 AndAlso ty > 0) Then Return Angle + Math.PI
        If (tx < 0 AndAlso ty < 0) Then Return Angle + Math.PI
        If (tx > 0 AndAlso ty < 0) Then Return Angle + PI2
        If (tx > 0 AndAlso ty > 0) Then Return Angle
        If (tx = 0 AndAlso ty > 0) Then Return Math.PI * 0.5
        If (tx = 0 AndAlso ty < 0) Then Return Math.PI * 1.5
        If (ty = 0 AndAlso tx < 0) Then Return Math.PI
    End Function

    ''' <summary>
    ''' Solves g11 + s·(g12 - g11) = g21 + t·(g22 - g21). The defaults treat the first line as
    ''' infinite and the second as a segment; on no solution, or when a bounded line misses, it
    ''' returns a point with Double.MaxValue in every coordinate.
    ''' </summary>
    Public Function IntersectionVector(g11 As Point3d, g12 As Point3d, g21 As Point3d, g22 As Point3d, Optional Ext1 As Boolean = True, Optional Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As Point3d
        Dim rpnt As New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Dim X, Y As Double
        Dim Q, N, s, t As Double
        Dim skip1, skip2 As Boolean

        ' This form divides by the first line's X extent, so it is used only when that extent is
        ' above 0.001; otherwise the Y form below is tried.
        If Math.Abs(g12.X - g11.X) > 0.001 Then
            N = g22.Y - g21.Y - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))

            ' N is zero when the lines are parallel in this form.
            If N <> 0 Then
                Q = g11.Y - g21.Y + (g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X))
                t = Q / N
                s = (g21.X - g11.X) / (g12.X - g11.X) + (g22.X - g21.X) * t / (g12.X - g11.X)
            Else
                skip1 = True
            End If
        Else
            skip1 = True
        End If
        ' The fallback swaps the roles of X and Y and divides by the first line's Y extent.
        If skip1 AndAlso (g12.Y - g11.Y) <> 0 Then
            N = g22.X - g21.X - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))

            If N <> 0 Then
                Q = g11.X - g21.X + (g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))
                t = Q / N
                s = (g21.Y - g11.Y) / (g12.Y - g11.Y) + (g22.Y - g21.Y) * t / (g12.Y - g11.Y)
            Else
                skip2 = True
            End If
        ElseIf skip1 AndAlso (g12.Y - g11.Y) = 0 Then
            ' The first line has no usable X extent and no Y extent, so no intersection is
            ' computed.
            skip2 = True
        End If
        ' The parameters become lengths along each line. Example: g11 (0,0), g12 (10,0), g21
        ' (5,-5), g22 (5,5) give N = 10, Q = 5, t = 0.5 and s = 0.5, so the second length is
        ' 0.5·10 = 5, inside [−0.01, 10.01], and the point is (5,0).
        Dim dst1 As Double = GetDist2d(g12, g11)
        Dim tdst1 As Double = s * dst1
        Dim dst2 As Double = GetDist2d(g22, g21)
        Dim tdst2 As Double = t * dst2
        ' The segment slack here is a fixed 0.01 length, not Tolerance; Ext1 or Ext2 disables the
        ' range check for that line.
        If ((tdst1 >= -0.01 AndAlso tdst1 <= dst1 + 0.01) OrElse Ext1) AndAlso ((tdst2 >= -0.01 AndAlso tdst2 <= dst2 + 0.01) OrElse Ext2) AndAlso skip2 = False Then
            X = g11.X + (g12.X - g11.X) * s
            Y = g11.Y + (g12.Y - g11.Y) * s

            rpnt = New Point3d(X, Y, 0.0)
        Else
        End If

        Return rpnt
    End Function

    ''' <summary>
    ''' Checks whether or not a point is contained within a area
    ''' </summary>
    Public Function PointInArea(tPoint As Point3d, Vertizes As Point2dCollection) As Boolean
        ' Winding test: it sums the signed angle steps seen from tPoint as the vertices are
        ' walked, each step wrapped into (-π, π].
        Dim i As Integer
        Dim Angle, angleSum As Double
        angleSum = 0
        Dim FirstAngle = AngleFromXAxis(New Point2d(tPoint.X, tPoint.Y), Vertizes(0))
        Dim LastAngle = FirstAngle
        For i = 0 To Vertizes.Count - 2
            Angle = LastAngle
            LastAngle = AngleFromXAxis(New Point2d(tPoint.X, tPoint.Y), Vertizes(i + 1))
            Dim Diff As Double = LastAngle - Angle
            If Diff <= PINeg Then
                Diff += PI2
            ElseIf Diff > Math.PI Then
                Diff += PI2Neg
            End If
            angleSum += Diff
        Next
        ' The closing edge from the last vertex back to the first is added separately.
        Dim tAngle As Double = FirstAngle - LastAngle
        If tAngle <= PINeg Then
            tAngle += PI2
        ElseIf tAngle > Math.PI Then
            tAngle -= PI2
        End If
        angleSum += tAngle
        ' After dividing by π, a point inside gives ±2 (four steps of π/2 around a square make 2π)
        ' and a point outside gives 0. Rounding to 6 places before Mod 2 absorbs floating-point
        ' drift.
        angleSum /= Math.PI
        If Math.Abs(angleSum) < 0.0001 Then
            Return False
        ElseIf Math.Abs(Math.Round(angleSum, 6)) Mod 2 < 0.0001 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same winding test on Point3d vertices, returning 1 for inside and 0 otherwise.
    ''' </summary>
    Public Function PointInArea(tPoint As Point3d, Vertizes As Point3dCollection) As Integer
        Dim i As Integer
        Dim Angle, angleSum As Double
        angleSum = 0
        Dim FirstAngle = AngleFromXAxis(tPoint, Vertizes(0))
        Dim LastAngle = FirstAngle
        For i = 0 To Vertizes.Count - 2
            Angle = LastAngle
            LastAngle = AngleFromXAxis(tPoint, Vertizes(i + 1))
            Dim Diff As Double = LastAngle - Angle
            If Diff <= PINeg Then
                Diff += PI2
            ElseIf Diff > Math.PI Then
                Diff += PI2Neg
            End If
            angleSum += Diff
        Next
        Dim tAngle As Double = FirstAngle - LastAngle
        If tAngle <= PINeg Then
            tAngle += PI2
        ElseIf tAngle > Math.PI Then
            tAngle -= PI2
        End If
        angleSum += tAngle
        angleSum /= Math.PI
        If Math.Abs(angleSum) < 0.0001 Then
            Return 0
        ElseIf Math.Abs(Math.Round(angleSum, 6)) Mod 2 < 0.0001 Then
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' A point counts as on the area when its perpendicular foot lies on an edge and is less than
    ''' Tolerance away from it; the ByRef arguments are only read.
    ''' </summary>
    Public Function PointOnArea(ByRef tArea As Point3dCollection, ByRef tPnt As Point3d) As Boolean
        Dim solb As Boolean = False
        Dim p1, p2, vPoint As Point3d
        For i = 0 To tArea.Count - 2
            p1 = tArea(i)
            p2 = tArea(i + 1)
            Dim dst As Double = NormalDist(p1, p2, tPnt, vPoint)
            If dst <> -1 AndAlso CmpVal(dst, 0) Then
                solb = True
                Exit For
            End If
        Next
        ' The closing edge from the last vertex back to the first is tested only if no other edge
        ' matched.
        If solb = False Then
            p1 = tArea(tArea.Count - 1)
            p2 = tArea(0)
            Dim dst As Double = NormalDist(p1, p2, tPnt, vPoint)
            If dst <> -1 AndAlso CmpVal(dst, 0) Then
                solb = True
            Else
            End If
        End If
        Return solb
    End Function

    ''' <summary>
    ''' Finds the perpendicular foot from Pnt onto segment gp1–gp2, writes it to vPoint and returns
    ''' the distance to it; when the foot is off the segment it returns -1 and vPoint becomes the
    ''' origin.
    ''' </summary>
    Public Function NormalDist(ByRef gp1 As Point3d, ByRef gp2 As Point3d, ByRef Pnt As Point3d, ByRef vPoint As Point3d) As Double
        Dim Winkel As Double
        Winkel = AngleFromXAxis(gp1, gp2)
        Dim RWinkel As Double = Winkel + Math.PI * 0.5
        ' A point one unit away along the normal defines the perpendicular through Pnt, which is
        ' intersected as an infinite line with the bounded segment.
        Dim gp3 As Point3d = Polarpoint(Pnt, RWinkel, 1)
        vPoint = IntersectionVector(Pnt, gp3, gp1, gp2, True, False, False)
        ' The Double.MaxValue result for no intersection fails the bounding-range test in
        ' PointOnLine, so it leads to -1.
        If PointOnLine(gp1, gp2, vPoint) Then
            Return GetDist2d(Pnt, vPoint)
        End If
        vPoint = New Point3d
        Return -1
    End Function
    ''' <summary>
    ''' Returns the point at distance d in direction w: (0,0), π/2, 2 gives (0,2).
    ''' </summary>
    Public Function Polarpoint(P As Point3d, w As Double, d As Double) As Point3d
        Dim rPnt As Point3d = New Point3d(P.X + Math.Cos(w) * d, P.Y + Math.Sin(w) * d, 0.0)
        Return rPnt
    End Function

    ''' <summary>
    ''' First checks that Pnt is inside the segment's coordinate range widened by Tolerance, then
    ''' checks that it is collinear with the segment.
    ''' </summary>
    Public Function PointOnLine(g1 As Point3d, g2 As Point3d, Pnt As Point3d) As Boolean
        If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            Dim Grad, Grad2 As Double
            ' With Double operands, division by zero gives Infinity or NaN instead of throwing, so
            ' vertical segments reach the IsInfinity check.
            Grad = (g2.Y - g1.Y) / (g2.X - g1.X)
            Grad2 = (Pnt.Y - g1.Y) / ((Pnt.X - g1.X))
            ' Slopes are compared with the absolute Tolerance, so steep segments need nearly equal
            ' slopes.
            If CmpVal(Grad, Grad2) OrElse (Double.IsInfinity(Grad) AndAlso (Double.IsInfinity(Grad2))) Then
                Return True
            ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                Return True
            ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
                Return True
            Else
                ' If every test above fails, a point still counts when it coincides with an
                ' endpoint within Tolerance.
                Return (CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt))
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both bounds are open: CmpVal(1.0, 1.005) is True, but a difference of exactly Tolerance is
    ''' False.
    ''' </summary>
    Public Function CmpVal(Val1 As Double, Val2 As Double) As Boolean
        If Val1 > Val2 - Tolerance AndAlso Val1 < Val2 + Tolerance Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when CheckVal lies strictly between the two values, widened by Tolerance, in either
    ''' order: CmpBE(5, 2, 5.005) is True.
    ''' </summary>
    Public Function CmpBE(Val1 As Double, Val2 As Double, CheckVal As Double) As Boolean
        If Val1 < Val2 AndAlso (CheckVal > Val1 - Tolerance AndAlso CheckVal < Val2 + Tolerance) Then
            Return True
        ElseIf Val1 >= Val2 AndAlso (CheckVal < Val1 + Tolerance AndAlso CheckVal > Val2 - Tolerance) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Points match when their XY distance is strictly below Tolerance.
    ''' </summary>
    Public Function CmpPoint(Pnt1 As Point3d, Pnt2 As Point3d) As Boolean
        Dim dist As Double = GetDist2d(Pnt1, Pnt2)
        Return (dist < Tolerance)
    End Function


    ''' <summary>
    ''' For each curve, largest area first, that fully contains others, builds one closed polyline
    ''' joined to each directly contained curve. Curves with nothing inside yield no polyline. Any
    ''' exception returns the input collection unchanged.
    ''' </summary>
    Public Function GenIslands(ents As DBObjectCollection) As DBObjectCollection
        Try
            Dim areaCols As New DBObjectCollection
            ' The two calls build separate wrapper lists: allCurves is the queue of candidate
            ' outer curves and tCurves is the pool of candidate islands.
            Dim allCurves As List(Of TORTERIOCurve) = FilterCurves(ents)
            Dim tCurves As List(Of TORTERIOCurve) = FilterCurves(ents)
            ' SortBySize empties the list it is given, so its result must be assigned back.
            allCurves = SortBySize(allCurves)
            Dim colCurves As New List(Of TORTERIOCurve)

            While allCurves.Count > 0
                allCurves = SortBySize(allCurves)
                Dim tC As TORTERIOCurve = allCurves(0)
                Dim inCurves As New List(Of TORTERIOCurve)
                For Each C In tCurves
                    ' tC never matches itself, because its own vertices lie on its boundary.
                    If IsCompInArea(tC.Points, C.Points) Then
                        inCurves.Add(C)
                    End If
                Next
                Dim tCActual As New List(Of TORTERIOCurve)
                If inCurves.Count > 0 Then
                    ' Keeps only direct children; a curve inside another contained curve belongs
                    ' to that curve and is joined when that curve becomes tC.
                    For Each tICurve In inCurves
                        Dim isContained As Boolean = False
                        For Each tIC2 In inCurves
                            If (tIC2.oricurve.ObjectId <> tICurve.oricurve.ObjectId) AndAlso IsCompInArea(tIC2.Points, tICurve.Points) Then isContained = True : Exit For
                        Next
                        If isContained = False Then tCActual.Add(tICurve)
                    Next
                    Dim polyP As Point3dCollection = tC.Points
                    colCurves = New List(Of TORTERIOCurve)
                    ' The list is re-sorted on each pass because polyP grows with each island
                    ' joined.
                    While tCActual.Count > 0
                        tCActual = SortbyShortestDist(polyP, tCActual)
                        Dim tcurv As TORTERIOCurve = tCActual(0)
                        polyP = CombinePolys(polyP, tcurv.Points)
                        tCActual.RemoveAt(0)
                    End While
                    allCurves.RemoveAt(0)
                    ' All bulges and widths are 0, so every vertex is joined by a straight
                    ' segment; arcs were already sampled into points.
                    Dim tPoly As New Polyline(polyP.Count) With {.Closed = True}
                    For i = 0 To polyP.Count - 1
                        tPoly.AddVertexAt(i, New Point2d(polyP(i).X, polyP(i).Y), 0.0, 0.0, 0.0)
                    Next
                    areaCols.Add(tPoly)
                Else

                End If
                '############################################
                'remove tc from all curvesCollection
                colCurves = New List(Of TORTERIOCurve)
                ' Removing tC by ObjectId from both lists is its only removal when it has no
                ' islands, and it means tC is never offered as an island afterwards.
                For Each c2 In allCurves
                    If c2.oricurve.ObjectId <> tC.oricurve.ObjectId Then
                        colCurves.Add(c2)
                    End If
                Next
                allCurves = colCurves
                colCurves = New List(Of TORTERIOCurve)
                For Each c2 In tCurves
                    If c2.oricurve.ObjectId <> tC.oricurve.ObjectId Then
                        colCurves.Add(c2)
                    End If
                Next
                tCurves = colCurves
                '############################################
            End While
            Return areaCols
        Catch ex As Exception
            Return ents
        End Try

    End Function

    ''' <summary>
    ''' Wraps only Curve entities; iterating As Entity casts each item, so items that are not
    ''' entities would throw and send GenIslands to its catch.
    ''' </summary>
    Private Function FilterCurves(ents As DBObjectCollection) As List(Of TORTERIOCurve)
        Dim curves As New List(Of TORTERIOCurve)
        For Each e As Entity In ents
            If TypeOf e Is Curve Then
                curves.Add(New TORTERIOCurve(e, Tolerance))
            End If
        Next
        Return curves
    End Function
    ''' <summary>
    ''' Selection sort by descending Area that removes items from the input list; with equal areas
    ''' the first one found stays ahead.
    ''' </summary>
    Private Function SortBySize(ents As List(Of TORTERIOCurve)) As List(Of TORTERIOCurve)
        Dim tList As New List(Of TORTERIOCurve)
        Dim retCurve As TORTERIOCurve = Nothing
        While ents.Count > 0
            retCurve = Nothing
            For Each c In ents
                If retCurve Is Nothing OrElse retCurve.Area < c.Area Then retCurve = c
            Next
            tList.Add(retCurve)
            ents.Remove(retCurve)
        End While
        Return tList
    End Function

    ''' <summary>
    ''' Orders islands by ascending vertex-to-vertex distance to the outer points and empties the
    ''' islands list.
    ''' </summary>
    Private Function SortbyShortestDist(outerArPnts As Point3dCollection, islands As List(Of TORTERIOCurve)) As List(Of TORTERIOCurve)
        Dim tList As New List(Of TORTERIOCurve)
        Dim retCurve As TORTERIOCurve = Nothing
        Dim minDist As Double = Double.MaxValue
        While islands.Count > 0
            retCurve = Nothing
            minDist = Double.MaxValue
            For Each c In islands
                Dim tdist As Double = shortestdist(outerArPnts, c.Points)
                If tdist < minDist Then minDist = tdist : retCurve = c
            Next
            tList.Add(retCurve)
            islands.Remove(retCurve)
        End While
        Return tList
    End Function
    ''' <summary>
    ''' Measures only vertex to vertex, not edge to edge; if either collection is empty it returns
    ''' Double.MaxValue.
    ''' </summary>
    Private Function shortestdist(AR1 As Point3dCollection, ar2 As Point3dCollection) As Double
        Dim minDist As Double = Double.MaxValue
        For Each p1 As Point3d In AR1
            For Each p2 As Point3d In ar2
                Dim tdist As Double = mmath.GetDist2d(p1, p2)
                If tdist < minDist Then minDist = tdist
            Next
        Next
        Return minDist
    End Function

    ''' <summary>
    ''' Caches the sampled points and the area when it is built, so later edits to the curve do not
    ''' show here.
    ''' </summary>
    Private Class TORTERIOCurve
        Public oricurve As Curve
        Public Points As Point3dCollection
        Public Area As Double
        Public Sub New(tcurve As Curve, tol As Double)
            oricurve = tcurve
            ' The sampling argument is Tolerance / 100: the default 0.01 becomes 0.0001.
            Points = tcurve.CurveToPoints_SegArcsOnly(tol / 100, 0.001)
            Area = oricurve.Area
        End Sub
    End Class

    ''' <summary>
    ''' Lines are chained by their endpoints, and other non-arc curves contribute their sampled
    ''' points. The convex hull is used only when no Line was found; any exception returns Nothing.
    ''' </summary>
    Public Function GetBoundingPoly(ents As DBObjectCollection) As Point3dCollection
        Try
            Dim rvpnts As New Point3dCollection
            Dim l As New List(Of Line)
            For Each e As Entity In ents
                If TypeOf e Is Curve Then
                    ' Arcs are neither sampled nor added.
                    If TypeOf e Is Arc = False AndAlso TypeOf e Is Line = False Then
                        Dim tc As Curve = e
                        Dim stpnt As Point3dCollection = tc.CurveToPoints_SegArcsOnly(Tolerance / 100, 0.001)
                        For Each tp As Point3d In stpnt
                            rvpnts.Add(tp)
                        Next
                    ElseIf TypeOf e Is Line Then
                        l.Add(e)
                        ' The start point is skipped when it lies within Tolerance of the last
                        ' collected point, so consecutive lines share their joint vertex.
                        If rvpnts.Count = 0 OrElse GetDist2d(rvpnts(rvpnts.Count - 1), DirectCast(e, Line).StartPoint) > Tolerance Then
                            rvpnts.Add(DirectCast(e, Line).StartPoint)
                        End If
                        rvpnts.Add(DirectCast(e, Line).EndPoint)
                    End If
                End If
            Next
            If l Is Nothing OrElse l.Count = 0 Then
                Return ConvexHull(rvpnts)
            Else

            End If
            Return rvpnts
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gift-wrapping hull: from the lowest point it walks counterclockwise, each time taking the
    ''' remaining point with the smallest angle that is not below the previous step's angle. Chosen
    ''' points are removed from RawPoints, which is the caller's collection.
    ''' </summary>
    Private Function ConvexHull(RawPoints As Point3dCollection) As Point3dCollection
        Dim boundingPoints As New Point3dCollection
        ' The strict comparison keeps the first point found among those with equal lowest Y.
        Dim startP As Point3d = RawPoints(0)
        For Each tp As Point3d In RawPoints
            If tp.Y < startP.Y Then
                startP = tp
            End If
        Next
        boundingPoints.Add(startP)
        RawPoints.Remove(startP)
        Dim bRun As Boolean = True
        Dim tAng As Double
        While bRun
            Dim minAng As Double = Double.MaxValue
            Dim tPnt As Point3d
            For Each p As Point3d In RawPoints
                Dim tAngle As Double = AngleFromXAxis(boundingPoints(boundingPoints.Count - 1), p)
                ' tAng starts at 0, so the first step looks only at directions from 0 upward.
                If tAngle < minAng AndAlso tAngle >= tAng Then
                    minAng = tAngle
                    tPnt = p
                End If
            Next
            ' Stops when the way back to the start turns no more than the best candidate. Example
            ' with square (0,0),(1,0),(1,1),(0,1): it adds (1,0), (1,1) and (0,1); then no points
            ' remain, minAng is Double.MaxValue, 3π/2 is not greater, and the loop ends.
            If boundingPoints.Count < 2 OrElse AngleFromXAxis(boundingPoints(boundingPoints.Count - 1), boundingPoints(0)) > minAng Then
                boundingPoints.Add(tPnt)
                RawPoints.Remove(tPnt)
                tAng = minAng
            Else
                bRun = False
            End If
        End While
        Return boundingPoints
    End Function
End Module
