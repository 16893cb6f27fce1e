' Stand-in for System.Data.OleDb.OleDbParameter, which Mono does not implement: a name and a value;
' the OleDbCommand stand-in binds the values by position, as OLE DB does.
Namespace Global.System.Data.OleDb
	Public Class OleDbParameter
		Inherits Common.DbParameter

		Public Sub New(name As String, value As Object)
			ParameterName = name
			Me.Value = value
		End Sub

		Public Overrides Property DbType As DbType
		Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
		Public Overrides Property IsNullable As Boolean
		Public Overrides Property ParameterName As String
		Public Overrides Property Size As Integer
		Public Overrides Property SourceColumn As String
		Public Overrides Property SourceColumnNullMapping As Boolean
		Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
		Public Overrides Property Value As Object

		Public Overrides Sub ResetDbType()
		End Sub
	End Class
End Namespace
