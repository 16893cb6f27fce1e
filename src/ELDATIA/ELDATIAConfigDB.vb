' Reads and writes the ELDATIA configuration store, which is an Access file (.mdb/.accdb), a SQL
' Server connection described by a .sqldef file, or a web service described by a .webdef file.
' getFullFilenameChecked validates a candidate file. The name in ELDATIAConfig_MdbFullFileName
' then drives CheckConnType, which sets pCurDbType, and ConvertSQLStr, which rewrites %SCHEMA% and
' adds the SQL Server prefix for that type. Loaders either open a private connection per call or
' use the shared pdbConn behind RunQuery, RunNonQuery, RunNonQueryParams and RunSkalar, and switch
' to the web calls for .webdef. A second group keeps xref drawings opened by name and handle, with
' lazily started transactions, for later commit and save.
Imports System.IO
Imports System.Text
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace ELDATIA
Partial Public Class ELDATIAConfigDb

	''' <summary>
	''' Backing field of ELDATIAConfig_MdbFullFileName. Assigning it directly skips closing pdbConn, so
	''' the shared connection keeps pointing at the previous file.
	''' </summary>
	Public Shared pELDATIAConfig_MdbFullFileName As String
	''' <summary>
	''' Replaces the &lt;TORTERIOAcadAppsPath&gt; placeholder in the configured file name and is the
	''' base of the file dialog's start folder.
	''' </summary>
	Public Shared ELDATIAConfig_TORTERIOAcadAppsBase As String
	''' <summary>
	''' Filled from the second line of a .sqldef file by getOleConnectionString. On SQL Server it
	''' replaces %SCHEMA% with a trailing dot; on Access %SCHEMA% is removed and this value is
	''' ignored.
	''' </summary>
	Public Shared pELDATIAConfig_SchemaName As String
	''' <summary>
	''' Set only from the third line of a .sqldef file, and only when that line names an existing
	''' directory.
	''' </summary>
	Public Shared pELDATIAConfig_ExportDir As String

	''' <summary>
	''' %SCHEMA% in these statements is resolved by ConvertSQLStr at run time, so the same text
	''' serves Access and SQL Server.
	''' </summary>
	Private Const SqlSelect_ConfigNames As String = "SELECT * FROM %SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB"
	''' <summary>
	''' %CONFIGID% is replaced with the integer text, e.g. 7 gives CONFIG_ID=7. The test on
	''' T_GEWERK.GEWERK_ID &gt;= 0 drops definition rows whose trade found no match in the left
	''' join, because a missing match leaves it null.
	''' </summary>
	Private Const SqlSelect_GewerkItemsByConfigID As String = "SELECT %SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION.*, %SCHEMA%T_GEWERK.*, %SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB.* FROM (%SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION LEFT JOIN %SCHEMA%T_GEWERK ON %SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION.GEWERK_ID = %SCHEMA%T_GEWERK.GEWERK_ID) LEFT JOIN %SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB ON (%SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION.CONFIG_ID = %SCHEMA%T_CONFIG_UEBERNAHME_BESCHREIB.CONFIG_ID) WHERE ((%SCHEMA%T_GEWERK.GEWERK_ID >= 0) AND (%SCHEMA%T_CONFIG_UEBERNAHME_DEFINITION.CONFIG_ID=%CONFIGID%)) ORDER BY GEWERK_OBERGRUPPE,GEWERK_UNTERGRUPPE"
	Private Const SqlSelect_AddFuncItemsByConfigID As String = "SELECT %SCHEMA%T_ADDFUNC.* FROM %SCHEMA%T_ADDFUNC WHERE (%SCHEMA%T_ADDFUNC.CONFIG_ID=%CONFIGID%) ORDER BY ID"
	''' <summary>
	''' Marker value for records that are still open; setEndDatesTEMP writes it and
	''' setEndDatesUpdate replaces it with the current date.
	''' </summary>
	Public Const EndDateTemp As String = "30001231"

	Public Shared Property ELDATIAConfig_MdbFullFileName As String
		Get
			Return pELDATIAConfig_MdbFullFileName
		End Get
		Set(value As String)
			' Any assignment, even of the same name, drops the shared connection so the next
			' getDbConn() builds one for the new file; pCurDbType is only refreshed at that point
			' too.
			pELDATIAConfig_MdbFullFileName = value
			If pdbConn IsNot Nothing Then pdbConn.Close()
			pdbConn = Nothing

		End Set
	End Property

	Public Shared Property ELDATIAConfig_Schema As String
		Get
			Return pELDATIAConfig_SchemaName
		End Get
		Set(value As String)
			' Changes only the name used for %SCHEMA%; reading a .sqldef file in
			' getOleConnectionString can overwrite it again.
			pELDATIAConfig_SchemaName = value
		End Set
	End Property
	Public Shared Property ELDATIAConfig_UseEnt2Geom As Boolean = False

	''' <summary>
	''' Resolves the &lt;TORTERIOAcadAppsPath&gt; placeholder, then accepts an .accdb, .mdb or
	''' .sqldef file only if it exists and passes evalMdbStructure. A .webdef file is only read.
	''' With RequestIfMissing the user is asked again until a file passes or the dialog returns
	''' nothing. Returns "" when no file was accepted.
	''' </summary>
	Public Shared Function getFullFilenameChecked(RequestIfMissing As Boolean) As String
		Dim res As String = ""
		Dim dbFileName As String = ""
		Dim dbConn As System.Data.OleDb.OleDbConnection = Nothing
		' Remembers where this call's messages start, so only errors raised from here on are
		' shown.
		Dim MessageId As Long = TORTERIOMessaging.MessagesLastID()
		Try
			'Remove Variables
			dbFileName = Replace(ELDATIAConfig_MdbFullFileName, "<TORTERIOAcadAppsPath>", ELDATIAConfig_TORTERIOAcadAppsBase, Compare:=CompareMethod.Text)
			' Joining the base path with the rest can leave a doubled backslash, for example a
			' base ending in "\" followed by "\ELDATIA". This collapses it past the first character, so
			' the leading "\\" of a network (UNC) path stays. No configured name gives "", so the
			' dialog below is still offered.
			dbFileName = Left(dbFileName, 1) & Replace(Mid(dbFileName, 2), "\\", "\", Compare:=CompareMethod.Text)

			' Each pass either accepts the file, asks for another one, or leaves the loop.
			While True
				If dbFileName IsNot Nothing AndAlso My.Computer.FileSystem.FileExists(dbFileName) AndAlso (dbFileName.EndsWith(".accdb", StringComparison.CurrentCultureIgnoreCase) OrElse dbFileName.EndsWith(".mdb", StringComparison.CurrentCultureIgnoreCase) OrElse dbFileName.EndsWith(".sqldef", StringComparison.CurrentCultureIgnoreCase)) Then
					'Check Database
					dbConn = getDbConn(dbFileName)
					If dbConn IsNot Nothing Then
						If evalMdbStructure(dbConn, dbFileName) Then
							res = dbFileName
						End If
					End If
				ElseIf dbFileName.EndsWith(".webdef", StringComparison.CurrentCultureIgnoreCase) Then
					getOleConnectionString(dbFileName)
					res = dbFileName
				Else
					'Nothing - Cancel
				End If
				If res = "" AndAlso RequestIfMissing Then
					'Fehler-Messages abholen - wenn vorhanden
					If MessagesErrOccured(MessageId) Then
						' Shows why the previous file failed before the dialog opens again.
						MessagesShow(MessageId)
						MessageId = MessagesLastID()
					End If

					'Request Dialog
					MessageId = MessagesLastID()
					dbFileName = ELDATIAConfigDb.selectEldatiaMdbViaDialog()
					' An empty result covers both Cancel and a failed dialog, so the loop ends
					' with res still empty.
					If dbFileName Is Nothing OrElse dbFileName.Length <= 0 Then
						Exit While
					End If
				Else
					Exit While
				End If
			End While
			If res = "" Then
				MessageAdd("Fehler bei Angabe des Dateinames zu ELDATIA-ConfigDB", "TORTERIO.ELDATIA.ELDATIAConfigDb.getFullFilenameChecked")
			End If
		Catch ex As Exception
			MessageAdd("Fehler bei Angabe des Dateinames zu ELDATIA-ConfigDB:" & vbCrLf & dbFileName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getFullFilenameChecked", ex)
		Finally
			If TORTERIOMessaging.MessagesErrOccured(MessageId) Then MessagesShow(MessageId)
			If dbConn IsNot Nothing Then
				If dbConn.State = ConnectionState.Open Then dbConn.Close()
				dbConn.Dispose()
				dbConn = Nothing
			End If
		End Try

		Return res
	End Function

	''' <summary>
	''' Loads every configuration description, from the database through a private connection or,
	''' for a .webdef name, from the web service. An empty list comes back when nothing could be
	''' read, and the reason is logged.
	''' </summary>
	Public Shared Function getConfigNames() As List(Of WelroNor.ELDATIAConfigItem)

		Dim res As New List(Of WelroNor.ELDATIAConfigItem)

		Dim DbConn As System.Data.OleDb.OleDbConnection = Nothing
		Dim dbName As String = ELDATIAConfigDb.ELDATIAConfig_MdbFullFileName
		Try

			' The .webdef test uses the configured name, so it must be assigned, for example from
			' getFullFilenameChecked, before this is called.
			If Not dbName.EndsWith(".webdef", StringComparison.CurrentCultureIgnoreCase) Then
				DbConn = getDbConn(dbName)
				If DbConn IsNot Nothing Then
					DbConn.Open()
					Dim ds As New DataSet
					' Fill returns the number of rows read; zero rows is logged as an error but
					' still returns an empty list. Rows for which init returns Nothing are
					' skipped.
					Dim numRecs As Integer = (New System.Data.OleDb.OleDbDataAdapter(ConvertSQLStr(SqlSelect_ConfigNames), DbConn)).Fill(ds)
					If numRecs > 0 Then
						For Each row As DataRow In ds.Tables(0).Rows
							Dim newConfig As WelroNor.ELDATIAConfigItem = WelroNor.ELDATIAConfigItem.init(row)
							If Not newConfig Is Nothing Then
								res.Add(newConfig)
							End If
						Next
					Else
						MessageAdd("Fehler bei Zugriff auf 'T_CONFIG_BESCHREIB' (keine Datensätze) in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getConfigNames")
					End If
				Else
					MessageAdd("Fehler bei Zugriff auf Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getConfigNames")
				End If
			Else
				' Task.Run keeps the awaited HTTP calls off the calling thread, so the blocking
				' Wait below does not deadlock when called from the UI thread.
				Dim t As Task(Of WelroNor.JSonConfigList) = Task.Run(Function() GEtCfgNamesJSON())
				' Waits at most 5000 ms; if the request is still running then, res stays empty and
				' nothing is logged.
				t.Wait(5000)
				If t.IsCompleted Then
					' A faulted task throws here, and a Nothing result after a failed HTTP status
					' throws on the next line; either way the Catch logs it and res stays empty.
					Dim result As WelroNor.JSonConfigList = t.Result
					For Each cfg As WelroNor.ELDATIAConfigItem In result.Table
						' Web items are initialised without a DataRow, whereas the database path
						' builds them from rows.
						cfg.init()
					Next
					res = result.Table
				End If
			End If

		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_CONFIG_BESCHREIB' in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getConfigNames", ex)
		Finally
			If DbConn IsNot Nothing Then
				If DbConn.State = ConnectionState.Open Then DbConn.Close()
				DbConn.Dispose()
				DbConn = Nothing
			End If
		End Try
		Return res
	End Function

	''' <summary>
	''' Returns the trades of one configuration, ordered by the group columns. The database path
	''' goes through RunQuery and the shared connection, so a failed query gives Nothing, is logged
	''' by RunQuery, and leaves the list empty.
	''' </summary>
	Public Shared Function getGewerkItems(ConfigId As Integer) As List(Of WelroNor.ELDATIAGewerkItem)
		Dim res As List(Of WelroNor.ELDATIAGewerkItem) = New List(Of WelroNor.ELDATIAGewerkItem)
		Dim dbName As String = ELDATIAConfig_MdbFullFileName

		Try

			If Not dbName.EndsWith(".webdef", StringComparison.CurrentCultureIgnoreCase) Then
				Dim dt As DataTable = RunQuery(SqlSelect_GewerkItemsByConfigID.Replace("%CONFIGID%", ConfigId.ToString))
				If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
					For Each row As DataRow In dt.Rows
						Dim newGewerkItem As WelroNor.ELDATIAGewerkItem = WelroNor.ELDATIAGewerkItem.init(row)
						If Not newGewerkItem Is Nothing Then
							res.Add(newGewerkItem)
						End If
					Next
				End If
			Else
				' Same 5000 ms limit as getConfigNames; the returned items are already initialised
				' by GEtGewerkNamesJSON.
				Dim t As Task(Of WelroNor.JSonGewerkList) = Task.Run(Function() GEtGewerkNamesJSON(ConfigId))
				t.Wait(5000)
				If t.IsCompleted Then
					Dim result As WelroNor.JSonGewerkList = t.Result
					res = result.Table
				End If
			End If
		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_GEWERK' in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getGewerkItems", ex)
		Finally
		End Try
		Return res
	End Function

	''' <summary>
	''' Loads the additional functions of one configuration and also publishes them in
	''' WelroNor.ELDATIAAddFuncItem.AddFuncItems.
	''' </summary>
	Public Shared Function getAddFuncItems(ConfigId As Integer) As List(Of WelroNor.ELDATIAAddFuncItem)
		Dim res As List(Of WelroNor.ELDATIAAddFuncItem) = New List(Of WelroNor.ELDATIAAddFuncItem)
		Dim DbConn As System.Data.OleDb.OleDbConnection = Nothing
		Dim dbName As String = ELDATIAConfig_MdbFullFileName
		Try

			If Not dbName.EndsWith(".webdef", StringComparison.CurrentCultureIgnoreCase) Then
				DbConn = getDbConn(dbName)
				If DbConn IsNot Nothing Then
					DbConn.Open()
					Dim ds As New DataSet
					Dim numRecs As Integer = (New System.Data.OleDb.OleDbDataAdapter(ConvertSQLStr(SqlSelect_AddFuncItemsByConfigID.Replace("%CONFIGID%", ConfigId.ToString)), DbConn)).Fill(ds)

					If numRecs > 0 Then
						For Each row As DataRow In ds.Tables(0).Rows
							Dim newAddFuncItem As WelroNor.ELDATIAAddFuncItem = WelroNor.ELDATIAAddFuncItem.Init(row)
							If Not newAddFuncItem Is Nothing Then
								res.Add(newAddFuncItem)
							End If
						Next
					End If

					' Set even when no rows came back, so the shared list is replaced by an empty
					' one. It stays unchanged when the connection could not be built or the web
					' request did not finish in time.
					WelroNor.ELDATIAAddFuncItem.AddFuncItems = res
				Else
					MessageAdd("Fehler bei Zugriff auf Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getAddFuncItems")
				End If
			Else
				Dim t As Task(Of WelroNor.JSonAddFuncList) = Task.Run(Function() GEtAddFuncsJSON(ConfigId))
				t.Wait(5000)
				If t.IsCompleted Then
					res = t.Result.Table
					WelroNor.ELDATIAAddFuncItem.AddFuncItems = res
				End If
			End If

		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_GEWERK' in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getAddFuncItems", ex)
		Finally
			If Not DbConn Is Nothing Then
				If DbConn.State = ConnectionState.Open Then DbConn.Close()
				DbConn.Dispose()
				DbConn = Nothing
			End If
		End Try
		Return res
	End Function

	''' <summary>
	''' Closes the drawing's open records (END_DATE 30001231) for each trade by setting END_DATE to
	''' today in yyyyMMdd form. In the trade table, rows with FMS_EDIT set are left open. The
	''' reference table ELDATIADataTableNames(4) is updated without that filter. A failed statement sets
	''' the result to False, but the remaining trades are still processed.
	''' </summary>
	Public Shared Function setEndDatesUpdate(DwgFileName As String, GewerkItems As List(Of WelroNor.ELDATIAGewerkItem), WriteGeometrytable As Boolean) As Boolean
		Dim res As Boolean = True

		Try
			Dim CurDate As String = Format(Now, "yyyyMMdd")
			Dim WhereCondition As String
			If pCurDbType = DBType.SQLServer Then
				' DWG_NAME is compared in upper case with quotes doubled, e.g. plan'a.dwg becomes
				' 'PLAN''A.DWG'.
				WhereCondition = "(END_DATE = '" & EndDateTemp & "') AND (DWG_NAME = '" & DwgFileName.ToUpper.Replace("'", "''") & "')"
			Else
				WhereCondition = "(END_DATE = '" & EndDateTemp & "') AND (DWG_NAME = '" & DwgFileName.ToUpper.Replace("'", "''") & "')"
			End If

			For Each GewerkItem As WelroNor.ELDATIAGewerkItem In GewerkItems
				Dim GewerkID As Integer = GewerkItem.GewerkID
				' e.g. GewerkID 12 appends AND (GEWERK_ID = 12), so each trade's statements touch
				' only its own rows.
				Dim GewerkWhere As String = WhereCondition & " AND (GEWERK_ID = " & GewerkID & ")"
				Dim dbtblName As String = GewerkItem.getDataTableName
				Try
					Dim SqlCmdGewerkTable As String = "UPDATE " & dbtblName & " SET END_DATE='" & CurDate & "' WHERE " & GewerkWhere & " AND FMS_EDIT IS NULL"
					' Both statements use the same drawing and trade filter; this one targets the
					' table at index 4 of WelroNor.ELDATIADataTableNames.
					Dim SqlCmdGeometryTable As String = "UPDATE " & WelroNor.ELDATIADataTableNames(4) & " SET END_DATE='" & CurDate & "' WHERE " & GewerkWhere
					If Not RunNonQuery(SqlCmdGewerkTable) Then
						MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates")
						res = False
					End If
					If Not RunNonQuery(SqlCmdGeometryTable) Then
						MessageAdd("Fehler bei Rücksetzen der EndDate(REF-Table)-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates")
						res = False
					End If
				Catch ex As Exception
					MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates", ex)
					res = False
				End Try
			Next
		Catch ex As Exception
			MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "')", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates", ex)
			res = False
		Finally
		End Try

		Return res
	End Function
	''' <summary>
	''' Marks, per trade, the drawing's rows whose END_DATE is null or empty as open by writing
	''' 30001231, with the same FMS_EDIT rule for the trade table as setEndDatesUpdate. With
	''' WriteGeometrytable the rows of ELDATIADataTableNames(5) for the drawing are deleted. Returns
	''' False if any statement failed, but processing continues after a failure.
	''' </summary>
	Public Shared Function setEndDatesTEMP(DwgFileName As String, GewerkItems As List(Of WelroNor.ELDATIAGewerkItem), WriteGeometrytable As Boolean) As Boolean
		Dim res As Boolean = True

		Try
			' Here the value written is the open-ended marker, not today's date.
			Dim CurDate As String = EndDateTemp
			Dim WhereCondition As String
			If pCurDbType = DBType.SQLServer Then
				' With concat_null_yields_null off, which ConvertSQLStr adds, 'X' + NULL gives
				' 'X', so the test matches END_DATE null or ''. Any other value gives 'X' plus
				' that value and is left alone. Access's & treats Null as empty text, giving the
				' same result.
				WhereCondition = "('X' + END_DATE = 'X') AND (DWG_NAME = '" & DwgFileName.ToUpper.Replace("'", "''") & "')"
			Else
				WhereCondition = "('X' & END_DATE = 'X') AND (DWG_NAME = '" & DwgFileName.ToUpper.Replace("'", "''") & "')"
			End If

			For Each GewerkItem As WelroNor.ELDATIAGewerkItem In GewerkItems
				Dim GewerkID As Integer = GewerkItem.GewerkID
				Dim GewerkWhere As String = WhereCondition & " AND (GEWERK_ID = " & GewerkID & ")"
				Dim dbtblName As String = GewerkItem.getDataTableName
				Try

					Dim SqlCmdGewerkTable As String = "UPDATE " & dbtblName & " SET END_DATE='" & CurDate & "' WHERE " & GewerkWhere & " AND FMS_EDIT IS NULL"

					Dim SqlCmdGeometryTable As String = "UPDATE " & WelroNor.ELDATIADataTableNames(4) & " SET END_DATE='" & CurDate & "' WHERE " & GewerkWhere

					If Not RunNonQuery(SqlCmdGewerkTable) Then
						MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates")
						res = False
					End If

					If WriteGeometrytable Then
						' The delete filters by drawing name only, not by trade, and runs inside
						' the trade loop before the reference update.
						Dim SqlCmdDeleteGeoTable As String = "delete from " & WelroNor.ELDATIADataTableNames(5) & "  WHERE DWG_NAME = '" & DwgFileName.ToUpper.Replace("'", "''") & "'"
						If Not RunNonQuery(SqlCmdDeleteGeoTable) Then
							MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates")
							res = False
						End If
					End If

					If Not RunNonQuery(SqlCmdGeometryTable) Then
						MessageAdd("Fehler bei Rücksetzen der EndDate(REF-Table)-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates")
						res = False
					End If
				Catch ex As Exception
					MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "', GewerkID = " & GewerkID.ToString & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates", ex)
					res = False
				End Try
			Next
		Catch ex As Exception
			MessageAdd("Fehler bei Rücksetzen der EndDate-Felder (Zeichnung: '" & DwgFileName & "')", "TORTERIO.ELDATIA.ELDATIAConfigDb.setEndDates", ex)
			res = False
		Finally
		End Try

		Return res
	End Function
	'--------------ATTTranslate-------------------

	Const SqlSelect_AttTranslate As String = "SELECT AttTagStringsOld, AttTagString, BlockFROM_Name, BlockTO_Name FROM %SCHEMA%Q_BlockAttTranslate"

	''' <summary>
	''' Returns a Collection keyed by ELDATIAAttTranslateItem.Key. AttTagStringsOld is split on both
	''' comma and semicolon, so "A,B;C" gives A, B and C. Empty parts such as the one in "A;;B" are
	''' kept. Each old tag is registered for BlockFROM_Name, and also for BlockTO_Name when the
	''' names differ ignoring case.
	''' </summary>
	Public Shared Function getAttTranslateStrings() As Microsoft.VisualBasic.Collection
		Dim res As New Microsoft.VisualBasic.Collection
		Try
			Dim dt As DataTable = RunQuery(SqlSelect_AttTranslate)
			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
				For Each row As DataRow In dt.Rows
					' Parts are not trimmed, so ' B' and 'B' give different items, while the block
					' names are trimmed.
					Dim AttStrings() As String = row("AttTagStringsOld").ToString.Replace(",", ";").Split(";"c)
					Dim BlockFromName As String = row("BlockFROM_Name").ToString.Trim
					Dim BlockToName As String = row("BlockTO_Name").ToString.Trim
					For Each AttString As String In AttStrings
						Dim newAttTransToNew As New WelroNor.ELDATIAAttTranslateItem(BlockFromName, AttString, row("AttTagString").ToString)
						' Only the first item for a key is kept; later rows with the same key are
						' ignored instead of raising the duplicate-key error Collection.Add would
						' throw.
						If Not res.Contains(newAttTransToNew.Key) Then res.Add(newAttTransToNew, newAttTransToNew.Key)
						If BlockFromName.ToUpper <> BlockToName.ToUpper Then
							Dim newAttTransFromOld As New WelroNor.ELDATIAAttTranslateItem(BlockToName, AttString, row("AttTagString").ToString)
							If Not res.Contains(newAttTransFromOld.Key) Then res.Add(newAttTransFromOld, newAttTransFromOld.Key)
						End If
					Next
				Next
			Else
			End If
		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_AttributeTranslate' in Datenbank", "TORTERIO.ELDATIA.ELDATIAConfigDb.getAttTranslateStrings", ex)
		End Try


		Return res
	End Function
	'--------------Check-Attributvalues-------------------

	Const SqlSelect_AttCheckValues As String = "SELECT T_CHKBlockName, T_CHKBlockLayerName, T_CHKAttTagString, T_CHKAttValueEmptyAllowed, T_CHKAttValueSyntax, T_CHKAttValueIgnoreCase FROM %SCHEMA%T_CheckAttributeValues"

	''' <summary>
	''' Reads every attribute check rule through a private connection. There is no .webdef branch:
	''' for a web configuration the connection string is empty, so Open fails, the error is logged
	''' and the list stays empty.
	''' </summary>
	Public Shared Function getCheckAttValueItems() As List(Of WelroNor.ELDATIACheckAttValueItem)
		Dim res As New List(Of WelroNor.ELDATIACheckAttValueItem)
		Dim DbConn As System.Data.OleDb.OleDbConnection = Nothing
		Dim dbName As String = ELDATIAConfig_MdbFullFileName
		Try
			DbConn = getDbConn(dbName)
			If DbConn IsNot Nothing Then
				DbConn.Open()
				Dim ds As New DataSet
				Dim numrecs As Integer = (New System.Data.OleDb.OleDbDataAdapter(ConvertSQLStr(SqlSelect_AttCheckValues), DbConn)).Fill(ds)
				If numrecs > 0 Then
					For Each row As DataRow In ds.Tables(0).Rows
						Dim newAttCheckItem As WelroNor.ELDATIACheckAttValueItem = WelroNor.ELDATIACheckAttValueItem.Init(row)
						If Not newAttCheckItem Is Nothing Then
							res.Add(newAttCheckItem)
						End If
					Next
				End If
			Else
				MessageAdd("Fehler bei Zugriff auf Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getCheckAttValueItems")
			End If
		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_GEWERK' in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getCheckAttValueItems", ex)
		Finally
			If Not DbConn Is Nothing Then
				If DbConn.State = ConnectionState.Open Then DbConn.Close()
				DbConn.Dispose()
				DbConn = Nothing
			End If
		End Try
		Return res
	End Function

	''' <summary>
	''' Connection string that last passed evalMdbStructure; compared case-insensitively, so a
	''' database that was already checked is not queried again.
	''' </summary>
	Private Shared pLastPositiveCheckedConnectionString As String = ""
	''' <summary>
	''' Opens the connection and reads TOP 1 from every table in WelroNor.ELDATIATablesCheckArr. Any
	''' failing query jumps to the outer Catch, which closes the connection and returns False.
	''' checkPos starts at -1, so it reaches GetUpperBound(0) only after every table succeeded. For
	''' example, with five tables it ends at 4.
	''' </summary>
	Private Shared Function evalMdbStructure(ByRef DbConn As System.Data.OleDb.OleDbConnection, dbFileName As String) As Boolean

		'Checkt, ob in der MDB die Tabellen diese Felder enthalten sind
		Dim res As Boolean = False
		Dim DbConStr As String = "<unbekannter OleDb-ConnectionString>"
		Dim MsgSqlCommand As String = ""

		Try
			If DbConn IsNot Nothing Then
				DbConStr = DbConn.ConnectionString
				If String.Compare(pLastPositiveCheckedConnectionString, DbConStr, True) = 0 Then

					'Datenbanksturktur wurde schon geprüft
					res = True
				Else

					'Datenbanksstruktur prüfen
					Try
						' A file that cannot be opened returns False at once without touching the
						' cached string.
						DbConn.Open()
					Catch ex As Exception
						MessageAdd("Datenbank konnte nicht geöffnet werden, ConnectionString:" & vbCrLf & DbConStr & vbCrLf, "TORTERIO.ELDATIA.ELDATIAConfigDb.evalMdbStructure", ex)
						Return False
					End Try

					Dim sqlCmdTable As String

					Dim checkPos As Integer = -1
					For Each table As String In WelroNor.ELDATIATablesCheckArr
						sqlCmdTable = "Select TOP 1 * FROM " & table
						' Uses the candidate file's extension instead of pCurDbType, because the
						' shared settings still describe the configured file.
						sqlCmdTable = ConvertSQLStrTmp(sqlCmdTable, dbFileName)
						MsgSqlCommand = sqlCmdTable
						Dim da As New System.Data.OleDb.OleDbDataAdapter(sqlCmdTable, DbConn)
						Dim ds As New DataSet
						da.Fill(ds)
						' Counts only after Fill succeeded; a failing Fill throws and skips the
						' remaining tables.
						checkPos += 1
					Next
					' Goes through RunNonQuery and therefore the shared connection of
					' ELDATIAConfig_MdbFullFileName, not DbConn.
					UpdateTables()

					' An empty check array also passes, since -1 equals its upper bound of -1.
					If checkPos = WelroNor.ELDATIATablesCheckArr.GetUpperBound(0) Then
						pLastPositiveCheckedConnectionString = DbConn.ConnectionString
						res = True
					End If
					DbConn.Close()
				End If
			Else
				MessageAdd("Fehler bei Prüfung der ELDATIA-Datenbankstruktur, Datenbank konnte nicht geöffnet werden, ConnectionString:" & vbCrLf & DbConStr & vbCrLf, "TORTERIO.ELDATIA.ELDATIAConfigDb.evalMdbStructure")
			End If
		Catch ex As Exception
			MessageAdd("Unbekannter Fehler bei Prüfung der ELDATIA-Datenbankstruktur, ConnectionString:" & vbCrLf & DbConStr & vbCrLf & "(" & MsgSqlCommand & ")", "TORTERIO.ELDATIA.ELDATIAConfigDb.evalMdbStructure", ex)
			DbConn.Close()
		End Try
		Return res
	End Function
	''' <summary>
	''' Builds a connection without opening it. CheckConnType sets pCurDbType from
	''' ELDATIAConfig_MdbFullFileName, not from the file passed in. Errors are logged and Nothing is
	''' returned.
	''' </summary>
	Private Shared Function getDbConn(MDBFullFileName As String) As System.Data.OleDb.OleDbConnection

		' Stays Nothing only when building the connection throws, for example on an invalid
		' connection string.
		Dim res As System.Data.OleDb.OleDbConnection = Nothing

		'Einstellungen prüfen, Verbindung zur MDB öffnen
		Try
			'Oleconnectionstring holen
			Dim newOleConn As New System.Data.OleDb.OleDbConnection(ELDATIAConfigDb.getOleConnectionString(MDBFullFileName))
			If newOleConn IsNot Nothing Then
				res = newOleConn
			End If
			CheckConnType()
		Catch ex As Exception
			MessageAdd("Fehler beim Öffnen der MS-AccessDatei: " & vbCrLf & MDBFullFileName & vbCrLf, "TORTERIO.ELDATIA.ELDATIAConfigDb.getDbConn", ex, TORTERIOMessaging.MsgTypes.Errors)
		End Try
		Return res
	End Function
	''' <summary>
	''' Adds the listed columns to T_UEBERNAHME_LOG only if a column is missing, so repeated runs
	''' change nothing. The second block already adds DWF_PATH, so the third adds it only when
	''' FMSAnlegen existed without DWF_PATH. The schema names are fixed here and do not depend on
	''' pELDATIAConfig_SchemaName.
	''' </summary>
	Private Shared Sub UpdateTables()
		'temporär Felder dazufügen
		Try

			' sys.columns and IF … BEGIN are SQL Server syntax. Against Access these statements
			' fail, and because LogErrors is False and the Catch is empty, nothing is reported.
			Dim sql As String = "if not exists(select name from sys.columns where object_id=object_id('[eldatia].[T_UEBERNAHME_LOG]') and name = 'FMSPlanNameID')
														begin
														alter table [eldatia].[T_UEBERNAHME_LOG] add FMSPlanNameID nvarchar(200)
														end"

			RunNonQuery(sql, False)

			sql = "if (select name from sys.columns where object_id=OBJECT_ID('[ELDATIA].[T_UEBERNAHME_LOG]') and name='FMSAnlegen') is null
						begin

						alter table [ELDATIA].[T_UEBERNAHME_LOG]
						add		
							[FMSAnlegen] [nvarchar](200) NULL,
							[FMSLiegID] [nvarchar](200) NULL,
							[FMSLiegName] [nvarchar](200) NULL,
							[FMSOBJID] [nvarchar](200) NULL,
							[FMSOBJName] [nvarchar](200) NULL,
							[FMSPlanname] [nvarchar](200) NULL,
							[FMSPlanArt] [nvarchar](200) NULL,
							[FMSPFAD] [nvarchar](200) NULL,
							[DWF_PATH] [nvarchar](500) NULL

						end"

			RunNonQuery(sql, False)
			sql = "if (select name from sys.columns where object_id=OBJECT_ID('[ELDATIA].[T_UEBERNAHME_LOG]') and name='DWF_PATH') is null
						begin

						alter table [ELDATIA].[T_UEBERNAHME_LOG]
						add		
							[DWF_PATH] [nvarchar](500) NULL

						end"

			RunNonQuery(sql, False)
			sql = "if (select name from sys.columns where object_id=OBJECT_ID('[ELDATIA].[T_UEBERNAHME_LOG]') and name='FMSORGNAME') is null
						begin

						alter table [ELDATIA].[T_UEBERNAHME_LOG]
						add		
							[FMSORGNAME] [nvarchar](100) NULL

						end"

			RunNonQuery(sql, False)



		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Shared connection used by RunQuery, RunNonQuery, RunNonQueryParams and RunSkalar. It is
	''' reset when ELDATIAConfig_MdbFullFileName is assigned.
	''' </summary>
	Private Shared pdbConn As System.Data.OleDb.OleDbConnection = Nothing
	''' <summary>
	''' Builds the shared connection on first use, refreshes pCurDbType from the configured name and
	''' opens it if closed. Callers get the same open instance, which stays open between calls until
	''' the file name is reassigned.
	''' </summary>
	Public Shared Function getDbConn() As System.Data.OleDb.OleDbConnection
		If pdbConn Is Nothing Then pdbConn = getDbConn(ELDATIAConfig_MdbFullFileName)
		CheckConnType()
		If pdbConn.State <> ConnectionState.Open Then pdbConn.Open()
		Return pdbConn
	End Function

	Public Shared Function isConnectionOpen() As Boolean
		If pdbConn IsNot Nothing AndAlso pdbConn.State = ConnectionState.Open Then
			Return True
		Else
			Return False
		End If
	End Function
	Public Enum DBType
		SQLServer = 0
		Access = 1
	End Enum

	''' <summary>
	''' Defaults to SQLServer (value 0) until CheckConnType runs; names with other extensions, such
	''' as .webdef, leave it unchanged.
	''' </summary>
	Public Shared pCurDbType As DBType

	Private Shared Sub CheckConnType()

		' Like with * is a wildcard test on the lower-cased name, so CFG.SQLDEF also matches.
		If ELDATIAConfig_MdbFullFileName.ToLower Like "*.sqldef" Then
			pCurDbType = DBType.SQLServer
		ElseIf ELDATIAConfig_MdbFullFileName.ToLower Like "*.mdb" Then
			pCurDbType = DBType.Access
		ElseIf ELDATIAConfig_MdbFullFileName.ToLower Like "*.accdb" Then
			pCurDbType = DBType.Access
		End If

	End Sub
	''' <summary>
	''' Example with schema eldatia: 'SELECT * FROM %SCHEMA%T_X' becomes the SET line, a line break
	''' and 'SELECT * FROM eldatia.T_X' on SQL Server, and 'SELECT * FROM T_X' on Access. The SET
	''' line makes + concatenation treat NULL as empty, which setEndDatesTEMP relies on.
	''' </summary>
	Private Shared Function ConvertSQLStr(sql As String) As String

		Select Case pCurDbType
			Case DBType.Access

				sql = sql.Replace("%SCHEMA%", "")
			Case DBType.SQLServer
				sql = "set concat_null_yields_null off" & vbCrLf & sql

				sql = sql.Replace("%SCHEMA%", pELDATIAConfig_SchemaName & ".")
		End Select


		Return sql

	End Function
	''' <summary>
	''' Same rewrite as ConvertSQLStr, but the dialect comes from DBFileName; an unmatched extension
	''' keeps the SQL Server default.
	''' </summary>
	Private Shared Function ConvertSQLStrTmp(sql As String, DBFileName As String) As String

		Dim tmpCurDbType As DBType

		If DBFileName.ToLower Like "*.sqldef" Then
			tmpCurDbType = DBType.SQLServer
		ElseIf DBFileName.ToLower Like "*.mdb" OrElse DBFileName.ToLower Like "*.accdb" Then
			tmpCurDbType = DBType.Access
		End If

		Select Case tmpCurDbType
			Case DBType.Access

				sql = sql.Replace("%SCHEMA%", "")
			Case DBType.SQLServer
				sql = "set concat_null_yields_null off" & vbCrLf & sql
				sql = sql.Replace("%SCHEMA%", pELDATIAConfig_SchemaName & ".")
		End Select

		Return sql

	End Function

	''' <summary>
	''' Concatenation operator of the current dialect, for SQL text that callers assemble
	''' themselves; any other type falls back to +.
	''' </summary>
	Public Shared ReadOnly Property StringAndOperator As String
		Get
			Select Case pCurDbType
				Case DBType.Access
					Return "&"
				Case DBType.SQLServer
					Return "+"
				Case Else
					Return "+"
			End Select
		End Get
	End Property

	''' <summary>
	''' Every statement run through RunNonQuery is appended here after conversion and before
	''' execution, so failed statements appear too; nothing in this class clears it.
	''' </summary>
	Public Shared AllSQLCmdStBld As New StringBuilder

	''' <summary>
	''' Runs one statement on the shared connection. Returns True whenever ExecuteNonQuery did not
	''' throw, regardless of rows affected; with LogErrors False a failure shows only as False.
	''' </summary>
	Public Shared Function RunNonQuery(sqlstr As String, Optional LogErrors As Boolean = True) As Boolean
		Dim res As Boolean
		Try
			res = True
			Dim cn As System.Data.OleDb.OleDbConnection = getDbConn()
			If cn.State <> ConnectionState.Open Then cn.Open()
			' Converted here, so callers write %SCHEMA% and plain SQL; the failure message shows
			' the converted text.
			sqlstr = ConvertSQLStr(sqlstr)
			Dim cmd As New System.Data.OleDb.OleDbCommand(sqlstr, cn)

			AllSQLCmdStBld.Append(sqlstr & vbCrLf)

			cmd.ExecuteNonQuery()
		Catch ex As Exception
			If LogErrors Then
				MessageAdd("Fehler beim ausführen der Anweisung: " & sqlstr, "ELDATIAConfigDB-->RunNonQuery", ex)
			End If

			res = False
		End Try
		Return res
	End Function
	Public Shared Function GetNewParameter(Name As String, value As Object) As System.Data.OleDb.OleDbParameter
		Return New System.Data.OleDb.OleDbParameter(Name, value)
	End Function
	''' <summary>
	''' Params are added in array order, and OleDb binds them by position to ? markers, not by name.
	''' Exceptions from getDbConn or Open are outside the Try and reach the caller; errors while
	''' executing return False and are logged unless ignoreError is True.
	''' </summary>
	Public Shared Function RunNonQueryParams(sqlstr As String, ignoreError As Boolean, ParamArray Params() As System.Data.Common.DbParameter) As Boolean
		Dim cn As System.Data.OleDb.OleDbConnection = getDbConn()
		If cn.State <> ConnectionState.Open Then cn.Open()
		sqlstr = ConvertSQLStr(sqlstr)
		Try
			If cn.State = ConnectionState.Open Then
				Dim cmd As New System.Data.OleDb.OleDbCommand(sqlstr, cn)

				If Not Params Is Nothing AndAlso Params.Length > 0 Then

					cmd.Parameters.AddRange(Params)

				End If

				cmd.ExecuteNonQuery()
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			If Not ignoreError Then
				MessageAdd("Fehler beim ausführen der Anweisung: " & sqlstr, "ELDATIAConfigDB-->RunNonQueryParams", ex)
			End If
		Finally

		End Try

	End Function

	''' <summary>
	''' Returns a DataTable even when there are zero rows; Nothing means the query failed.
	''' </summary>
	Public Shared Function RunQuery(sqlstr As String, Optional LogErrors As Boolean = True) As DataTable
		Try
			Dim cn As System.Data.OleDb.OleDbConnection = getDbConn()
			If cn.State <> ConnectionState.Open Then cn.Open()
			sqlstr = ConvertSQLStr(sqlstr)
			Dim da As New System.Data.OleDb.OleDbDataAdapter(sqlstr, cn)
			Dim dt As New DataTable
			da.Fill(dt)
			Return dt

		Catch ex As Exception
			If LogErrors Then
				MessageAdd("Fehler beim ausführen der Anweisung: " & sqlstr, "ELDATIAConfigDB-->RunNonQuery", ex)
			End If

			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Returns the first column of the first row, DBNull for a null value, or Nothing when there is
	''' no row or an error occurred.
	''' </summary>
	Public Shared Function RunSkalar(sqlstr As String) As Object
		Try
			Dim cn As System.Data.OleDb.OleDbConnection = getDbConn()
			If cn.State <> ConnectionState.Open Then cn.Open()
			sqlstr = ConvertSQLStr(sqlstr)
			Dim cmd As New System.Data.OleDb.OleDbCommand(sqlstr, cn)
			Return cmd.ExecuteScalar()
		Catch ex As Exception
			MessageAdd("Fehler beim ausführen der Anweisung: " & sqlstr, "ELDATIAConfigDB-->RunNonQuery", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Builds an OleDb connection string from the file name. Returns "" when the name is blank, the
	''' file is missing (Dir gives ""), or it is a .webdef file. Reading .sqldef and .webdef files
	''' also sets shared state.
	''' </summary>
	Public Shared Function getOleConnectionString(MDBFullFileName As String) As String
		Dim res As String = ""
		If MDBFullFileName.Trim.Length > 0 AndAlso Dir(MDBFullFileName).Length > 0 Then

			If MDBFullFileName.ToUpper.EndsWith(".MDB") Then
				' IntPtr.Size = 4 means a 32-bit process, which uses the Jet 4.0 provider; a
				' 64-bit process uses ACE 12.0 for .mdb as well.
				If IntPtr.Size = 4 Then
					res &= "Provider=Microsoft.Jet.OLEDB.4.0;" ' '(veraltet) - verwenden: "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=C:\Mein_Verzeichnis\Meine_Datei.accdb"
					res &= "Data Source="
					res &= MDBFullFileName
				Else
					res = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & MDBFullFileName & ";Persist Security Info=False"
				End If
			ElseIf MDBFullFileName.ToUpper.EndsWith(".ACCDB") Then
				res = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & MDBFullFileName & ";Persist Security Info=False"

			ElseIf MDBFullFileName.ToUpper.EndsWith(".SQLDEF") Then
				If File.Exists(MDBFullFileName) Then
					' The first line is used as the connection string as it stands, the second as
					' the schema, the third as the export directory; blank optional lines keep the
					' previous values.
					Dim cnFileLines() As String = File.ReadAllLines(MDBFullFileName)
					If cnFileLines IsNot Nothing AndAlso cnFileLines.Length > 0 Then
						res = cnFileLines(0)
						If cnFileLines.Length > 1 AndAlso cnFileLines(1) <> String.Empty Then
							pELDATIAConfig_SchemaName = cnFileLines(1).Trim
						End If

						' A path that does not exist on this machine keeps the previous export
						' directory.
						If cnFileLines.Length > 2 AndAlso cnFileLines(2) <> String.Empty AndAlso Directory.Exists(cnFileLines(2)) Then
							pELDATIAConfig_ExportDir = cnFileLines(2)
						End If

					Else
						MessageAdd("Konfigurationsdatei leer", "ELDATIAConfigDB-->GetOleConnectionstring")
					End If
				End If

			ElseIf MDBFullFileName.ToUpper.EndsWith(".WEBDEF") Then
				' The first line becomes the API base URL for the web calls and the second the
				' bearer token; a missing token keeps the previous one. The returned string stays
				' "".
				Dim cnFileLines() As String = File.ReadAllLines(MDBFullFileName)
				If cnFileLines IsNot Nothing AndAlso cnFileLines.Length > 0 Then
					apiurlBase = cnFileLines(0)
					If cnFileLines.Length > 1 AndAlso cnFileLines(1) <> String.Empty Then
						apiurltoken = cnFileLines(1).Trim
					End If
				Else
					MessageAdd("Konfigurationsdatei leer", "ELDATIAConfigDB-->GetOleConnectionstring")
				End If
			End If
		End If
		Return res
	End Function

	Public Shared apiurlBase As String = ""
	Public Shared apiurltoken As String = ""

	''' <summary>
	''' Shows an open-file dialog for .sqldef, .webdef or .mdb on the UI thread through Invoke, so
	''' it works when called from another thread. Returns the chosen path, or "" on cancel or error.
	''' </summary>
	Public Shared Function selectEldatiaMdbViaDialog() As String
		Dim res As String = ""
		Try
			Dim MdbFileDlg As System.Windows.Forms.FileDialog = New System.Windows.Forms.OpenFileDialog
			MdbFileDlg.CheckFileExists = True
			MdbFileDlg.Filter = "MS-SQL Server Verbindung (*.sqldef)|*.sqldef|Direkte Webverbindung (*.webdef)|*.webdef|MS-AccessDatei (*.mdb)|*.mdb"
			' Start folder is the base plus \ELDATIA\ConfigDB with doubled backslashes collapsed
			' after the first character, e.g. base C:\Apps\ gives C:\Apps\ELDATIA\ConfigDB.
			MdbFileDlg.InitialDirectory = Left(ELDATIAConfigDb.ELDATIAConfig_TORTERIOAcadAppsBase, 1) & (Mid(ELDATIAConfigDb.ELDATIAConfig_TORTERIOAcadAppsBase, 2) & "\ELDATIA\ConfigDB").Replace("\\", "\")
			MdbFileDlg.Title = "ELDATIA-ConfigDatenbank auswählen"
			Dim dlgres As System.Windows.Forms.DialogResult = TORTERIOMessaging.UiThread().Invoke(New Func(Of System.Windows.Forms.DialogResult)(AddressOf MdbFileDlg.ShowDialog))

			If dlgres = System.Windows.Forms.DialogResult.OK Then
				res = MdbFileDlg.FileName
			ElseIf dlgres = System.Windows.Forms.DialogResult.Cancel Then
				res = ""
			End If
		Catch ex As Exception
			MessageAdd("Fehler bei Dateiauswahl-Dialog", "TORTERIO.ELDATIA.ELDATIAConfigDb.selectEldatiaMdbDialog", ex)
		End Try
		Return res
	End Function


	Public Shared Property XrefDbs As Dictionary(Of String, Dictionary(Of String, XrefConnection)) 'Key1 = xrefName; Key2 = Handle des Xrefs; Value = database, transaction

	''' <summary>
	''' Returns the entry for this name and handle, creating it on first request. A missing file
	''' still gets an entry, with Database Nothing and the identity matrix. An existing entry comes
	''' back unchanged, so a matrix passed later is ignored.
	''' </summary>
	Public Shared Function AddToXrefDbs(xrefName As String, handle As String, xrefMatrix As Teigha.Geometry.Matrix3d) As XrefConnection
		If XrefDbs Is Nothing Then XrefDbs = New Dictionary(Of String, Dictionary(Of String, XrefConnection))
		If Not XrefDbs.ContainsKey(xrefName) Then
			XrefDbs.Add(xrefName, New Dictionary(Of String, XrefConnection))
		End If
		If Not XrefDbs(xrefName).ContainsKey(handle) Then
			Dim newXrefDb As New XrefConnection
			If File.Exists(xrefName) Then
				' Database(False, True) creates an empty database with no default contents and no
				' document, which ReadDwgFile then fills; the file is opened with ReadWrite
				' sharing.
				newXrefDb.Database = New Teigha.DatabaseServices.Database(False, True)
				newXrefDb.Database.ReadDwgFile(xrefName, FileShare.ReadWrite, False, "")
				newXrefDb.Matrix = xrefMatrix
			End If
			XrefDbs(xrefName).Add(handle, newXrefDb)
		End If
		If XrefDbs.ContainsKey(xrefName) AndAlso XrefDbs(xrefName).ContainsKey(handle) Then
			Return XrefDbs(xrefName)(handle)
		Else
			Return Nothing
		End If
	End Function
	Public Shared Function GetXrefConnection(xrefName As String, handle As String) As XrefConnection
		Dim res As XrefConnection = Nothing

		' Dictionary keys cannot be Nothing, so null names map to "", which finds nothing unless
		' an entry was added under "".
		If xrefName Is Nothing Then xrefName = ""
		If handle Is Nothing Then handle = ""
		If XrefDbs IsNot Nothing Then
			If XrefDbs.ContainsKey(xrefName) AndAlso XrefDbs(xrefName) IsNot Nothing AndAlso XrefDbs(xrefName).ContainsKey(handle) Then
				res = XrefDbs(xrefName)(handle)
			End If
		End If
		Return res
	End Function
	Public Shared Function GetXrefDb(xrefName As String, handle As String) As Teigha.DatabaseServices.Database
		Dim res As Teigha.DatabaseServices.Database = Nothing
		Dim xref As XrefConnection = GetXrefConnection(xrefName, handle)
		If xref IsNot Nothing Then res = xref.Database
		Return res
	End Function
	''' <summary>
	''' Reading TrAct starts a transaction when the entry has a Database and none is active, so this
	''' call can open a new one.
	''' </summary>
	Public Shared Function GetXrefTrAct(xrefName As String, handle As String) As Teigha.DatabaseServices.Transaction
		Dim res As Teigha.DatabaseServices.Transaction = Nothing
		Dim xref As XrefConnection = GetXrefConnection(xrefName, handle)
		If xref IsNot Nothing Then res = xref.TrAct
		Return res
	End Function
	''' <summary>
	''' Identity when no entry exists.
	''' </summary>
	Public Shared Function GetXrefMatrix(xrefName As String, handle As String) As Teigha.Geometry.Matrix3d
		Dim res As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Identity
		Dim xref As XrefConnection = GetXrefConnection(xrefName, handle)
		If xref IsNot Nothing Then res = xref.Matrix
		Return res
	End Function
	''' <summary>
	''' The test reads TrAct through its property, which starts a transaction when none is active,
	''' so every entry with a Database passes. Its transaction is disposed uncommitted, which aborts
	''' it, and CloseInput loads the drawing fully into memory before releasing the file.
	''' </summary>
	Public Shared Sub CloseAllXrefTrAct()
		If XrefDbs Is Nothing Then Exit Sub
		For Each xrefInfo As KeyValuePair(Of String, Dictionary(Of String, XrefConnection)) In XrefDbs
			If xrefInfo.Value IsNot Nothing Then
				For Each xrefName As KeyValuePair(Of String, XrefConnection) In xrefInfo.Value
					If xrefName.Value IsNot Nothing AndAlso xrefName.Value.TrAct IsNot Nothing AndAlso xrefName.Value.TrAct.IsDisposed = False Then
						xrefName.Value.TrAct.Dispose()
						xrefName.Value.Database.CloseInput(True)
					End If
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' Same property effect as in CloseAllXrefTrAct: each entry with a Database gets a transaction
	''' that is committed and disposed here, while the databases stay open for SaveAllXRefs.
	''' </summary>
	Public Shared Sub CommitAllXRefTa()
		If XrefDbs Is Nothing Then Exit Sub
		For Each xrefInfo As KeyValuePair(Of String, Dictionary(Of String, XrefConnection)) In XrefDbs
			If xrefInfo.Value IsNot Nothing Then
				For Each xrefName As KeyValuePair(Of String, XrefConnection) In xrefInfo.Value
					If xrefName.Value IsNot Nothing AndAlso xrefName.Value.TrAct IsNot Nothing AndAlso xrefName.Value.TrAct.IsDisposed = False Then
						xrefName.Value.TrAct.Commit()
						xrefName.Value.TrAct.Dispose()
					End If
				Next
			End If
		Next
	End Sub
	''' <summary>
	''' Expects XrefDbs to be set; entries without a Database (file missing) are skipped. Run
	''' CommitAllXRefTa first so the changes are in the databases. Each file is copied to
	''' "file.bak", deleted and then written again in its original DWG version; the copy is deleted
	''' once the file is written, so a failed save leaves the drawing in the copy.
	''' </summary>
	Public Shared Sub SaveAllXRefs()

		For Each xrefInfo As KeyValuePair(Of String, Dictionary(Of String, XrefConnection)) In XrefDbs
			If xrefInfo.Value IsNot Nothing Then
				For Each xrefName As KeyValuePair(Of String, XrefConnection) In xrefInfo.Value
					If xrefName.Value IsNot Nothing AndAlso xrefName.Value.Database IsNot Nothing Then
						System.IO.File.Copy(xrefName.Value.Database.Filename, xrefName.Value.Database.Filename & ".bak", True)
						System.IO.File.Delete(xrefName.Value.Database.Filename)
						xrefName.Value.Database.SaveAs(xrefName.Value.Database.Filename, xrefName.Value.Database.OriginalFileVersion)
						System.IO.File.Delete(xrefName.Value.Database.Filename & ".bak")
					End If
				Next
			End If
		Next
	End Sub
	''' <summary>
	''' Holds one opened xref drawing, its transaction and the matrix supplied with it.
	''' </summary>
	Public Class XrefConnection
		Private pTrAct As Teigha.DatabaseServices.Transaction
		Private pMatrix As Teigha.Geometry.Matrix3d

		Public Property Database As Teigha.DatabaseServices.Database

		Public Property TrAct As Teigha.DatabaseServices.Transaction
			Get
				' A new transaction is started only when none exists or the last one was disposed,
				' and only if a Database is set.
				If pTrAct Is Nothing OrElse pTrAct.IsDisposed Then

					If Database IsNot Nothing Then pTrAct = Database.TransactionManager.StartTransaction()
				End If
				Return pTrAct
			End Get
			Set(value As Teigha.DatabaseServices.Transaction)
				pTrAct = value
			End Set
		End Property
		Public Property Matrix As Teigha.Geometry.Matrix3d
			Get
				' An unset Matrix3d equals its default value and is replaced with Identity, so
				' callers never get the zeroed default.
				If pMatrix = Nothing Then pMatrix = Teigha.Geometry.Matrix3d.Identity
				Return pMatrix
			End Get
			Set(value As Teigha.Geometry.Matrix3d)
				pMatrix = value
			End Set
		End Property


		Public Sub New()

		End Sub
		Public Sub New(database As Teigha.DatabaseServices.Database)
			Me.New()
			Me.Database = database
		End Sub
		Public Sub New(Database As Teigha.DatabaseServices.Database, trAct As Teigha.DatabaseServices.Transaction)
			Me.New(Database)
			Me.TrAct = trAct
		End Sub
		Public Sub New(Database As Teigha.DatabaseServices.Database, trAct As Teigha.DatabaseServices.Transaction, matrix As Teigha.Geometry.Matrix3d)
			Me.New(Database, trAct)
			Me.Matrix = matrix
		End Sub
	End Class

	''' <summary>
	''' Calls a scalar function in the dbo schema with the config id and the attribute text, e.g.
	''' function F, id 7 and value A'B give select [dbo].[F] (7,'A''B'). Returns defaultValue when
	''' the query fails or the function returns null.
	''' </summary>
	Public Shared Function GetEldatiaIdFromDB(functionName As String, attributeValues As String, configId As Integer, Optional defaultValue As String = "") As String
		Dim res As String = defaultValue
		Dim qres = RunSkalar("select [dbo].[" & Replace(functionName, "]", "]]") & "] (" & configId & ",'" & Replace(attributeValues, "'", "''") & "')")
		If qres IsNot Nothing AndAlso Not IsDBNull(qres) Then
			res = qres.ToString
		End If
		Return res
	End Function
    ''' <summary>
    ''' Maps each Gewerk_ID of T_GEWERK_IFC to its IFCClass; the first row for an id wins. A null id
    ''' makes CInt throw, which ends the loop, logs the error and returns the ids read so far.
    ''' </summary>
    Public Shared Function getIfcGewerke() As Dictionary(Of Integer, String)
        Dim res As New Dictionary(Of Integer, String)

		Dim DbConn As System.Data.OleDb.OleDbConnection = Nothing
        Dim dbName As String = ELDATIAConfig_MdbFullFileName
		Try
			DbConn = getDbConn(dbName)
			If DbConn IsNot Nothing Then
				DbConn.Open()
				Dim ds As New DataSet
				Dim numrecs As Integer = (New System.Data.OleDb.OleDbDataAdapter(ConvertSQLStr("Select * from %SCHEMA%T_GEWERK_IFC"), DbConn)).Fill(ds)
				If numrecs > 0 Then
					For Each row As DataRow In ds.Tables(0).Rows
						If Not res.ContainsKey(CInt(row("Gewerk_ID"))) Then
							res.Add(CInt(row("Gewerk_ID")), row("IFCClass").ToString)
						End If
					Next
				Else
					MessageAdd("Fehler bei Zugriff auf 'T_GEWERK_IFC' (keine Datensätze) in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getIfcGewerke")
				End If
			Else
				MessageAdd("Fehler bei Zugriff auf Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getIfcGewerke")
			End If

		Catch ex As Exception
			MessageAdd("Fehler bei Zugriff auf 'T_GEWERK_IFC' in Datenbank:" & vbCrLf & dbName, "TORTERIO.ELDATIA.ELDATIAConfigDb.getIfcGewerke", ex)
		Finally
			If DbConn IsNot Nothing Then
				If DbConn.State = ConnectionState.Open Then DbConn.Close()
				DbConn.Dispose()
				DbConn = Nothing
			End If
		End Try
		Return res
	End Function
End Class
End Namespace
