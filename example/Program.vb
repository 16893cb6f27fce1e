Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.ELDATIA
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' The library's example: checks a config database file, lists its configurations and trades, and
''' builds the result objects of a drawing (of the CAD host stand-in) per trade.
''' Usage: Example config-file drawing-file [config-id]
''' </summary>
Module Program
    ''' <summary>
    ''' Tolerance and SegDist go unchanged into every result creation and every label-in-area test
    ''' below, so both work with the same values.
    ''' </summary>
    Private Const Tolerance As Double = 0.01
    Private Const SegDist As Double = 20

    ''' <summary>
    ''' Returns 1 when arguments are missing, when no config file is accepted or when the requested
    ''' configuration id is not listed, and 0 after the results are printed.
    ''' </summary>
    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Example config-file(.mdb, .sqldef, .webdef) drawing-file [config-id]")
            Return 1
        End If
        ' getFullFilenameChecked takes no path, so the argument is stored in the shared property
        ' first; the checked name then replaces it.
        ELDATIAConfigDb.ELDATIAConfig_MdbFullFileName = args(0)
        Dim cfgFile As String = ELDATIAConfigDb.getFullFilenameChecked(True)
        If cfgFile = "" Then
            Console.WriteLine("No config database accepted.")
            Return 1
        End If
        ELDATIAConfigDb.ELDATIAConfig_MdbFullFileName = cfgFile
        Console.WriteLine("Config database: " & cfgFile)

        Dim configs As List(Of WelroNor.ELDATIAConfigItem) = ELDATIAConfigDb.getConfigNames()
        For Each c In configs
            Console.WriteLine("  config " & c.ConfigID & ": " & c.ToString)
        Next
        ' With two arguments the first configuration is taken; with a third, the one whose
        ' ConfigID as text equals it, e.g. "7" picks ConfigID 7. An empty list gives Nothing.
        Dim cfg = configs.FirstOrDefault(Function(c) args.Length < 3 OrElse c.ConfigID.ToString = args(2))
        If cfg Is Nothing Then
            Console.WriteLine("No such configuration.")
            Return 1
        End If
        Dim gewerke As List(Of WelroNor.ELDATIAGewerkItem) = ELDATIAConfigDb.getGewerkItems(cfg.ConfigID)
        For Each g In gewerke
            Console.WriteLine("  trade " & g.GewerkID & ": " & g.getErrHypLnkStr & " (" & g.ImportGeomObjectName & " on " & g.ImportGeomLayerNames & ", labels " & g.ImportLabelObjectName & " on " & g.ImportLabelLayerNames & ")")
        Next

        ' The full path matters because DrawSamplePlan puts the block file in the drawing's
        ' directory. A missing drawing is drawn first, so a new file name runs on the sample plan.
        Dim dwgFile As String = IO.Path.GetFullPath(args(1))
        If Not IO.File.Exists(dwgFile) Then DrawSamplePlan(dwgFile)
        ' Database(False, True) starts empty and is filled from the file.
        Dim db As New Database(False, True)
        db.ReadDwgFile(dwgFile, IO.FileShare.Read, False, "")
        Dim doc As New Bricscad.ApplicationServices.Document(db)
        ' One attTrans collection is shared by every result creation and attribute lookup of the
        ' run.
        Dim attTrans As New Collection

        Dim all As New List(Of WelroNor.ELDATIAResultObj)
        ' The transaction is never committed, so the layers and result objects added here are
        ' dropped when it is disposed, and the drawing file is never saved.
        Using tr = db.TransactionManager.StartTransaction
            Dim ms = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            For Each g In gewerke
                Dim filter As New WelroNor.ELDATIASelectFilter(g)
                ' One result layer per trade, created with colour index 3 when missing and reused
                ' otherwise.
                Dim layerId = TORTERIOAcTools.createLayer(tr, db, g.ELDATIAResultLayerName, 3, -1, 0, "", True, True, 0)
                Dim results As New List(Of WelroNor.ELDATIAResultObj)
                ' If(..., {}) turns a Nothing selection into an empty loop.
                For Each id As ObjectId In If(filter.getOrigGeomObjects(doc), {})
                    Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                    results.AddRange(WelroNor.ELDATIAResultObj.createEldatiaObj(tr, ms, ent, filter, layerId, g.GewerkID, cfg.ConfigID, SegDist, Tolerance, dwgFile, attTrans, Matrix3d.Identity))
                Next
                ' Labels come after the geometry because they are matched only against the areas
                ' collected in results for this trade.
                For Each id As ObjectId In If(filter.getOrigLabelObjects(doc), {})
                    Dim lbl As New WelroNor.ELDATIAResultLabel(id, id, g.GewerkID, cfg.ConfigID, dwgFile, True, Matrix3d.Identity)
                    Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                    ' A text gives its string, a block the attribute named by filter.pIDVar; any
                    ' other entity leaves the value unset.
                    If TypeOf ent Is DBText Then
                        lbl.pIDResultValue = CType(ent, DBText).TextString
                    ElseIf TypeOf ent Is BlockReference Then
                        lbl.pIDResultValue = WelroNor.ELDATIAResultObj.getTranslatedAttValue(tr, ent, filter.pIDVar, attTrans)
                    End If
                    lbl.getPosition(tr)
                    ' A label inside several areas is added to each, and each takes its ID;
                    ' pAreaObj keeps the last one.
                    For Each area In results.OfType(Of WelroNor.ELDATIAResultArea)
                        If lbl.isInsidePolygon(area, Tolerance, SegDist, 5, 1) Then
                            area.addLabel(lbl)
                            lbl.pAreaObj = area
                            area.pIDResultValue = lbl.IDValue
                        End If
                    Next
                    ' A label joins the results whether or not it lies inside an area.
                    results.Add(lbl)
                Next
                all.AddRange(results)
            Next

            Console.WriteLine("Results in " & dwgFile & ":")
            For Each r In all
                Dim where As String = ""
                If TypeOf r Is WelroNor.ELDATIAResultArea Then
                    where = "area " & CType(r, WelroNor.ELDATIAResultArea).getArea(tr).ToString("0.00")
                ElseIf TypeOf r Is WelroNor.ELDATIAResultPoint Then
                    Dim p As Point3d = CType(r, WelroNor.ELDATIAResultPoint).getPosition(tr)
                    where = "at " & p.X.ToString("0.00") & "," & p.Y.ToString("0.00")
                End If
                ' The nested type name loses its prefix, e.g.
                ' "TORTERIO.ELDATIA.WelroNor+ELDATIAResultArea" prints as "Area".
                Console.WriteLine("  " & r.Type.Replace("TORTERIO.ELDATIA.WelroNor+ELDATIAResult", "").PadRight(10) & " trade " & r.GewerkID & "  ID '" & r.IDValue & "'  " & where & "  " & r.pErrString)
            Next
            For Each r In all
                ' Each result is checked against the results of all trades, and each one with a
                ' match prints its own line, so one pair of equal IDs can give two lines.
                If r.IDisOK AndAlso r.getDoubleIDs(all, True, True).Count > 0 Then
                    Console.WriteLine("  ID found twice: '" & r.IDValue & "' (" & r.Type.Replace("TORTERIO.ELDATIA.WelroNor+ELDATIAResult", "") & ", handle " & r.AcadHandle & ")")
                End If
            Next
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' What a user draws in the CAD program: three rooms with room-number blocks (attribute NR),
    ''' one of them twice, an open outline, and a terrace hatch with its text, on the layers that the
    ''' sample configuration names.
    ''' </summary>
    Private Sub DrawSamplePlan(dwgFile As String)
        ' The block is named after this file without extension, RAUMNR, when BlockRefInsert reads
        ' it.
        Dim blockFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(dwgFile), "RAUMNR.dwg")
        ' Database(True, True) builds the default tables that a new drawing needs.
        Dim blk As New Database(True, True)
        Using tr = blk.TransactionManager.StartTransaction
            Dim ms = TORTERIOAcTools.getModelSpace(tr, blk, OpenMode.ForWrite)
            ms.AppendEntity(New Circle(New Point3d(0, 0, 0), 0.3))
            ms.AppendEntity(New AttributeDefinition With {.Tag = "NR", .TextString = "?", .Position = New Point3d(0.4, 0, 0)})
        End Using
        blk.SaveAs(blockFile, DwgVersion.Current)

        Dim db As New Database(True, True)
        Using tr = db.TransactionManager.StartTransaction
            Dim ms = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            ' The first three are rectangles with shared edges (5×4, 5×4, 10×3); the fourth has
            ' three points and stays open, because i < 3 fails for i = 3.
            Dim rooms As New List(Of Point2d()) From {
                {New Point2d() {New Point2d(0, 0), New Point2d(5, 0), New Point2d(5, 4), New Point2d(0, 4)}},
                {New Point2d() {New Point2d(5, 0), New Point2d(10, 0), New Point2d(10, 4), New Point2d(5, 4)}},
                {New Point2d() {New Point2d(0, 4), New Point2d(10, 4), New Point2d(10, 7), New Point2d(0, 7)}},
                {New Point2d() {New Point2d(12, 0), New Point2d(15, 0), New Point2d(15, 3)}}}
            For i As Integer = 0 To rooms.Count - 1
                Dim pl As New Polyline With {.Layer = "RAUM"}
                For v As Integer = 0 To rooms(i).Length - 1
                    pl.AddVertexAt(v, rooms(i)(v), 0, 0, 0)
                Next
                pl.Closed = (i < 3)
                ms.AppendEntity(pl)
            Next
            Dim nrLayer = TORTERIOAcTools.createLayer(tr, db, "RAUMNR", 2, -1, 0, "", True, True, 0)
            ' R101 goes into the first room at (2.5, 2) and into the third at (5, 5.5), which
            ' gives a duplicate ID; R102 goes into the second room at (7.5, 2).
            For Each lbl In {Tuple.Create(2.5, 2.0, "R101"), Tuple.Create(7.5, 2.0, "R102"), Tuple.Create(5.0, 5.5, "R101")}
                Dim id = TORTERIOAcTools.BlockRefInsert(tr, ms, blockFile, New Point3d(lbl.Item1, lbl.Item2, 0), nrLayer, New Scale3d(1, 1, 1), 0, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors)
                ' The insert copies the definition's default "?", so NR is overwritten with the
                ' room number.
                TORTERIOAcTools.BlockRefSetAttValue(tr, CType(tr.GetObject(id, OpenMode.ForWrite), BlockReference).AttributeCollection, "NR", lbl.Item3, False, False)
            Next
            Dim terrace As New Hatch With {.Layer = "TERRASSE"}
            ' The terrace is a 10×3 rectangle below the rooms, from y = -4 to -1, with straight
            ' edges (all bulges 0); its text T1 at (4, -3) lies inside it.
            terrace.AppendLoop(HatchLoopTypes.Outer, New Point2dCollection From {New Point2d(0, -4), New Point2d(10, -4), New Point2d(10, -1), New Point2d(0, -1)}, {0, 0, 0, 0})
            ms.AppendEntity(terrace)
            ms.AppendEntity(New DBText With {.Position = New Point3d(4, -3, 0), .TextString = "T1", .Layer = "TERRASSE_TXT"})
            ' Commit comes before SaveAs so that the appended entities are in the saved file.
            tr.Commit()
        End Using
        db.SaveAs(dwgFile, DwgVersion.Current)
        Console.WriteLine("Drew the sample plan " & dwgFile)
    End Sub
End Module
