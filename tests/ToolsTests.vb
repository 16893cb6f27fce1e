Imports TORTERIO.ELDATIA
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

' The message log and the config database settings are process-wide: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ToolsTests
    <Fact>
    Public Sub MessagesCountedFromAnId()
        Dim id As Long = MessagesLastID()
        MessageAdd("note", "test", Nothing, MsgTypes.Verbose, False, Nothing)
        MessageAdd2("info", Nothing, MsgTypes.Information, False, Nothing)
        Assert.False(MessagesErrOccured(id))
        MessageAdd("failed", "test")
        Assert.True(MessagesErrOccured(id))
        Assert.False(MessagesErrOccured(MessagesLastID()))
    End Sub

    <Theory>
    <InlineData("R101", False, False, True)>
    <InlineData("r101", False, False, False)>
    <InlineData("r101", True, False, True)>
    <InlineData("R10", True, False, False)>
    <InlineData("", True, False, False)>
    <InlineData("", False, True, True)>
    Public Sub SyntaxCheckCaseAndEmptyRules(value As String, ignoreCase As Boolean, emptyAllowed As Boolean, fits As Boolean)
        Dim item As New WelroNor.ELDATIACheckAttValueItem With {.BlAttValueSyntax = "R###", .BlAttValueIgnoreCase = ignoreCase, .BlAttEmtyAllowed = emptyAllowed}
        Dim err As String = Nothing
        Assert.Equal(fits, item.isMatching(value, err))
        Assert.Equal(fits, err = "")
    End Sub
End Class
