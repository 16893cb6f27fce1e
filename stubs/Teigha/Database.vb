' Stand-in for the CAD host's .NET API: the drawing database. Objects are held by handle; a drawing
' file is the database's content written with plain .NET serialization (no DWG format).
' Transactions hand out the objects themselves: changes take effect at once, there is no undo.
Imports Teigha.Colors

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DwgVersion
        Current
    End Enum

    Public Enum DxfCode
        Start = 0
        LayerName = 8
        LayoutName = 410
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
    End Enum

    <Serializable>
    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Hex(Value)
        End Function
    End Structure

    ''' <summary>Refers to one database-resident object; the default value (Null) refers to none.</summary>
    <Serializable>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Public Shared ReadOnly Null As ObjectId
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.pDb IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & Handle.Value & ")"
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    <Serializable>
    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Inherits List(Of TypedValue)
        Public Sub New(ParamArray values() As TypedValue)
            MyBase.New(values)
        End Sub
    End Class

    <Serializable>
    Public Class HyperLink
        Public Property Name As String = ""
    End Class

    <Serializable>
    Public Class HyperLinkCollection
        Inherits List(Of HyperLink)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    <Serializable>
    Public MustInherit Class DBObject
        Implements IDisposable
        <NonSerialized> Friend pDb As Database
        Friend pHandle As Long
        Friend pOwner As ObjectId
        Private pErased As Boolean
        Private pXData As New List(Of TypedValue)

        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDb Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwner
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        ''' <summary>Not yet added to a database.</summary>
        Public ReadOnly Property IsNewObject As Boolean
            Get
                Return pDb Is Nothing
            End Get
        End Property
        ''' <summary>Every object in a database is reached through transactions here.</summary>
        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                Return pDb IsNot Nothing
            End Get
        End Property
        ''' <summary>Marks the object erased; it keeps its handle, and selections and block walks skip it.</summary>
        Public Sub [Erase]()
            ' No open mode is checked here, and erasing twice does nothing; the real API throws
            ' when the object is not open for write or is already erased.
            pErased = True
        End Sub
        ''' <summary>
        ''' This body is empty here. In the real API, Dispose closes an object that was opened
        ''' without a transaction, and it deletes an object that was never added to a database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Extended data: groups each led by an application name (code 1001). Setting a buffer
        ''' replaces the object's groups of the applications it names and keeps the others.
        ''' </summary>
        Public Property XData As ResultBuffer
            Get
                Return If(pXData.Count = 0, Nothing, New ResultBuffer(pXData.ToArray))
            End Get
            Set(value As ResultBuffer)
                ' Any application name is accepted here. The real API throws when the name is not
                ' registered in the drawing's application table. There, a group that holds only
                ' the name removes that application's data; here it stays as a bare name entry.
                If value.Count > 0 AndAlso value(0).TypeCode <> DxfCode.ExtendedDataRegAppName Then Throw New ArgumentException("XData must start with an application name")
                Dim i As Integer = 0
                While i < value.Count
                    Dim j As Integer = i + 1
                    While j < value.Count AndAlso value(j).TypeCode <> DxfCode.ExtendedDataRegAppName
                        j += 1
                    End While
                    Dim k As Integer = pXData.FindIndex(Function(t) t.TypeCode = DxfCode.ExtendedDataRegAppName AndAlso String.Equals(t.Value, value(i).Value, StringComparison.OrdinalIgnoreCase))
                    If k >= 0 Then
                        Dim e As Integer = k + 1
                        While e < pXData.Count AndAlso pXData(e).TypeCode <> DxfCode.ExtendedDataRegAppName
                            e += 1
                        End While
                        pXData.RemoveRange(k, e - k)
                    End If
                    pXData.AddRange(value.GetRange(i, j - i))
                    i = j
                End While
            End Set
        End Property

        ''' <summary>A copy outside any database.</summary>
        Friend Overridable Function Clone() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            c.pDb = Nothing : c.pHandle = 0 : c.pOwner = ObjectId.Null : c.pErased = False
            c.pXData = New List(Of TypedValue)(pXData)
            Return c
        End Function
    End Class

    <Serializable>
    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    <Serializable>
    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
    End Class

    <Serializable>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        ''' <summary>Space name a selection reads (code 410) for a layout's record; Nothing for a block.</summary>
        Friend LayoutName As String
        Private ReadOnly pEnts As New List(Of ObjectId)

        Public Function AppendEntity(ent As Entity) As ObjectId
            Dim id As ObjectId = pDb.AddObject(ent, ObjectId)
            pEnts.Add(id)
            Return id
        End Function
        ''' <summary>The record's entities, erased ones left out.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEnts.Where(Function(i) Not i.IsErased).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Records by name, ignoring case.</summary>
    <Serializable>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Friend ReadOnly Ids As New List(Of ObjectId)

        Public Function Has(name As String) As Boolean
            Return Find(name).IsValid
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                ' This stub throws KeyNotFoundException. The real API throws its own runtime
                ' exception with a key-not-found status.
                If Not id.IsValid Then Throw New KeyNotFoundException("No record '" & name & "'")
                Return id
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New ArgumentException("Record '" & record.Name & "' exists")
            Dim id As ObjectId = pDb.AddObject(record, ObjectId)
            Ids.Add(id)
            Return id
        End Function
        Friend Function Find(name As String) As ObjectId
            Return Ids.FirstOrDefault(Function(i) String.Equals(CType(i.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    <Serializable>
    Public Class BlockTable
        Inherits SymbolTable
    End Class

    <Serializable>
    Public Class LayerTable
        Inherits SymbolTable
    End Class

    ''' <summary>What a drawing file holds.</summary>
    <Serializable>
    Friend Class DbContent
        Public Objects As New Dictionary(Of Long, DBObject)
        Public NextHandle As Long = 1
        Public BlockTable As BlockTable
        Public LayerTable As LayerTable
        Public Version As DwgVersion = DwgVersion.Current
    End Class

    Public Class Database
        Friend C As New DbContent
        Private ReadOnly pTm As TransactionManager
        Private pFilename As String = ""

        ''' <summary>
        ''' With buildDefaultDrawing: block table with model space and one layout ("Layout1"), layer
        ''' table with layer "0". Without: empty until ReadDwgFile. There are no documents here, so
        ''' noDocument is not read.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            pTm = New TransactionManager
            If buildDefaultDrawing Then
                C.BlockTable = New BlockTable
                AddObject(C.BlockTable, ObjectId.Null)
                C.LayerTable = New LayerTable
                AddObject(C.LayerTable, ObjectId.Null)
                C.LayerTable.Add(New LayerTableRecord With {.Name = "0"})
                C.BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace, .LayoutName = "Model"})
                C.BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace, .LayoutName = "Layout1"})
            End If
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return If(C.BlockTable Is Nothing, ObjectId.Null, C.BlockTable.ObjectId)
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return If(C.LayerTable Is Nothing, ObjectId.Null, C.LayerTable.ObjectId)
            End Get
        End Property
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTm
            End Get
        End Property
        Public ReadOnly Property Filename As String
            Get
                Return pFilename
            End Get
        End Property
        Public ReadOnly Property OriginalFileVersion As DwgVersion
            Get
                Return C.Version
            End Get
        End Property

        ''' <summary>Reads the whole file and closes it; code page conversion and passwords do not apply.</summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, share)
                C = CType(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(fs), DbContent)
            End Using
            For Each o As DBObject In C.Objects.Values
                o.pDb = Me
            Next
            pFilename = fileName
        End Sub

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            C.Version = version
            Using fs As New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
                Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(fs, C)
            End Using
            pFilename = fileName
        End Sub

        ''' <summary>ReadDwgFile has already read everything and closed the file.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>
        ''' New block definition blockName holding copies of source's model space entities; layers
        ''' they use that this database lacks are copied too.
        ''' </summary>
        Public Function Insert(blockName As String, source As Database) As ObjectId
            Dim btr As New BlockTableRecord With {.Name = blockName}
            Dim id As ObjectId = C.BlockTable.Add(btr)
            For Each eid As ObjectId In CType(source.C.BlockTable(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
                Dim ent As Entity = CType(eid.Obj, Entity)
                Dim srcLayer As ObjectId = source.C.LayerTable.Find(ent.Layer)
                If srcLayer.IsValid AndAlso Not C.LayerTable.Has(ent.Layer) Then
                    C.LayerTable.Add(New LayerTableRecord With {.Name = ent.Layer, .Color = CType(srcLayer.Obj, LayerTableRecord).Color})
                End If
                btr.AppendEntity(CType(ent.Clone, Entity))
            Next
            Return id
        End Function

        Friend Function AddObject(o As DBObject, owner As ObjectId) As ObjectId
            If o.pDb IsNot Nothing Then Throw New InvalidOperationException("Object is already in a database")
            o.pDb = Me : o.pHandle = C.NextHandle : o.pOwner = owner
            C.NextHandle += 1
            C.Objects.Add(o.pHandle, o)
            Return o.ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Friend Sub New()
        End Sub
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Hands out the objects themselves; Commit and Dispose have nothing to write back or undo.</summary>
    Public Class Transaction
        Implements IDisposable
        Private pDisposed As Boolean
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' The open mode is ignored, and erased objects are returned. The real API throws on an
            ' erased object unless the caller asks for erased objects to be opened.
            If Not id.IsValid Then Throw New ArgumentException("Invalid ObjectId")
            Return id.Obj
        End Function
        ''' <summary>Appending has already put the object into its database.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            pDisposed = True
        End Sub
    End Class

End Namespace
