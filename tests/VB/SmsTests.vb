Imports Xunit
Imports EVTEDOR.SMScom.Common
Imports EVTEDOR.SMScom.BRARALIX.DBActions

''' <summary>
''' Checks the shared SMS helpers without a database: part counting, log-text truncation, and the
''' watch interval's date and time formatting.
''' </summary>
Public Class SmsCommonTests
    <Fact>
    Public Sub CountsPartsAt160PlainAnd70UnicodeCharacters()
        ' 160 plain characters fit one part and 161 need two; because 306 still fits two parts
        ' while 307 needs three, each part holds 153 characters once a message is split.
        Assert.Equal(1, SMS.Counter.CountLength(New String("a"c, 160)))
        Assert.Equal(2, SMS.Counter.CountLength(New String("a"c, 161)))
        Assert.Equal(2, SMS.Counter.CountLength(New String("a"c, 306)))
        Assert.Equal(3, SMS.Counter.CountLength(New String("a"c, 307)))
        ' One character outside the plain set lowers the limit to 70 per part, so 70 such
        ' characters make one part and 71 make two.
        Assert.Equal(1, SMS.Counter.CountLength(New String(ChrW(&H416), 70)))
        Assert.Equal(2, SMS.Counter.CountLength(New String(ChrW(&H416), 71)))
    End Sub

    <Fact>
    Public Sub TruncatesTheLogTextTo1600Characters()
        ' The text is 100 characters over the 1600 that the log column is expected to take.
        Dim text As String = New String("x"c, 1700)
        ' Truncation changes the argument passed by reference, so the shortened value is read back
        ' from text itself.
        SMS.TruncateValuesForStoringIntoDB(text)
        Assert.Equal(1600, text.Length)
        ' When the text is Nothing, the call gives back an empty string instead of leaving it as
        ' Nothing.
        text = Nothing
        SMS.TruncateValuesForStoringIntoDB(text)
        Assert.Equal("", text)
    End Sub

    <Fact>
    Public Sub WatchIntervalKeepsItsDateAndTimes()
        Dim watch As New TimeOfWatch
        watch.DateFrom = New Date(2015, 1, 5)
        ' Times are decimal hours, so 8.5 means 08:30 and 17 means 17:00.
        watch.sTimeFrom = 8.5
        watch.sTimeTo = 17
        ' Setting the date after the times moves both ends of the interval to the new day and
        ' keeps the hours, which the next two asserts check.
        watch.DateFrom = New Date(2015, 1, 6)
        Assert.Equal(New Date(2015, 1, 6, 8, 30, 0), watch.SchStart)
        Assert.Equal(New Date(2015, 1, 6, 17, 0, 0), watch.SchEnd)
        ' With False as the second argument, GetTimeString writes four digits with no separator;
        ' by default it writes h:mm.
        Assert.Equal("0830", TimeOfWatch.GetTimeString(8.5, False))
        Assert.Equal("8:30", TimeOfWatch.GetTimeString(8.5))
        ' The SMS form is a weekday abbreviation, then day.month.year, then both times as four
        ' digits joined by a dash.
        Assert.Equal("MON 05.01.2015 0830-1700", Session.Procedures.FormatWatchTimeToSMS(New Date(2015, 1, 5, 8, 30, 0), New Date(2015, 1, 5, 17, 0, 0)))
    End Sub
End Class

