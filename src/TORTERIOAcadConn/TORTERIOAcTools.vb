Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIOAcadConn
    ''' <summary>
    ''' Drawing access through a transaction: objects, model space, layers, block insertion from a
    ''' drawing file, attributes by tag (case ignored), block names, text positions, extents, curve
    ''' lengths, angles and selection by object type and layer.
    ''' </summary>
    Public NotInheritable Class TORTERIOAcTools

        Public Shared Function getObjectByObjectID(TrAct As Transaction, ObjID As ObjectId, Mode As OpenMode) As DBObject
            Return TrAct.GetObject(ObjID, Mode)
        End Function

        Public Shared Function getEntityByObjectID(TrAct As Transaction, ObjID As ObjectId, Mode As OpenMode) As Entity
            Return CType(TrAct.GetObject(ObjID, Mode), Entity)
        End Function

        Public Shared Function getModelSpace(TrAct As Transaction, Db As Database, Mode As OpenMode) As BlockTableRecord
            Dim Bt As BlockTable = CType(TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(Bt(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Id of the layer, created with the colour index when missing; an existing layer stays as it
        ''' is. The one caller passes the host's defaults for the rest (no line weight, opaque, default
        ''' line type, plotted, on, no flags), which every new layer has here: they are not read.
        ''' </summary>
        Public Shared Function createLayer(TrAct As Transaction, Db As Database, LayerName As String, ColorIndex As Short,
                                           LineWeight As Integer, Transparency As Integer, LineTypeName As String,
                                           IsPlottable As Boolean, IsOn As Boolean, Flags As Integer) As ObjectId
            Dim Lt As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, OpenMode.ForWrite), LayerTable)
            If Lt.Has(LayerName) Then Return Lt(LayerName)
            Dim Ltr As New LayerTableRecord With {.Name = LayerName, .Color = Color.FromColorIndex(ColorMethod.ByAci, ColorIndex)}
            Dim Id As ObjectId = Lt.Add(Ltr)
            TrAct.AddNewlyCreatedDBObject(Ltr, True)
            Return Id
        End Function

        ''' <summary>
        ''' Inserts the drawing FileName as block (named after the file, without extension) into Owner:
        ''' the definition is read from the file the first time and reused afterwards. WithAttributes
        ''' gives the reference an attribute for each attribute definition, holding its default text.
        ''' A failure is logged as MsgType and gives ObjectId.Null.
        ''' </summary>
        Public Shared Function BlockRefInsert(TrAct As Transaction, Owner As BlockTableRecord, FileName As String, Position As Point3d,
                                              LayerID As ObjectId, Scale As Scale3d, Rotation As Double, WithAttributes As Boolean,
                                              MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
            Try
                Dim Db As Database = Owner.Database
                Dim BlName As String = IO.Path.GetFileNameWithoutExtension(FileName)
                Dim Bt As BlockTable = CType(TrAct.GetObject(Db.BlockTableId, OpenMode.ForWrite), BlockTable)
                Dim BtrId As ObjectId
                If Bt.Has(BlName) Then
                    BtrId = Bt(BlName)
                Else
                    Dim SrcDb As New Database(False, True)
                    SrcDb.ReadDwgFile(FileName, IO.FileShare.Read, False, "")
                    BtrId = Db.Insert(BlName, SrcDb)
                End If
                Dim BlRef As New BlockReference(Position, BtrId) With {.ScaleFactors = Scale, .Rotation = Rotation, .LayerId = LayerID}
                Dim BlRefId As ObjectId = Owner.AppendEntity(BlRef)
                TrAct.AddNewlyCreatedDBObject(BlRef, True)
                If WithAttributes Then
                    For Each EntId As ObjectId In CType(TrAct.GetObject(BtrId, OpenMode.ForRead), BlockTableRecord)
                        Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntId, OpenMode.ForRead), AttributeDefinition)
                        If AttDef Is Nothing Then Continue For
                        Dim AttRef As New AttributeReference With {.Tag = AttDef.Tag, .TextString = AttDef.TextString,
                            .Position = AttDef.Position, .AlignmentPoint = AttDef.AlignmentPoint, .Height = AttDef.Height,
                            .Rotation = AttDef.Rotation, .WidthFactor = AttDef.WidthFactor, .LayerId = LayerID}
                        AttRef.TransformBy(BlRef.BlockTransform)
                        BlRef.AttributeCollection.AppendAttribute(AttRef)
                        TrAct.AddNewlyCreatedDBObject(AttRef, True)
                    Next
                End If
                Return BlRefId
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Block aus '" & FileName & "' kann nicht eingefügt werden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, MsgType, False, Nothing)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>The first attribute whose tag equals Tag, case ignored; Nothing when there is none.</summary>
        Public Shared Function BlockRefGetAttRef(TrAct As Transaction, AttColl As AttributeCollection, Tag As String, Mode As OpenMode) As AttributeReference
            For Each AttId As ObjectId In AttColl
                Dim AttRef As AttributeReference = CType(TrAct.GetObject(AttId, Mode), AttributeReference)
                If String.Equals(AttRef.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then Return AttRef
            Next
            Return Nothing
        End Function

        ''' <summary>Text of the attribute Tag (case ignored); "" when there is none.</summary>
        Public Shared Function BlockRefGetAttValue(TrAct As Transaction, AttColl As AttributeCollection, Tag As String) As String
            Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForRead)
            Return If(AttRef Is Nothing, "", AttRef.TextString)
        End Function

        ''' <summary>
        ''' Sets the text of the first attribute Tag (case ignored); False when there is none. Every
        ''' caller passes False for AddIfMissing and AllMatches: a missing tag is not added, and only
        ''' the first match is set.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(TrAct As Transaction, AttColl As AttributeCollection, Tag As String, Value As String,
                                                   AddIfMissing As Boolean, AllMatches As Boolean) As Boolean
            Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForWrite)
            If AttRef Is Nothing Then Return False
            AttRef.TextString = Value
            Return True
        End Function

        ''' <summary>Name of the referenced block definition, in upper case when UpperCase.</summary>
        Public Shared Function getBlockName(TrAct As Transaction, BlRef As BlockReference, UpperCase As Boolean) As String
            Dim Name As String = CType(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            Return If(UpperCase, Name.ToUpper, Name)
        End Function

        Public Shared Function getTextPositionPoint(Txt As DBText) As Point3d
            Return Txt.Position
        End Function

        ''' <summary>
        ''' Extents with the texts: for a block reference its attributes are added to its geometry.
        ''' False when nothing has extents.
        ''' </summary>
        Public Shared Function getObjectExtents(Ent As Entity, ByRef MinPnt As Point3d, ByRef MaxPnt As Point3d) As Boolean
            Dim Exts As New List(Of Extents3d)
            Try
                Exts.Add(Ent.GeometricExtents)
            Catch ex As Exception
            End Try
            If TypeOf Ent Is BlockReference Then
                Using TrAct As Transaction = Ent.Database.TransactionManager.StartTransaction
                    For Each AttId As ObjectId In CType(Ent, BlockReference).AttributeCollection
                        Exts.Add(CType(TrAct.GetObject(AttId, OpenMode.ForRead), Entity).GeometricExtents)
                    Next
                End Using
            End If
            If Exts.Count = 0 Then Return False
            MinPnt = New Point3d(Exts.Min(Function(e) e.MinPoint.X), Exts.Min(Function(e) e.MinPoint.Y), Exts.Min(Function(e) e.MinPoint.Z))
            MaxPnt = New Point3d(Exts.Max(Function(e) e.MaxPoint.X), Exts.Max(Function(e) e.MaxPoint.Y), Exts.Max(Function(e) e.MaxPoint.Z))
            Return True
        End Function

        ''' <summary>The host's own extents of the entity.</summary>
        Public Shared Function getAcadOrigExtents3D(Ent As Entity) As Extents3d
            Return Ent.GeometricExtents
        End Function

        Public Shared Function CurveLength(Crv As Curve) As Double
            Return Crv.Length
        End Function

        ''' <summary>Direction from P1 to P2 against the X axis, 0 up to 2π (rad).</summary>
        Public Shared Function getAngle(P1 As Point3d, P2 As Point3d) As Double
            Dim Angle As Double = Math.Atan2(P2.Y - P1.Y, P2.X - P1.X)
            Return If(Angle < 0, Angle + 2 * Math.PI, Angle)
        End Function

        ''' <summary>
        ''' Selects all entities whose DXF type fits ObjTypes and whose layer fits LayerNames (comma
        ''' lists, * and ? wildcards), in model space only when ModelSpaceOnly, else in model space
        ''' and the layouts. Nothing when none fits. Every caller passes UserSelect False and
        ''' PromptText "": the selection is made without asking the user.
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(Ed As Bricscad.EditorInput.Editor, ObjTypes As String, LayerNames As String,
                                                            ModelSpaceOnly As Boolean, UserSelect As Boolean, PromptText As String) As Bricscad.EditorInput.SelectionSet
            Dim Values As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, ObjTypes), New TypedValue(DxfCode.LayerName, LayerNames)}
            If ModelSpaceOnly Then Values.Add(New TypedValue(DxfCode.LayoutName, "Model"))
            Dim Res As Bricscad.EditorInput.PromptSelectionResult = Ed.SelectAll(New Bricscad.EditorInput.SelectionFilter(Values.ToArray))
            If Res.Status = Bricscad.EditorInput.PromptStatus.OK Then Return Res.Value
            Return Nothing
        End Function

    End Class
End Namespace
