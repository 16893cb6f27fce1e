' Stand-in for the CAD host's .NET API: a document over a database, and its editor's selection.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
        Public Sub New(database As Database)
            Me.Database = database
            Editor = New Bricscad.EditorInput.Editor(database)
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        OK
        [Error]
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Friend Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return CType(pIds.Clone, ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly pDb As Database
        Friend Sub New(db As Database)
            pDb = db
        End Sub

        ''' <summary>
        ''' The entities of model space and the layouts that fit every filter value: code 0 the DXF
        ''' type name, 8 the layer, 410 the space ("Model" or the layout's name), each a comma list
        ''' of names with * and ? wildcards (no list: no name), case ignored. Status Error, and no
        ''' set, when none fits.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            For Each btrId As ObjectId In pDb.C.BlockTable.Ids
                Dim btr As BlockTableRecord = CType(btrId.Obj, BlockTableRecord)
                If btr.LayoutName Is Nothing Then Continue For
                For Each id As ObjectId In btr
                    Dim ent As Entity = CType(id.Obj, Entity)
                    If filter.Values.All(Function(tv) Fits(tv, ent, btr.LayoutName)) Then ids.Add(id)
                Next
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray))
        End Function

        Private Shared Function Fits(tv As TypedValue, ent As Entity, space As String) As Boolean
            Dim name As String
            Select Case tv.TypeCode
                Case DxfCode.Start : name = ent.DxfName
                Case DxfCode.LayerName : name = ent.Layer
                Case DxfCode.LayoutName : name = space
                Case Else : Throw New NotSupportedException("Selection filter code " & tv.TypeCode)
            End Select
            Return If(CStr(tv.Value), "").Split(","c).Any(Function(p) Text.RegularExpressions.Regex.IsMatch(name, "^" & Text.RegularExpressions.Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline))
        End Function
    End Class

End Namespace
