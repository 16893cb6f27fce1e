Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn
    ''' <summary>
    ''' Polygon of a closed curve: the curve's points, arcs divided at mmath's tolerance as mmath
    ''' divides them.
    ''' </summary>
    Public Class MPolygon_TORTERIO
        Private ReadOnly pOutline As Point3dCollection

        Public Sub New(Crv As Curve)
            pOutline = Crv.CurveToPoints_SegArcsOnly(mmath.Tolerance / 100, 0.001)
        End Sub
    End Class
End Namespace
