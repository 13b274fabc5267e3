Option Explicit On
Option Infer Off

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports JALLEVIO.Convert


Public Class POKdb
    ''' <summary>
    ''' Test if connectionstring works
    ''' </summary>
    ''' <param name="conStr">Connectionstring to test</param>
    ''' <remarks>None</remarks>
    Public Shared Function TestSysXconStr(ByVal conStr As String) As Boolean
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim rdr As SqlDataReader = Nothing

        Try
            conn = New SqlConnection(conStr)
            cmd = New SqlCommand("select 'test' As Test", conn)
            conn.open()
            ' Running a trivial select shows the server accepts queries, not only that the
            ' connection opens. Any exception gives False.
            rdr = cmd.ExecuteReader()
            rdr.Close()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not IsNothing(rdr) Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                End If
            End If
            If Not IsNothing(conn) Then
                conn.close()
            End If
            If Not conn Is Nothing Then
                conn.Dispose()
            End If
        End Try
    End Function


#Region "Read data from table "

    ''' <summary>
    ''' Executes a query on the database and returns result in a DataTable     ''' </summary>
    ''' <param name="query">The SQL query on the form SELECT * FROM TABLE_NAME</param>
    ''' <param name="dt">Will hold result data in a DataTable after query</param>
    ''' <returns>Boolean: True if query OK, else False</returns>
    ''' <remarks>None</remarks>
    Public Shared Function ExecuteQuery(ByVal query As String, ByRef dt As DataTable, ByVal tableName As String, ByVal SQLconnectionString As String) As Boolean
        ' A fresh table is assigned before the query, so on failure the caller gets an empty table
        ' carrying tableName, not Nothing.
        dt = New DataTable
        dt.TableName = tableName
        Return ConnectToDataBase(query, dt, SQLconnectionString)
    End Function


    ''' <summary>
    ''' Executes a query on the database and returns result in a DataSet  
    ''' </summary>
    ''' <param name="query">The SQL query on the form SELECT * FROM TABLE_NAME</param>
    ''' <param name="ds">Will hold a result dataset after query</param>
    ''' <returns>Boolean: True if query OK, else False</returns>
    ''' <remarks>None</remarks>
    Public Shared Function ExecuteQuery(ByVal query As String, ByRef ds As DataSet, ByVal SQLconnectionString As String) As Boolean
        ' A fresh dataset is assigned before the query, so on failure the caller gets an empty
        ' DataSet, not Nothing.
        ds = New DataSet
        Return ConnectToDataBase(query, ds, SQLconnectionString)
    End Function


    ''' <summary>
    ''' Handles the connection to the databaser, and reads data through the sqldataadapter
    ''' </summary>
    ''' <param name="query">String: SQL query</param>
    ''' <param name="obj">Object: DataTable/DataSet</param>
    ''' <returns>Boolean: True if query OK, else False</returns>
    ''' <remarks>None</remarks>
    Private Shared Function ConnectToDataBase(ByVal query As String, _
                                              ByRef obj As Object, _
                                              ByVal SQLserverConnection As String) As Boolean

        Dim sqlADAP As New SqlDataAdapter
        Dim sqlCON As SqlConnection
        'Set up the connection and command
        sqlCON = New SqlConnection(SQLserverConnection)
        sqlADAP.SelectCommand = New SqlCommand(query, sqlCON)

        Try
            ' Fill opens and closes the connection itself when given a closed one. Because obj is
            ' late bound, the DataTable or DataSet overload is chosen at run time from the actual
            ' object.
            sqlADAP.Fill(obj)
        Catch ex As Exception
            ' The failure is only traced; the caller just sees False.
            System.Diagnostics.Trace.WriteLine("ConnectToDataBase/ERROR:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Handles the connection to the databaser and reads data through the sqldatareader
    ''' </summary>
    ''' <param name="query">String: SQL query</param>
    ''' <param name="ColName">String array holding column names</param>
    ''' <returns>An array of objects with values from one row from the sql query</returns>
    ''' <remarks>None</remarks>
    Private Shared Function ExecuteSQLQuery(ByVal query As String, _
                                            ByVal ColName() As String, _
                                            ByVal SQLconnectionString As String) As Object

        Dim sqlCON As New SqlConnection(SQLconnectionString)
        Dim sqlCMD As SqlCommand
        Dim rdr As SqlDataReader = Nothing
        ' There is one slot per column name. Slots stay Nothing when no row is read or the query
        ' fails, and DBNull values become Nothing.
        Dim values((ColName.Length - 1)) As Object
        'Set up the connection and command
        sqlCMD = New SqlCommand(query, sqlCON)

        Try
            'open the data reader
            sqlCON.Open()
            rdr = sqlCMD.ExecuteReader()

            ' Only the first row is read; any further rows are ignored.
            If rdr.Read Then
                Dim i As Integer
                For i = 0 To ColName.Length - 1
                    If rdr(ColName(i)) IsNot DBNull.Value Then
                        values(i) = rdr(ColName(i))
                    Else
                        values(i) = Nothing
                    End If
                Next i
            End If
        Catch ex As Exception
        Finally
            'releases resources
            If Not IsNothing(rdr) AndAlso Not rdr.IsClosed Then
                rdr.Close()
            End If
            sqlCON.Close()
            If Not sqlCON Is Nothing Then sqlCON.Dispose()
        End Try
        Return values
    End Function


#End Region

#Region "Read data from table with params"

    ''' <summary>
    ''' Makes a new Sqlparameter with variable type
    ''' </summary>
    ''' <param name="paramType">Type of the paramter (String,Date etc)</param>
    ''' <param name="paramName">The name of the parameter</param>
    ''' <param name="paramValue">The value of the parameter</param>
    ''' <returns>SqlParameter</returns>
    ''' <remarks></remarks>
    Private Shared Function FillSqlParameter(ByVal paramType As String, _
                                             ByVal paramName As String, _
                                             ByVal paramValue As Object) As SqlParameter

        Dim param As SqlParameter = Nothing
        Try
            ' An unlisted type name leaves param as Nothing, and so does a failed conversion
            ' because its exception is swallowed. Either way the caller returns Nothing.
            Select Case paramType
                ' "@" is prepended here, so callers pass names without it.
                Case "System.Byte", "Byte" : param = New SqlParameter("@" & paramName, CByte(paramValue))
                Case "System.Int16", "Short" : param = New SqlParameter("@" & paramName, CShort(paramValue))
                Case "System.Int32", "Integer" : param = New SqlParameter("@" & paramName, CInt(paramValue))
                Case "System.Int64", "Long" : param = New SqlParameter("@" & paramName, CLng(paramValue))
                Case "System.SByte" : param = New SqlParameter("@" & paramName, CSByte(paramValue))
                Case "System.UInt16" : param = New SqlParameter("@" & paramName, CUShort(paramValue))
                Case "System.UInt32" : param = New SqlParameter("@" & paramName, CUInt(paramValue))
                Case "System.UInt64" : param = New SqlParameter("@" & paramName, CULng(paramValue))
                Case "System.Single", "Single" : param = New SqlParameter("@" & paramName, CSng(paramValue))
                Case "System.Double", "Double" : param = New SqlParameter("@" & paramName, CDbl(paramValue))
                Case "System.Decimal", "Decimal" : param = New SqlParameter("@" & paramName, CDec(paramValue))
                ' Booleans are sent as a tinyint 1 or 0, not as a bit.
                Case "System.Boolean", "Boolean"
                    If CBool(paramValue) Then
                        param = New SqlParameter("@" & paramName, CByte(1))
                    Else
                        param = New SqlParameter("@" & paramName, CByte(0))
                    End If
                Case "System.Char", "Char" : param = New SqlParameter("@" & paramName, CChar(paramValue))
                Case "System.String", "String" : param = New SqlParameter("@" & paramName, CStr(paramValue))
                Case "System.DateTime", "DateTime" : param = New SqlParameter("@" & paramName, CDate(paramValue))
            End Select
        Catch ex As Exception

        End Try
        Return param
    End Function

    ''' <summary>
    ''' Handles the connection to the databaser and reads data through the sqldatareader
    ''' </summary>
    ''' <param name="query">String: SQL query</param>
    ''' <param name="paramNames">String array holding parameternames</param>
    ''' <param name="paramValues">Object array holding parametervalues</param>
    ''' <param name="paramTypes">String array holding parametertype</param>
    ''' <returns>Object holding first column data after query</returns>
    ''' <remarks>None</remarks>
    Private Shared Function ExecuteSQLParamQuery(ByVal query As String, _
                                                 ByVal paramNames As String(), _
                                                 ByVal paramValues As Object(), _
                                                 ByVal paramTypes As String(), _
                                                 ByVal SQLconnectionString As String) As Object

        Dim sqlCON As New SqlConnection(SQLconnectionString)
        Dim sqlCMD As SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Dim paramer As SqlParameter
        'Set up the connection and command
        sqlCMD = New SqlCommand(query, sqlCON)
        Dim result As Object = Nothing

        Try
            'open the data reader
            sqlCON.Open()
            sqlCMD.Parameters.Clear()
            ' paramValues and paramTypes must be at least as long as paramNames. A shorter array
            ' throws, and the exception reaches the caller.
            For i As Integer = 0 To paramNames.Length - 1
                paramer = FillSqlParameter(paramTypes(i), paramNames(i), paramValues(i))
                If IsNothing(paramer) Then
                    ' Returning inside Try still runs Finally, so the connection is closed. Any
                    ' parameter that could not be built cancels the query and yields Nothing.
                    Return Nothing
                End If
                sqlCMD.Parameters.Add(paramer)
            Next
            rdr = sqlCMD.ExecuteReader()
            ' result stays Nothing on no row or DBNull. A failed query throws to the caller, so
            ' "not found" can be told from a failed query.
            If rdr.Read Then
                For i As Integer = 0 To paramNames.Length - 1
                    If rdr(0) IsNot DBNull.Value Then
                        result = rdr(0)
                    Else
                        result = Nothing
                    End If
                Next
            End If
        Finally
            'releases resources
            If Not IsNothing(rdr) AndAlso Not rdr.IsClosed Then
                rdr.Close()
            End If
            sqlCON.Close()
            If Not sqlCON Is Nothing Then sqlCON.Dispose()
        End Try

        Return result

    End Function

#End Region

#Region "Update Table in BRARALIX server"

    ''' <summary>
    ''' Update tables via datatables.
    ''' </summary>
    ''' <param name="dt">Datatable</param>
    ''' <param name="SQLConnectionString">SQL connection string</param>
    ''' <param name="sIpAddress">IP-address of terminal</param>
    ''' <param name="iUserID">User ID</param>
    ''' <param name="iClockings">Number of clockings transferred</param>
    ''' <param name="ErrorText">Error text</param>
    ''' <returns>Text for event log</returns>
    ''' <remarks>None</remarks>
    Public Shared Function UpdateRegistrationTableInBRARALIX(ByVal dt As DataTable, _
                                                        ByVal SQLConnectionString As String, _
                                                        ByVal sIpAddress As String, _
                                                        ByVal iUserID As Integer, _
                                                        ByRef iClockings As Integer, _
                                                        ByRef ErrorText As String) As String

        ' sText collects the log text that is returned. ErrorText only gets a message when the
        ' connection or the whole batch fails.
        Dim sText As String = ""
        Dim sErr As String = ""
        ErrorText = String.Empty
        Dim comm As SqlCommand = Nothing
        Dim con As SqlConnection = Nothing

        Try
            sErr = "DataBaseSynch.UpdateTableInBRARALIX / Started"
            sText &= sErr & vbNewLine & "Time: " & Now.ToString & vbNewLine

            Dim nDateTimeOfNow As DateTime = Now
            ' Now is read once and milliseconds are dropped, so every row in this batch gets the
            ' same HENTET_DATO. For example, 14:05:32.789 becomes 14:05:32.000.
            Dim nDateTimeOfNowDT As DateTime = New DateTime(nDateTimeOfNow.Year, nDateTimeOfNow.Month, nDateTimeOfNow.Day, nDateTimeOfNow.Hour, nDateTimeOfNow.Minute, nDateTimeOfNow.Second, 0)
            Dim rowsInserted As Integer = 0, skippedRows As Integer = 0
            Dim TerminalID As Integer = 0
            ' The terminal is resolved once, before the loop, on its own connection. When no
            ' terminal matches this is 0, and 0 is then stored as KLOKKE_ID.
            TerminalID = GetTerminalID(sIpAddress, SQLConnectionString)

            Dim RecNr As Byte = 0

            comm = New SqlCommand
            con = New SqlConnection(SQLConnectionString)
            comm.Connection = con

            Try
                con.Open()


            Catch ex As Exception
                sErr = "DataBaseSynch.UpdateTableInBRARALIX / ERROR: " & ex.Message
                Trace.WriteLine("[" & Now.ToString & "]" & sErr)
                sText &= sErr & vbNewLine
                sErr = "DataBaseSynch.UpdateTableInBRARALIX / ABORTED !!!"
                sText &= sErr
                ErrorText = ex.Message

                ' On this path iClockings keeps the caller's value.
                Return sText
            End Try
            sErr = "DataBaseSynch.UpdateTableInBRARALIX / To Insert: " & dt.Rows.Count.ToString
            sText &= sErr & vbNewLine

            'Insert the values from DataTable into the table

            comm.CommandText = "INSERT INTO INN " & _
                               "(NUMMER, TYPE, DATO,  TID, HENTET_DATO, KODE,BRUKER_ID, REC_NR, KLOKKE_ID) " & _
                               "VALUES (@NUMMER, @TYPE ,@DATO,@TID,@HENTET_DATO,@KODE, @BRUKER_ID,@RecNr,@KLOKKE_ID)"
            For Each row As DataRow In dt.Rows
                ' RecNr runs 1 to 255 and then wraps back to 1, so the 256th row gets 1 again.
                ' RecNr + 1 is computed as Integer, so the test itself cannot overflow the Byte.
                If RecNr + 1 > 255 Then RecNr = 1 Else RecNr += 1
                ' The same command is reused for every row, so the previous row's parameters must
                ' go before this row's are added.
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@RecNr", RecNr)

                ' These conversions run outside the inner Try. A row with a missing column or an
                ' unconvertible value ends the whole loop in the outer handler, which reports
                ' ABORTED and sets iClockings to -1. Rows inserted before it stay in INN.
                comm.Parameters.AddWithValue("@NUMMER", CInt(row("EmployeeId")))
                comm.Parameters.AddWithValue("@DATO", SQLStrings.ConvertSQLDateToDate(CStr(row("sDate"))))
                comm.Parameters.AddWithValue("@TID", CDec(row("TimeClocked")))
                comm.Parameters.AddWithValue("@HENTET_DATO", nDateTimeOfNowDT)
                comm.Parameters.AddWithValue("@KODE", CInt(row("ClockingCode")))
                comm.Parameters.AddWithValue("@TYPE", CInt(row("Type")))
                comm.Parameters.AddWithValue("@KLOKKE_ID", TerminalID)
                comm.Parameters.AddWithValue("@BRUKER_ID", iUserID)
                ' A Dim without an initializer inside a loop body is not reset on each pass. When
                ' the insert throws, CheckRowsAffected still holds the previous row's value, which
                ' is 0 only on the first row.
                Dim CheckRowsAffected As Integer

                Try
                    If CInt(row("EmployeeId")) = 0 Then
                        skippedRows = skippedRows + 1
                        CheckRowsAffected = 1
                        ' Jumping past the insert with CheckRowsAffected = 1 keeps a skipped row
                        ' (EmployeeId 0) from being logged as a failed insert.
                        GoTo ABC
                    End If

                    CheckRowsAffected = comm.ExecuteNonQuery()
                    ' This counts every insert that did not throw, whatever row count the server
                    ' returned. Skipped rows are not counted.
                    rowsInserted = rowsInserted + 1
                Catch ex As Exception

                    sErr = "DataBaseSynch.UpdateTableInBRARALIX / Inserting error: " & ex.Message
                    Trace.WriteLine("[" & Now.ToString & "]" & sErr)
                    sText &= sErr & vbNewLine
                    sErr = "   Terminal IP address is " & sIpAddress
                    Trace.WriteLine(sErr)
                    sText &= sErr & vbNewLine

                End Try
ABC:            'The skipped rows will give false error!!
                'CheckRowsAffected will equal 1
                If CheckRowsAffected <> 1 Then
                    sErr = "DataBaseSynch.UpdateTableInBRARALIX / ERR: Update - Could NOT Insert one record into DB"
                    Trace.WriteLine("[" & Now.ToString & "]" & sErr)
                    sText &= sErr & vbNewLine
                End If

            Next
            con.Close()

            iClockings = rowsInserted
            Trace.WriteLine("[" & Now.ToString & "] Clockings received. Terminal IP: " & sIpAddress _
                & vbNewLine & "Rows to insert: " & dt.Rows.Count.ToString)
            If skippedRows > 0 Then Trace.WriteLine("Skipped rows (not inserted): " & skippedRows.ToString)
            sErr = "Rows inserted: " & rowsInserted.ToString & "/" & dt.Rows.Count.ToString _
                    & vbNewLine & "DataBaseSynch.UpdateTableInBRARALIX / Finished"
            sText &= sErr
            Trace.WriteLine("Rows inserted: " & rowsInserted.ToString)
        Catch ex As Exception

            sErr = "DataBaseSynch.UpdateTableInBRARALIX / ERROR: " & ex.Message
            Trace.WriteLine("[" & Now.ToString & "]" & sErr)
            sText &= sErr & vbNewLine
            sErr = "DataBaseSynch.UpdateTableInBRARALIX / ABORTED !!!"
            sText &= sErr
            ErrorText = ex.Message
            iClockings = -1
            If Not comm Is Nothing Then comm.Dispose()
            If Not con Is Nothing Then con.Dispose()

            Return sText
        End Try


        Return sText
    End Function

#End Region

    ''' <summary>
    ''' Searches for a term name in the terminals table
    ''' </summary>
    ''' <param name="sIPaddress">The ip address of the terminal</param>
    ''' <param name="SQLConnectionString">The connectionstring to the db</param>
    ''' <returns>Returns the id of the terminal if found, else nothing</returns>
    ''' <remarks></remarks>
    Private Shared Function SearchTermInDB(ByVal sIPaddress As String, _
                                           ByVal SQLConnectionString As String) As Object
        Dim result As Object = Nothing
        Dim paramNames(0) As String
        Dim paramValues(0) As Object
        Dim paramTypes(0) As String
        ' The single parameter is named "text" to match @text in getTermIDbyIPorName.
        paramNames(0) = "text"
        paramValues(0) = sIPaddress
        paramTypes(0) = "String"

        result = ExecuteSQLParamQuery(My.Resources.SQL.getTermIDbyIPorName, _
                                      paramNames, _
                                      paramValues, _
                                      paramTypes, _
                                      SQLConnectionString)
        Return result
    End Function


    ''' <summary>
    ''' Will get the terminal ID based one the IP address
    ''' </summary>
    ''' <param name="ipAddress">TIU's IP address </param>
    ''' <param name="SQLConnectionString">The connectionstring to the db</param>
    ''' <returns>Integer, TIU's terminal ID, or 0 if TIU not found</returns>
    ''' <remarks>None</remarks>
    Private Shared Function GetTerminalID(ByVal ipAddress As String, _
                                          ByVal SQLConnectionString As String) As Integer
        Dim terminalID As Integer = 0
        Dim res As Object = SearchTermInDB(ipAddress, SQLConnectionString)
        ' The address itself is looked up first, then its host name. The query matches Navn or
        ' IP_Adresse, so each string is tried against both columns.
        If IsNothing(res) OrElse res Is DBNull.Value Then

            Dim terminalHostname As String = MyNet.ConvertIPToDomainName(ipAddress)
            ' With no host name the terminal is reported as 0 (not found).
            If (IsNothing(terminalHostname) OrElse terminalHostname = String.Empty) Then
                terminalID = 0
            Else
                res = SearchTermInDB(terminalHostname, SQLConnectionString)
                If Not IsNothing(res) OrElse res IsNot DBNull.Value Then
                    terminalID = CInt(res)
                End If
            End If
        Else
            terminalID = CInt(res)
        End If
        Return terminalID

    End Function

End Class
