Imports TORTERIO.ELDATIA
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Starts the config web service stand-in (mono ConfigWebService.exe db port token) on a config
''' database made from the shipped schema, and writes a .webdef with the right and one with a
''' wrong token.
''' </summary>
Public Class WebServiceFixture
    Implements IDisposable
    ''' <summary>
    ''' A new GUID per fixture gives each run its own directory, so runs never share a database or
    ''' .webdef files.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "eldatia-web-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Svc As Diagnostics.Process

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim db As String = Path.Combine(Dir, "config.mdb")
        Directory.CreateDirectory(Dir)
        Using conn As Data.Common.DbConnection = Data.Common.DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
            conn.ConnectionString = "Data Source=" & db
            conn.Open()
            Dim cmd As Data.Common.DbCommand = conn.CreateCommand()
            ' The schema script is reached four levels up from the test binaries; the seed adds
            ' definition 13 for trade 99, which does not exist, and add-on function 21 for config
            ' 2.
            cmd.CommandText = File.ReadAllText(Path.Combine(bin, "../../../../src/ELDATIA/ConfigDB/ELDATIAConfigDB.sql")) & "
INSERT INTO T_CONFIG_UEBERNAHME_BESCHREIB (CONFIG_ID, CONFIG_NAME1, CONFIG_NAME2, DwfExport_Enable) VALUES (1, 'Bau', 'Hochbau', TRUE), (2, 'Tief', 'Tiefbau', FALSE);
INSERT INTO T_GEWERK (GEWERK_ID, GEWERK_OBERGRUPPE, GEWERK_UNTERGRUPPE, IS_ROOM, IS_POINT) VALUES (5, 'Raum', 'Flaeche', TRUE, FALSE), (6, 'Tuer', 'Nummer', FALSE, TRUE);
INSERT INTO T_CONFIG_UEBERNAHME_DEFINITION (ID, CONFIG_ID, GEWERK_ID, OBJECTLAYER) VALUES (10, 1, 6, 'TUER'), (11, 1, 5, 'RAUM'), (12, 2, 6, 'TUER'), (13, 1, 99, 'X');
INSERT INTO T_ADDFUNC (ID, CONFIG_ID, ADDFUNC_BEZEICHNUNG, ADDFUNC_FUNCNAME, ADDFUNC_DESCRIPTION, ADDFUNC_BASISGEWERK, ADDFUNC_ZIELGEWERK) VALUES (20, 1, 'Nummern', 'renumber', 'neu', '', '6'), (21, 2, 'Kopie', 'copy', 'x', '5', '6');"
            cmd.ExecuteNonQuery()
        End Using
        ' Port 0 lets the OS choose a free port, and the listener is stopped again so the service
        ' can bind that port itself.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        ' A .webdef holds the URL on its first line and the token on its second; only "secret"
        ' matches the token the service is started with below.
        File.WriteAllLines(Path.Combine(Dir, "good.webdef"), {"http://127.0.0.1:" & port, "secret"})
        File.WriteAllLines(Path.Combine(Dir, "bad.webdef"), {"http://127.0.0.1:" & port, "wrong"})
        Svc = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(bin, "ConfigWebService.exe") & """ """ & db & """ " & port & " secret") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the service prints its first line, so no test calls the service
        ' before it listens.
        Svc.StandardOutput.ReadLine() ' its start line: it listens now
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is killed before the directory is deleted, since it holds the database file
        ' in that directory.
        Svc.Kill()
        Svc.Dispose()
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' Configurations, trades and add-on functions, web side: the program checks the chosen .webdef file (which reads URL and
''' token), then reads through the web service.
''' </summary>
Public Class WebServiceTests
    Implements IClassFixture(Of WebServiceFixture)
    Private ReadOnly Svc As WebServiceFixture

    Public Sub New(svc As WebServiceFixture)
        Me.Svc = svc
    End Sub

    ''' <summary>
    ''' The configured name points at a .webdef, and getFullFilenameChecked(False) must return it
    ''' unchanged, showing the file was accepted as a web source.
    ''' </summary>
    Private Sub UseWebdef(name As String)
        ELDATIAConfigDb.ELDATIAConfig_MdbFullFileName = Path.Combine(Svc.Dir, name)
        Assert.Equal(Path.Combine(Svc.Dir, name), ELDATIAConfigDb.getFullFilenameChecked(False))
    End Sub

    <Fact>
    Public Sub ConfigNames_FromWebService()
        UseWebdef("good.webdef")
        ' ToString gives "NAME1 (NAME2)", and DwfExport_Enable comes through as ExportDwfEnabled.
        Assert.Equal({"1 Bau (Hochbau) True", "2 Tief (Tiefbau) False"},
                     ELDATIAConfigDb.getConfigNames().Select(Function(c) c.ConfigID & " " & c.ToString & " " & c.ExportDwfEnabled))
    End Sub

    <Fact>
    Public Sub GewerkItems_FromWebService_KnownTradesOfTheConfigInGroupOrder()
        ' Rows 11 and 10 come back in that order because "Raum" sorts before "Tuer", not by id.
        UseWebdef("good.webdef")
        ' 12 belongs to config 2, 13 names no trade; init gives the type: 3 room/area, 1 point.
        Assert.Equal({"11 RAUM 3 Raum/Flaeche", "10 TUER 1 Tuer/Nummer"},
                     ELDATIAConfigDb.getGewerkItems(1).Select(Function(g) g.CfgID & " " & g.ImportGeomLayerNames & " " & g.GewerkType & " " & g.getErrHypLnkStr))
        ' OBJECT_IDLAYER is NULL: the item keeps its "", and the trade's select filter takes it.
        Assert.Equal("", New WelroNor.ELDATIASelectFilter(ELDATIAConfigDb.getGewerkItems(1)(0)).pLabelLayerNames)
    End Sub

    <Fact>
    Public Sub AddFuncItems_FromWebService_HandedOn()
        UseWebdef("good.webdef")
        Dim items As List(Of WelroNor.ELDATIAAddFuncItem) = ELDATIAConfigDb.getAddFuncItems(1)
        ' Function 21 belongs to config 2 and is left out; the empty base trade becomes 0 and "6"
        ' becomes 6.
        Assert.Equal({"20 renumber 0 6"}, items.Select(Function(f) f.FuncID & " " & f.FuncInternal & " " & f.GewerkBaseID & " " & f.GewerkDestID))
        ' Loading the items registers them, so looking up id 20 returns the very same instance.
        Assert.Same(items(0), WelroNor.ELDATIAAddFuncItem.GetAddFuncItemByID(20))
    End Sub

    <Fact>
    Public Async Function WrongToken_NothingAndErrorCollected() As Threading.Tasks.Task
        ' The URL is the same and only the token differs, so the failure below comes from the
        ' token alone.
        UseWebdef("bad.webdef")
        Dim id As Long = TORTERIOMessaging.MessagesLastID()
        ' A rejected token gives Nothing instead of an exception, with the error logged after id,
        ' and getConfigNames then yields an empty list.
        Assert.Null(Await ELDATIAConfigDb.GEtCfgNamesJSON())
        Assert.True(TORTERIOMessaging.MessagesErrOccured(id))
        Assert.Empty(ELDATIAConfigDb.getConfigNames())
    End Function
End Class
