' Stand-in for System.Data.OleDb.OleDbCommand, which Mono does not implement: runs its statement
' on the engine behind the OleDbConnection stand-in, the Parameters bound to its ? marks in order.
Namespace Global.System.Data.OleDb
	Public Class OleDbCommand
		Private ReadOnly pSql As String
		Private ReadOnly pConn As OleDbConnection

		Public ReadOnly Property Parameters As New List(Of Common.DbParameter)

		Public Sub New(cmdText As String, connection As OleDbConnection)
			pSql = cmdText
			pConn = connection
		End Sub

		Public Function ExecuteNonQuery() As Integer
			Using cmd As Common.DbCommand = pConn.CreateCommand(pSql, Parameters)
				Return cmd.ExecuteNonQuery()
			End Using
		End Function

		Public Function ExecuteScalar() As Object
			Using cmd As Common.DbCommand = pConn.CreateCommand(pSql, Parameters)
				Return cmd.ExecuteScalar()
			End Using
		End Function
	End Class
End Namespace
