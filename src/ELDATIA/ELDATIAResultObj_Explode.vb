Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Namespace ELDATIA
Partial Public Class WelroNor
    Partial Public MustInherit Class ELDATIAResultObj
        ''' <summary>
        ''' Explodes Ent and adds its pieces to Polys as lightweight polylines: arcs, circles, lines
        ''' and 2D polylines through createLwPolyWCS, polylines as they are, other pieces exploded in
        ''' turn. An entity that cannot be exploded adds nothing (logged).
        ''' </summary>
        Private Shared Sub explodeEnts_toPolyLines(Ent As Entity, ByRef Polys As DBObjectCollection)
            If Polys Is Nothing Then Polys = New DBObjectCollection
            Dim Pieces As New DBObjectCollection
            Try
                Ent.Explode(Pieces)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Objekt '" & Ent.GetType.ToString & "' kann nicht in Polylinien zerlegt werden", "TORTERIO.ELDATIA.WelroNor.ELDATIAResultObj.explodeEnts_toPolyLines", ex, TORTERIOMessaging.MsgTypes.Verbose, False, Nothing)
                Exit Sub
            End Try
            For Each Piece As Entity In Pieces
                If TypeOf Piece Is Arc Then
                    Polys.Add(TORTERIOAcPLine.createLwPolyWCS(CType(Piece, Arc)))
                ElseIf TypeOf Piece Is Circle Then
                    Polys.Add(TORTERIOAcPLine.createLwPolyWCS(CType(Piece, Circle)))
                ElseIf TypeOf Piece Is Line Then
                    Polys.Add(TORTERIOAcPLine.createLwPolyWCS(CType(Piece, Line)))
                ElseIf TypeOf Piece Is Polyline2d Then
                    Polys.Add(TORTERIOAcPLine.createLwPolyWCS(CType(Piece, Polyline2d)))
                ElseIf TypeOf Piece Is Polyline Then
                    Polys.Add(Piece)
                Else
                    explodeEnts_toPolyLines(Piece, Polys)
                End If
            Next
        End Sub
    End Class
End Class
End Namespace
