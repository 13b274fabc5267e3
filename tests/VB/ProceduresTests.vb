Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.Security.Cryptography

''' <summary>
''' Procedures of the CMS family (020): addresses, request tables, settings, query templates and the
''' byte framing of the CMS protocol, sent and read back over a loopback socket as the listener does.
''' </summary>
Public Class ProceduresTests
    Private Shared ReadOnly TempPath As String = Path.GetTempPath()

    ''' <summary>Sends the frame and reads it back as the listener does: type byte first.</summary>
    Private Shared Function SendAndReceive(ByVal frame As Byte()) As Object
        ' Port 0 lets the system pick a free port, and LocalEndpoint then reports the port that
        ' was actually bound.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Using client As New TcpClient
            client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
            Using server As Socket = listener.AcceptSocket()
                client.GetStream().Write(frame, 0, frame.Length)
                ' A one-byte buffer makes Receive take only the type byte. The rest of the frame
                ' stays in the socket for NetworkStreamToObject, which is handed the type
                ' separately.
                Dim msgType(0) As Byte
                server.Receive(msgType)
                ' Waits until the remaining frame.Length - 1 bytes are buffered, so the reader
                ' never starts on a partial frame. For example, a 120-byte frame waits here until
                ' 119 bytes are available.
                While server.Available < frame.Length - 1
                    Threading.Thread.Sleep(10)
                End While
                ' Stopping the listener does not close the socket it already accepted, which is
                ' still read on the next line.
                listener.Stop()
                ' TempPath is passed as the last argument to every CustomConverter call in this
                ' class, both when building frames and when reading them back.
                Return New CustomConverter().NetworkStreamToObject(server, CType(msgType(0), MessageType), Nothing, TempPath)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub AddressHelpers()
        ' A port above 65535, or an address that does not parse, gives Nothing instead of
        ' throwing.
        Assert.Equal("127.0.0.1:1237", CommonProcedures.ConvertIpPortToIPEndPoint("127.0.0.1", 1237).ToString)
        Assert.Null(CommonProcedures.ConvertIpPortToIPEndPoint("127.0.0.1", 65536))
        Assert.Null(CommonProcedures.ConvertIpPortToIPEndPoint("no address", 1237))
        ' AnalyzeCMSaddress needs both parts of "address:port"; with the port missing it returns
        ' Nothing.
        Assert.Equal("127.0.0.1:1237", SysXcommon.AnalyzeCMSaddress("127.0.0.1:1237").ToString)
        Assert.Null(SysXcommon.AnalyzeCMSaddress("127.0.0.1"))
    End Sub

    <Fact>
    Public Sub RequestHeaderCarriesTheSysXFieldsOnlyForItsMessages()
        ' The long overload takes the table list, the connection string and the two time-bank
        ' dates that this message type carries.
        Dim header As DataRow = CommonProcedures.CreateCMSclientDataTable(MessageType.All_Data_Request, 7, 7, CMSRequestType.undefined,
            ClientApplication.SystemX, "1,4", "Data Source=localhost", "2024-01-01", "2024-01-31", 0).Rows(0)
        Assert.Equal("POKclientConfig", header.Table.TableName)
        Assert.Equal("All_Data_Request", header("msgType"))
        Assert.Equal("1,4", header("tables"))
        ' The connection string is stored coded, and decoding it with the same number gives the
        ' original text back.
        Assert.Equal("Data Source=localhost", TwoWayCoding.Decode(CStr(header("codedConStr")), 85264))
        Assert.Equal("2024-01-31", header("timeBankTo"))

        ' The shorter overload for Data_Request leaves both connection-string columns DBNull, so
        ' these fields are filled only for the other message.
        header = CommonProcedures.CreateCMSclientDataTable(MessageType.Data_Request, 7, 7, CMSRequestType.rqSendClocking,
            ClientApplication.BRARALIX, "Data Source=localhost", 5).Rows(0)
        Assert.Equal("rqSendClocking", header("CMSRequestType"))
        Assert.Equal(DBNull.Value, header("codedConStr"))
        Assert.Equal(DBNull.Value, header("connectionStr"))
    End Sub

    <Fact>
    Public Sub TerminalAndQueryTables()
        ' Two rows share Id 1 with departments 3 and 7, one row has no department, and one row
        ' names a host that cannot be resolved.
        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Columns.Add("IPEndPoint")
        dt.Columns.Add("DepartmentId", GetType(Integer))
        dt.Rows.Add(1, "Door", "127.0.0.1:1237", 3)
        dt.Rows.Add(1, "Door", "127.0.0.1:1237", 7)
        dt.Rows.Add(2, "Store", "localhost:1238", DBNull.Value)
        dt.Rows.Add(3, "Gone", "no.such.host.invalid:1", 3)
        dt.AcceptChanges()
        ' Rows with the same Id merge into one terminal whose sDepIDs joins their departments
        ' ("3,7"). A DBNull department gives an empty list, and the row whose host cannot be
        ' resolved is left out, leaving two terminals. DisplayName is the name plus the port, e.g.
        ' "Door:1237".
        Dim terminals As Terminals() = CommonProcedures.DataTableToTerminals(dt)
        Assert.Equal({"Door:1237 3,7", "Store:1238 "}, terminals.Select(Function(t) t.DisplayName & " " & t.sDepIDs).ToArray)
        ' Passing "7" replaces the department list of every terminal, including the one that had
        ' none.
        terminals = CommonProcedures.DataTableToTerminals(dt, "7")
        Assert.Equal({"7", "7"}, terminals.Select(Function(t) t.sDepIDs).ToArray)
        ' Converting back writes the endpoint as text in the IPEndPoint column.
        Assert.Equal("127.0.0.1:1237", CommonProcedures.TerminalsToDataTable(terminals).Rows(0)("IPEndPoint"))

        Dim queries As QueryToTable() = {New QueryToTable With {.TableName = TableNames.Schedules, .TableCaption = "Schedules", .Query = "SELECT 1"}}
        ' A round trip through QueryListToDataTable and DataTableToQueryList keeps both the enum
        ' table name and the query text.
        Dim back As QueryToTable() = CommonProcedures.DataTableToQueryList(CommonProcedures.QueryListToDataTable(queries))
        Assert.Equal(TableNames.Schedules, back(0).TableName)
        Assert.Equal("SELECT 1", back(0).Query)
        Dim bad As DataTable = CommonProcedures.QueryListToDataTable(queries)
        bad.Rows(0)("TableName") = "NoSuchTable"
        ' A TableName that matches no TableNames member makes the whole conversion return Nothing.
        Assert.Null(CommonProcedures.DataTableToQueryList(bad))
    End Sub

    <Fact>
    Public Sub LoadApplicationSettingsFromFileOrDefaults()
        ' The code names the file relative to the working directory, with a backslash.
        Dim file As String = Directory.CreateDirectory(Path.Combine(TempPath, "ProceduresTests")).FullName & "/configs.xml"
        ' The file sets four of the settings; the second load below, with no file present, checks
        ' the defaults instead.
        IO.File.WriteAllText(file, "<configs><config><SqlConnectionStr>Data Source=localhost</SqlConnectionStr>" &
                             "<ListenerPort>1300</ListenerPort><TerminalsId>4,5</TerminalsId><StatusInterval>30</StatusInterval></config></configs>")
        Dim current As String = Directory.GetCurrentDirectory()
        ' The working directory belongs to the whole process, so it is changed only around the one
        ' call that needs the relative path and restored straight after.
        Directory.SetCurrentDirectory(TempPath)
        Dim settings As AppSettings = CommonProcedures.LoadApplicationSettings("ProceduresTests\configs.xml")
        Directory.SetCurrentDirectory(current)
        Assert.Equal("Data Source=localhost", settings.ConnectionString)
        Assert.Equal(1300, settings.ListenerPort)
        Assert.Equal("4,5", settings.sTerminalsIds)
        Assert.Equal(30, settings.iStatusInterval)
        ' Deleting the file lets the same full path be reused below to reach the missing-file
        ' case.
        IO.File.Delete(file)

        ' With no file, LoadApplicationSettings still returns settings, filled with defaults such
        ' as port 1237, three retries and terminal type "3".
        settings = CommonProcedures.LoadApplicationSettings(file)
        Assert.Equal(1237, settings.ListenerPort)
        Assert.Equal(3, settings.MaxRetryCount)
        Assert.Equal("3", settings.WinCEterminalType)
    End Sub

    <Fact>
    Public Sub QueryTemplatesAreFilled()
        ' Entries that are not numbers are dropped and spaces are removed, so "3, x,7" fills %1 as
        ' "3,7".
        Assert.Equal("SELECT * FROM AVDELING WHERE AVD_NR in (3,7)",
                     CommonProcedures.FillQueryWithDepartments("SELECT * FROM AVDELING WHERE AVD_NR in (%1)", TableNames.Departments, "3, x,7", 0, "3", ""))
        ' An empty department list removes the whole WHERE clause, keeping the space that stood
        ' before it.
        Assert.Equal("SELECT * FROM AVDELING ",
                     CommonProcedures.FillQueryWithDepartments("SELECT * FROM AVDELING WHERE AVD_NR in (%1)", TableNames.Departments, "", 0, "3", ""))
        ' For TerminalsList, %2 takes the fifth argument ("3") and %1 takes the department list
        ' ("5").
        Assert.Equal("K WHERE T in (3) AND D in (5)",
                     CommonProcedures.FillQueryWithDepartments("K WHERE T in (%2) AND D in (%1)", TableNames.TerminalsList, "5", 0, "3", ""))
        ' The start of the current week, as the code computes it, becomes the first date of the
        ' range.
        Dim monday As Date = CommonProcedures.CurrentWeekFirstDay(Now, True)
        ' For PlannedBreaks the count 2 gives a range from that first day to 13 days later, 14
        ' days in all. With Nothing as the department list, the AND clause is cut, leaving a
        ' trailing space.
        Assert.Equal(JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(monday) & "-" & JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(monday.AddDays(13)) & " ",
                     CommonProcedures.FillQueryWithDepartments("%1-%2 AND AVD_NR in (%3)", TableNames.PlannedBreaks, Nothing, 2, "3", ""))
    End Sub

    <Fact>
    Public Sub FramesAreReadBackAsSent()
        Dim table As New DataTable("Employees")
        table.Columns.Add("Id", GetType(Integer))
        table.Rows.Add(42)
        Dim frame As Byte() = CustomConverter.GetArrayFromData(table, MessageType.msgDataTable, TempPath)
        Assert.Equal(MessageType.msgDataTable, CType(frame(0), MessageType))
        ' Bytes 3 and 4 hold a length, high byte first, that is 37 less than the whole frame. For
        ' a 300-byte frame they would read 1 and 7, since 1*256+7 = 263.
        Assert.Equal(frame.Length - 37, CInt(frame(3)) * 256 + frame(4))
        Assert.Equal(42, CType(SendAndReceive(frame), DataTable).Rows(0)("Id"))

        ' JoinDataTables wraps the table in a DataSet, which msgPOKclient frames and reads back as
        ' a DataSet.
        Dim request As DataSet = CommonProcedures.JoinDataTables({table})
        Assert.Equal(42, CType(SendAndReceive(CustomConverter.GetArrayFromData(request, MessageType.msgPOKclient, TempPath)), DataSet).Tables(0).Rows(0)("Id"))
        ' A plain string framed as msgQueryToDataTable comes back as the same string.
        Assert.Equal("done", SendAndReceive(CustomConverter.GetArrayFromData("done", MessageType.msgQueryToDataTable, TempPath)))

        ' A changed byte fails the MD5 check.
        frame(frame.Length - 10) = frame(frame.Length - 10) Xor CByte(1)
        ' Rather than throwing, the reader returns Nothing for the corrupted frame.
        Assert.Null(SendAndReceive(frame))
        ' An unknown type is not framed.
        Assert.Null(CustomConverter.GetArrayFromData(table, MessageType.msgString, TempPath))
    End Sub

    <Fact>
    Public Sub SysXTerminalAndWebClockListsFromTheDatabase()
        ' The test needs a SQL Server instance on localhost port 1433 with the TERMINALS and
        ' TERMINAL_DEPS tables.
        Const ConnStr As String = "Data Source=localhost,1433;Initial Catalog=jallevio;User ID=sa;Password=jallevio"
        ' Deleting rows 9401-9403 first lets the test run again on the same database. Terminal
        ' 9402 has a licence key and no address, and 9403 has type 9.
        Using conn As New SqlClient.SqlConnection(ConnStr), cmd As New SqlClient.SqlCommand(
            "DELETE FROM TERMINAL_DEPS WHERE TERMINAL_ID BETWEEN 9401 AND 9403; DELETE FROM TERMINALS WHERE ID BETWEEN 9401 AND 9403; " &
            "INSERT INTO TERMINALS (ID, NAME, ADDRESS, TYPE, WEB_LICENSE_KEY) VALUES (9401, 'Door', '127.0.0.1:1237', 3, NULL), " &
            "(9402, 'Web', NULL, 4, 'KEY-1'), (9403, 'CMS', '127.0.0.1:1240', 9, NULL); " &
            "INSERT INTO TERMINAL_DEPS (TERMINAL_ID, DEP_ID) VALUES (9401, 3), (9401, 7), (9402, 5)", conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using

        Dim status As SysXcommon.TerminalsStatus() = Nothing
        ' Of the two requested ids only 9401 comes back; status is filled through the ByRef
        ' argument.
        Dim dt As DataTable = SysXcommon.CreateTerminalsDt(ConnStr, {9401, 9403}, status)
        ' Each row joins the id, name, address and department ids, with the departments given as
        ' "3,7".
        Assert.Equal({"9401 Door 127.0.0.1:1237 3,7"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray)
        Assert.Equal("Door", status(0).Name)
        ' An id list containing a non-number makes the string overload return Nothing.
        Assert.Null(SysXcommon.CreateTerminalsDt(ConnStr, "9401,x"))

        ' The unknown id 9999 is skipped, so only 9402 comes back, with its licence key and
        ' department 5.
        Dim clocks As List(Of TerminalWeb) = SysXcommon.CreateWebClockArray(ConnStr, {9402, 9999})
        Assert.Equal({"9402 Web KEY-1 5"}, clocks.Select(Function(c) String.Join(" ", c.TerminalID, c.Name, c.sLicense, c.sDeps)).ToArray)
    End Sub

    <Fact>
    Public Sub CmsRequestCarriesWhatTheClockingsUploadEchoes()
        ' Besides the type and port, the request carries the sending address and a user id.
        Dim frame As Byte() = CustomConverter.GetArrayFromData(New CMSRequest With {.Type = CMSRequestType.rqSendClocking, .Port = 1237,
                                                               .sPOKip = "10.1.2.3:4567", .iUserID = 12}, MessageType.msgCMSRequest, TempPath)
        Dim request As CMSRequest = CType(SendAndReceive(frame), CMSRequest)
        Assert.Equal(CMSRequestType.rqSendClocking, request.Type)
        Assert.Equal(1237, request.Port)
        ' After the first four bytes of the request frame are skipped, BytesToClockingsSet reads
        ' the same address and user id. So from byte 4 on, both messages share that layout.
        Dim upload As ClockingsToCMS = CustomConverter.BytesToClockingsSet(frame.Skip(4).ToArray)
        Assert.Equal("10.1.2.3:4567", upload.sPOKip)
        Assert.Equal(12, upload.iUserID)
    End Sub
End Class
