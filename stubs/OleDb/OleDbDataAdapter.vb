' Stand-in for System.Data.OleDb.OleDbDataAdapter, which Mono does not implement: fills from its
' SELECT statement through the data adapter of the engine behind the OleDbConnection stand-in.
Namespace Global.System.Data.OleDb
	Public Class OleDbDataAdapter
		Private ReadOnly pSql As String
		Private ReadOnly pConn As OleDbConnection

		Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
			pSql = selectCommandText
			pConn = selectConnection
		End Sub

		Public Function Fill(dataSet As DataSet) As Integer
			Using cmd As Common.DbCommand = pConn.CreateCommand(pSql, Nothing), da As Common.DbDataAdapter = pConn.CreateAdapter(cmd)
				Return da.Fill(dataSet)
			End Using
		End Function

		Public Function Fill(dataTable As DataTable) As Integer
			Using cmd As Common.DbCommand = pConn.CreateCommand(pSql, Nothing), da As Common.DbDataAdapter = pConn.CreateAdapter(cmd)
				Return da.Fill(dataTable)
			End Using
		End Function
	End Class
End Namespace
