Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.ELDATIA
Imports TORTERIO.ELDATIA.WelroNor
Imports TORTERIO.TORTERIOAcadConn
Imports C = TORTERIO.ELDATIA.ELDATIAConfigDb

''' <summary>Selection, result objects, links, errors, labels and xrefs on the CAD host stand-in, and the rules of the own TORTERIOAcadConn layer.</summary>
Public Class DrawingTests
    ''' <summary>
    ''' 100 + 12.5π = 10·10 + π·5²/2, the area of a 10 by 10 square whose top side is replaced by a
    ''' half circle of radius 5. 30 + 5π is its outline: three sides of 10 plus π·5. The cap reaches
    ''' y 15, as AreaAndLineProperties checks.
    ''' </summary>
    Private Shared ReadOnly RoomArea As Double = 100 + 12.5 * Math.PI, RoomLength As Double = 30 + 5 * Math.PI

    Private Shared Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ''' <summary>The selection filter of trade 5 (type 1 point, 2 line, 3 area) on layer SRC.</summary>
    Private Shared Function Filter(type As Integer, objType As String, Optional labelType As String = "TEXTINHALT", Optional idVar As String = "") As ELDATIASelectFilter
        ' Trade 5 takes geometry only from layer SRC, but labels from any layer.
        Return New ELDATIASelectFilter(New ELDATIAGewerkItem With {.GewerkType = type, .GewerkID = 5, .ImportGeomLayerNames = "SRC", .ImportGeomObjectName = objType,
                                       .ImportLabelLayerNames = "*", .ImportLabelObjectName = labelType, .ImportIDVar = idVar})
    End Function

    ''' <summary>Results of Ent (first appended to model space on SRC when new) on layer ELD, as the program builds them.</summary>
    Private Shared Function Build(db As Database, ent As Entity, f As ELDATIASelectFilter) As List(Of ELDATIAResultObj)
        ' Add runs only for entities not yet in a database, so sources that are already in the
        ' drawing, such as inserted blocks, are not appended twice.
        If ent.IsNewObject Then Add(db, "SRC", ent)
        Dim tr As Transaction = db.TransactionManager.StartTransaction
        Dim lid As ObjectId = TORTERIOAcTools.createLayer(tr, db, "ELD", 3, -1, 0, "", True, True, 0)
        ' The transaction is left open and is never committed. Callers read the results through
        ' their own transactions on the same database. The drawing path ends in plan.dwg, which
        ' PointProperties expects back from getAcadFileName.
        Return ELDATIAResultObj.createEldatiaObj(tr, TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite), ent, f, lid, 5, 1, 1, 0.01, "/tmp/x/plan.dwg", Nothing, Matrix3d.Identity)
    End Function

    Private Shared Function PaperSpace(tr As Transaction, db As Database) As BlockTableRecord
        ' The block table is opened only to look up the paper-space record, which is then opened
        ' for write so that entities can be appended.
        Return CType(tr.GetObject(CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.PaperSpace), OpenMode.ForWrite), BlockTableRecord)
    End Function

    ''' <summary>Model space: room, line and text on SRC, a room on OTHER; paper space: a room on SRC.</summary>
    Private Shared Function SelPlan(names As Dictionary(Of Long, String)) As Document
        Dim db As New Database(True, True)
        ' The order of ids is room, line, text, then other and paper below. The loop after these
        ' lines names them by that index, keyed by handle value, so asserts can compare readable
        ' names.
        Dim ids As List(Of ObjectId) = Add(db, "SRC", Room(), New Line(P(0, 0), P(5, 5)), New DBText With {.Position = P(2, 2), .TextString = "R101"}).ToList
        ids.AddRange(Add(db, "OTHER", Room(20)))
        Dim paperRoom As Polyline = Room(40)
        paperRoom.Layer = "SRC"
        ids.Add(PaperSpace(db.TransactionManager.StartTransaction, db).AppendEntity(paperRoom))
        For i As Integer = 0 To 4
            names(ids(i).Handle.Value) = {"room", "line", "text", "other", "paper"}(i)
        Next
        Return New Document(db)
    End Function

    Private Shared Function Named(ids As ObjectId(), names As Dictionary(Of Long, String)) As String
        ' A selection of Nothing becomes "", which lets an empty result be compared as a string.
        Return If(ids Is Nothing, "", String.Join(",", ids.Select(Function(i) names(i.Handle.Value))))
    End Function

    <Fact>
    Public Sub SelectSourcesAndLabels()
        Dim names As New Dictionary(Of Long, String), doc As Document = SelPlan(names)
        Dim area As ELDATIASelectFilter = Filter(3, "LWPOLY")
        ' The LWPOLY area filter is expected to take the room and the line on SRC, but not the
        ' text, the room on OTHER or the paper-space room.
        Assert.Equal("room,line", Named(area.getOrigGeomObjects(doc), names))
        Assert.Equal("text", Named(area.getOrigLabelObjects(doc), names))
        ' With Include_Layout set, the room in paper space is selected too.
        area.Include_Layout = True
        Assert.Equal("room,line,paper", Named(area.getOrigGeomObjects(doc), names))
        Assert.Equal("text", Named(Filter(1, "TEXT").getOrigGeomObjects(doc), names))
        ' A point filter of type TEXT has no separate labels, so the label query returns Nothing.
        ' The next asserts expect Nothing as well, not an empty array, for a type with no match
        ' and for a missing document.
        Assert.Null(Filter(1, "TEXT").getOrigLabelObjects(doc))
        Assert.Null(Filter(3, "CIRCLE").getOrigGeomObjects(doc))
        Assert.Null(Filter(3, "LWPOLY").getOrigGeomObjects(Nothing))
    End Sub

    <Theory>
    <InlineData("LWPOLYLINE,LINE", "SRC", True, "room,line")>
    <InlineData("lwpolyline", "s?c", False, "room,paper")>
    <InlineData("*", "SRC,OTH*", True, "room,line,text,other")>
    <InlineData("CIRCLE", "*", False, "")>
    Public Sub SelectionByTypeLayerAndSpace(types As String, layers As String, modelOnly As Boolean, expected As String)
        Dim names As New Dictionary(Of Long, String), doc As Document = SelPlan(names)
        Dim sel As Bricscad.EditorInput.SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, types, layers, modelOnly, False, "")
        Assert.Equal(expected, If(sel Is Nothing, "", Named(sel.GetObjectIds, names)))
    End Sub

    Private Shared Function Source(kind As String, db As Database) As Entity
        Select Case kind
            Case "block" : Return Insert(db, BlockFile("RNR", "NR=R101"), P(5, 5))
            Case "text" : Return New DBText With {.Position = P(2, 3), .TextString = "R102"}
            Case "dim" : Return New AlignedDimension With {.TextPosition = P(4, 6)}
            Case "arc" : Return New Arc(P(1, 1), 2, 0, Math.PI / 2)
            Case "circle" : Return New Circle(P(1, 1), 10)
            Case "line" : Return New Line(P(0, 0), P(3, 4))
            Case "room" : Return Room()
            Case "room2d" : Return New Polyline2d(Pts(0, 0, 10, 0, 10, 10, 0, 10), {0, 0, 1, 0}, True)
            Case "open" : Return PL(False, 0, 0, 0, 10, 0, 0, 10, 10, 0)
        End Select
        ' Every kind not listed above, such as "hatch" and "flat", becomes a hatch. "flat" gets an
        ' outer loop of height 0 and no hole. The others get a 10 by 10 square with a triangular
        ' hole of area 2.
        Dim h As New Hatch, s As Double = If(kind = "flat", 0, 10)
        h.AppendLoop(HatchLoopTypes.Outer, New Point2dCollection From {New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, s), New Point2d(0, s)}, {0, 0, 0, 0})
        ' The hole is left out of the expected "hatch" results: 100 and 40 are the area and
        ' perimeter of the outer square alone.
        If s > 0 Then h.AppendLoop(HatchLoopTypes.Inner, New Point2dCollection From {New Point2d(2, 2), New Point2d(4, 2), New Point2d(4, 4)}, {0, 0, 0})
        Return h
    End Function

    ''' <summary>
    ''' Points: position of the result and its ID; lines: total length and count of results; areas:
    ''' area and length; errors: the reason.
    ''' </summary>
    <Theory>
    <InlineData("block", 1, "Point", 5, 5, 0, "R101")>
    <InlineData("text", 1, "Point", 2, 3, 0, "R102")>
    <InlineData("dim", 1, "Point", 4, 6, 0, "")>
    <InlineData("line", 1, "ErrorObj", 0, 0, 0, "")>
    <InlineData("arc", 2, "Line", Math.PI, 1, 0, "")>
    <InlineData("circle", 2, "Line", 20 * Math.PI, 1, 0, "")>
    <InlineData("line", 2, "Line", 5, 1, 0, "")>
    <InlineData("room", 2, "Line", 30 + 5 * Math.PI, 1, 0, "")>
    <InlineData("room2d", 2, "Line", 30 + 5 * Math.PI, 1, 0, "")>
    <InlineData("block", 2, "Line", 8, 4, 0, "")>
    <InlineData("room", 3, "Area", 100 + 12.5 * Math.PI, 30 + 5 * Math.PI, 0, "")>
    <InlineData("room2d", 3, "Area", 100 + 12.5 * Math.PI, 30 + 5 * Math.PI, 1.6, "")>
    <InlineData("circle", 3, "Area", 100 * Math.PI, 20 * Math.PI, 0.7, "")>
    <InlineData("hatch", 3, "Area", 100, 40, 0, "")>
    <InlineData("flat", 3, "ErrorObj", 0, 0, 0, "Fläche = 0")>
    <InlineData("open", 3, "ErrorObj", 0, 0, 0, "nicht geschlossene Geometrie")>
    <InlineData("line", 3, "ErrorObj", 0, 0, 0, "Undefinierter AutoCAD-Geometrietyp")>
    Public Sub CreateEldatiaObj(kind As String, type As Integer, cls As String, v1 As Double, v2 As Double, tol As Double, text As String)
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        ' Blocks read their ID from an attribute, and everything else from the text content. The
        ' ID variable "nr" is what gives the block result its ID "R101".
        Dim res As List(Of ELDATIAResultObj) = Build(db, Source(kind, db), Filter(type, "LWPOLY", If(kind = "block", "BLOCK-ATTRIBUTNAME", "TEXTINHALT"), "nr"))
        Assert.All(res, Sub(r) Assert.Equal("ELDATIAResult" & cls, r.GetType.Name))
        ' The extra 1e-9 on both sides keeps rows with tol 0 from failing on floating-point
        ' rounding.
        Dim near = Sub(e As Double, a As Double) Assert.InRange(a, e - tol - 0.000000001, e + tol + 0.000000001)
        Select Case cls
            Case "Point"
                Dim pt As DBPoint = CType(tr.GetObject(res.Single.pEldatiaEntID, OpenMode.ForRead), DBPoint)
                Assert.Equal(P(v1, v2), pt.Position)
                Assert.Equal("ELD", pt.Layer)
                Assert.Equal(text, res.Single.IDValue)
            Case "Line"
                ' A source may yield several line results, so their lengths are summed before the
                ' total is compared.
                near(v1, res.Sum(Function(r) TORTERIOAcTools.CurveLength(CType(r, ELDATIAResultLine).getEldatiaPoly(tr, OpenMode.ForRead))))
                Assert.Equal(CInt(v2), res.Count)
            Case "Area"
                near(v1, CType(res.Single, ELDATIAResultArea).getArea(tr))
                near(v2, CType(res.Single, ELDATIAResultArea).getLength(tr))
            Case Else
                ' For error rows, an empty text is contained in any message, so only the class is
                ' checked.
                Assert.Contains(text, res.Single.pErrString)
        End Select
    End Sub

    <Fact>
    Public Sub PointProperties()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim br As BlockReference = Insert(db, BlockFile("RNR", "NR=R101", "NAME=it's"), P(5, 5))
        br.Rotation = 0.5 : br.ScaleFactors = New Scale3d(2, 2, 2)
        Dim pt = CType(Build(db, br, Filter(1, "BLOCK", "BLOCK-ATTRIBUTNAME", "NR")).Single, ELDATIAResultPoint)
        Assert.Equal(P(5, 5), pt.getPosition(tr))
        Assert.Equal(0.5, pt.getRotation(tr), 9)
        Assert.Equal(New Scale3d(2, 2, 2), pt.getScale(tr))
        Assert.Equal("RNR", pt.getBlockName(tr))
        ' Each attribute is written as "\nTAG:value\n". The apostrophe of "it's" is expected to be
        ' dropped.
        Assert.Equal("\nNR:R101\nNAME:its\n", pt.getAttributesSqlStr(tr, Nothing))
        Assert.Equal("SRC", pt.getLayerName(tr))
        Assert.Equal(Drawing.Color.Red.ToArgb, pt.GetColor(tr, New Document(db)))
        Assert.Equal("plan.dwg", pt.getAcadFileName)
        ' AcadHandle is "&h" followed by the hex handle of the created point.
        Assert.Equal("&h" & Hex(pt.pEldatiaEntID.Handle.Value), pt.AcadHandle)
        Assert.Equal(P(5, 5), pt.getExtents(tr).MaxPoint)
        ' A label block's extents with its attribute texts, then its own: each mode computes its own.
        Dim lbl As New ELDATIAResultLabel(br.ObjectId, br.ObjectId, 5, 1, "", True, Matrix3d.Identity)
        Assert.NotEqual(br.GeometricExtents, lbl.getExtents(tr, True))
        Assert.Equal(br.GeometricExtents, lbl.getExtents(tr))
    End Sub

    <Fact>
    Public Sub AreaAndLineProperties()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim area = CType(Build(db, Room(), Filter(3, "LWPOLY")).Single, ELDATIAResultArea)
        Assert.Equal(RoomArea, area.Area, 9)
        ' The 28 points are expected for the room's outline, with its half-circle cap included.
        ' The segmented vertices requested with argument 1000 are expected to be just the 4
        ' corners.
        Assert.Equal(28, area.Pnts.Count)
        Assert.Equal(RoomLength, area.getLength(tr), 9)
        Assert.Equal("ELD", area.getEldatiaPoly(tr, OpenMode.ForRead).Layer)
        ' The maximum y of 15 comes from the top of the half circle, 5 above the square's top edge
        ' at y 10.
        Assert.Equal(P(10, 15), area.getExtents(tr).MaxPoint)
        Assert.Equal(4, area.getSegmentedVertizes(tr, 1000).Count)
        Dim txt = CType(Build(db, New DBText With {.Position = P(2, 2), .TextString = "R101"}, Filter(1, "TEXT")).Single, ELDATIAResultPoint)
        ' The label is made from a text result and attached to the area. The area's attribute
        ' string then comes from that label's text.
        Dim lbl As New ELDATIAResultLabel(txt.pEldatiaEntID, txt.pOrigEntID, area, 5, 1, "", True, Matrix3d.Identity)
        area.addLabel(lbl)
        Assert.Equal("\nTEXT:R101\n", area.getAttributesSqlStr(tr, Nothing))
        area.removeLabel(lbl)
        Assert.Empty(area.Labels)
        ' The open polyline ends 0.005 from its start, so it counts as closed with tolerance 0.01
        ' but not with 0.001.
        Dim line = CType(Build(db, PL(False, 0, 0, 0, 3, 4, 0, 0.005, 0, 0), Filter(2, "LWPOLY")).Single, ELDATIAResultLine)
        Assert.Equal({P(0, 0), P(0.005, 0)}, line.getPntsStartEnd(tr))
        Assert.True(line.isClosed(tr, 0.01))
        Assert.False(line.isClosed(tr, 0.001))
    End Sub

    ''' <summary>The room with its half circle cap: every form of the test agrees.</summary>
    <Theory>
    <InlineData(5, 5, True)>
    <InlineData(5, 14, True)>
    <InlineData(9.5, 14, False)>
    <InlineData(20, 5, False)>
    <InlineData(10, 5, True)>
    Public Sub PointInsideArea(x As Double, y As Double, inside As Boolean)
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim crv As Polyline = Room()
        Dim area = CType(Build(db, crv, Filter(3, "LWPOLY")).Single, ELDATIAResultArea)
        ' A text without content is used here only as a point source at (x,y).
        Dim pt = CType(Build(db, New DBText With {.Position = P(x, y)}, Filter(1, "TEXT")).Single, ELDATIAResultPoint)
        Assert.Equal(inside, area.isInsidePolygon(P(x, y), 0.01))
        Assert.Equal(inside, ELDATIAResultObj.isInsidePolygon(crv, P(x, y), 0.01, 1, 5, 5))
        Assert.Equal(inside, ELDATIAResultObj.isInsidePolygon(area, P(x, y), 0.01, 1, 5, 5))
        Assert.Equal(inside, ELDATIAResultObj.isInsidePolygon_OLD(crv, P(x, y), 0.01, 5, 5))
        Assert.Equal(inside, pt.isInsidePolygon(crv, 0.01, 1, 5, 5))
        Assert.Equal(inside, pt.isInsidePolygon(area, 0.01, 1, 5, 5))
    End Sub

    <Fact>
    Public Sub OnLineAndCrossing()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim line = CType(Build(db, New Line(P(0, 0), P(10, 0)), Filter(2, "LINE")).Single, ELDATIAResultLine)
        ' 0.005 off the line lies within tolerance 0.01, while 1 off does not.
        Assert.True(ELDATIAResultObj.isonLine(line, P(5, 0.005), 0.01, 1, 5, 5))
        Assert.False(ELDATIAResultObj.isonLine(line, P(5, 1), 0.01, 1, 5, 5))
        ' The square spans x to x+4 and y 8 to 12. At x 8 it crosses the room's right side at x
        ' 10. At x 12 it lies wholly right of the room, which ends at x 10.
        Dim cross = Function(x As Double) CType(Build(db, PL(True, x, 8, 0, x + 4, 8, 0, x + 4, 12, 0), Filter(3, "LWPOLY")).Single, ELDATIAResultArea).isInsidePolylineCrossing(tr, Room(), 0.01, 1, 5, 5)
        Assert.True(cross(8))
        Assert.False(cross(12))
    End Sub

    <Fact>
    Public Sub DoubleIDsFilterAndOrder()
        Dim db As New Database(True, True)
        ' The third polygon is a right triangle with legs 2, so its area is 2. It gets trade 6
        ' below, while the other four areas keep trade 5.
        Dim objs As List(Of ELDATIAResultObj) = {Room(), Room(20), PL(True, 40, 0, 0, 42, 0, 0, 42, 2, 0), Room(60), Room(80)}.SelectMany(Function(e) Build(db, e, Filter(3, "LWPOLY"))).ToList
        For i As Integer = 0 To 4
            objs(i).pIDResultValue = {"R1", "r1", "R1", " ", "R2"}(i)
        Next
        objs(2).pGewerkID = 6
        Dim txt As ObjectId = Add(db, "SRC", New DBText)(0)
        objs.Add(New ELDATIAResultLabel(txt, txt, CType(objs(0), ELDATIAResultArea), 5, 1, "", True, Matrix3d.Identity) With {.pIDResultValue = "R1"})
        Assert.False(objs(0).IDisDoubled)
        ' Only objs(1) counts as a double of objs(0): "r1" equals "R1" regardless of case. objs(2)
        ' is skipped for its other trade, and the label is skipped too. The call with True as
        ' third argument is the one that sets IDisDoubled, which is false before it.
        Assert.Equal({objs(1)}, objs(0).getDoubleIDs(objs, False, True))
        Assert.True(objs(0).IDisDoubled)
        Assert.Equal({objs(1)}, objs(0).getDoubleIDs(objs, False, False))
        Assert.Empty(objs(0).getDoubleIDs(objs, True, False))
        ' Only the blank ID " " is not OK. The label with "R1" and the doubled areas still pass.
        Assert.Equal({True, True, True, False, True, True}, objs.Select(Function(o) o.IDisOK))
        Dim gewerk5 As New ELDATIAGewerkItem With {.GewerkID = 5}
        ' For trade 5 with False, the trade-6 triangle and the label are left out. With True, or
        ' with no trade, five objects are expected.
        Assert.Equal({objs(0), objs(1), objs(3), objs(4)}, ELDATIAResultObj.getFilteredObjs(objs, gewerk5, False))
        Assert.Equal(5, ELDATIAResultObj.getFilteredObjs(objs, gewerk5, True).Count)
        Assert.Equal(5, ELDATIAResultObj.getFilteredObjs(objs, Nothing, False).Count)
        objs.Sort(New EldatiaObjectSizeComparer)
        Dim r As Double = Math.Round(RoomArea, 9)
        ' Sorted by size: the label has area 0, the triangle 2, then the four rooms. Rounding to 9
        ' places lets the rooms' computed areas compare equal.
        Assert.Equal({0, 2, r, r, r, r}, objs.Select(Function(o) Math.Round(o.Area, 9)))
    End Sub

    Private Shared Function XData(o As DBObject) As String
        Return String.Join("|", o.XData.Select(Function(t) t.TypeCode & ":" & CStr(t.Value)))
    End Function

    <Fact>
    Public Sub LinkResultsToSources()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim ids As ObjectId() = Add(db, "SRC", Room(), New DBText With {.TextString = "R1"})
        Dim geo As Entity = tr.GetObject(ids(0), OpenMode.ForWrite), txt As Entity = tr.GetObject(ids(1), OpenMode.ForWrite)
        Assert.True(ELDATIAResultObj.saveEedData(geo, False, txt))
        ' XData is written as the application name (1001) followed by two strings (1000): the key
        ' and the hex handle of the text.
        Assert.Equal("1001:ELDATIA|1000:ELDATIA_HANDLE_OUTLINE|1000:" & Hex(ids(1).Handle.Value), XData(geo))
        Assert.False(ELDATIAResultObj.saveEedData(geo, True, Nothing))
        ELDATIAResultObj.setEedValues(tr, ids(0), ids(1), "R1")
        ' setEedValues links both ways. The room now holds ELDATIA_HANDLE_ID pointing at the text,
        ' and its earlier outline entry is replaced rather than kept. The text gets
        ' ELDATIA_HANDLE_OUTLINE pointing back at the room.
        Assert.Equal("1001:ELDATIA|1000:ELDATIA_HANDLE_ID|1000:" & Hex(ids(1).Handle.Value), XData(geo))
        Assert.Equal("1001:ELDATIA|1000:ELDATIA_HANDLE_OUTLINE|1000:" & Hex(ids(0).Handle.Value), XData(txt))
        ELDATIAResultObj.setHyperlink(geo, "Raum/Fläche")
        ELDATIAResultObj.setHyperlink(tr, ids(0), "Raum/Fläche")
        ' Both overloads add a link, so the room ends up with two hyperlinks of the same name.
        Assert.Equal({"Raum/Fläche", "Raum/Fläche"}, geo.Hyperlinks.Select(Function(h) h.Name))
    End Sub

    <Fact>
    Public Sub ShowErrors()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        TORTERIOAcTools.createLayer(tr, db, "SRC", 1, -1, 0, "", True, True, 0)
        Dim open As Polyline = PL(False, 3, 4, 0, 10, 4, 0, 10, 10, 0)
        open.Layer = "SRC"
        ' The open polyline goes into paper space, so its error text has to add "(nicht in
        ' Modellbereich)".
        PaperSpace(tr, db).AppendEntity(open)
        Dim err As ELDATIAResultObj = Build(db, open, Filter(3, "LWPOLY")).Single
        Assert.True(err.hasErrors)
        Assert.Equal("Fehler: Fehler bei Flächenelement: nicht geschlossene Geometrie (nicht in Modellbereich)", err.getNode.Text)
        ' A marker file that does not exist must not insert anything. Only the call with the real
        ' marker below adds the single block reference that is checked afterwards.
        err.MarkErrWithBlock(tr, New Document(db), "/nonexistent/ERR.dwg", "FEHLER")
        Dim marker As String = BlockFile("ERRMARK", "BEZEICHNUNG=?", "kategorie=?")
        err.MarkErrWithBlock(tr, New Document(db), marker, "FEHLER")
        ' The marker file is deleted right after insertion, so the asserts below rely only on what
        ' was copied into the drawing.
        Directory.Delete(Path.GetDirectoryName(marker), True)
        Dim br As BlockReference = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForRead).Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).OfType(Of BlockReference).Single
        ' The marker sits at the first vertex (3,4) in model space, although its source is in
        ' paper space. Its attributes are found by a tag written in another case than their
        ' definition.
        Assert.Equal(P(3, 4), br.Position)
        Assert.Equal("FEHLER", br.Layer)
        Assert.Equal(err.pErrString, TORTERIOAcTools.BlockRefGetAttValue(tr, br.AttributeCollection, "Bezeichnung"))
        Assert.Equal("ELDATIA", TORTERIOAcTools.BlockRefGetAttValue(tr, br.AttributeCollection, "Kategorie"))

        Dim area = CType(Build(db, Room(), Filter(3, "LWPOLY")).Single, ELDATIAResultArea)
        Assert.False(area.hasErrors)
        ' A message of blanks only is ignored. Others are trimmed and each is followed by vbCrLf.
        area.addErrString("   ")
        Assert.False(area.hasErrors)
        area.addErrString(" Mehr als ein Label ")
        area.addErrString("zweiter")
        Assert.Equal("Mehr als ein Label" & vbCrLf & "zweiter" & vbCrLf, area.pErrString)
        For i As Integer = 1 To 2
            area.addLabel(New ELDATIAResultLabel(area.pEldatiaEntID, area.pOrigEntID, area, 5, 1, "", True, Matrix3d.Identity))
        Next
        Dim node As Windows.Forms.TreeNode = area.getNode
        ' The node shows the messages with their line breaks turned into spaces. With two labels
        ' attached, it gets one child node per label.
        Assert.Equal("Fläche: Mehr als ein Label    zweiter", node.Text)
        Assert.Equal({"Mehrfachlabel in Fläche", "Mehrfachlabel in Fläche"}, node.Nodes.Cast(Of Windows.Forms.TreeNode).Select(Function(n) n.Text))
    End Sub

    <Fact>
    Public Sub AttributeTagTranslation()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim br As BlockReference = Insert(db, BlockFile("RNR", "ALTNR=R7", "Use=Buero"), P(5, 5))
        Dim trans As New Collection, ti As New ELDATIAAttTranslateItem("rnr", "altnr", "NR")
        trans.Add(ti, ti.Key)
        ' The item maps tag ALTNR of block RNR to NR, so asking for "nr" returns the ALTNR value
        ' R7. "USE" has no translation and finds the attribute Use regardless of case.
        Assert.Equal({"R7", "Buero"}, {ELDATIAResultObj.getTranslatedAttValue(tr, br, "nr", trans), ELDATIAResultObj.getTranslatedAttValue(tr, br, "USE", trans)})
        Assert.True(ELDATIAResultObj.setTranslatedAttValue(tr, br, "NR", "R8", trans))
        ' Writing through the translated name NR has to change the attribute ALTNR.
        Assert.Equal("R8", TORTERIOAcTools.BlockRefGetAttValue(tr, br.AttributeCollection, "ALTNR"))
        Dim pt = CType(Build(db, br, Filter(1, "BLOCK", "BLOCK-ATTRIBUTNAME", "NR")).Single, ELDATIAResultPoint)
        ' With the translations, ALTNR is reported as NR and the tag Use in upper case.
        Assert.Equal("\nNR:R8\nUSE:Buero\n", pt.getAttributesSqlStr(tr, trans))
        ' Without translations (a new result: attributes are read once) the tags are cleaned the same way.
        Assert.Equal("\nALTNR:R8\nUSE:Buero\n", New ELDATIAResultLabel(br.ObjectId, br.ObjectId, 5, 1, "", True, Matrix3d.Identity).getAttributesSqlStr(tr, Nothing))
    End Sub

    ''' <summary>A label of the room whose ID R101 sits in a text or in the attribute NR of block RNR.</summary>
    <Theory>
    <InlineData("<TEXTINHALT>", True)>
    <InlineData("nr", True)>
    <InlineData("ROOMNO", True)>
    <InlineData("<BLOCKNAME>", False)>
    <InlineData("", False)>
    Public Sub WriteLabelID(tag As String, written As Boolean)
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim area = CType(Build(db, Room(), Filter(3, "LWPOLY")).Single, ELDATIAResultArea)
        Dim ent As Entity = If(tag = "<TEXTINHALT>", tr.GetObject(Add(db, "SRC", New DBText With {.TextString = "R101"})(0), OpenMode.ForRead), Insert(db, BlockFile("RNR", "NR=R101"), P(5, 5)))
        Dim lbl As New ELDATIAResultLabel(ent.ObjectId, ent.ObjectId, area, 5, 1, "", True, Matrix3d.Identity) With {.pIDAttTagString = tag, .pIDResultValue = "R101"}
        area.addLabel(lbl)
        area.pIDResultValue = "R101"
        Dim trans As New Collection
        Dim ti As New ELDATIAAttTranslateItem("RNR", "NR", "ROOMNO")
        trans.Add(ti, ti.Key)
        Assert.Equal(written, lbl.setIDValue(tr, "R9", trans))
        Dim expected As String = If(written, "R9", "R101")
        Assert.Equal(expected, If(TypeOf ent Is BlockReference, TORTERIOAcTools.BlockRefGetAttValue(tr, CType(ent, BlockReference).AttributeCollection, "NR"), CType(ent, DBText).TextString))
        ' Both the label and its area have to report the same ID: R9 when written, otherwise R101
        ' unchanged.
        Assert.Equal({expected, expected}, {lbl.IDValue, area.IDValue})
    End Sub

    <Fact>
    Public Sub LayoutConfigBlock()
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim k As New TORTERIODrawingKonfig
        ' The tag "dbexport" is given in lower case but read as DoDbExport. Tags the block lacks
        ' come back as "".
        k.AddBlk(tr, Insert(db, BlockFile("KONFIG", "dbexport=1", "CFGID=7", "XRef2DB=J", "FMSPFAD=P:\plan"), P(0, 0)))
        Assert.Equal({"1", "7", "J", "P:\plan", "", ""}, {k.DoDbExport, k.CFGID, k.XRef2DB, k.FMSPFAD, k.XRef2XML, k.ExportPlotter})
        k.AddBlk(tr, Insert(db, BlockFile("KONFIG2", "CFGID=8"), P(0, 0)))
        ' KONFIG2 has no dbexport, and DoDbExport turns "" again. A later block replaces all
        ' values instead of merging with the earlier one.
        Assert.Equal({"", "8"}, {k.DoDbExport, k.CFGID})
    End Sub

    ''' <summary>Outer loops first, whatever the order in the hatch; bulges kept; new objects.</summary>
    <Fact>
    Public Sub HatchLoopsToOutlines()
        Dim h As New Hatch
        h.AppendLoop(HatchLoopTypes.Inner, New Point2dCollection From {New Point2d(2, 2), New Point2d(4, 2), New Point2d(4, 4), New Point2d(2, 4)}, {0, 0, 0, 0})
        ' Bulge 1 on the side from (10,10) to (0,10) makes the same half-circle cap as the room.
        ' Although the inner 2 by 2 loop is added first, the outer outline has to come first, with
        ' area RoomArea, followed by 4.
        h.AppendLoop(HatchLoopTypes.Outer, New Point2dCollection From {New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, 10), New Point2d(0, 10)}, {0, 0, 1, 0})
        Dim res As Polyline() = TORTERIOAcHatch.getHatchOutlines(Nothing, h, 1).Cast(Of Polyline).ToArray
        Assert.Equal({Math.Round(RoomArea, 9), 4}, res.Select(Function(x) Math.Round(x.Area, 9)))
        Assert.All(res, Sub(x) Assert.True(x.Closed AndAlso x.IsNewObject))
    End Sub

    <Theory, InlineData("nr", "R101"), InlineData("Nr", "R101"), InlineData("NAME", "Büro"), InlineData("RAUM", "")>
    Public Sub AttributeTagsIgnoreCase(tag As String, value As String)
        Dim db As New Database(True, True), tr As Transaction = db.TransactionManager.StartTransaction
        Dim atts As AttributeCollection = Insert(db, BlockFile("RNR", "NR=R101", "name=Büro"), P(5, 5)).AttributeCollection
        ' Tags are matched regardless of case. The missing tag RAUM gives "", a failed write and
        ' no attribute reference.
        Assert.Equal(value, TORTERIOAcTools.BlockRefGetAttValue(tr, atts, tag))
        Assert.Equal(value <> "", TORTERIOAcTools.BlockRefSetAttValue(tr, atts, tag, "X", False, False))
        Assert.Equal(value <> "", TORTERIOAcTools.BlockRefGetAttRef(tr, atts, tag, OpenMode.ForRead) IsNot Nothing)
        ' Only the attribute that matched has changed to X; the other keeps its value.
        Assert.Equal(If(value = "R101", "X", "R101"), TORTERIOAcTools.BlockRefGetAttValue(tr, atts, "NR"))
        Assert.Equal(If(value = "Büro", "X", "Büro"), TORTERIOAcTools.BlockRefGetAttValue(tr, atts, "NAME"))
    End Sub
