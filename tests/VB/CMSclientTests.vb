Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Xunit
Imports JALLEVIO.CYLEBEX.CMSclient
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes

''' <summary>
''' The CMS client (019) started as 022's CMS class starts it, against the CMS service (017's start) on
''' its own database jallevio_cms019 and port 22380, and the terminal stand-in at KLOKKER 41 (22421) and 42 (22422),
''' both on 127.0.0.1 (INN files both under the terminal of that address, 41); for the SysX calls also the
''' same terminals in TERMINALS (41 with departments 11 and 12, 42 with none: all) and web clocks 4901 and
''' 4902 at the CRegWeb stand-in (port 22480). Run, as the program is, under a named culture (LANG=nb_NO.UTF-8).
''' </summary>
Public Class CMSclientTests
    ''' <summary>
    ''' The tests share this one database and nothing here deletes the rows a test adds, so rows
    ''' inserted by one test stay visible to the tests that run after it.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio_cms019")
    Friend Shared ReadOnly ConnStr As String = Db.ConnStr
    ''' <summary>
    ''' The value ends in a slash because the tests append log paths such as "cmslog\CmsUpdate.log"
    ''' directly to it.
    ''' </summary>
    Private Shared ReadOnly UserPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms019") & "/"
    Friend Shared ReadOnly TerminalFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms019_terminal")
    Friend Shared ReadOnly WebFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms019_cregweb")
    Friend Const RemoteUri As String = "http://127.0.0.1:22480/WebClock.rem"
    ''' <summary>
    ''' Shared initializers run in the order written, so Db, ConnStr and the folders are set before
    ''' StartService runs. Reading Started runs this setup once per process, and CMSclientSysXTests
    ''' reads it too. An exception here makes the type fail to initialize, so every test that
    ''' touches it fails.
    ''' </summary>
    Friend Shared ReadOnly Started As Boolean = StartService()

    Private Shared Function StartService() As Boolean
        Exec("UPDATE KLOKKER SET COM_PARAMETERE = REPLACE(REPLACE(COM_PARAMETERE, @p0, @p1), @p2, @p3)", ":124", ":2242", ":1237", ":22380")
        ' Gives the local address a TERMINALER row with ID 41, whose name the report rows show as
        ' "Entrance".
        Exec("INSERT INTO TERMINALER (ID, Navn, IP_Adresse) VALUES (@p0, @p1, @p2)", 41, "Entrance", "127.0.0.1")
        Dim config As String = IO.Path.Combine(IO.Path.GetTempPath(), "cms019_configs.xml")
        ' The service reads its connection string and listener port from this file; its sending
        ' retry count and pause are both set to 1.
        IO.File.WriteAllText(config, "<configs><settings><SqlConnectionStr>" & ConnStr & "</SqlConnectionStr><ListenerPort>22380</ListenerPort>" &
                             "<rqMaxSendingRetryCount>1</rqMaxSendingRetryCount><rqPauseBetweenSending>1</rqPauseBetweenSending></settings></configs>")
        ' The service runs inside the test process and reads the file just written.
        JALLEVIO.CYLEBEX.CMSservice.Program.Start(config)
        ' Clears both terminals' folders (the second is named by appending "42"), so files such as
        ' Employees.xml or clockings.xml left from an earlier run cannot satisfy an assertion.
        For Each folder As String In {TerminalFolder, TerminalFolder & "42"}
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        Next
        ' The same port rewrite, for TERMINALS, which the SysX calls read instead of KLOKKER.
        Exec("UPDATE TERMINALS SET ADDRESS = REPLACE(ADDRESS, @p0, @p1)", ":124", ":2242")
        Exec("INSERT INTO TERMINALS (ID, NAME, ADDRESS, TYPE, WEB_LICENSE_KEY) VALUES (4901, 'Web A', '', 4, 'LIC-4901'), (4902, 'Web B', '', 4, 'LIC-4902')")
        Exec("INSERT INTO TERMINAL_DEPS (TERMINAL_ID, DEP_ID) VALUES (41, 11), (41, 12), (4901, 11), (4902, 11), (4902, 12)")
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, VALUE) VALUES (1001, '+4790000001')")
        If IO.Directory.Exists(WebFolder) Then IO.Directory.Delete(WebFolder, True)
        IO.Directory.CreateDirectory(WebFolder)
        ' The arguments are the port and the folder; the paths are quoted so a folder name with
        ' spaces stays one argument.
        Dim webStart As New ProcessStartInfo("mono", """" & IO.Path.Combine(TestDb.Bin, "CRegWebStandIn.exe") & """ 22480 """ & WebFolder & """") With {.UseShellExecute = False}
        webStart.EnvironmentVariables("LANG") = "nb_NO.UTF-8"
        Dim web As Process = Process.Start(webStart)
        ' Kills the child process when the runner exits, since nothing else here ends it.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() web.Kill()
        ' Each terminal listens on the port that the rewritten COM_PARAMETERE points at, and keeps
        ' what it receives, and the clockings it hands over, in its own folder.
        JALLEVIO.Stubs.Terminal.Program.Start(TerminalFolder, 22421)
        JALLEVIO.Stubs.Terminal.Program.Start(TerminalFolder & "42", 22422)
        ' Removed so the logs the tests read hold only this run's lines.
        If IO.Directory.Exists(UserPath) Then IO.Directory.Delete(UserPath, True)
        ' The client reads "XML files\..." from the host's working directory.
        IO.Directory.SetCurrentDirectory(IO.Path.Combine(TestDb.Root, "019_JALLEVIOCYLEBEXCMSclient"))
        Return True
    End Function

    Friend Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Searches nested containers too. Indexing the result throws when no control has that name,
    ''' and CType fails when the control is of another type.
    ''' </summary>
    Friend Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Pumps messages until done() holds or the seconds are up.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal done As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        While Not done() AndAlso Now < until
            ' DoEvents lets this thread's forms, timers and posted invokes run while the test
            ' waits on that same thread.
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        ' Checks once more, so a condition that became true during the last sleep still counts.
        Return done()
    End Function

    Private Shared Function OpenForm(Of T As Form)() As T
        ' Returns Nothing when no window of that type is open; the timer handlers use this to tell
        ' which stage they are in.
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    <Fact>
    Public Sub SendDataTakesTheTickedTablesOfTheDepartmentsToTheTerminalAndListsThemPerTerminal()
        Assert.True(Started)
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME) VALUES (@p0, @p1, @p2, @p3)", 1002, 12, "Berg", "Ola")
        Dim rows As New List(Of String)
        Dim sent As Boolean = False
        Dim deadline As Date = Now.AddSeconds(90)
        ' A Windows Forms timer ticks on the UI thread, so its handler runs inside the message
        ' loops of the modal windows that frmShow opens, and can drive them.
        Dim driver As New Timer With {.Interval = 500}
        AddHandler driver.Tick, Sub()
                                    Dim dlg As frmSendData = OpenForm(Of frmSendData)()
                                    Dim main As frmUpdateCMS = OpenForm(Of frmUpdateCMS)()
                                    ' The send window is checked first, because the main window
                                    ' stays open beneath it.
                                    If dlg IsNot Nothing Then
                                        Dim grid As DataGridView = Find(Of DataGridView)(dlg, "grdReport")
                                        ' Count > 0 is needed because All returns True on an empty
                                        ' grid. The deadline keeps a report that never leaves
                                        ' "Waiting" from hanging the test.
                                        If (grid.Rows.Count > 0 AndAlso grid.Rows.Cast(Of DataGridViewRow).All(Function(r) CStr(r.Cells("Status").Value) <> "Waiting")) OrElse Now > deadline Then
                                            For Each r As DataGridViewRow In grid.Rows
                                                rows.Add(r.Cells("TerminalName").Value & "|" & r.Cells("IP").Value & "|" & r.Cells("Table").Value & "|" & r.Cells("Status").Value & "|" & r.Cells("Comments").Value)
                                            Next
                                            dlg.Close()
                                        End If
                                    ElseIf main IsNot Nothing AndAlso Not sent Then
                                        sent = True
                                        ' The click is posted rather than made here, so the tick
                                        ' handler returns before the send window opens and the
                                        ' timer keeps ticking inside that window's loop.
                                        main.BeginInvoke(New Action(AddressOf Find(Of Button)(main, "btnSend").PerformClick))
                                    ElseIf main IsNot Nothing AndAlso (rows.Count > 0 OrElse Now > deadline) Then ' the send window has come and gone
                                        driver.Stop()
                                        main.Close()
                                    End If
                                End Sub
        Dim updater As New StartCMSUpdate(UserPath)
        updater.ShowPrg()
        StartCMSUpdate.SetSelectedLanguage()
        updater.SetPrgText()
        ' An empty string means success; the arguments pick department 11, terminal 41 and user
        ' 78.
        Assert.Equal("", updater.GetParameters(ConnStr, "11", "41", 78))
        driver.Start()
        ' Blocks while the window is open; every check of the window happens in the timer handler
        ' above.
        Assert.Equal("", updater.frmShow())
        updater.ReleaseLog()

        ' One row per table for terminal 41, Employees before Departments, each with an empty
        ' comment.
        Assert.Equal({"Entrance|127.0.0.1:22421|Employees|Sent|", "Entrance|127.0.0.1:22421|Departments|Sent|"}, rows)
        ' Department 11's employees only, as the query list's department clause gives them.
        Dim received As New DataTable
        ' Employees.xml is the table that terminal 41 wrote to its folder after receiving it.
        received.ReadXml(IO.Path.Combine(TerminalFolder, "Employees.xml"))
        Assert.Equal({1001}, received.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("EMPLOYEE_ID"))))
    End Sub

    <Fact>
    Public Sub CloseReleasesTheUpdateLogWhileTheWindowIsOpen()
        Assert.True(Started)
        Dim updater As New StartCMSUpdate(UserPath)
        updater.ShowPrg()
        StartCMSUpdate.SetSelectedLanguage()
        updater.SetPrgText()
        ' Empty department and terminal strings are accepted and still return an empty string.
        Assert.Equal("", updater.GetParameters(ConnStr, "", "", 78))
        Dim driver As New Timer With {.Interval = 500}
        AddHandler driver.Tick, Sub()
                                    Dim main As frmUpdateCMS = OpenForm(Of frmUpdateCMS)()
                                    If main Is Nothing Then Return
                                    driver.Stop()
                                    updater.frmClose()
                                    Trace.WriteLine("after close")
                                    ' Closing the window lets frmShow below return.
                                    main.Close()
                                End Sub
        driver.Start()
        updater.frmShow()
        ' Read only after frmShow returns, so the file holds everything written while the window
        ' was open.
        Dim log As String = IO.File.ReadAllText(UserPath & "cmslog\CmsUpdate.log")
        Assert.Contains("CMS Update started", log)
        Assert.DoesNotContain("after close", log)
    End Sub

    ''' <summary>The clockings a terminal stand-in holds (EmployeeId, sDate, TimeClocked, ClockingCode, Type).</summary>
    Friend Shared Sub WriteClockings(ByVal folder As String, ByVal ParamArray rows As Object()())
        Dim clockings As New DataTable("Clockings")
        clockings.Columns.Add("EmployeeId", GetType(Integer))
        clockings.Columns.Add("sDate", GetType(String))
        clockings.Columns.Add("TimeClocked", GetType(Decimal))
        clockings.Columns.Add("ClockingCode", GetType(Integer))
        clockings.Columns.Add("Type", GetType(Integer))
        For Each row As Object() In rows
            clockings.Rows.Add(row)
        Next
        ' WriteSchema keeps the column types, so TimeClocked reads back as a decimal rather than
        ' as text.
        clockings.WriteXml(IO.Path.Combine(folder, "clockings.xml"), XmlWriteMode.WriteSchema)
    End Sub

    <Fact>
    Public Sub CollectClockingsShowsTheCountPerTerminalAndStoresThem()
        Assert.True(Started)
        ' Three clockings for the first terminal and two for the second.
        WriteClockings(TerminalFolder, {1001, "2026-12-14", 7.5D, 1, 1}, {1001, "2026-12-14", 15.75D, 2, 2}, {1001, "2026-12-15", 7.25D, 1, 1})
        WriteClockings(TerminalFolder & "42", {1001, "2026-12-14", 7.5D, 1, 1}, {1001, "2026-12-14", 15.75D, 2, 2})

        StartCMSUpdate.SetSelectedLanguage(UserPath, True)
        Using gt As New frmSendData(ConnStr, "41,42", 78, UserPath)
            gt.Show()
            Dim grid As DataGridView = Find(Of DataGridView)(gt, "grdReport")
            Dim progress As Label = Find(Of Label)(gt, "lblProgressCreg")
            ' Both confirmations come back in one status poll; the rows are told apart by host only.
            Assert.True(WaitFor(Function() progress.Text = "Terminals: 2, received: 2", 60))
            ' The rows follow the order in which the terminals were given, 41 and then 42.
            Assert.Equal({"Entrance", "Canteen"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("TerminalName").Value)))
            gt.Close()
            gt.CloseLogFile()
        End Using
        ' 3 + 2 = 5 rows, all under KLOKKE_ID 41, because both terminals share one address.
        Assert.Equal(5, CInt(Exec("SELECT COUNT(*) FROM INN WHERE BRUKER_ID = @p0 AND KLOKKE_ID = @p1", 78, 41)))
        Assert.Contains("has asked for clockings", IO.File.ReadAllText(UserPath & "cmslog\CollectClockings.log"))
    End Sub
End Class

''' <summary>
''' SysX's calls of 019's frmSendData (its constructors), on CMSclientTests' service, terminals and web clocks, in a
''' runner process of their own (.ci/run), so that the web threads they start meet no other window.
''' </summary>
Public Class CMSclientSysXTests
    ''' <summary>The key column of the rows of the table a stand-in keeps in the folder.</summary>
    Private Shared Function Ids(ByVal folder As String, ByVal table As String, Optional ByVal key As String = "Id") As String()
        ' Reads the XML that the target wrote for that table and returns its key column as text;
        ' when no key is given it reads the Id column.
        Dim dt As New DataTable
        dt.ReadXml(IO.Path.Combine(folder, table & ".xml"))
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(key).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub SysXSendTakesTheNamedTablesToEveryTerminalAndWebClock()
        Assert.True(CMSclientTests.Started)
        CMSclientTests.Exec("INSERT INTO Msgs (MsgText, Type) VALUES (@p0, @p1)", "Welcome", 100)
        Dim terminalRows As String() = Nothing
        ' The two integer lists are terminals 41 and 42 and web clocks 4901 and 4902.
        Using f As New frmSendData("127.0.0.1:22380", CMSclientTests.RemoteUri, CMSclientTests.ConnStr, {TableNames.Departments, TableNames.Employees,
                                   TableNames.Messages, TableNames.Schedules, TableNames.TimeBanks}, {41, 42}, {4901, 4902}, 1, 60, 1, Date.Today, Date.Today)
            f.Show()
            Dim grid As DataGridView = CMSclientTests.Find(Of DataGridView)(f, "grdReport")
            Dim notice As Label = CMSclientTests.Find(Of Label)(f, "lblWaitNotification")
            ' The window ends on the terminals' reports, long before its timeout, once the web clocks' rows are done too.
            Assert.True(CMSclientTests.WaitFor(Function() notice.Text = "All reports were received from the CMS." AndAlso
                                    grid.Rows.Cast(Of DataGridViewRow).All(Function(r) CStr(r.Cells("Status").Value) <> "Waiting"), 60))
            ' Rows whose IP is the web address belong to the web clocks, so this keeps only the
            ' terminals' rows.
            terminalRows = grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) CStr(r.Cells("IP").Value) <> CMSclientTests.RemoteUri).
                                    Select(Function(r) CStr(r.Cells("TerminalName").Value & "|" & r.Cells("Table").Value & "|" & r.Cells("Status").Value)).ToArray()
            f.Close()
        End Using
        For Each terminal As String In {"Entrance", "Canteen"}
            ' Each terminal gets five rows, in this table order; the terminal's name is cut off
            ' the front of each row.
            Assert.Equal({"Departments|Sent", "Employees|Sent", "Messages|Sent", "Schedules|No data", "Time banks|Sent"},
                         terminalRows.Where(Function(r) r.StartsWith(terminal & "|")).Select(Function(r) r.Substring(terminal.Length + 1)).ToArray())
        Next
        Assert.Equal({"11", "12"}, Ids(CMSclientTests.TerminalFolder, "Departments"))
        ' Terminal 42 has no TERMINAL_DEPS rows and receives all departments, department 20 among
        ' them.
        Assert.Contains("20", Ids(CMSclientTests.TerminalFolder & "42", "Departments"))
        Assert.Equal({"11"}, Ids(IO.Path.Combine(CMSclientTests.WebFolder, "LIC-4901"), "Departments"))
        Assert.Equal({"11", "12"}, Ids(IO.Path.Combine(CMSclientTests.WebFolder, "LIC-4902"), "Departments"))
        For Each folder As String In {CMSclientTests.TerminalFolder, CMSclientTests.TerminalFolder & "42", IO.Path.Combine(CMSclientTests.WebFolder, "LIC-4901"), IO.Path.Combine(CMSclientTests.WebFolder, "LIC-4902")}
            Assert.Equal({"1001"}, Ids(folder, "Employees"))
            Assert.Equal({"1001"}, Ids(folder, "ContactDetails", "EMPLOYEE_ID"))
        Next

        ' A terminal no longer in the database leaves the creg part with nothing to send; the web clock is still served.
        Using f As New frmSendData("127.0.0.1:22380", CMSclientTests.RemoteUri, CMSclientTests.ConnStr, {TableNames.Departments}, {99}, {4901}, 1, 60, 1, Date.Today, Date.Today)
            f.Show()
            Dim close As Button = CMSclientTests.Find(Of Button)(f, "btnCancel")
            ' The button's text turns to "Close" once the window has finished, even when there is
            ' no terminal to send to.
            Assert.True(CMSclientTests.WaitFor(Function() close.Text = "Close", 30))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SysXCollectStoresTheClockingsOfEveryTerminalAndWebClockOnce()
        Assert.True(CMSclientTests.Started)
        CMSclientTests.WriteClockings(CMSclientTests.TerminalFolder, {1001, "2026-11-16", 7.5D, 1, 1})
        CMSclientTests.WriteClockings(CMSclientTests.TerminalFolder & "42", {1001, "2026-11-16", 7.5D, 1, 1})
        For Each clock As Integer In {4901, 4902}
            Dim web As New JALLEVIO.BRARALIX.TerminalFacade.Data.Clockings
            web.Rows.Add(1, 1001, 11, 0, New Date(2026, 11, 16 + clock - 4901).ToString("d"), False, 8.5D, False, JALLEVIO.BRARALIX.TerminalFacade.Data.ClockingCodes.ClockIn)
            IO.Directory.CreateDirectory(IO.Path.Combine(CMSclientTests.WebFolder, "LIC-" & clock))
            web.WriteXml(IO.Path.Combine(CMSclientTests.WebFolder, "LIC-" & clock, "Clockings.xml"), XmlWriteMode.WriteSchema)
        Next

        Using f As New frmSendData("127.0.0.1:22380", CMSclientTests.RemoteUri, CMSclientTests.ConnStr, {41, 42}, {4901, 4902}, 1, 79, 60, 1)
            f.Show()
            Dim grid As DataGridView = CMSclientTests.Find(Of DataGridView)(f, "grdReport")
            Dim progress As Label = CMSclientTests.Find(Of Label)(f, "lblProgressCreg")
            Assert.True(CMSclientTests.WaitFor(Function() progress.Text = "Terminals: 2, received: 2" AndAlso
                                    grid.Rows.Cast(Of DataGridViewRow).Count(Function(r) CStr(r.Cells("Status").Value) = "1 clockings") >= 2, 60))
            f.Close()
        End Using
        ' The count is two, not four: the web clocks' clockings go to REGISTRATIONS, which the
        ' next line checks.
        Assert.Equal(2, CInt(CMSclientTests.Exec("SELECT COUNT(*) FROM INN WHERE BRUKER_ID = @p0", 79)))
        Assert.Equal(2, CInt(CMSclientTests.Exec("SELECT COUNT(*) FROM REGISTRATIONS WHERE EMPLOYEE_ID = 1001 AND TIME IN (@p0, @p1)", New Date(2026, 11, 16, 8, 30, 0), New Date(2026, 11, 17, 8, 30, 0))))
    End Sub
End Class
