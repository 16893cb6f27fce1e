Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>Plans for the drawing tests, drawn into stand-in Databases.</summary>
Public Module Dwg
    Public Function Pts(ParamArray xy() As Double) As Point3dCollection
        Dim r As New Point3dCollection
        For i As Integer = 0 To xy.Length - 2 Step 2
            r.Add(New Point3d(xy(i), xy(i + 1), 0))
        Next
        Return r
    End Function

    ''' <summary>A polyline through the vertices x, y, bulge, x, y, bulge, ...</summary>
    Public Function PL(closed As Boolean, ParamArray xyb() As Double) As Polyline
        Dim p As New Polyline With {.Closed = closed}
        For i As Integer = 0 To xyb.Length \ 3 - 1
            p.AddVertexAt(i, New Point2d(xyb(3 * i), xyb(3 * i + 1)), xyb(3 * i + 2), 0, 0)
        Next
        Return p
    End Function

    ''' <summary>The 10 by 10 square with a half circle on its top edge: area 100 + 12.5π, length 30 + 5π.</summary>
    Public Function Room(Optional dx As Double = 0) As Polyline
        Return PL(True, dx, 0, 0, dx + 10, 0, 0, dx + 10, 10, 1, dx, 10, 0)
    End Function

    ''' <summary>Appends the entities to model space on Layer (made with colour 1, red, when missing).</summary>
    Public Function Add(db As Database, layer As String, ParamArray ents() As Entity) As ObjectId()
        Dim tr As Transaction = db.TransactionManager.StartTransaction
        Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
        TORTERIOAcTools.createLayer(tr, db, layer, 1, -1, 0, "", True, True, 0)
        Return ents.Select(Function(e)
                               e.Layer = layer
                               Return ms.AppendEntity(e)
                           End Function).ToArray
    End Function

    ''' <summary>
    ''' A drawing file Name.dwg (so a block Name) holding a 2 by 2 square of lines round the origin
    ''' and one attribute definition per "TAG=default", alone in a new folder.
    ''' </summary>
    Public Function BlockFile(name As String, ParamArray tags() As String) As String
        Dim db As New Database(True, True)
        Add(db, "0", New Line(New Point3d(-1, -1, 0), New Point3d(1, -1, 0)), New Line(New Point3d(1, -1, 0), New Point3d(1, 1, 0)),
            New Line(New Point3d(1, 1, 0), New Point3d(-1, 1, 0)), New Line(New Point3d(-1, 1, 0), New Point3d(-1, -1, 0)))
        For Each t As String In tags
            Add(db, "0", New AttributeDefinition With {.Tag = t.Split("="c)(0), .TextString = t.Split("="c)(1)})
        Next
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dwg" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, name & ".dwg")
        db.SaveAs(file, DwgVersion.Current)
        Return file
    End Function

    ''' <summary>Inserts the block of File at Pos into model space on layer SRC, with its attributes; removes File's folder.</summary>
    Public Function Insert(db As Database, file As String, pos As Point3d) As BlockReference
        Dim tr As Transaction = db.TransactionManager.StartTransaction
        Dim layerId As ObjectId = TORTERIOAcTools.createLayer(tr, db, "SRC", 1, -1, 0, "", True, True, 0)
        Dim id As ObjectId = TORTERIOAcTools.BlockRefInsert(tr, TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite), file, pos, layerId,
                                                            New Scale3d(1, 1, 1), 0, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors)
        Directory.Delete(Path.GetDirectoryName(file), True)
        Return CType(tr.GetObject(id, OpenMode.ForWrite), BlockReference)
    End Function
End Module
