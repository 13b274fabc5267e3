Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports JALLEVIO.CRegWeb.Remoting.Common
Imports JALLEVIO.CRegWeb.Remoting.SyncClient
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.BRARALIX.TerminalFacade

''' <summary>
''' Own database (loaded from db/, reached through the SQL Server stand-in) with one web clock whose
''' ADDRESS points at the CRegWeb stand-in, started here on 127.0.0.1 with an empty data folder.
''' </summary>
Public Class WebClockFixture : Implements IDisposable
    ''' <summary>
    ''' Shared, so the fixture's inserts and every test in the class use one database.
    ''' </summary>
    Public Shared ReadOnly Db As New TestDb("jallevio_syncclient")
    Public Shared ReadOnly ConnStr As String = Db.ConnStr
    Public Const WebClockId As Integer = 501
    ''' <summary>
    ''' The id and licence must match the TERMINALS row inserted below, and the licence also names
    ''' the server's data subfolder.
    ''' </summary>
    Public Const Licence As String = "LIC-501"
    ''' <summary>
    ''' A new temporary folder for each fixture, so the server starts with no files from earlier
    ''' runs.
    ''' </summary>
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "cregweb_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    Public Sub New()
        ' The sync client connects to this row's ADDRESS, so its port must match the port the
        ' server process is started on.
        Exec("INSERT INTO TERMINALS (ID, NAME, ADDRESS, TYPE, WEB_LICENSE_KEY) VALUES (501, 'Web front', 'http://127.0.0.1:18481/WebClock.rem', 4, 'LIC-501')")
        Exec("INSERT INTO TERMINAL_DEPS (TERMINAL_ID, DEP_ID) VALUES (501, 11)")
        ' The contact that the update test expects to find in ContactDetails.
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, VALUE) VALUES (1001, '+4790000001')")
        Exec("INSERT INTO AGREEMENTS (ID, EMPLOYEE_ID, NAME, START_DATE, IS_EMPLOYMENT_DATE) VALUES (1, 1001, 'Every day', '2024-01-01', 0)")
        ' All seven weekdays of week 1 get the same shift text, 08 to 16 with a 30-minute break,
        ' which the schedule test expects for each day of the current week.
        Exec("INSERT INTO AGREEMENT_DETAILS (AGREEMENT_ID, WEEK_NR, DEP_ID, MONDAY, TUESDAY, WEDNESDAY, THURSDAY, FRIDAY, SATURDAY, SUNDAY) VALUES (1, 1, 11, " &
             String.Join(", ", Enumerable.Repeat("'0800-1600:030'", 7)) & ")")
        ' Only the message for receiver 501 should reach this clock; the one for 502 tests the
        ' filtering.
        Exec("INSERT INTO Msgs (MsgText, StartDate, EndDate, Type, Receiver) VALUES ('Staff meeting', NOW(), NOW(), 102, 501), ('Other clock', NOW(), NOW(), 102, 502)")
        ' The server keeps its tables in a folder named after the licence, and this folder is
        ' created before the server starts.
        Directory.CreateDirectory(Path.Combine(DataFolder, Licence))
        Dim exe As String = Path.Combine(TestDb.Bin, "CRegWebStandIn.exe")
        ' Runs the server under mono, passing its port and data folder as arguments.
        Server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 18481 """ & DataFolder & """") With {.UseShellExecute = False})
        ' Tries to connect up to 100 times, 100 ms apart (about ten seconds), and stops at the
        ' first connection the port accepts.
        For i As Integer = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", 18481)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Sub Exec(ByVal sql As String)
        Db.Exec(sql)
    End Sub

    ''' <summary>The web clocks and the server's address as 019 joins them for 007.</summary>
    Public Function WebClocks() As CustomDataTypes.TerminalWeb()
        ' Builds the web clock records from the database for the single clock id.
        Return JALLEVIO.CYLEBEX.Procedures.SysXcommon.CreateWebClockArray(ConnStr, New Integer() {WebClockId}).ToArray()
    End Function

    Public Function RemoteUri() As String
        ' Reads the ADDRESS column of this clock's row from the terminal list.
        Return CStr(New TerminalInterface(ConnStr).GetTerminals().Select("ID = " & WebClockId)(0)("ADDRESS"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the server only if it is still running, then deletes its data folder and
        ' everything in it.
        If Not Server.HasExited Then Server.Kill()
        Directory.Delete(DataFolder, True)
    End Sub
End Class

''' <summary>
''' Runs the sync client against the fixture's server and records the events it raises for the
''' asserts.
''' </summary>
Public Class SyncClientTests : Implements IClassFixture(Of WebClockFixture)
    Private ReadOnly Fx As WebClockFixture
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so these lists start empty every
    ''' time.
    ''' </summary>
    Private ReadOnly ClockStatuses As New List(Of Object())
    Private ReadOnly Failures As New List(Of String)

    Public Sub New(ByVal fixture As WebClockFixture)
        Fx = fixture
        ' The Norwegian culture decides how short dates and decimals are formatted, and the
        ' expected texts below rely on it, such as the comma in 11,75.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("nb-NO")
        Threading.Thread.CurrentThread.CurrentUICulture = Threading.Thread.CurrentThread.CurrentCulture
    End Sub

    Private Function NewClient() As clsSyncClient
        Dim client As New clsSyncClient()
        ' Stores each status event's argument array as it is: clock name, result, then a count or
        ' a message.
        AddHandler client.GridClockTerminalStatusChanged, Sub(args) ClockStatuses.Add(args)
        AddHandler client.SessionFailed, Sub(reason) Failures.Add(reason)
        Return client
    End Function

    Private Function ClockingParams(ByVal uri As String) As clsRemoteClockingParams
        Return New clsRemoteClockingParams With {.RemoteURI = uri, .ConnectionString = WebClockFixture.ConnStr, .WebClocks = Fx.WebClocks()}
    End Function

    Private Function HeldClockings() As DataTable
        Dim held As New DataTable
        ' The server's own copy of the licence's clockings, read back after the sync.
        held.ReadXml(Path.Combine(Fx.DataFolder, WebClockFixture.Licence, "Clockings.xml"))
        Return held
    End Function

    Private Shared Function NewestLog() As String()
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CRegWeb")
        ' Picks the most recently written session log in the user's application data folder.
        Dim newest As String = Directory.GetFiles(folder, "Sync_*.log").OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last()
        Return File.ReadAllLines(newest)
    End Function

    <Fact>
    Public Sub ClockingsOfTheWebClockBecomeRegistrationsAndAreMarkedSynchronized()
        Dim clockings As New Data.Clockings
        Dim today As String = Date.Today.ToString("d")
        ' Row 1 has True in the sixth column and is expected to be skipped, so only rows 2 and 3
        ' become registrations, at 8.5 and 16 hours, giving the count of 2 below.
        clockings.Rows.Add(1, 1001, 11, 0, today, True, 7D, False, Data.ClockingCodes.ClockIn)
        clockings.Rows.Add(2, 1001, 11, 0, today, False, 8.5D, False, Data.ClockingCodes.ClockIn)
        clockings.Rows.Add(3, 1001, 11, 0, today, False, 16D, False, Data.ClockingCodes.ClockOut)
        ' Written with its schema so the typed columns can be read back from the file.
        clockings.WriteXml(Path.Combine(Fx.DataFolder, WebClockFixture.Licence, "Clockings.xml"), XmlWriteMode.WriteSchema)

        Using client As clsSyncClient = NewClient()
            client.RequestClockingsSysX(ClockingParams(Fx.RemoteUri()))
        End Using

        ' Exactly one status event is expected: the clock name, Success and 2 registrations.
        Assert.Equal(New Object() {"Web front", ClockRequestResult.Success, 2}, ClockStatuses.Single())
        Using cn As New SqlConnection(WebClockFixture.ConnStr)
            Dim times As New DataTable
            Call New SqlDataAdapter("SELECT TIME FROM REGISTRATIONS WHERE EMPLOYEE_ID = 1001 AND DEP_ID = 11 ORDER BY TIME", cn).Fill(times)
            ' Decimal hours map onto today, so 8.5 becomes 08:30.
            Assert.Equal({Date.Today.AddHours(8.5), Date.Today.AddHours(16)}, times.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))).ToArray())
        End Using
        ' Every clocking the server holds is now marked as synchronized.
        Assert.True(HeldClockings().Rows.Cast(Of DataRow).All(Function(r) CBool(r("IsSynchronized"))))
    End Sub

    <Fact>
    Public Sub AnUnreachableServerFailsTheClockAndIsWrittenToTheSessionLog()
        Using client As clsSyncClient = NewClient()
            ' Nothing listens on port 18482, so the request fails.
            client.RequestClockingsSysX(ClockingParams("http://127.0.0.1:18482/WebClock.rem"))
        End Using

        Dim status As Object() = ClockStatuses.Single()
        Assert.Equal(ClockRequestResult.Failed, status(1))
        Assert.StartsWith("Client exception: ", CStr(status(2)))
        Dim log As String() = NewestLog()
        Assert.Contains("Session started.", log.First())
        ' The second log line holds the tab-separated ClientException entry, between the session
        ' start and finish lines.
        Assert.Contains(vbTab & "ClientException" & vbTab, log(1))
        Assert.Contains("Session finished.", log.Last())
    End Sub

    ''' <summary>The rows the server stored for the web clock's licence, as "key value[-value]" texts.</summary>
    Private Function Stored(ByVal table As String, ByVal key As String, ByVal ParamArray values As String()) As String()
        Dim dt As New DataTable
        dt.ReadXml(Path.Combine(Fx.DataFolder, WebClockFixture.Licence, table & ".xml"))
        ' Joins the key and the chosen columns, so key 11 with Name Assembly gives '11 Assembly'.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(key).ToString() & " " & String.Join("-", values.Select(Function(v) r(v)))).ToArray()
    End Function

    <Fact>
    Public Sub TablesOfTheWebClockDepartmentsAreStoredOnTheServer()
        Dim sent As New List(Of Object())
        Using client As clsSyncClient = NewClient()
            ' One send status per table, with the table name at index 1 and the result at index 2.
            AddHandler client.GridSendTerminalStatusChanged, Sub(args) sent.Add(args)
            client.RunTerminalUpdateSysX(New clsRemoteUpdateParams With {.RemoteURI = Fx.RemoteUri(), .ConnectionString = WebClockFixture.ConnStr,
                .WebClocks = Fx.WebClocks(), .WeekCount = 1, .TimeBankFrom = Date.Today.AddDays(-7), .TimeBankTo = Date.Today,
                .Tables = {CustomDataTypes.TableNames.Departments, CustomDataTypes.TableNames.Employees, CustomDataTypes.TableNames.Messages,
                           CustomDataTypes.TableNames.Schedules, CustomDataTypes.TableNames.TimeBanks}})
        End Using
        Assert.Empty(Failures)
        ' Five tables are requested but seven statuses are expected, with ContactDetails after
        ' Employees and PlannedBreaks after Schedules.
        Assert.Equal({"Departments", "Employees", "ContactDetails", "Messages", "Schedules", "PlannedBreaks", "TimeBanks"}, sent.Select(Function(a) a(1).ToString()).ToArray())
        Assert.All(sent, Sub(a) Assert.Equal(UpdateResult.Success, a(2)))
        Assert.Equal({"11 Assembly"}, Stored("Departments", "Id", "Name"))
        Assert.Equal({"1001 Kari"}, Stored("Employees", "Id", "FirstName"))
        Assert.Equal({"1001 +4790000001"}, Stored("ContactDetails", "EMPLOYEE_ID", "VALUE"))
        Assert.Equal({"501 Staff meeting"}, Stored("Messages", "ReceiverID", "Text"))
        ' This week of the agreement, 08-16 with a 30 minute break every day, the break placed mid-shift;
        ' the time bank: eight agreed days of 7.5 hours and no registrations.
        Dim week As IEnumerable(Of Date) = Enumerable.Range(0, 7).Select(Function(d) Date.Today.AddDays(d - (Date.Today.DayOfWeek + 6) Mod 7))
        Assert.Equal(week.Select(Function(d) d.ToString("yyyy-MM-dd") & " 8-16").ToArray(), Stored("Schedules", "Date", "From", "To"))
        ' The break is centred on the shift's midpoint of 12, so 12 minus and plus 0.25 hours
        ' gives 11,75 to 12,25 with the Norwegian comma.
        Assert.Equal(week.Select(Function(d) d.ToString() & " 11,75-12,25").ToArray(), Stored("ScheduledBreaks", "DateFrom", "TimeFrom", "TimeTo"))
        ' Eight agreed days of 7.5 hours with no registrations give a balance of minus 60.
        Assert.Equal({"1001 -60"}, Stored("TimeBanks", "EmployeeId", "Ammount"))
    End Sub
End Class
