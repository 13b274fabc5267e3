' Shared helpers for SQL Server access through ADO.NET that open a connection, run one command and
' close the connection again. Overloads that take a connection string build a new SqlConnection
' and forward it to the overload that takes a connection object, and that overload does the work.
' Helpers that call Open unconditionally expect the connection to arrive closed. The data helpers
' close the connection in a Finally through TryToCloseConnection, except ExecuteNonQuery when told
' to keep it open. Other members test connection strings, read the server version, list databases
' and take connection strings apart.
Imports System.Data.SqlClient
Imports System.Data

Public Class Sql
	''' <summary>
	''' Closes only a connection that is open, so it does nothing on Nothing or on a closed
	''' connection and can be called from each Finally block below.
	''' </summary>
	Public Shared Sub TryToCloseConnection(ByRef Connection As SqlConnection)
		If (Connection IsNot Nothing) AndAlso (Connection.State = ConnectionState.Open) Then
			Connection.Close()
		End If
	End Sub

	''' <summary>
	''' Returns True only when a connection can really be opened with the string; any failure,
	''' including a malformed string, yields False.
	''' </summary>
	Public Shared Function TestConnStr(ByVal ConnStr As String) As Boolean
		If (ConnStr Is Nothing) OrElse (ConnStr.Length = 0) Then Return False
		Try
			Dim cn As New SqlConnection(ConnStr)
			cn.Open()
			cn.Close()
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs the same test as TestConnStr but reports the cause: an empty result means success,
	''' otherwise the result is the resource message for empty input or the exception text from the
	''' failed open.
	''' </summary>
	Public Shared Function CheckConnStr(ByVal ConnStr As String) As String
		Dim Result As String = String.Empty
		If (ConnStr Is Nothing) OrElse (ConnStr.Length = 0) Then
			Result = My.Resources.Messages.TestConnStr_Empty
			Return Result
		End If
		Try
			Dim cn As New SqlConnection(ConnStr)
			cn.Open()
			cn.Close()
			Return Result
		Catch ex As Exception
			Result = ex.Message
			Return Result
		End Try
	End Function

	''' <summary>
	''' Connection must be closed on entry, since Open on an open connection throws and yields
	''' SqlUnknown. The number before the first dot of ServerVersion is mapped only when it equals
	''' one of the five listed values.
	''' </summary>
	Public Shared Function GetSqlVersion(ByVal Connection As SqlConnection) As SqlVersions
		Dim iSqlYear As Integer
		Dim ServerVersion As String
		Try
			Connection.Open()
			ServerVersion = Connection.ServerVersion
			Connection.Close()
		Catch ex As Exception
			Return SqlVersions.SqlUnknown
		Finally
			TryToCloseConnection(Connection)
		End Try
		' The text before the first dot is converted to an integer; a non-numeric first part would
		' make CInt throw here, outside the Try.
		Dim Parts As String() = ServerVersion.Split(CChar("."))
		iSqlYear = CInt(Parts(0))

		Dim SqlVersionList As System.Array = System.Enum.GetValues(GetType(SqlVersions))
		' The Select compares the integer against the underlying values of the enum members.
		Select Case iSqlYear
			Case SqlVersions.Sql7, SqlVersions.Sql2000, SqlVersions.Sql2005, SqlVersions.Sql2008, SqlVersions.Sql2012
				Return CType(iSqlYear, SqlVersions)
			Case Else
				Return SqlVersions.SqlUnknown
		End Select
	End Function

	''' <summary>
	''' Opens the connection unconditionally, so it must be closed on entry; it is closed again
	''' whether the query succeeds or throws, and exceptions pass through unchanged.
	''' </summary>
	Public Shared Function ExecuteScalar(ByVal QText As String, ByRef Connection As SqlConnection) As Object
		Try
			Dim cmd As New SqlCommand(QText, Connection)
			cmd.Connection.Open()
			Dim RetVal As Object = cmd.ExecuteScalar()
			Return RetVal
		Catch ex As Exception
			Throw
		Finally
			TryToCloseConnection(Connection)
		End Try
	End Function

	''' <summary>
	''' Parameters are added only when the array has entries; the same close-on-exit rule applies.
	''' </summary>
	Public Shared Function ExecuteScalar(ByVal QText As String, ByVal QParams() As SqlParameter, ByRef Connection As SqlConnection) As Object
		Try
			Dim cmd As New SqlCommand(QText, Connection)
			If (QParams IsNot Nothing) AndAlso (QParams.Length > 0) Then
				cmd.Parameters.AddRange(QParams)
			End If
			cmd.Connection.Open()
			Dim RetVal As Object = cmd.ExecuteScalar()
			Return RetVal
		Catch ex As Exception
			Throw
		Finally
			TryToCloseConnection(Connection)
		End Try
	End Function

	''' <summary>
	''' Builds a new connection from the string, so the caller handles no opening or closing.
	''' </summary>
	Public Shared Function ExecuteScalar(ByVal sQuery As String, ByVal sConnectionString As String) As Object
		Dim cnTarget As SqlConnection = _
		 New SqlConnection(sConnectionString)


		Return (ExecuteScalar(sQuery, cnTarget))
	End Function

	Public Shared Function ExecuteScalar(ByVal sQuery As String, ByVal QParams() As SqlParameter, ByVal sConnectionString As String) As Object
		Dim cnTarget As SqlConnection = _
		 New SqlConnection(sConnectionString)


		Return (ExecuteScalar(sQuery, QParams, cnTarget))
	End Function


	''' <summary>
	''' Defaults to closing the connection after the command, like the other helpers.
	''' </summary>
	Public Shared Function ExecuteNonQuery(ByVal QText As String, ByVal QArgs() As SqlParameter, _
	  ByRef Connection As SqlConnection) As Integer
		Const DefaultCloseOnEnd As Boolean = True
		Return ExecuteNonQuery(QText, QArgs, Connection, DefaultCloseOnEnd)
	End Function


	''' <summary>
	''' Opens the connection only when it isn't already open, and with bCloseOnEnd False it leaves
	''' the connection open, so a caller can run several commands on one connection but must then
	''' close it itself. The command is disposed in every case, and the result is the affected-row
	''' count.
	''' </summary>
	Public Shared Function ExecuteNonQuery(ByVal QText As String, ByVal QArgs() As SqlParameter, _
	 ByRef Connection As SqlConnection, ByVal bCloseOnEnd As Boolean) As Integer
		Dim cmdArb As SqlCommand = New SqlCommand(QText, Connection)

		Try
			If (QArgs IsNot Nothing) AndAlso (QArgs.Length <> 0) Then
				cmdArb.Parameters.AddRange(QArgs)
			End If
			If Connection.State <> ConnectionState.Open Then cmdArb.Connection.Open()
			Dim rc As Integer
			rc = cmdArb.ExecuteNonQuery()
			Return rc
		Catch ex As Exception
			Throw
		Finally
			If bCloseOnEnd Then
				TryToCloseConnection(Connection)
			End If
			cmdArb.Dispose()
		End Try
	End Function

	Public Shared Function ExecuteNonQuery(ByVal QText As String, ByRef Connection As SqlConnection, ByVal bCloseOnEnd As Boolean) As Integer
		Return ExecuteNonQuery(QText, Nothing, Connection, bCloseOnEnd)
	End Function

	Public Shared Function ExecuteNonQuery(ByVal QText As String, ByRef Connection As SqlConnection) As Integer
		Return ExecuteNonQuery(QText, Nothing, Connection)
	End Function


	Public Shared Function ExecuteNonQuery(ByVal QText As String, ByVal Qargs() As SqlParameter, _
	 ByVal sConnStr As String) As Integer
		Dim cn As SqlConnection = _
		 New SqlConnection(sConnStr)
		Const bCloseOnEnd As Boolean = True

		Return (ExecuteNonQuery(QText, Qargs, cn, bCloseOnEnd))
	End Function

	Public Shared Function ExecuteNonQuery(ByVal sQuery As String, ByVal sConnectionString As String) As Integer
		Dim cnTarget As SqlConnection = _
		 New SqlConnection(sConnectionString)

		Return (ExecuteNonQuery(sQuery, cnTarget))
	End Function

	''' <summary>
	''' A shortcut for filling the table
	''' </summary>
	''' <param name="SelectQuery">An SQL query that should return the exact table</param>
	''' <param name="dtSrc">The table to be to refilled</param>
	''' <param name="sConnStr">The connection string</param>
	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal dtSrc As DataTable, ByVal sConnStr As String)
		Dim cn As SqlConnection = _
		 New SqlConnection(sConnStr)

		RefillTable(SelectQuery, dtSrc, cn)
	End Sub
	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal QArgs() As SqlParameter, ByVal dtSrc As DataTable, ByVal sConnStr As String)
		Dim cn As SqlConnection = _
		 New SqlConnection(sConnStr)

		RefillTable(SelectQuery, QArgs, dtSrc, cn)
	End Sub

	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal dtSrc As DataTable, ByRef Connection As SqlConnection)
		Dim bDropRows As Boolean = True
		RefillTable(SelectQuery, dtSrc, Connection, bDropRows)
	End Sub

	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal dtSrc As DataTable, ByRef Connection As SqlConnection, _
	 ByVal bDropRows As Boolean)

		RefillTable(SelectQuery, Nothing, dtSrc, Connection, bDropRows)
	End Sub

	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal QArgs() As SqlParameter, ByVal dtSrc As DataTable, ByRef Connection As SqlConnection)
		Dim bDropRows As Boolean = True
		RefillTable(SelectQuery, QArgs, dtSrc, Connection, bDropRows)
	End Sub


	''' <summary>
	''' With bDropRows False the existing rows stay and DataTable.Load merges the incoming rows into
	''' them. AcceptChanges then marks every row unchanged so the refill doesn't appear as pending
	''' edits. The connection must be closed on entry and is closed on exit.
	''' </summary>
	Public Shared Sub RefillTable(ByVal SelectQuery As String, ByVal QArgs() As SqlParameter, _
	 ByVal dtSrc As DataTable, ByRef Connection As SqlConnection, _
	 ByVal bDropRows As Boolean)

		Dim cmd As SqlCommand = New SqlCommand(SelectQuery, Connection)
		Dim Reader As SqlDataReader

		Try
			If bDropRows Then dtSrc.Rows.Clear()

			If (QArgs IsNot Nothing) AndAlso (QArgs.Length > 0) Then
				cmd.Parameters.AddRange(QArgs)
			End If

			' The timeout is in seconds and replaces SqlCommand's 30-second default.
			cmd.CommandTimeout = 120

			cmd.Connection.Open()
			Reader = cmd.ExecuteReader()
			dtSrc.Load(Reader)
			dtSrc.AcceptChanges()
		Catch ex As Exception

			Throw

		Finally
			TryToCloseConnection(Connection)
		End Try


	End Sub

	Public Shared Function GetIdList(ByVal sQuery As String, ByVal ConnStr As String) As List(Of Integer)
		Return GetIdList(sQuery, ConnStr, Nothing)
	End Function

	''' <summary>
	''' Reads the first column of each result row as an integer; a value whose conversion throws is
	''' stored as 0, so the list still has one entry per row. Errors while opening or reading are
	''' swallowed, and the caller gets what was read so far, which may be an empty list.
	''' </summary>
	Public Shared Function GetIdList(ByVal sQuery As String, ByVal ConnStr As String, ByVal QParams() As SqlParameter) As List(Of Integer)
		Dim al As New List(Of Integer)
		Dim con As New SqlConnection(ConnStr)

		Dim cmd As New SqlCommand(sQuery, con)
		If (QParams IsNot Nothing) AndAlso (QParams.Length > 0) Then
			cmd.Parameters.AddRange(QParams)
		End If

		Try
			con.Open()
			Dim dr As SqlDataReader = cmd.ExecuteReader()
			Dim iID As Integer
			While dr.Read

				Try
					iID = Data.DBResultToInt(dr.Item(0))
				Catch ex As Exception
					iID = 0
				End Try

				al.Add(iID)
			End While
		Catch
		Finally
			TryToCloseConnection(con)
		End Try
		Return al
	End Function

	''' <summary>
	''' Lists the databases on a server by querying sysdatabases in master with a SQL Server login.
	''' It clears dtDatabases and refills it through RefillTable.
	''' </summary>
	Public Shared Sub GetDatabaseList(ByVal Server As String, ByVal UsrName As String, _
		ByVal Password As String, ByRef dtDatabases As DataTable)
		Dim cnStrBldr As New SqlConnectionStringBuilder
		Dim sDatabaseName As String
		Dim sUSERNAME As String
		Dim sPASSWORD As String
		Dim sSERVER As String
		Dim cn As SqlConnection = Nothing

		Try
			dtDatabases.Rows.Clear()
			Dim sQuery As String = "select name from sysdatabases order by name"
			sDatabaseName = "master"
			sUSERNAME = UsrName
			sPASSWORD = Password
			sSERVER = Server

			cnStrBldr.Add("server", sSERVER)
			cnStrBldr.Add("user id", sUSERNAME)
			cnStrBldr.Add("Password", sPASSWORD)
			cnStrBldr.Add("Database", sDatabaseName)
			Dim sConnectionString As String = cnStrBldr.ConnectionString

			cn = New SqlConnection(sConnectionString)
			RefillTable(sQuery, dtDatabases, cn)
		Catch
			Throw
		Finally
			' RefillTable has already closed the connection by this point; this call covers
			' failures before RefillTable and does nothing otherwise, including when cn is still
			' Nothing.
			TryToCloseConnection(cn)
		End Try
	End Sub

	''' <summary>
	''' Returns a new table loaded by whatever query is passed, or Nothing on any failure, so
	''' callers must check for Nothing.
	''' </summary>
	Public Shared Function GetUsers(ByVal ConnStr As String, ByVal QText As String) As DataTable
		Dim cn As SqlConnection = Nothing
		Dim cmd As SqlCommand = Nothing
		Dim Ret As New DataTable()
		Try
			cn = New SqlConnection(ConnStr)
			cmd = New SqlCommand(QText, cn)
			cmd.Connection.Open()
			Ret.Load(cmd.ExecuteReader())
			cmd.Connection.Close()
			Return Ret
		Catch
			Return Nothing
		Finally
			TryToCloseConnection(cn)
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try
	End Function

	''' <summary>
	''' Reads the server and database names through SqlConnectionStringBuilder, whose indexer
	''' accepts the synonyms "server" and "database"; empty or unparsable input sets both outputs to
	''' "N/A".
	''' </summary>
	Public Shared Sub GetConnectionData(ByVal sConnectionString As String, ByRef sServerString As String, ByRef sDataBaseString As String)
		Dim sNoInfo As String = "N/A"
		Try
			If String.IsNullOrEmpty(sConnectionString) Then
				sServerString = sNoInfo
				sDataBaseString = sNoInfo
				Exit Sub
			End If
			Dim CnStr As New SqlConnectionStringBuilder(sConnectionString)
			Dim key As String
			key = "server"
			sServerString = CStr(CnStr(key))
			key = "database"
			sDataBaseString = CStr(CnStr(key))
		Catch
			sServerString = sNoInfo
			sDataBaseString = sNoInfo
		End Try
	End Sub
	'Remove Subsection from connectionstring, including the semicolon at the end !!!
	Public Shared Function RemoveConnStrSubSection(ByVal ConnStr As String, ByVal SectionName As String) As String
		' Empty input or an empty section name returns an empty string, not the original. The name
		' matches its first case-insensitive occurrence anywhere in the text. Example:
		' "Server=a;Database=b;User=c" with "Database" finds index 9 and the semicolon at 19, so
		' 11 characters are removed and "Server=a;User=c" remains. If no semicolon follows, the
		' rest of the string is removed.
		If String.IsNullOrEmpty(ConnStr) OrElse String.IsNullOrEmpty(SectionName) Then Return String.Empty
		Dim NoIndex As Integer = -1
		Dim SearchBegin As Integer = ConnStr.IndexOf(SectionName, StringComparison.OrdinalIgnoreCase)
		If SearchBegin = NoIndex Then Return ConnStr
		Dim SearchEnd As Integer = ConnStr.IndexOf(";", SearchBegin)
		If SearchEnd = NoIndex Then SearchEnd = ConnStr.Length - 1
		Dim SectionLen As Integer = SearchEnd - SearchBegin + 1
		Return ConnStr.Remove(SearchBegin, SectionLen).Trim
	End Function
End Class
