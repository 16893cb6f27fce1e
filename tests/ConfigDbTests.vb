Imports System.Runtime.CompilerServices
Imports TORTERIO.ELDATIA
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports C = TORTERIO.ELDATIA.ELDATIAConfigDb

''' <summary>
''' Config databases of the shipped schema holding the rows of Data/ConfigDbTests.sql: cfg.mdb
''' (SQLite), its copy cfg.accdb, bad.mdb without T_CHECKATTRIBUTEVALUES, and cfg.sqldef naming a
''' fresh schema in the PostgreSQL database eldatia (.ci/pg-setup), with a function dbo.[schema]_id.
''' </summary>
Public Class ConfigDbFixture
    Implements IDisposable
    ''' <summary>
    ''' A Guid in "N" format has 32 hex digits and no hyphens, so each fixture gets a folder of its
    ''' own under the temp path. Dispose deletes the folder with everything in it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "cfgdb" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The "t" prefix keeps the name a valid unquoted PostgreSQL identifier even when the Guid
    ''' starts with a digit. Because the schema is unique, runs that share the eldatia database do
    ''' not collide.
    ''' </summary>
    Public ReadOnly Schema As String = "t" & Guid.NewGuid.ToString("N")

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' The shipped schema script comes first and the test rows follow it, so one batch builds
        ' the tables and fills them. The same text is reused below for the PostgreSQL schema.
        Dim sql As String = File.ReadAllText(Src("../src/ELDATIA/ConfigDB/ELDATIAConfigDB.sql")) & File.ReadAllText(Src("Data/ConfigDbTests.sql"))
        ' The file is created with zero bytes, and the following RunNonQuery has to succeed on it.
        ' SQLite opens a zero-length file as an empty database.
        File.WriteAllBytes(Use("cfg.mdb"), {})
        Assert.True(C.RunNonQuery(sql))
        ' Arguments are evaluated left to right. Use("cfg.mdb") names the source, and then
        ' Use("bad.mdb") leaves bad.mdb as the configured file for the next statement.
        File.Copy(Use("cfg.mdb"), Use("bad.mdb"))
        ' This runs against bad.mdb, because the copy above switched to it. As a result only
        ' bad.mdb loses the table.
        Assert.True(C.RunNonQuery("DROP TABLE T_CHECKATTRIBUTEVALUES"))
        ' Use switches back to cfg.mdb before the byte copy, so cfg.accdb keeps
        ' T_CHECKATTRIBUTEVALUES. The destination path is built directly, so the configured file
        ' stays cfg.mdb.
        File.Copy(Use("cfg.mdb"), Path.Combine(Dir, "cfg.accdb"))
        ' The first line is the connection string and the second is the schema name.
        ' FileCheckedAndConnectionString expects the second line to end up in
        ' ELDATIAConfig_Schema.
        File.WriteAllLines(Path.Combine(Dir, "cfg.sqldef"), {"Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=eldatia;User ID=eldatia;Password=eldatia", Schema})
        Use("cfg.sqldef")
        ' The batch creates the schema and runs the full script with search_path pointing at it,
        ' so the tables land there. It then restores the path. dbo is shared between runs, hence
        ' IF NOT EXISTS. The function returns v || '-' || c, so ("a'b", 7) gives "a'b-7", as
        ' IdFromDbFunction expects.
        Assert.True(C.RunNonQuery("CREATE SCHEMA " & Schema & "; SET search_path TO " & Schema & ";" & sql & "; RESET search_path; CREATE SCHEMA IF NOT EXISTS dbo;" &
                                  "CREATE FUNCTION dbo." & Schema & "_id(c integer, v text) RETURNS text AS $$ SELECT v || '-' || c $$ LANGUAGE sql"))
    End Sub

    ''' <summary>
    ''' CallerFilePath fills here with the path of this source file. The script paths therefore
    ''' resolve against the tests folder, whatever the working directory is.
    ''' </summary>
    Private Shared Function Src(name As String, <CallerFilePath> Optional here As String = "") As String
        Return Path.Combine(Path.GetDirectoryName(here), name)
    End Function

    ''' <summary>Makes the named file of Dir the configured config database; returns its path.</summary>
    Public Function Use(name As String) As String
        ' The file name is a shared static setting of the config class. Every later call in these
        ' tests reads it, so a test must call Use before it queries.
        C.ELDATIAConfig_MdbFullFileName = Path.Combine(Dir, name)
        Return C.ELDATIAConfig_MdbFullFileName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Switching to cfg.sqldef first makes the DROP run on PostgreSQL. The function lives in
        ' dbo, outside the schema, so CASCADE does not remove it and it is dropped by name.
        Use("cfg.sqldef")
        C.RunNonQuery("DROP SCHEMA " & Schema & " CASCADE; DROP FUNCTION dbo." & Schema & "_id")
        ' Clearing the name means later tests do not point at a file that is about to be deleted.
        C.ELDATIAConfig_MdbFullFileName = ""
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' As an xUnit class fixture, one ConfigDbFixture is built before the first test of this class and
''' disposed after the last. All tests share its files and schema, so the rows that EndDates and
''' RunSql change stay changed for the others.
''' </summary>
Public Class ConfigDbTests
    Implements IClassFixture(Of ConfigDbFixture)
    Private ReadOnly F As ConfigDbFixture

    Public Sub New(fixture As ConfigDbFixture)
        F = fixture
    End Sub

    ''' <summary>A table's rows as "a|b|..", sorted.</summary>
    Private Shared Function Rows(table As String) As String()
        ' DBNull joins as an empty string, which is why end-date rows read "A.DWG|10||x". Sorting
        ' with the ordinal comparer makes the result independent of the order the database returns
        ' and of the culture.
        Return C.RunQuery("SELECT * FROM %SCHEMA%" & table).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
    End Function

    <Fact>
    Public Sub FileCheckedAndConnectionString()
        For Each name As String In {"cfg.mdb", "cfg.accdb", "cfg.sqldef"}
            ' Each accepted kind of file (mdb, accdb, sqldef) has to come back unchanged as the
            ' checked path.
            Assert.Equal(F.Use(name), C.getFullFilenameChecked(False))
        Next
        ' Taking the last message ID first limits MessagesErrOccured to messages written after
        ' this point.
        Dim id As Long = MessagesLastID()
        F.Use("bad.mdb")
        ' bad.mdb lacks T_CHECKATTRIBUTEVALUES. It has to be refused with an empty string and must
        ' log an error.
        Assert.Equal("", C.getFullFilenameChecked(False))
        Assert.True(MessagesErrOccured(id))

        Dim mdb As String = Path.Combine(F.Dir, "cfg.mdb"), accdb As String = Path.ChangeExtension(mdb, "accdb")
        Assert.Contains("OLEDB.", C.getOleConnectionString(mdb))
        ' IntPtr.Size is 4 in a 32-bit process. In that case the expected string ends at the data
        ' source, without ";Persist Security Info=False".
        Assert.EndsWith("Data Source=" & mdb & If(IntPtr.Size = 4, "", ";Persist Security Info=False"), C.getOleConnectionString(mdb))
        Assert.Equal("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & accdb & ";Persist Security Info=False", C.getOleConnectionString(accdb))
        Assert.StartsWith("Provider=SQLOLEDB;Data Source=127.0.0.1;", C.getOleConnectionString(Path.ChangeExtension(mdb, "sqldef")))
        ' Reading cfg.sqldef for its connection string has to set the schema from the file's
        ' second line.
        Assert.Equal(F.Schema, C.ELDATIAConfig_Schema)
        Dim web As String = Path.ChangeExtension(mdb, "webdef")
        ' The token is written with surrounding spaces. The expected apiurltoken "token" shows
        ' that it has to be trimmed, while a webdef file yields no OLE connection string.
        File.WriteAllLines(web, {"http://127.0.0.1:9/api", " token "})
        Assert.Equal("", C.getOleConnectionString(web))
        Assert.Equal("http://127.0.0.1:9/api|token", C.apiurlBase & "|" & C.apiurltoken)
        ' Path.ChangeExtension(mdb, "missing.mdb") gives cfg.missing.mdb, which does not exist, so
        ' the result has to be empty.
        Assert.Equal("", C.getOleConnectionString(Path.ChangeExtension(mdb, "missing.mdb")))
    End Sub

    Private Shared Function OpenForms() As List(Of Windows.Forms.Form)
        ' The forms are copied into a list at once, because Application.OpenForms can change while
        ' the closer thread walks it.
        Return Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList
    End Function

    ''' <summary>The windows open (their titles, in order) when the configured file is File and the dialog shows; it is closed at once.</summary>
    Private Shared Function WindowsAtDialog(file As String) As String()
        ' Closed on the library's UI thread, after the windows that earlier tests still have queued there.
        Dim ui As Windows.Forms.Control = GetType(TORTERIO.TORTERIOTools.TORTERIOMessaging).GetMethod("UiThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        ' Forms that earlier tests left open are closed on their own thread, so that only windows
        ' opened by this call remain to be listed.
        ui.Invoke(Sub() OpenForms().ForEach(Sub(frm) frm.Close()))
        C.ELDATIAConfig_MdbFullFileName = file
        Dim atDialog As String() = Nothing
        ' getFullFilenameChecked(True) blocks while the dialog is open, so a second thread has to
        ' find and close it. The thread polls every 100 ms for up to 300 rounds (30 s). If the
        ' dialog never appears, atDialog stays Nothing.
        Dim closer As New Threading.Thread(
            Sub()
                For i As Integer = 1 To 300
                    Threading.Thread.Sleep(100)
                    Try
                        For Each frm As Windows.Forms.Form In OpenForms()
                            ' The titles are collected through Invoke on the dialog's thread.
                            ' There, InvokeRequired is true only for forms owned by a different
                            ' thread, and such forms get the " (other UI thread)" suffix.
                            If frm.Text.StartsWith("ELDATIA-ConfigDatenbank") Then atDialog = frm.Invoke(Function() OpenForms.Select(Function(x) x.Text & If(x.InvokeRequired, " (other UI thread)", "")).ToArray) : frm.Invoke(Sub() frm.Close()) : Exit Sub
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                Next
            End Sub)
        closer.Start()
        Assert.Equal("", C.getFullFilenameChecked(True))
        ' Join makes sure atDialog has been written before it is returned.
        closer.Join()
        Return atDialog
    End Function

    ''' <summary>
    ''' A refused file: the window with its errors opens, then the dialog, and the window is still
    ''' there after the dialog. All of them run on the library's one UI thread. No file configured:
    ''' the dialog opens.
    ''' </summary>
    <Fact>
    Public Sub RefusedFileOpensDialog()
        ' Expected order: the messages window is opened first and the dialog second. Neither title
        ' carries the other-thread suffix, so both run on one UI thread.
        Assert.Equal({"TORTERIO - Meldungen", "ELDATIA-ConfigDatenbank auswählen"}, WindowsAtDialog(F.Use("bad.mdb")))
        Dim errWindow As Windows.Forms.Form = OpenForms()(0)
        ' The control belongs to the UI thread, so its text is read through Invoke. The refusal
        ' has to name the missing table.
        Assert.Contains("T_CHECKATTRIBUTEVALUES", errWindow.Invoke(Function() errWindow.Controls(0).Text))
        ' Contains rather than Equal, because this case only needs the dialog to be among the
        ' windows open at that moment.
        Assert.Contains("ELDATIA-ConfigDatenbank auswählen", WindowsAtDialog(Nothing))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub ConfigNames(db As String)
        F.Use(db)
        Dim cfgs As List(Of WelroNor.ELDATIAConfigItem) = C.getConfigNames()
        ' Only configs 1 and 4 of the test data are expected, in that order.
        Assert.Equal({1, 4}, cfgs.Select(Function(x) x.ConfigID))
        Assert.Equal("Plan A (Haus)", cfgs(0).ToString)
        Assert.True(cfgs(0).ExportDwfEnabled AndAlso cfgs(0).isTemplateUebernahme)
        Assert.False(cfgs(1).isTemplateUebernahme)
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub GewerkItems(db As String)
        F.Use(db)
        Dim items As List(Of WelroNor.ELDATIAGewerkItem) = C.getGewerkItems(1)
        Assert.Equal({10, 11}, items.Select(Function(x) x.GewerkID))
        Dim room As WelroNor.ELDATIAGewerkItem = items(0)
        Assert.True(room.GewerkTypeIsRoom AndAlso room.ExportDwfEnabled)
        Assert.Equal(100, room.CfgID)
        ' Table names keep the %SCHEMA% placeholder rather than a resolved schema, for both
        ' database kinds.
        Assert.Equal("%SCHEMA%T_ITEMS_AREA", room.getDataTableName)
        Assert.Equal("%SCHEMA%T_ITEMS_POINT", items(1).getDataTableName)
        Assert.Equal("Haus/Raum", room.getErrHypLnkStr)
        Assert.Equal("Raeume10", room.getXMLLayerKey(True))
        ' getGewerkItem has to return the very instance from the list (Assert.Same). ID 12 yields
        ' Nothing even though config 4 has trade 12, because only the given list is searched.
        Assert.Same(items(1), WelroNor.ELDATIAGewerkItem.getGewerkItem(items, 11))
        Assert.Null(WelroNor.ELDATIAGewerkItem.getGewerkItem(items, 12))
        Assert.Equal({12}, C.getGewerkItems(4).Select(Function(x) x.GewerkID))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub AddFuncItems(db As String)
        F.Use(db)
        Assert.Equal({1, 2}, C.getAddFuncItems(1).Select(Function(x) x.FuncID))
        Dim pump As WelroNor.ELDATIAAddFuncItem = WelroNor.ELDATIAAddFuncItem.GetAddFuncItemByID(1)
        Assert.Equal("Pumpe      ....  Start(1)", pump.getComboTextStr)
        ' A single string carries base trade, destination trade and block path. One assert thus
        ' checks all three fields, with the backslash kept.
        Assert.Equal("10|11|Blk\A", pump.GewerkBaseID & "|" & pump.GewerkDestID & "|" & pump.Destinationblock)
        Assert.Equal("Ohne|0", WelroNor.ELDATIAAddFuncItem.GetAddFuncItemByID(2).getComboTextStr & "|" & WelroNor.ELDATIAAddFuncItem.GetAddFuncItemByID(2).GewerkBaseID)
        ' No add-on function has ID 3, so the lookup has to give Nothing rather than throw.
        Assert.Null(WelroNor.ELDATIAAddFuncItem.GetAddFuncItemByID(3))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub EndDates(db As String)
        F.Use(db)
        ' Only trade 10 is passed, so rows of trade 11 and of other drawings must stay as they
        ' were.
        Dim trades As List(Of WelroNor.ELDATIAGewerkItem) = C.getGewerkItems(1).Where(Function(x) x.GewerkID = 10).ToList
        ' The drawing name is passed in lower case but matches the stored "A.DWG". The expected
        ' rows show how the call treats each row: those with no end date get 30001231, while the
        ' row already dated 20200101 and the row with x in its last column are left alone.
        Assert.True(C.setEndDatesTEMP("a.dwg", trades, True))
        Assert.Equal({"A.DWG|10|20200101|", "A.DWG|10|30001231|", "A.DWG|10|30001231|", "A.DWG|10||x", "B.DWG|10||"}, Rows("T_ITEMS_AREA"))
        Assert.Equal({"A.DWG|10|30001231", "A.DWG|11|", "B.DWG|10|"}, Rows("T_ITEMS_DRAWING_REF"))
        Assert.Equal({"B.DWG"}, Rows("T_ITEMS_GEOM"))
        ' This second call has to replace every 30001231 placeholder of trade 10 in A.DWG with
        ' today's date as yyyyMMdd. Rows the first call skipped stay as they were.
        Assert.True(C.setEndDatesUpdate("a.dwg", trades, False))
        Dim today As String = Format(Now, "yyyyMMdd")
        Assert.Equal({"A.DWG|10|20200101|", "A.DWG|10|" & today & "|", "A.DWG|10|" & today & "|", "A.DWG|10||x", "B.DWG|10||"}, Rows("T_ITEMS_AREA"))
        Assert.Equal({"A.DWG|10|" & today, "A.DWG|11|", "B.DWG|10|"}, Rows("T_ITEMS_DRAWING_REF"))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub AttTranslateStrings(db As String)
        F.Use(db)
        Dim res As Microsoft.VisualBasic.Collection = C.getAttTranslateStrings()
        ' The six keys combine block and tag. Keys of a VB Collection are compared without regard
        ' to case, which is why the lower-case "tuer:nummer" also finds its item.
        Assert.Equal(6, res.Count)
        For Each key As String In {"TUER:NR", "tuer:nummer", "TUER:ALT", "DOOR:NR", "DOOR:NUMMER", "DOOR:ALT"}
            Assert.Equal("NR", CType(res(key), WelroNor.ELDATIAAttTranslateItem).TagStrNew)
        Next
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub CheckAttValueItems(db As String)
        F.Use(db)
        Dim items As List(Of WelroNor.ELDATIACheckAttValueItem) = C.getCheckAttValueItems()
        Assert.Equal({"TUER*", "FENSTER"}, items.Select(Function(x) x.BlName))
        ' "tuer_90" has to match the pattern "TUER*" regardless of case. Layer "l1" and tag "NR"
        ' have to select exactly one item.
        Dim found As WelroNor.ELDATIACheckAttValueItem = Assert.Single(WelroNor.ELDATIACheckAttValueItem.searchMatchingItems(items, "tuer_90", "l1", "NR"))
        Dim err As String = Nothing
        ' err is passed by reference. A failed match has to leave a message in it, as the next two
        ' asserts check.
        Assert.True(found.isMatching("t123", err))
        Assert.False(found.isMatching("X1", err))
        Assert.NotEqual("", err)
        ' A search with no match returns Nothing, not an empty list.
        Assert.Null(WelroNor.ELDATIACheckAttValueItem.searchMatchingItems(items, "Fenster", "L1", "nr"))
        Assert.True(items(1).isMatching("", err))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub RunSql(db As String)
        F.Use(db)
        Assert.Equal("Plan A", C.RunQuery("SELECT CONFIG_NAME1 FROM %SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB WHERE CONFIG_ID = 1").Rows(0)(0))
        Assert.True(C.isConnectionOpen())
        ' The parameters fill the ? placeholders by position. The value O'K? contains both a quote
        ' and a question mark, and both have to survive as data rather than be read as SQL.
        Assert.True(C.RunNonQueryParams("INSERT INTO %SCHEMA%T_ITEMS_LINE (DWG_NAME, GEWERK_ID, FMS_EDIT) VALUES (?, ?, ?)", False,
                                        C.GetNewParameter("dwg", "O'K?"), C.GetNewParameter("id", 12), C.GetNewParameter("fms", "e")))
        Dim op As String = C.StringAndOperator
        ' The concatenation operator differs by database kind: "&" for cfg.mdb and "+" for the
        ' sqldef database.
        Assert.Equal(If(db = "cfg.mdb", "&", "+"), op)
        Dim joined As String = "SELECT 'v' " & op & " DWG_NAME " & op & " FMS_EDIT FROM %SCHEMA%T_ITEMS_LINE WHERE GEWERK_ID = 12"
        Assert.Equal("vO'K?e", C.RunSkalar(joined))
        Assert.True(C.RunNonQuery("UPDATE %SCHEMA%T_ITEMS_LINE SET FMS_EDIT = NULL"))
        ' With FMS_EDIT set to NULL, the expected "vO'K?" shows that the NULL part has to count as
        ' empty instead of making the whole result NULL.
        Assert.Equal("vO'K?", C.RunSkalar(joined))
        Assert.Equal("O'K?/12", C.RunSkalar("SELECT DWG_NAME " & op & " '/' " & op & " CAST(GEWERK_ID AS VARCHAR(10)) FROM %SCHEMA%T_ITEMS_LINE WHERE GEWERK_ID = 12"))
        Dim id As Long = MessagesLastID()
        ' A statement on a missing table has to report failure (False for the command, Nothing for
        ' the query) and log an error after the saved ID.
        Assert.False(C.RunNonQuery("UPDATE %SCHEMA%T_NONE SET X = 1"))
        Assert.Null(C.RunQuery("SELECT * FROM %SCHEMA%T_NONE"))
        Assert.True(MessagesErrOccured(id))
    End Sub

    <Fact>
    Public Sub IdFromDbFunction()
        F.Use("cfg.sqldef")
        ' The function name is passed in upper case. PostgreSQL folds unquoted identifiers to
        ' lower case, so it still reaches dbo.<schema>_id, and ("a'b", 7) gives "a'b-7".
        Assert.Equal("a'b-7", C.GetEldatiaIdFromDB(F.Schema.ToUpper & "_ID", "a'b", 7, "none"))
        ' An unknown function has to yield the fallback argument "none" instead of an error.
        Assert.Equal("none", C.GetEldatiaIdFromDB("NoSuchFunction", "a", 7, "none"))
    End Sub

    <Theory, InlineData("cfg.mdb"), InlineData("cfg.sqldef")>
    Public Sub IfcGewerke(db As String)
        F.Use(db)
        Assert.Equal("10=IfcSpace,11=IfcDoor", String.Join(",", C.getIfcGewerke().Select(Function(kv) kv.Key & "=" & kv.Value)))
    End Sub
End Class
