Imports TORTERIO.ELDATIA
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

' The message log and the config database settings are process-wide: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ToolsTests
    <Fact>
    Public Sub MessagesCountedFromAnId()
        ' The id is taken before anything is added, so MessagesErrOccured(id) looks only at later
        ' messages: the Verbose and Information entries do not count, but the two-argument
        ' MessageAdd does, and from the new last id nothing is found again.
        Dim id As Long = MessagesLastID()
        MessageAdd("note", "test", Nothing, MsgTypes.Verbose, False, Nothing)
        MessageAdd2("info", Nothing, MsgTypes.Information, False, Nothing)
        Assert.False(MessagesErrOccured(id))
        MessageAdd("failed", "test")
        Assert.True(MessagesErrOccured(id))
        Assert.False(MessagesErrOccured(MessagesLastID()))
    End Sub

    <Fact>
    Public Sub MessageWindowsInQuickSuccessionStayOpenWithoutWaiting()
        For i As Integer = 1 To 4
            Dim id As Long = MessagesLastID()
            MessageAdd("window " & i, "test")
            ' Each window gets only its own message because the id is taken fresh each pass, and
            ' MessagesShow must return at once or the loop would stall on the first window.
            MessagesShow(id)
        Next
        Threading.Thread.Sleep(1500)
        ' In Like, "#" matches one digit, so only the four test windows are picked, found by the
        ' text of their first control.
        Dim shown As List(Of Windows.Forms.Form) = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Controls(0).Text Like "*window # (test)").ToList
        ' Substring(18) drops a fixed 18-character prefix of that text, leaving "window n (test)",
        ' and the order shows the windows opened in call order.
        Assert.Equal({"window 1 (test)", "window 2 (test)", "window 3 (test)", "window 4 (test)"}, shown.Select(Function(f) f.Controls(0).Text.Substring(18)))
        ' Close goes through Invoke so it runs on the thread that owns each form.
        shown.ForEach(Sub(f) f.Invoke(Sub() f.Close()))
    End Sub

    <Theory>
    <InlineData("R101", False, False, True)>
    <InlineData("r101", False, False, False)>
    <InlineData("r101", True, False, True)>
    <InlineData("R10", True, False, False)>
    <InlineData("", True, False, False)>
    <InlineData("", False, True, True)>
    Public Sub SyntaxCheckCaseAndEmptyRules(value As String, ignoreCase As Boolean, emptyAllowed As Boolean, fits As Boolean)
        ' With the syntax "R###", "R101" fits, "r101" fits only with ignore case, "R10" is one
        ' digit short, and "" fits only when empty is allowed; err stays "" exactly when the value
        ' fits.
        Dim item As New WelroNor.ELDATIACheckAttValueItem With {.BlAttValueSyntax = "R###", .BlAttValueIgnoreCase = ignoreCase, .BlAttEmtyAllowed = emptyAllowed}
        Dim err As String = Nothing
        Assert.Equal(fits, item.isMatching(value, err))
        Assert.Equal(fits, err = "")
    End Sub
End Class
