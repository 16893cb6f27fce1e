' Fetches configuration data from the web service whose base URL and bearer token
' getOleConnectionString reads from a .webdef file. Each function sends one authenticated GET,
' deserialises the JSON body with Newtonsoft.Json into the matching list type and returns it. For
' a non-success status it logs the failure and returns Nothing instead. getConfigNames,
' getGewerkItems and getAddFuncItems run them on the thread pool and wait up to 5000 ms.
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace ELDATIA
Partial Public Class ELDATIAConfigDb

	Public Shared Async Function GEtCfgNamesJSON() As Task(Of WelroNor.JSonConfigList)
		Dim apiurl As String = apiurlBase & "/GetConfigDescription"

		Dim client As New HttpClient()
		Using client
			client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiurltoken)
			' Network errors are not caught here; they fault the task and surface in the caller's
			' Catch.
			Dim getResponse As HttpResponseMessage = Await client.GetAsync(apiurl)
			If getResponse.IsSuccessStatusCode Then
				Dim responseString As String = Await getResponse.Content.ReadAsStringAsync()
				Dim deserialized As WelroNor.JSonConfigList = JsonConvert.DeserializeObject(Of WelroNor.JSonConfigList)(responseString)
				Return deserialized

			Else
				MessageAdd("Fehler bei Zugriff auf Webservice", "TORTERIO.ELDATIA.ELDATIAConfigDb.GEtCfgNames")
				Return Nothing
			End If
		End Using
	End Function
	Public Shared Async Function GEtGewerkNamesJSON(ConfigID As Integer) As Task(Of WelroNor.JSonGewerkList)

		Dim apiurl As String = apiurlBase & "/GetConfigGewerke?id=" & ConfigID
		Dim client As New HttpClient
		Using client

			client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiurltoken)
			Dim getResponse As HttpResponseMessage = Await client.GetAsync(apiurl)
			If getResponse.IsSuccessStatusCode Then
				Dim responseString As String = Await getResponse.Content.ReadAsStringAsync()
				Dim deserialized As WelroNor.JSonGewerkList = JsonConvert.DeserializeObject(Of WelroNor.JSonGewerkList)(responseString)
				' Trade items are initialised here, while config items are initialised by
				' getConfigNames.
				For Each it As WelroNor.ELDATIAGewerkItem In deserialized.Table
					it.init()
				Next

				Return deserialized
			Else
				MessageAdd("Fehler bei Zugriff auf Webservice", "TORTERIO.ELDATIA.ELDATIAConfigDb.GEtCfgNames")
				Return Nothing
			End If
		End Using
	End Function

	Public Shared Async Function GEtAddFuncsJSON(ConfigID As Integer) As Task(Of WelroNor.JSonAddFuncList)

		' The id goes into the query string as plain integer text, e.g. ?id=7.
		Dim apiurl As String = apiurlBase & "/GetAddFuncDefinitionFromId?id=" & ConfigID
		Dim client As New HttpClient
		Using client

			client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiurltoken)
			Dim getResponse As HttpResponseMessage = Await client.GetAsync(apiurl)
			If getResponse.IsSuccessStatusCode Then
				Dim responseString As String = Await getResponse.Content.ReadAsStringAsync()
				Dim deserialized As WelroNor.JSonAddFuncList = JsonConvert.DeserializeObject(Of WelroNor.JSonAddFuncList)(responseString)

				Return deserialized
			Else
				MessageAdd("Fehler bei Zugriff auf Webservice", "TORTERIO.ELDATIA.ELDATIAConfigDb.GEtCfgNames")
				Return Nothing
			End If
		End Using
	End Function

End Class
End Namespace
