' Stand-in for the ELDATIA config web service, which the library reads through a .webdef file
' (ELDATIAConfigDb.GEtCfgNamesJSON, GEtGewerkNamesJSON, GEtAddFuncsJSON). It serves a config
' database file of the shipped schema (src/ELDATIA/ConfigDB/ELDATIAConfigDB.sql; an .mdb here is an
' SQLite file) on 127.0.0.1 as {"table":[...]}, under the JSON names of WelroNor.ELDATIAConfigItem,
' ELDATIAGewerkItem and ELDATIAAddFuncItem. A request without the bearer token gets 401.
' Start: mono ConfigWebService.exe <config database file> <port> <token>
Module Program

	' One query per path, with the rows and filters of ELDATIAConfigDb's SQL for the database
	' branch; the column aliases are the JSON names, @id is the request's id value.
	Private ReadOnly Queries As New Dictionary(Of String, String) From {
		{"/GetConfigDescription", "SELECT CONFIG_ID AS config_id, CONFIG_NAME1 AS config_name1, CONFIG_NAME2 AS config_name2, " &
			"DwfExport_Enable AS dwfexport_enable, DwfExport_BlockName AS dwfexport_blockname, DwfExport_BlockLayer AS dwfexport_blocklayer, " &
			"DwfExport_CtbFileName AS dwfexport_ctbfilename, DwfExport_isTemplate AS dwfexport_istemplate, Execute_AddFuncs AS execute_addfuncs " &
			"FROM T_CONFIG_UEBERNAHME_BESCHREIB"},
		{"/GetConfigGewerke", "SELECT D.ID AS ID, G.GEWERK_ID AS Gewerk_ID, GEWERK_OBERGRUPPE AS Gewerk_Obergruppe, GEWERK_UNTERGRUPPE AS Gewerk_Untergruppe, " &
			"IS_POINT AS is_Point, IS_LINE AS is_Line, IS_AREA AS is_Area, IS_ROOM AS isRoom, TO_LAYER, TO_SDF, OBJECTLAYER, OBJECTTYP, " &
			"OBJECT_IDLAYER, OBJECT_IDTYP, OBJECT_IDVAR, OBJECT_IDVAR_HID, DwfExport_Enable, DwfExport_BlockName, DwfExport_BlockLayer, " &
			"DwfExport_CtbFileName, XML_EXPORT, XML_LAYER, XML_LAYER_COLOR, XML_LAYER_ALPHA, XML_LAYER_Draworder, XML_LAYER_SHOW, " &
			"XML_LAYER_OUTLINEBOLD, XML_SymbolPath, XML_StdSymb, CAST(REPLACE(XML_SymbFakt, ',', '.') AS REAL) AS XML_SymbFakt, " &
			"XML_SymbTransparentColor, XML_SymbAlign, CheckDoubleID, CheckGeometryType, INCLUDE_LAYOUT, IFC_EXPORT " &
			"FROM (T_CONFIG_UEBERNAHME_DEFINITION D LEFT JOIN T_GEWERK G ON D.GEWERK_ID = G.GEWERK_ID) " &
			"LEFT JOIN T_CONFIG_UEBERNAHME_BESCHREIB B ON D.CONFIG_ID = B.CONFIG_ID " &
			"WHERE G.GEWERK_ID >= 0 AND D.CONFIG_ID = @id ORDER BY GEWERK_OBERGRUPPE, GEWERK_UNTERGRUPPE"},
		{"/GetAddFuncDefinitionFromId", "SELECT CONFIG_ID AS ConfigID, ID AS FuncID, ADDFUNC_BEZEICHNUNG AS FuncBez, ADDFUNC_DESCRIPTION AS FuncDesc, " &
			"ADDFUNC_FUNCNAME AS FuncInternal, CAST(IFNULL(ADDFUNC_BASISGEWERK, '') AS INTEGER) AS GewerkBaseID, " &
			"CAST(ADDFUNC_ZIELGEWERK AS INTEGER) AS GewerkDestID, ADDFUNC_REPLACEATTRIBUTE AS FuncReplaceAtt, " &
			"ADDFUNC_DESTINATIONLAYER AS Destinationlayer, ADDFUNC_DESTINATIONBLOCK AS Destinationblock " &
			"FROM T_ADDFUNC WHERE CONFIG_ID = @id ORDER BY ID"}}

	Sub Main(args() As String)
		Dim listener As New HttpListener
		listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
		listener.Start()
		Console.WriteLine("ELDATIA config web service stand-in: http://127.0.0.1:" & args(1) & " serving " & args(0))
		Do
			Dim ctx As HttpListenerContext = listener.GetContext()
			Dim path As String = ctx.Request.Url.AbsolutePath
			Try
				If ctx.Request.Headers("Authorization") <> "Bearer " & args(2) Then
					ctx.Response.StatusCode = 401
				ElseIf Not Queries.ContainsKey(path) Then
					ctx.Response.StatusCode = 404
				Else
					Dim body() As Byte = Encoding.UTF8.GetBytes(ReadTable(args(0), Queries(path), ctx.Request.QueryString("id")))
					ctx.Response.ContentType = "application/json; charset=utf-8"
					ctx.Response.OutputStream.Write(body, 0, body.Length)
				End If
			Catch ex As Exception
				ctx.Response.StatusCode = 500
				Console.WriteLine(path & ": " & ex.Message)
			End Try
			ctx.Response.Close()
		Loop
	End Sub

	''' <summary>
	''' Runs the query on the database file and returns its rows as {"table":[{column: value}]}; a
	''' NULL column is left out, so the classes' own defaults stand.
	''' </summary>
	Private Function ReadTable(dbFile As String, sql As String, id As String) As String
		Dim rows As New List(Of Dictionary(Of String, Object))
		Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & dbFile)
			conn.Open()
			Dim cmd As New Mono.Data.Sqlite.SqliteCommand(sql, conn)
			If id IsNot Nothing Then cmd.Parameters.AddWithValue("@id", CInt(id))
			Using rd As System.Data.IDataReader = cmd.ExecuteReader()
				While rd.Read()
					Dim row As New Dictionary(Of String, Object)
					For i As Integer = 0 To rd.FieldCount - 1
						If Not rd.IsDBNull(i) Then row(rd.GetName(i)) = rd.GetValue(i)
					Next
					rows.Add(row)
				End While
			End Using
		End Using
		Return Newtonsoft.Json.JsonConvert.SerializeObject(New With {.table = rows})
	End Function

End Module