''' <summary>
''' The SMS data layer on its own database, loaded from db/ and reached through the SQL Server
''' stand-in (stubs/SqlServer/start.sh must have run).
''' </summary>
Public Class SmsDataTests
    ''' <summary>
    ''' Creating the TestDb runs the load script, so this class gets its own freshly loaded database
    ''' once, when the shared fields are initialised.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio_sms")
    Public Shared ReadOnly ConnStr As String = Db.ConnStr
    ''' <summary>
    ''' Shared fields initialise in declaration order, so Db and ConnStr exist before LoadDatabase
    ''' inserts the test rows, and that happens only once for the class.
    ''' </summary>
    Private Shared ReadOnly Loaded As Boolean = LoadDatabase()

    Private Shared Function LoadDatabase() As Boolean
        ' Three employees in departments 11, 12 and 21; later tests look them up by these ids and
        ' names.
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME) VALUES (2001, 11, 'Berg', 'Ola', 'Ola Berg'), (2002, 12, 'Dahl', 'Eva', 'Eva Dahl'), (2003, 21, 'Lie', 'Per', 'Per Lie')")
        ' Gives each inserted employee a TYPE_ID 1 contact made of '+47' followed by the id, so
        ' employee 2001 gets '+472001'.
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, TYPE_ID, VALUE) SELECT EMPLOYEE_ID, 1, CONCAT('+47', EMPLOYEE_ID) FROM EMPLOYEES WHERE EMPLOYEE_ID > 2000")
        ' Manager 7 has a phone and no department rows, while manager 8 has a NULL phone, which
        ' the start test expects to read as N/A.
        Exec("INSERT INTO SMS_MANAGERS (MANAGER_ID, FIRST_NAME, SECOND_NAME, PHONE_NUM, USER_NAME) VALUES (7, 'Anne', 'Moe', '+4790000007', 'anne'), (8, 'Jon', 'Vik', NULL, 'jon')")
        ' Only manager 8 has department rows, and this is what makes it the restricted manager in
        ' the permission test.
        Exec("INSERT INTO SMS_MANAGER_DEPS (MANAGER_ID, DEP_ID) VALUES (8, 20), (8, 21)")
        ' Schedules for the same day: 2001 and 2002 work 8 to 16 with a half-hour break in
        ' department 11, and 2003 works 12 to 20 in department 21.
        Exec("INSERT INTO WORK_SCHEDULES (EMPLOYEE_ID, WORK_DAY, START_TIME, END_TIME, BREAKS, SCH_DEP_ID) VALUES (2001, '2015-01-05', 8, 16, 0.5, 11), (2002, '2015-01-05', 8, 16, 0.5, 11), (2003, '2015-01-05', 12, 20, 0, 21)")
        ' The return value only lets the loading run as a shared field initialiser.
        Return True
    End Function

    Private Shared Function Exec(ByVal sql As String) As Object
        Return Db.Exec(sql)
    End Function

    ''' <summary>
    ''' Each call returns a new control bound to this class's database, with ManagerID set after
    ''' construction.
    ''' </summary>
    Private Shared Function Manager(ByVal id As Integer) As clsDataControl
        Assert.True(Loaded)
        Dim dc As New clsDataControl(ConnStr)
        dc.ManagerID = id
        Return dc
    End Function

    <Fact>
    Public Sub StartCreatesMissingObjectsAndFindsNoLicence()
        Dim dc As clsDataControl = Manager(7)
        ' Drops a routine the data layer uses, then builds a new control so the test can see its
        ' start-up create the routine again.
        Exec("DROP PROCEDURE IES_DELETE_GROUP")
        dc = Manager(7)
        ' Counts the routine in the current database to show that constructing the control
        ' recreated it.
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_NAME = 'IES_DELETE_GROUP'")))
        Assert.Equal("Anne", dc.ManagerInfo.FirstName)
        Assert.Equal("+4790000007", dc.ManagerInfo.PhoneNumber)
        Assert.False(dc.HasRestrictions)
        ' No licence rows are loaded, so both licence properties stay Nothing.
        Assert.Null(dc.BraralixLicence)
        Assert.Null(dc.SMSLicense)
        ' Manager 8's NULL phone comes back as the text N/A.
        Assert.Equal("N/A", Manager(8).ManagerInfo.PhoneNumber)
    End Sub

    <Fact>
    Public Sub ListsDepartmentsAndEmployeesWithinPermissions()
        Dim dc As clsDataControl = Manager(7)
        ' Parent id 0 asks for the top-level departments.
        Dim roots As DataTable = dc.RefreshTable(TableTypes.ChildDepartments, 0)
        Assert.Contains(roots.Rows.Cast(Of DataRow), Function(r) CStr(r("DEP_NAME")) = "Production")
        Assert.Equal(2, dc.RefreshTable(TableTypes.ChildDepartments, 10).Rows.Count)
        Assert.Equal("Eva Dahl", dc.RefreshTable(TableTypes.DepartmentEmployees, 12).Rows(0)("EMP_NAME"))
        ' The web pages' employee list leaves the screens' table, with its CHECKED column, as it is.
        Assert.Equal(dc.ASP_GetEmployees().Rows.Count, dc.ASP_GetEmployees().Rows.Count)
        ' After the web list has been built twice, the screens' employee table still has its
        ' CHECKED selection column.
        Assert.True(dc.EmployeesByDeps.Columns.Contains("CHECKED"))
        Dim restricted As clsDataControl = Manager(8)
        ' Manager 8 has department rows, so it is restricted.
        Assert.True(restricted.HasRestrictions)
        Dim names = restricted.RefreshTable(TableTypes.ChildDepartments, 0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DEP_NAME"))).ToList()
        ' Only one root department, the one named Sales, stays visible to manager 8.
        Assert.Equal({"Sales"}, names)
        ' EmployeesByDeps takes no id; for manager 8 it returns only 2003, the one inserted
        ' employee in department 21.
        Assert.Equal({2003}, restricted.RefreshTable(TableTypes.EmployeesByDeps).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("EMPLOYEE_ID"))).ToArray())
    End Sub

    <Fact>
    Public Sub EditsGroupsAndTheirMembers()
        Dim dc As clsDataControl = Manager(7)
        dc.CreateGroup("Night shift")
        Assert.True(dc.GroupExists("Night shift"))
        ' Groups belong to the manager who made them, so manager 8 does not see manager 7's group.
        Assert.False(Manager(8).GroupExists("Night shift"))
        ' The new group's id is looked up by name in the Groups table.
        Dim grp As Integer = CInt(dc.RefreshTable(TableTypes.Groups).Select("GROUP_NAME = 'Night shift'")(0)("GROUP_ID"))
        dc.RenameGroup(grp, "Late shift")
        Assert.True(dc.GroupExists("Late shift"))
        dc.AddEmployeesToGroup(grp, New Integer() {2001, 2002})
        Assert.Equal(2, dc.RefreshTable(TableTypes.EmployeesByGroups, grp).Rows.Count)
        ' Removes only 2001, which leaves 2002 as the single member.
        dc.DeleteSelectedFromGroup(grp, New Integer() {2001})
        Assert.Equal(2002, dc.RefreshTable(TableTypes.EmployeesByGroups, grp).Rows(0)("EMPLOYEE_ID"))
        dc.DeleteGroup(grp)
        Assert.False(dc.GroupExists("Late shift"))
        ' Deleting the group also removes its member rows from EMP_BY_GROUPS.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM EMP_BY_GROUPS WHERE GROUP_ID = " & grp)))
    End Sub

    <Fact>
    Public Sub StoresSettingsPerManager()
        Dim dc As clsDataControl = Manager(7)
        dc.StoreRemObjURL("http://localhost:8085/first.rem")
        ' The second URL replaces the first, so each manager keeps only one value.
        dc.StoreRemObjURL("http://localhost:8085/SMSsender.rem")
        dc.Store_ScheduleSMS_ShowName(True)
        Assert.Equal("http://localhost:8085/SMSsender.rem", dc.GetRemObjURL())
        Assert.True(dc.ScheduleSMS_ShowName())
        Dim other As clsDataControl = Manager(8)
        ' A manager with no stored settings gets an empty URL and False for the show-name flag.
        Assert.Equal("", other.GetRemObjURL())
        Assert.False(other.ScheduleSMS_ShowName())
    End Sub

    <Fact>
    Public Sub BuildsScheduleMessagesForTheirReceivers()
        Dim dc As clsDataControl = Manager(7)
        ' The name display starts off so the first message can be compared without the manager's
        ' name.
        dc.Store_ScheduleSMS_ShowName(False)
        dc.CreateGroup("Schedule test")
        Dim grp As Integer = CInt(dc.RefreshTable(TableTypes.Groups).Select("GROUP_NAME = 'Schedule test'")(0)("GROUP_ID"))
        dc.AddEmployeesToGroup(grp, New Integer() {2001, 2002, 2003})
        Dim watch As New TimeOfWatch
        watch.DateFrom = New Date(2015, 1, 5)
        ' For the pool at 17 to 18, 2003 (working 12 to 20) is on schedule, while 2001, who ends
        ' at 16, counts as free.
        watch.sTimeFrom = 17
        watch.sTimeTo = 18
        Dim pool As DataTable = dc.GetSheduleTable(watch)
        Dim lie As DataRow = pool.Select("EMPLOYEE_ID = 2003")(0)
        ' The start time is given as h:mm text, so 12 becomes 12:00.
        Assert.Equal("12:00", lie("Time from"))
        Assert.Equal(CByte(EmployeeState.WorkOnSchedule), lie("Free"))
        Assert.Equal(CByte(EmployeeState.FreeOnSchedule), pool.Select("EMPLOYEE_ID = 2001")(0)("Free"))
        ' The receivers table takes the pool's rows unchanged, so all three employees become
        ' receivers.
        For Each row As DataRow In pool.Rows
            dc.SMSReceivers.ImportRow(row)
        Next
        ' The message covers two days: the scheduled day and the next one, which has no schedule
        ' rows.
        Dim sms As SMS_ForSending = dc.CreateSchMessage(New Date(2015, 1, 5), New Date(2015, 1, 6))
        Assert.Equal(3, sms.Receivers.Count)
        ' 2001 and 2002 produce the same text and share one message, while 2003 gets its own,
        ' giving three receivers and two messages.
        Assert.Equal(2, sms.SMSes.Count)
        Dim shared1 = sms.SMSes.First(Function(m) m.Receivers.Contains(2001))
        Assert.Equal({2001, 2002}, shared1.Receivers.ToArray())
        ' Each day is one line: a three-letter weekday in the current culture and dd.MM.yy, then
        ' start:end as four digits, the break in minutes and the department name, or "free" when
        ' there is no schedule; for example 8, 16 and 0.5 give 0800:1600(30).
        Assert.Equal(New Date(2015, 1, 5).ToString("dddd").Substring(0, 3) & " 05.01.15-0800:1600(30)Assembly" & Environment.NewLine & _
                     New Date(2015, 1, 6).ToString("dddd").Substring(0, 3) & " 06.01.15-free", shared1.SMS)
        dc.Store_ScheduleSMS_ShowName(True)
        ' With the flag on, the same text gets the manager's first and second name as an extra
        ' first line.
        Assert.Equal("Anne Moe" & Environment.NewLine & shared1.SMS, dc.CreateSchMessage(New Date(2015, 1, 5), New Date(2015, 1, 6)).SMSes.First(Function(m) m.Receivers.Contains(2001)).SMS)
        dc.DeleteGroup(grp)
    End Sub

    <Fact>
    Public Sub LogsOneSentSMS()
        Assert.True(Loaded)
        ' Date.MinValue is stored with the year 1900, and the 1700-character text is cut to 1600,
        ' as the next assert reads back.
        Assert.True(POKclient.Insert_SentSMS(ConnStr, Date.MinValue, 7, 2001, New String("y"c, 1700), 11, True, 0))
        Assert.Equal("1600|1900", CStr(Exec("SELECT CONCAT(LENGTH(SMS_TEXT), '|', YEAR(SENT_DATE)) FROM SMSlog WHERE RECIPIENT_ID = 2001")))
        ' When the server cannot be reached, the insert returns False instead of throwing; the
        ' two-second connect timeout keeps this test short.
        Assert.False(POKclient.Insert_SentSMS("Data Source=localhost,1;Connect Timeout=2", Date.Now, 7, 2001, "x", 1, True, 0))
    End Sub
End Class
