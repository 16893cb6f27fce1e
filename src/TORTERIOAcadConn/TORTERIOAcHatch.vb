Imports Teigha.DatabaseServices

Namespace TORTERIOAcadConn
    Public NotInheritable Class TORTERIOAcHatch

        ''' <summary>
        ''' One closed polyline per loop of Hat, the outer loops first, as new objects outside the
        ''' database. The loops consist of lines and arcs, which a polyline holds exactly (arcs as
        ''' bulges), so nothing is divided and SegDist is not needed; nor is TrAct.
        ''' </summary>
        Public Shared Function getHatchOutlines(TrAct As Transaction, Hat As Hatch, SegDist As Double) As DBObjectCollection
            Dim Res As New DBObjectCollection
            For Each LoopType As HatchLoopTypes In {HatchLoopTypes.Outer, HatchLoopTypes.Inner}
                For I As Integer = 0 To Hat.NumberOfLoops - 1
                    Dim HLoop As HatchLoop = Hat.GetLoopAt(I)
                    If HLoop.LoopType <> LoopType Then Continue For
                    Dim Verts As Teigha.Geometry.Point2dCollection = HLoop.Vertices, Bulges As Double() = HLoop.Bulges
                    Dim Pl As New Polyline
                    For J As Integer = 0 To Verts.Count - 1
                        Pl.AddVertexAt(J, Verts(J), Bulges(J), 0, 0)
                    Next
                    Pl.Closed = True
                    Res.Add(Pl)
                Next
            Next
            Return Res
        End Function

    End Class
End Namespace