End Class

Public Class DrawingXrefTests
    <Fact>
    Public Sub XrefDrawings()
        Dim file As String = BlockFile("XREF1")
        ' The rotation is a quarter turn about Z around (1,1), so it differs from Identity and
        ' shows which matrix was kept.
        Dim m As Matrix3d = Matrix3d.Rotation(Math.PI / 2, New Vector3d(0, 0, 1), New Point3d(1, 1, 0))
        ' XrefDbs is shared static state. It is cleared before the test and again in Finally, so
        ' neither this test nor others see leftover connections.
        C.XrefDbs = Nothing
        Try
            Dim con As C.XrefConnection = C.AddToXrefDbs(file, "2A", m)
            ' Adding the same file and key again has to return the first connection. Its matrix
            ' stays m, as the next asserts show, despite Identity being passed here.
            Assert.Same(con, C.AddToXrefDbs(file, "2A", Matrix3d.Identity))
            Assert.Same(con, C.GetXrefConnection(file, "2A"))
            Assert.True(m = C.GetXrefMatrix(file, "2A"))
            Dim tr As Transaction = C.GetXrefTrAct(file, "2A")
            TORTERIOAcTools.getModelSpace(tr, C.GetXrefDb(file, "2A"), OpenMode.ForWrite).AppendEntity(New Circle(New Point3d(0, 0, 0), 3))
            C.CommitAllXRefTa()
            ' Committing all xref transactions has to dispose this transaction as well.
            Assert.True(tr.IsDisposed)
            ' A file that does not exist still yields a connection object. Its database is
            ' Nothing, there is no transaction, and its matrix is Identity.
            Dim missing As C.XrefConnection = C.AddToXrefDbs(file & ".missing", "2B", m)
            C.SaveAllXRefs()
            Dim db As New Database(False, True)
            db.ReadDwgFile(file, FileShare.Read, False, "")
            Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(db.TransactionManager.StartTransaction, db, OpenMode.ForRead)
            ' The count is taken after the circle was appended, committed and saved, so it shows
            ' that the save reached the file.
            Assert.Equal(5, ms.Count)
            Assert.Null(missing.Database)
            Assert.Null(C.GetXrefTrAct(file & ".missing", "2B"))
            Assert.True(Matrix3d.Identity = C.GetXrefMatrix(file & ".missing", "2B"))
            ' An unknown key such as "2C" falls back to Identity, and a Nothing file gives no
            ' database.
            Assert.True(Matrix3d.Identity = C.GetXrefMatrix(file, "2C"))
            Assert.Null(C.GetXrefDb(Nothing, Nothing))
            C.CloseAllXrefTrAct()
        Finally
            C.XrefDbs = Nothing
            Directory.Delete(Path.GetDirectoryName(file), True)
        End Try
    End Sub
End Class
