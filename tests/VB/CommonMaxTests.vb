Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels
Imports Xunit
Imports JALLEVIO.Common.Max

''' <summary>
''' Tests of the shared library that need no database; the ones that do are in CommonMaxSqlTests.
''' </summary>
Public Class CommonMaxTests
    <Fact>
    Public Sub WeekArithmeticClipsTheFirstWeekAtTheYearBorder()
        ' 1 January 2025 is a Wednesday: under Jan1 week 1 is 1-5 January.
        Dim StartDate, EndDate As Date
        Dates.SetWeekBorders(1, 2025, StartDate, EndDate, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        Assert.Equal(New Date(2025, 1, 1), StartDate)
        Assert.Equal(New Date(2025, 1, 5), EndDate)
        ' Week 1 has only five days here, so it is not full.
        Assert.False(Dates.IsWeekFull(2025, 1, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1))
        Assert.Equal(New Date(2025, 1, 6), Dates.GetFirstDayOfWeek(2025, 2, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1))
        ' Under FirstFullWeek week 1 starts on the first Monday, 6 January.
        Assert.Equal(New Date(2025, 1, 12), Dates.GetLastDayOfWeek(2025, 1, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFullWeek))
        ' Under FirstFourDays 1 January's week is week 1, so week 2 starts on 6 January.
        Assert.Equal(New Date(2025, 1, 6), Dates.GetFirstDayOfWeek(2025, 2, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays))
        ' 1 January 2027 is a Friday, so 2 January still lies in the previous year's last week.
        Dates.SetWeekBorders(New Date(2027, 1, 2), New Date(2027, 1, 5), StartDate, EndDate, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
        ' The borders widen to whole weeks. The start stays on the year's first day, a Friday,
        ' instead of the Monday of the previous year's last week. The end is the Sunday of the
        ' week that holds the fifth.
        Assert.Equal(New Date(2027, 1, 1), StartDate)
        Assert.Equal(New Date(2027, 1, 10), EndDate)
    End Sub

    <Fact>
    Public Sub StrictEqualityFilterJoinsPairsAndRejectsAnOddCount()
        ' Arguments come as name and value pairs joined with AND; a text value is quoted and a
        ' number is not.
        Assert.Equal("[NAME] = 'x' AND [ID] = 5", TableFilters.CreateFilterStrictEquality("NAME", "x", "ID", 5))
        ' With three arguments the last name has no value, so no filter is made.
        Assert.Equal(String.Empty, TableFilters.CreateFilterStrictEquality("NAME", "x", "ID"))
        ' Norwegian writes times with dots; the filter's date keeps its colons.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("nb-NO")
        Try
            Assert.Equal("[FROM] = '2025-01-02 10:05:00'", TableFilters.CreateFilterStrictEquality("FROM", #1/2/2025 10:05:00 AM#))
        Finally
            ' Restored in Finally, so a failed assertion does not leave later tests running under
            ' the Norwegian culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ArgumentFileIsReadOnceAndCommandLineWins()
        Dim sFile As String = Path.GetTempFileName()
        ' The temporary file is deleted so that AddAutoExecArg has to create it.
        File.Delete(sFile)
        clsParams.AddAutoExecArg(sFile, "user=7")
        clsParams.AddAutoExecArg(sFile, "mode=file")
        ' Both file arguments are read; mode comes from the command line, which overrides the
        ' value from the file.
        Dim Args As Hashtable = clsParams.AnalizeArgs(New String() {"mode=cmd"}, sFile)
        Assert.Equal("7", Args("user"))
        Assert.Equal("cmd", Args("mode"))
        ' The argument file is deleted once it has been read.
        Assert.False(File.Exists(sFile))
        ' An empty argument file gives no arguments of its own.
        File.WriteAllText(sFile, "")
        Assert.Equal("cmd", clsParams.AnalizeArgs(New String() {"mode=cmd"}, sFile)("mode"))
    End Sub

    <Fact>
    Public Sub FormSettingsAndColourCodesOfTheMainApplication()
        ' 011 stores "width,height,left,top", each times 10.
        Assert.Equal(New Point(800, 600), BRARALIX.GetFormSize("8000,6000,200,300"))
        Assert.Equal(New Point(20, 30), BRARALIX.GetFormLocation("8000,6000,200,300"))
        ' Stored colours have red in the low byte; the result is opaque.
        Assert.Equal(Color.FromArgb(255, &H11, &H22, &H33), Color.FromArgb(BRARALIX.BRARALIXColorToNetColor(&H332211)))
    End Sub

    <Fact>
    Public Sub CallingMethodNameFollowsTheStackDepth()
        ' Without a depth, the method reports its direct caller, which is the test itself.
        Assert.Equal("CommonMaxTests.CallingMethodNameFollowsTheStackDepth", Reflection.GetCallingMethodName())
        Assert.Equal("CommonMaxTests.CallingMethodNameFollowsTheStackDepth", ReportCaller())
    End Sub

    ''' <summary>
    ''' NoInlining keeps ReportCaller as its own stack frame, which the depth of 2 counts on.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ReportCaller() As String
        ' Depth 2 skips ReportCaller and names the test that called it.
        Return Reflection.GetCallingMethodName(2)
    End Function

    <Fact>
    Public Sub HttpChannelSearchesTheNextFreePortAndIsUnregistered()
        ' Port 0 lets the system choose a free port, and the running listener keeps that port
        ' busy.
        Dim Busy As New TcpListener(IPAddress.Any, 0)
        Busy.Start()
        Dim iPort As Integer = CType(Busy.LocalEndpoint, IPEndPoint).Port
        Dim iError As Integer, sMessage As String = "", sLocation As String = ""
        Try
            ' iPort is passed by reference: the channel cannot take the busy port, settles on the
            ' next one, and writes that number back.
            Assert.True(Remoting.InitHttpChannel("http", iPort, 60, iError, sMessage, sLocation, True))
            Assert.Equal(CType(Busy.LocalEndpoint, IPEndPoint).Port + 1, iPort)
            Assert.Equal(0, iError)
        Finally
            Busy.Stop()
            Remoting.UnregisterChannels()
        End Try
        Assert.Empty(ChannelServices.RegisteredChannels)
    End Sub

    <Fact>
    Public Sub TerminalHostNameResolvesToAnEndPoint()
        Dim Param As IComParameter = New ComParameter
        Assert.Equal(New IPEndPoint(IPAddress.Loopback, 5000), Param.HostNameToEndPoint("127.0.0.1:5000"))
        ' The .invalid top-level domain never resolves, so no end point is returned.
        Assert.Null(Param.HostNameToEndPoint("no-such-host.invalid:5000"))
    End Sub
End Class

Public Class CommonMaxSqlTests
    Private Const ConnStr As String = "Data Source=localhost,1433;Initial Catalog=jallevio;User ID=sa;Password=jallevio"

    <Fact>
    Public Sub SqlRoutinesRunOnTheServerAndCloseTheConnection()
        Dim cn As New SqlClient.SqlConnection(ConnStr)
        Dim Args As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@T", "TEST012")}
        Sql.ExecuteNonQuery("DELETE FROM GRID_SETTINGS WHERE TABLE_NAME = @T", Args, cn)
        ' New parameters are built because a SqlParameter can belong to only one command's
        ' collection at a time.
        Args = {New SqlClient.SqlParameter("@T", "TEST012")}
        ' The row with COLUMN_NO 2 is inserted first and has no caption.
        Sql.ExecuteNonQuery("INSERT INTO GRID_SETTINGS (TABLE_NAME, COLUMN_NO, DATAFIELD, CAPTION, DATATYPE, VISIBLE, WIDTH, ALIGNMENT) VALUES (@T, 2, 'ACTIVE', NULL, 1, 0, 40, 2), (@T, 1, 'NAME', 'Name', 0, 1, 120, 0)", Args, cn)
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.Equal(2, Data.DBResultToInt(Sql.ExecuteScalar("SELECT COUNT(*) FROM GRID_SETTINGS WHERE TABLE_NAME = 'TEST012'", ConnStr)))

        Dim Settings As New BraralixGridSettings
        Settings.Fill("TEST012", cn)
        Assert.Equal(2, Settings.Rows.Count)
        ' Index 1 is the ACTIVE row, so the rows come ordered by COLUMN_NO. Its null caption makes
        ' the DATAFIELD the heading, and DATATYPE 1 reads as Boolean, VISIBLE 0 as hidden and
        ' ALIGNMENT 2 as centred.
        Dim Col As ColumnSettings = ColumnSettings.Read(1, Settings)
        Assert.Equal("ACTIVE", Col.Heading)
        Assert.Equal(BraralixDataType.Braralix_Boolean, Col.FieldType)
        Assert.False(Col.Visible)
        Assert.Equal(HorizontalAlignment.Center, Col.HAlignment)
        Assert.Equal("Name", ColumnSettings.Read(0, Settings).Heading)
    End Sub

    <Fact>
    Public Sub UserTableExistsAsksTheServer()
        Dim bStatus As Boolean
        ' bStatus stays True whether or not the table exists, so it reports that the query ran;
        ' the return value answers whether the table exists.
        Assert.True(DbObjects.UserTableExists("GRID_SETTINGS", New SqlClient.SqlConnection(ConnStr), bStatus))
        Assert.True(bStatus)
        Assert.False(DbObjects.UserTableExists("NO_SUCH_TABLE", New SqlClient.SqlConnection(ConnStr), bStatus))
        Assert.True(bStatus)
    End Sub
End Class
