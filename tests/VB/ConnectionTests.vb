Imports System.Net
Imports Xunit
Imports JALLEVIO.CYLEBEX.Connection
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.CYLEBEX.SQLClient

''' <summary>
''' The CMS service (017) started as its start does, on its own database jallevio_cms and port 22370,
''' with the terminal stand-in at KLOKKER 41 (127.0.0.1:22411); terminal 42 (22412) does not answer.
''' Requests are sent as the CMS client sends them, and read back through its status poll.
''' </summary>
Public Class ConnectionTests
    ''' <summary>
    ''' Shared fields initialise in declaration order, so Db and ConnStr are set before Started runs
    ''' StartService, which writes ConnStr into the service config. Every test in the class shares
    ''' this database, the one running service and the terminal folder.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio_cms")
    Private Shared ReadOnly ConnStr As String = Db.ConnStr
    ''' <summary>
    ''' The port must equal the ListenerPort written into the config by StartService, or every
    ''' request and poll fails to connect.
    ''' </summary>
    Private Shared ReadOnly CMS As New IPEndPoint(IPAddress.Loopback, 22370)
    ''' <summary>
    ''' The terminal program started below keeps its files here; tests write clockings.xml into it
    ''' and read Departments.xml back from it.
    ''' </summary>
    Private Shared ReadOnly TerminalFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms_terminal_22411")
    ''' <summary>
    ''' Reading Started forces the shared initialiser, so the service starts once for the class; an
    ''' exception in StartService surfaces as a type initialisation failure in every test.
    ''' </summary>
    Private Shared ReadOnly Started As Boolean = StartService()

    Private Shared Function StartService() As Boolean
        ' A plain text replace over every clock's parameters, e.g. ':12411' becomes ':22411'. The
        ' replacement text no longer contains ':124', so a second run changes nothing more.
        Exec("UPDATE KLOKKER SET COM_PARAMETERE = REPLACE(COM_PARAMETERE, @p0, @p1)", ":124", ":2241")
        ' Terminal 41 is named Entrance, the name the send-tables report expects beside port
        ' 22411.
        Exec("INSERT INTO TERMINALER (ID, Navn, IP_Adresse) VALUES (@p0, @p1, @p2)", 41, "Entrance", "127.0.0.1")
        Dim config As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms_configs.xml")
        IO.File.WriteAllText(config, "<configs><settings><SqlConnectionStr>" & ConnStr & "</SqlConnectionStr><ListenerPort>22370</ListenerPort>" &
                             "<rqMaxSendingRetryCount>1</rqMaxSendingRetryCount><rqPauseBetweenSending>1</rqPauseBetweenSending></settings></configs>")
        ' The service is started with the config path before the terminal program exists, so it
        ' must not need the terminal during start-up.
        JALLEVIO.CYLEBEX.CMSservice.Program.Start(config)
        ' Removing the folder first keeps a clockings.xml or Departments.xml left by an earlier
        ' run from satisfying the file checks.
        If IO.Directory.Exists(TerminalFolder) Then IO.Directory.Delete(TerminalFolder, True)
        ' Only 22411 gets a listener; nothing listens on 22412, which is what makes that terminal
        ' report NO.
        JALLEVIO.Stubs.Terminal.Program.Start(TerminalFolder, 22411)
        Return True
    End Function

    ''' <summary>
    ''' Builds the data set a client request carries: the header table first, then the terminal list
    ''' read fresh from the database, then any extra tables in the order given.
    ''' </summary>
    Private Shared Function Request(ByVal header As DataTable, ByVal ParamArray more As DataTable()) As DataSet
        ' Touching Started here makes sure the service is running before anything is sent.
        Assert.True(Started)
        Dim terminals As DataTable = Nothing
        ' The terminal query text is taken from the settings' default value 7 and its result is
        ' named TERMINALS.
        Assert.True(POKdb.ExecuteQuery(CStr(New AppSettings().GetDefaultValue(7)), terminals, "TERMINALS", ConnStr))
        Return CommonProcedures.JoinDataTables({header, terminals}.Concat(more).ToArray())
    End Function

    ' The client's status poll: "s" + "sendingReportGET|id", read as the client reads it.
    Private Shared Function Poll(ByVal requestId As Integer) As String
        ' Each poll opens a new connection. The answer must fit in one Read of at most 4096 bytes,
        ' and a Read of zero bytes gives the empty string.
        Using client As New Sockets.TcpClient
            client.Connect(CMS)
            ' For request 501 the bytes are "s", the status constant, "|501", encoded with
            ' Encoding.Default, the same encoding used to decode the answer.
            Dim ask As Byte() = Text.Encoding.Default.GetBytes("s" & CustomConstants.CMSclientGetSendStatus & "|" & requestId)
            client.GetStream().Write(ask, 0, ask.Length)
            Dim answer(4095) As Byte
            Return Text.Encoding.Default.GetString(answer, 0, client.GetStream().Read(answer, 0, answer.Length))
        End Using
    End Function

    ''' <summary>
    ''' Polls up to 300 times, 100 ms apart, so it waits about 30 seconds. On timeout it returns
    ''' textEmpty, and the caller's equality assert then fails instead of hanging.
    ''' </summary>
    Private Shared Function PollUntilAnswered(ByVal requestId As Integer) As String
        For i As Integer = 1 To 300
            Dim answer As String = Poll(requestId)
            ' textEmpty is the service's answer while the request has no status yet.
            If answer <> CustomConstants.textEmpty Then Return answer
            Threading.Thread.Sleep(100)
        Next
        Return CustomConstants.textEmpty
    End Function

    Private Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Written with its schema so the reader gets the typed columns back. There are two rows for
    ''' employee 1001, so an upload should report and store two clockings.
    ''' </summary>
    Private Shared Sub WriteTerminalClockings()
        Dim clockings As New DataTable("Clockings")
        clockings.Columns.Add("EmployeeId", GetType(Integer))
        clockings.Columns.Add("sDate", GetType(String))
        clockings.Columns.Add("TimeClocked", GetType(Decimal))
        clockings.Columns.Add("ClockingCode", GetType(Integer))
        clockings.Columns.Add("Type", GetType(Integer))
        clockings.Rows.Add(1001, "2026-12-14", 7.5D, 1, 1)
        clockings.Rows.Add(1001, "2026-12-14", 15.75D, 2, 2)
        clockings.WriteXml(IO.Path.Combine(TerminalFolder, "clockings.xml"), XmlWriteMode.WriteSchema)
    End Sub

    <Fact>
    Public Sub ClockingsUploadLandsInInnAndTheClientPollsItsConfirmation()
        WriteTerminalClockings()
        ' Request and report id 501 is what Poll asks about below; 77 is the user id that later
        ' appears as BRUKER_ID in INN.
        Dim header As DataTable = CommonProcedures.CreateCMSclientDataTable(MessageType.Data_Request, 501, 501, CMSRequestType.rqSendClocking, ClientApplication.SystemX, ConnStr, 77)
        Assert.True(New Sender().SendMessage(Request(header), CMS, MessageType.msgPOKclient))

        ' The last field, 2, equals the two rows WriteTerminalClockings wrote; the IP is that of
        ' terminal 41.
        Assert.Equal(Integer.MaxValue & "|127.0.0.1|" & CInt(ReplyToBRARALIX.terminalClockingsReceived) & "|2", PollUntilAnswered(501))
        ' KLOKKE_ID 41 is the terminal inserted by StartService, and NUMMER holds the EmployeeId
        ' from the terminal's file.
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM INN WHERE BRUKER_ID = @p0 AND KLOKKE_ID = @p1 AND NUMMER = @p2", 77, 41, 1001)))
        ' After one answered poll the same id gives the empty text again, so a status is handed
        ' out only once.
        Assert.Equal(CustomConstants.textEmpty, Poll(501))
    End Sub

    <Fact>
    Public Sub SendTablesPushesTheTableToEachTerminalAndReportsTheSilentOne()
        Dim header As DataTable = CommonProcedures.CreateCMSclientDataTable(MessageType.All_Data_Request, 502, 502, CMSRequestType.undefined, ClientApplication.BRARALIX, ConnStr, 77)
        ' The connection string in the header is replaced by its OLE DB form, with the provider
        ' prefix, for this request.
        header.Rows(0)("connectionStr") = "Provider=SQLOLEDB.1;" & ConnStr
        ' The 6 rows asserted at the end are whatever DEPARTMENTS holds with DEP_TYPE 'D'.
        Dim query As New QueryToTable With {.TableName = TableNames.Departments, .TableCaption = "Departments", .Query = "SELECT DEP_ID, NAME FROM DEPARTMENTS WHERE DEP_TYPE = 'D'"}
        ' This query can never return rows; the expected report shows "No data" for it on both
        ' terminals.
        Dim none As New QueryToTable With {.TableName = TableNames.CONTR_ORG_DATA, .TableCaption = "None", .Query = "SELECT DEP_ID, NAME FROM DEPARTMENTS WHERE 1 = 0"}
        ' The query list becomes the extra table placed after the terminal list.
        Assert.True(New Sender().SendMessage(Request(header, CommonProcedures.QueryListToDataTable({query, none})), CMS, MessageType.msgPOKclient))

        ' One line per terminal and table, as the CMS client's report grid reads it.
        Assert.Equal("127.0.0.1:22411|Entrance|Departments~OK~0" & vbCrLf & "127.0.0.1:22412|Canteen|Departments~NO~1" & vbCrLf &
                     "127.0.0.1:22411|Entrance|CONTR_ORG_DATA~No data~No such data in data base" & vbCrLf &
                     "127.0.0.1:22412|Canteen|CONTR_ORG_DATA~No data~No such data in data base", PollUntilAnswered(502))
        ' Only the answering terminal on 22411 writes this file.
        Dim received As New DataTable
        received.ReadXml(IO.Path.Combine(TerminalFolder, "Departments.xml"))
        Assert.Equal(6, received.Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteClockingsRequestReachesTheTerminal()
        WriteTerminalClockings()
        ' Deleting needs the clockings file in place first, which WriteTerminalClockings provides;
        ' request id 503 is not polled.
        Dim header As DataTable = CommonProcedures.CreateCMSclientDataTable(MessageType.Data_Request, 503, 503, CMSRequestType.rqDeleteClocking, ClientApplication.SystemX, ConnStr, 77)
        Assert.True(New Sender().SendMessage(Request(header), CMS, MessageType.msgPOKclient))
        ' Waits at most 100 × 100 ms and stops as soon as the terminal program has removed the
        ' file; the assert below fails if it is still there.
        For i As Integer = 1 To 100
            If Not IO.File.Exists(IO.Path.Combine(TerminalFolder, "clockings.xml")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.False(IO.File.Exists(IO.Path.Combine(TerminalFolder, "clockings.xml")))
    End Sub

    <Fact>
    Public Sub FrameWithAWrongHashIsNotAnsweredOK()
        Assert.True(Started)
        Using client As New Sockets.TcpClient
            client.Connect(CMS)
            ' The frame is written byte by byte rather than through Sender, so the test controls
            ' every byte, including the hash the service checks.
            Dim frame As Byte() = New Byte() {&H74, 0, 0, 0, 2}.Concat(Text.Encoding.ASCII.GetBytes(New String("0"c, 32) & "<a")).ToArray()
            client.GetStream().Write(frame, 0, frame.Length)
            ' Only one Read of up to 16 bytes is compared, so the whole corrupted-package text
            ' must arrive in that read.
            Dim answer(15) As Byte
            Assert.Equal(CustomConstants.corruptedPackageDeleted, Text.Encoding.ASCII.GetString(answer, 0, client.GetStream().Read(answer, 0, answer.Length)))
        End Using
    End Sub
End Class
