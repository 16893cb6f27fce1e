' Stand-in for the CAD host's .NET API (geometry types): plain values, only what the project calls.
Namespace Teigha.Geometry

    <Serializable>
    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    <Serializable>
    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2 + (p.Z - Z) ^ 2)
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me, True)
        End Function
    End Structure

    <Serializable>
    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    <Serializable>
    Public Structure Scale3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' Affine transform, rows (a, b, c) of a 3x4 matrix: p' = (a·p + a4, b·p + b4, c·p + c4). The
    ''' default value (Nothing) is the all-zero matrix.
    ''' </summary>
    <Serializable>
    Public Structure Matrix3d
        Private a1, a2, a3, a4, b1, b2, b3, b4, c1, c2, c3, c4 As Double

        Friend Sub New(ParamArray v() As Double)
            a1 = v(0) : a2 = v(1) : a3 = v(2) : a4 = v(3)
            b1 = v(4) : b2 = v(5) : b3 = v(6) : b4 = v(7)
            c1 = v(8) : c2 = v(9) : c3 = v(10) : c4 = v(11)
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0)
            End Get
        End Property

        ''' <summary>Rotation by angle (rad, counter-clockwise about axis) around center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim l As Double = Math.Sqrt(axis.X ^ 2 + axis.Y ^ 2 + axis.Z ^ 2)
            Dim x = axis.X / l, y = axis.Y / l, z = axis.Z / l
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim r As New Matrix3d(t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0,
                                  t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0,
                                  t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0)
            Dim m As Point3d = r.Apply(center, True)
            r.a4 = center.X - m.X : r.b4 = center.Y - m.Y : r.c4 = center.Z - m.Z
            Return r
        End Function

        ''' <summary>Block placement: scale, then rotate about Z, then move to position.</summary>
        Friend Shared Function Placement(position As Point3d, rotation As Double, scale As Scale3d) As Matrix3d
            Dim c = Math.Cos(rotation), s = Math.Sin(rotation)
            Return New Matrix3d(scale.X * c, -scale.Y * s, 0, position.X,
                                scale.X * s, scale.Y * c, 0, position.Y,
                                0, 0, scale.Z, position.Z)
        End Function

        Public Function Inverse() As Matrix3d
            Dim det As Double = a1 * (b2 * c3 - b3 * c2) - a2 * (b1 * c3 - b3 * c1) + a3 * (b1 * c2 - b2 * c1)
            If det = 0 Then Throw New InvalidOperationException("Matrix3d is singular")
            Dim r As New Matrix3d((b2 * c3 - b3 * c2) / det, (a3 * c2 - a2 * c3) / det, (a2 * b3 - a3 * b2) / det, 0,
                                  (b3 * c1 - b1 * c3) / det, (a1 * c3 - a3 * c1) / det, (a3 * b1 - a1 * b3) / det, 0,
                                  (b1 * c2 - b2 * c1) / det, (a2 * c1 - a1 * c2) / det, (a1 * b2 - a2 * b1) / det, 0)
            Dim t As Point3d = r.Apply(New Point3d(a4, b4, c4), False)
            r.a4 = -t.X : r.b4 = -t.Y : r.c4 = -t.Z
            Return r
        End Function

        ''' <summary>Applies the matrix to p; without translation for direction vectors.</summary>
        Friend Function Apply(p As Point3d, withTranslation As Boolean) As Point3d
            Dim k As Double = If(withTranslation, 1, 0)
            Return New Point3d(a1 * p.X + a2 * p.Y + a3 * p.Z + k * a4,
                               b1 * p.X + b2 * p.Y + b3 * p.Z + k * b4,
                               c1 * p.X + c2 * p.Y + c3 * p.Z + k * c4)
        End Function

        ''' <summary>True when the transform mirrors the XY plane (arcs then turn the other way).</summary>
        Friend ReadOnly Property Mirrors As Boolean
            Get
                Return a1 * b2 - a2 * b1 < 0
            End Get
        End Property

        Public Shared Operator =(m1 As Matrix3d, m2 As Matrix3d) As Boolean
            Return m1.a1 = m2.a1 AndAlso m1.a2 = m2.a2 AndAlso m1.a3 = m2.a3 AndAlso m1.a4 = m2.a4 AndAlso
                   m1.b1 = m2.b1 AndAlso m1.b2 = m2.b2 AndAlso m1.b3 = m2.b3 AndAlso m1.b4 = m2.b4 AndAlso
                   m1.c1 = m2.c1 AndAlso m1.c2 = m2.c2 AndAlso m1.c3 = m2.c3 AndAlso m1.c4 = m2.c4
        End Operator
        Public Shared Operator <>(m1 As Matrix3d, m2 As Matrix3d) As Boolean
            Return Not m1 = m2
        End Operator
    End Structure

    <Serializable>
    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d
        ''' <summary>Refuses corners whose minimum lies above the maximum on any axis.</summary>
        Public Sub New(min As Point3d, max As Point3d)
            If min.X > max.X OrElse min.Y > max.Y OrElse min.Z > max.Z Then Throw New ArgumentException("Invalid extents: min above max")
            MinPoint = min : MaxPoint = max
        End Sub
    End Structure

    <Serializable>
    Public Class Point2dCollection
        Inherits List(Of Point2d)
    End Class

    <Serializable>
    Public Class Point3dCollection
        Inherits List(Of Point3d)
        Implements IDisposable
        ''' <summary>
        ''' Dispose does nothing in this stub, because the points live in a managed list; the host's
        ''' collection wraps native memory that Dispose frees.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
