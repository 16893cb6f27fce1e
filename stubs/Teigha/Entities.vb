' Stand-in for the CAD host's .NET API: the drawing entities as plain data, everything read from
' them computed from that data (see Geo.vb). All lie in the XY plane of the world system.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum Intersect
        OnBothOperands
    End Enum

    Public Enum Poly3dType
        SimplePoly
    End Enum

    Public Enum HatchLoopTypes
        Outer
        Inner
    End Enum

    <Serializable>
    Public MustInherit Class Entity
        Inherits DBObject
        Private pLayer As String = "0"
        Private pColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Private pLinks As New HyperLinkCollection

        ''' <summary>DXF type name, matched by selection filters (code 0).</summary>
        Friend MustOverride ReadOnly Property DxfName As String
        Public MustOverride Sub TransformBy(m As Matrix3d)

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(value As String)
                pLayer = value
            End Set
        End Property
        ''' <summary>The record of Layer in the entity's database; Null outside a database or for a missing layer.</summary>
        Public Property LayerId As ObjectId
            Get
                If pDb Is Nothing OrElse pDb.C.LayerTable Is Nothing Then Return ObjectId.Null
                Return pDb.C.LayerTable.Find(pLayer)
            End Get
            Set(value As ObjectId)
                pLayer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property
        Public Property Color As Color
            Get
                Return pColor
            End Get
            Set(value As Color)
                pColor = value
            End Set
        End Property
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                Return pLinks
            End Get
        End Property
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New InvalidOperationException(DxfName & " has no extents")
            End Get
        End Property
        Public Overridable Sub Explode(pieces As DBObjectCollection)
            Throw New InvalidOperationException(DxfName & " cannot be exploded")
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As Entity = CType(MyBase.Clone(), Entity)
            c.pLinks = New HyperLinkCollection
            c.pLinks.AddRange(pLinks)
            Return c
        End Function
    End Class

    ''' <summary>A chain of straight and arc segments (Segs); the curve members are computed from it.</summary>
    <Serializable>
    Public MustInherit Class Curve
        Inherits Entity
        Friend MustOverride Function Segs() As List(Of Seg)
        Friend Overridable Function IsClosed() As Boolean
            Return False
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosed()
            End Get
        End Property
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return Segs()(0).P1
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return Segs().Last.P2
            End Get
        End Property
        ''' <summary>Area enclosed, an open curve taken as closed by a straight line.</summary>
        Public ReadOnly Property Area As Double
            Get
                Return Geo.Area(Segs)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Geo.Length(Segs)
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Geo.Box(Geo.ExtentPoints(Segs))
            End Get
        End Property
        ''' <summary>The vertices: each segment's start, and the end of an open curve.</summary>
        Public Sub GetStretchPoints(pts As Point3dCollection)
            Dim s As List(Of Seg) = Segs()
            pts.AddRange(s.Select(Function(g) g.P1))
            If Not IsClosed() AndAlso s.Count > 0 Then pts.Add(s.Last.P2)
        End Sub
        ''' <summary>Nearest point on the curve itself (every caller passes extend False).</summary>
        Public Function GetClosestPointTo(p As Point3d, extend As Boolean) As Point3d
            Return Geo.Closest(Segs, p)
        End Function
        ''' <summary>Crossings with a ray, within both (the one kind callers ask for); the markers are not read.</summary>
        Public Sub IntersectWith(other As Entity, kind As Intersect, pts As Point3dCollection, thisMarker As IntPtr, otherMarker As IntPtr)
            Dim r As Ray = TryCast(other, Ray)
            If r Is Nothing Then Throw New NotSupportedException("Curves are intersected with rays only")
            Geo.RayHits(Segs, r.BasePoint, New Point3d(r.SecondPoint.X - r.BasePoint.X, r.SecondPoint.Y - r.BasePoint.Y, 0), pts)
        End Sub
        ''' <summary>One Line or Arc per segment.</summary>
        Public Overrides Sub Explode(pieces As DBObjectCollection)
            Geo.Explode(Segs, pieces)
        End Sub
    End Class

    <Serializable>
    Public Class Line
        Inherits Curve
        Private pS, pE As Point3d
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            pS = startPoint : pE = endPoint
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {New Seg(pS, pE, 0)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            pS = m.Apply(pS, True) : pE = m.Apply(pE, True)
        End Sub
    End Class

    ''' <summary>Counter-clockwise from StartAngle to EndAngle (rad).</summary>
    <Serializable>
    Public Class Arc
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.Radius = radius : Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "ARC"
        Friend Overrides Function Segs() As List(Of Seg)
            Dim sweep As Double = EndAngle - StartAngle
            sweep -= 2 * Math.PI * Math.Floor(sweep / (2 * Math.PI))
            If sweep = 0 Then sweep = 2 * Math.PI
            Return New List(Of Seg) From {New Seg(Geo.Polar(Center, Radius, StartAngle), Geo.Polar(Center, Radius, EndAngle), Math.Tan(sweep / 4))}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim c As Point3d = m.Apply(Center, True)
            Dim s As Point3d = m.Apply(Geo.Polar(Center, Radius, StartAngle), True)
            Dim e As Point3d = m.Apply(Geo.Polar(Center, Radius, EndAngle), True)
            If m.Mirrors Then
                Dim t As Point3d = s : s = e : e = t
            End If
            ' A non-uniform scale does not fail here: the radius is taken from the transformed
            ' start point alone. The host API refuses to scale an arc non-uniformly.
            Center = c : Radius = Geo.Dist2(c, s)
            StartAngle = Math.Atan2(s.Y - c.Y, s.X - c.X) : EndAngle = Math.Atan2(e.Y - c.Y, e.X - c.X)
        End Sub
    End Class

    <Serializable>
    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Sub New(center As Point3d, radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"
        Friend Overrides Function IsClosed() As Boolean
            Return True
        End Function
        ''' <summary>Two half circles, from angle 0 counter-clockwise.</summary>
        Friend Overrides Function Segs() As List(Of Seg)
            Dim p0 As Point3d = Geo.Polar(Center, Radius, 0), p1 As Point3d = Geo.Polar(Center, Radius, Math.PI)
            Return New List(Of Seg) From {New Seg(p0, p1, 1), New Seg(p1, p0, 1)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim q As Point3d = m.Apply(Geo.Polar(Center, Radius, 0), True)
            ' As with Arc, a non-uniform scale is accepted and the radius follows the point at
            ' angle 0 only. The host API refuses to scale a circle non-uniformly.
            Center = m.Apply(Center, True) : Radius = Geo.Dist2(Center, q)
        End Sub
    End Class

    ''' <summary>Lightweight polyline: vertices with the bulge of the segment that follows each.</summary>
    <Serializable>
    Public Class Polyline
        Inherits Curve
        Friend P As New PolyData
        Public Sub New()
        End Sub
        ''' <summary>The count only reserves room.</summary>
        Public Sub New(vertices As Integer)
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"
        Public Shadows Property Closed As Boolean
            Get
                Return P.Closed
            End Get
            Set(value As Boolean)
                P.Closed = value
            End Set
        End Property
        Friend Overrides Function IsClosed() As Boolean
            Return P.Closed
        End Function
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return P.V.Count
            End Get
        End Property
        ''' <summary>Widths are not kept (every caller passes 0).</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            P.V.Insert(index, New Point3d(pt.X, pt.Y, 0)) : P.B.Insert(index, bulge)
        End Sub
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return P.V(index)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return P.B(index)
        End Function
        ''' <summary>Takes over another polyline's vertices, bulges, Closed, layer and colour.</summary>
        Public Sub CopyFrom(source As DBObject)
            Dim pl As Polyline = CType(source, Polyline)
            P = pl.P.Copy : Layer = pl.Layer : Color = pl.Color
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return P.Segs
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            P.Transform(m)
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As Polyline = CType(MyBase.Clone(), Polyline)
            c.P = P.Copy
            Return c
        End Function
    End Class

    <Serializable>
    Public Class Polyline2d
        Inherits Curve
        Private P As New PolyData
        ''' <summary>bulges(i) belongs to the segment after vertex i.</summary>
        Public Sub New(vertices As Point3dCollection, bulges As Double(), closed As Boolean)
            P.V.AddRange(vertices) : P.B.AddRange(bulges) : P.Closed = closed
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "POLYLINE"
        Friend Overrides Function IsClosed() As Boolean
            Return P.Closed
        End Function
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return P.V.Count
            End Get
        End Property
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return P.V(index)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return P.B(index)
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Return P.Segs
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            P.Transform(m)
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As Polyline2d = CType(MyBase.Clone(), Polyline2d)
            c.P = P.Copy
            Return c
        End Function
    End Class

    ''' <summary>Straight segments only.</summary>
    <Serializable>
    Public Class Polyline3d
        Inherits Curve
        Private P As New PolyData
        ''' <summary>
        ''' The type argument is not read and every bulge is 0. That matches the host only for
        ''' SimplePoly, the one value this enum offers.
        ''' </summary>
        Public Sub New(type As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            P.V.AddRange(vertices) : P.B.AddRange(vertices.Select(Function(v) 0.0)) : P.Closed = closed
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "POLYLINE"
        Friend Overrides Function IsClosed() As Boolean
            Return P.Closed
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Return P.Segs
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            P.Transform(m)
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As Polyline3d = CType(MyBase.Clone(), Polyline3d)
            c.P = P.Copy
            Return c
        End Function
    End Class

    ''' <summary>Starts at BasePoint and runs through SecondPoint without end.</summary>
    <Serializable>
    Public Class Ray
        Inherits Entity
        Public Property BasePoint As Point3d
        Public Property SecondPoint As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "RAY"
        Public Overrides Sub TransformBy(m As Matrix3d)
            BasePoint = m.Apply(BasePoint, True) : SecondPoint = m.Apply(SecondPoint, True)
        End Sub
    End Class

    <Serializable>
    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "POINT"
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(Position, Position)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = m.Apply(Position, True)
        End Sub
    End Class

    ''' <summary>Single-line text from Position along Rotation; each character a Height × Height·WidthFactor cell.</summary>
    <Serializable>
    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 1
        Public Property Rotation As Double
        Public Property WidthFactor As Double = 1
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim w As Double = TextString.Length * Height * WidthFactor
                Dim c As Double = Math.Cos(Rotation), s As Double = Math.Sin(Rotation)
                Dim pts As New List(Of Point3d)
                For Each dx As Double In {0, w}
                    For Each dy As Double In {0, Height}
                        pts.Add(New Point3d(Position.X + dx * c - dy * s, Position.Y + dx * s + dy * c, Position.Z))
                    Next
                Next
                Return Geo.Box(pts)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim dir As Point3d = m.Apply(New Point3d(Math.Cos(Rotation), Math.Sin(Rotation), 0), False)
            Dim up As Point3d = m.Apply(New Point3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0), False)
            Position = m.Apply(Position, True) : AlignmentPoint = m.Apply(AlignmentPoint, True)
            Rotation = Math.Atan2(dir.Y, dir.X)
            Height *= Geo.Dist2(New Point3d, up)
        End Sub
    End Class

    <Serializable>
    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Friend Overrides ReadOnly Property DxfName As String = "ATTDEF"
    End Class

    <Serializable>
    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Friend Overrides ReadOnly Property DxfName As String = "ATTRIB"
    End Class

    ''' <summary>The attribute references of one block reference, which owns them.</summary>
    <Serializable>
    Public Class AttributeCollection
        Inherits List(Of ObjectId)
        Private ReadOnly pOwner As BlockReference
        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub
        ''' <summary>Adds att to the database of the (appended) block reference.</summary>
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            Dim id As ObjectId = pOwner.pDb.AddObject(att, pOwner.ObjectId)
            Add(id)
            Return id
        End Function
    End Class

    ''' <summary>A block definition placed at Position: scaled, then turned by Rotation about Z.</summary>
    <Serializable>
    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Private ReadOnly pBtr As ObjectId
        Private pAtts As AttributeCollection
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : pBtr = blockTableRecord
            pAtts = New AttributeCollection(Me)
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBtr
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return pAtts
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Placement(Position, Rotation, ScaleFactors)
            End Get
        End Property
        ''' <summary>Copies of the definition's entities, placed like the reference.</summary>
        Public Overrides Sub Explode(pieces As DBObjectCollection)
            For Each id As ObjectId In CType(pBtr.Obj, BlockTableRecord)
                Dim e As Entity = CType(CType(id.Obj, Entity).Clone, Entity)
                e.TransformBy(BlockTransform)
                pieces.Add(e)
            Next
        End Sub
        ''' <summary>The placed definition's geometry; attribute definitions and references are not part of it.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pieces As New DBObjectCollection
                Explode(pieces)
                Dim pts As New List(Of Point3d)
                For Each e As Entity In pieces
                    If TypeOf e Is AttributeDefinition Then Continue For
                    pts.Add(e.GeometricExtents.MinPoint) : pts.Add(e.GeometricExtents.MaxPoint)
                Next
                Return Geo.Box(pts)
            End Get
        End Property
        ''' <summary>Moves the attribute references along.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim dir As Point3d = m.Apply(New Point3d(Math.Cos(Rotation), Math.Sin(Rotation), 0), False)
            Dim f As Double = Geo.Dist2(New Point3d, dir)
            Position = m.Apply(Position, True)
            Rotation = Math.Atan2(dir.Y, dir.X)
            ' Every scale factor is multiplied by the same length, the transformed rotation
            ' direction's, so a mirror or non-uniform scale in m leaves no trace in ScaleFactors.
            ' The host API records a mirror as a negative scale factor.
            ScaleFactors = New Scale3d(ScaleFactors.X * f, ScaleFactors.Y * f, ScaleFactors.Z * f)
            For Each id As ObjectId In pAtts
                CType(id.Obj, Entity).TransformBy(m)
            Next
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As BlockReference = CType(MyBase.Clone(), BlockReference)
            c.pAtts = New AttributeCollection(c)
            Return c
        End Function
    End Class

    ''' <summary>One closed boundary of a hatch: vertices with the bulge of the segment after each.</summary>
    <Serializable>
    Public Class HatchLoop
        Public ReadOnly LoopType As HatchLoopTypes
        Friend ReadOnly P As PolyData
        Friend Sub New(loopType As HatchLoopTypes, p As PolyData)
            Me.LoopType = loopType : Me.P = p
        End Sub
        Public ReadOnly Property Vertices As Point2dCollection
            Get
                Dim r As New Point2dCollection
                r.AddRange(P.V.Select(Function(v) New Point2d(v.X, v.Y)))
                Return r
            End Get
        End Property
        Public ReadOnly Property Bulges As Double()
            Get
                Return P.B.ToArray
            End Get
        End Property
    End Class

    ''' <summary>Filled region: its Outer loops less its Inner loops.</summary>
    <Serializable>
    Public Class Hatch
        Inherits Entity
        Private pLoops As New List(Of HatchLoop)
        Friend Overrides ReadOnly Property DxfName As String = "HATCH"
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Point2dCollection, bulges As Double())
            Dim p As New PolyData With {.Closed = True}
            p.V.AddRange(vertices.Select(Function(v) New Point3d(v.X, v.Y, 0))) : p.B.AddRange(bulges)
            pLoops.Add(New HatchLoop(loopType, p))
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return pLoops.Count
            End Get
        End Property
        Public Function GetLoopAt(index As Integer) As HatchLoop
            Return pLoops(index)
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return pLoops.Sum(Function(l) If(l.LoopType = HatchLoopTypes.Outer, 1, -1) * Geo.Area(l.P.Segs))
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Geo.Box(pLoops.SelectMany(Function(l) Geo.ExtentPoints(l.P.Segs)).ToList)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            For i As Integer = 0 To pLoops.Count - 1
                Dim p As PolyData = pLoops(i).P.Copy
                p.Transform(m)
                pLoops(i) = New HatchLoop(pLoops(i).LoopType, p)
            Next
        End Sub
        Friend Overrides Function Clone() As DBObject
            Dim c As Hatch = CType(MyBase.Clone(), Hatch)
            c.pLoops = New List(Of HatchLoop)(pLoops)
            Return c
        End Function
    End Class

    ''' <summary>Only the text position is modelled.</summary>
    <Serializable>
    Public MustInherit Class Dimension
        Inherits Entity
        Public Property TextPosition As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        ''' <summary>
        ''' The box collapses to the text position. In the host API, a dimension's extents span its
        ''' lines, arrowheads and text.
        ''' </summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(TextPosition, TextPosition)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            TextPosition = m.Apply(TextPosition, True)
        End Sub
    End Class
    <Serializable> Public Class AlignedDimension : Inherits Dimension : End Class
    <Serializable> Public Class ArcDimension : Inherits Dimension : End Class
    <Serializable> Public Class DiametricDimension : Inherits Dimension : End Class
    <Serializable> Public Class LineAngularDimension2 : Inherits Dimension : End Class
    <Serializable> Public Class OrdinateDimension : Inherits Dimension : End Class
    <Serializable> Public Class Point3AngularDimension : Inherits Dimension : End Class
    <Serializable> Public Class RadialDimension : Inherits Dimension : End Class
    <Serializable> Public Class RadialDimensionLarge : Inherits Dimension : End Class
    <Serializable> Public Class RotatedDimension : Inherits Dimension : End Class

End Namespace
