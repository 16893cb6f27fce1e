' Adds to the caller's point collection each point where the curve meets the ray, counting only
' points on both objects.
Option Explicit On


Module WelroNor_Versioned
    Public Sub Intersectwith(ByVal oricurve As Teigha.DatabaseServices.Curve, ByVal tRay As Teigha.DatabaseServices.Ray, ByVal tIntPntColl As Teigha.Geometry.Point3dCollection)

        Dim ptr1 As IntPtr = New IntPtr()
        oricurve.IntersectWith(tRay, Teigha.DatabaseServices.Intersect.OnBothOperands, tIntPntColl, ptr1, ptr1)

    End Sub

End Module
