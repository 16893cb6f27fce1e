' Stand-in for System.Data.OleDb.OleDbConnection, which Mono does not implement. An Access
' connection string (Provider Microsoft.ACE.OLEDB or Microsoft.Jet.OLEDB, Data Source = file) opens
' the file as an SQLite database through Mono.Data.Sqlite; any other, a SQL Server OLE DB string,
' opens PostgreSQL through Npgsql: Data Source, Initial Catalog, User ID and Password give host,
' database, user and password. The statements stay in the callers' dialect (Access or SQL Server);
' Translate bridges only the parts of it that the callers send.
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
	Public Class OleDbConnection
		Implements IDisposable

		Private ReadOnly pConn As Common.DbConnection
		Private ReadOnly pIsAccess As Boolean

		Public ReadOnly Property ConnectionString As String

		Public Sub New(connectionString As String)
			Me.ConnectionString = connectionString
			Dim cs As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
			Dim part = Function(key As String) As String
						   Dim v As Object = Nothing
						   Return If(cs.TryGetValue(key, v), v.ToString, Nothing)
					   End Function
			pIsAccess = Regex.IsMatch(If(part("Provider"), ""), "^Microsoft\.(ACE|Jet)\.OLEDB\.", RegexOptions.IgnoreCase)
			If pIsAccess Then
				pConn = New Mono.Data.Sqlite.SqliteConnection(New Mono.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = part("Data Source")}.ToString)
			Else
				pConn = New Npgsql.NpgsqlConnection(New Npgsql.NpgsqlConnectionStringBuilder With {.Host = part("Data Source"), .Database = part("Initial Catalog"), .Username = part("User ID"), .Password = part("Password")}.ToString)
			End If
		End Sub

		Public ReadOnly Property State As ConnectionState
			Get
				Return pConn.State
			End Get
		End Property

		Public Sub Open()
			pConn.Open()
		End Sub

		Public Sub Close()
			pConn.Close()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			pConn.Dispose()
		End Sub

		''' <summary>
		''' The engine's command for a statement of the callers' dialect; the values are bound to its
		''' ? marks in order.
		''' </summary>
		Friend Function CreateCommand(sql As String, params As List(Of Common.DbParameter)) As Common.DbCommand
			Dim cmd As Common.DbCommand = pConn.CreateCommand()
			cmd.CommandText = Translate(sql)
			If params IsNot Nothing Then
				For i As Integer = 0 To params.Count - 1
					Dim p As Common.DbParameter = cmd.CreateParameter()
					p.ParameterName = "@p" & (i + 1)
					p.Value = If(params(i).Value, DBNull.Value)
					cmd.Parameters.Add(p)
				Next
			End If
			Return cmd
		End Function

		Friend Function CreateAdapter(cmd As Common.DbCommand) As Common.DbDataAdapter
			Dim da As Common.DbDataAdapter = If(pIsAccess, CType(New Mono.Data.Sqlite.SqliteDataAdapter, Common.DbDataAdapter), New Npgsql.NpgsqlDataAdapter)
			da.SelectCommand = cmd
			Return da
		End Function

		' A string literal, a comment, a name (parts in [..] or plain, joined by dots), blanks, or one
		' other character.
		Private Const BracketPart As String = "\[(?:[^\]]|\]\])*\]"
		Private Const NamePattern As String = "(?:" & BracketPart & "|\w+)(?:\.(?:" & BracketPart & "|\w+))*"
		Private Shared ReadOnly Tokens As New Regex("'(?:[^']|'')*'|--[^\n]*|" & NamePattern & "|\s+|.", RegexOptions.Singleline)

		''' <summary>
		''' Drops SQL Server's leading "set concat_null_yields_null off" line; SELECT TOP n becomes
		''' LIMIT n; ? marks become @p1, @p2, ...; the concatenation operator (&amp; in Access; in SQL
		''' Server + next to a string literal or after such a join) becomes ||, a NULL name operand
		''' counted as '' (a function name, followed by its opening bracket, stays bare); on
		''' PostgreSQL [Name] becomes "name" (SQLite reads [..] itself; both fold unquoted names, as
		''' SQL Server ignores their case).
		''' </summary>
		Private Function Translate(sql As String) As String
			sql = Regex.Replace(sql, "^\s*set\s+concat_null_yields_null\s+off\s*\n", "", RegexOptions.IgnoreCase)
			Dim top As Match = Regex.Match(sql, "^(\s*select\s+)top\s+(\d+)\s+", RegexOptions.IgnoreCase)
			If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length) & " LIMIT " & top.Groups(2).Value

			Dim t As List(Of String) = (From m As Match In Tokens.Matches(sql) Select m.Value).ToList
			Dim isName = Function(k As Integer) k >= 0 AndAlso k < t.Count AndAlso Regex.IsMatch(t(k), "^" & NamePattern & "$") AndAlso Not String.Concat(t.Skip(k + 1)).TrimStart.StartsWith("(")
			Dim isLiteral = Function(k As Integer) k >= 0 AndAlso k < t.Count AndAlso t(k).StartsWith("'")
			Dim marks As Integer = 0, lastJoined As Integer = -1
			For i As Integer = 0 To t.Count - 1
				If t(i) = "?" Then
					marks += 1
					t(i) = "@p" & marks
				ElseIf t(i) = If(pIsAccess, "&", "+") Then
					Dim l As Integer = i - 1, r As Integer = i + 1
					Do While l >= 0 AndAlso t(l).Trim = "" : l -= 1 : Loop
					Do While r < t.Count AndAlso t(r).Trim = "" : r += 1 : Loop
					If pIsAccess OrElse isLiteral(l) OrElse isLiteral(r) OrElse (l >= 0 AndAlso l = lastJoined) Then
						t(i) = "||"
						lastJoined = r
						For Each k As Integer In {l, r}
							If isName(k) Then t(k) = "COALESCE(" & t(k) & ", '')"
						Next
					End If
				End If
			Next
			If Not pIsAccess Then
				For i As Integer = 0 To t.Count - 1
					If Not t(i).StartsWith("'") AndAlso Not t(i).StartsWith("--") Then
						t(i) = Regex.Replace(t(i), BracketPart, Function(m) """" & m.Value.Substring(1, m.Length - 2).Replace("]]", "]").Replace("""", """""").ToLower & """")
					End If
				Next
			End If
			Return String.Concat(t)
		End Function
	End Class
End Namespace
