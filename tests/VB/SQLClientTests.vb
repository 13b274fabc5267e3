Imports Xunit
Imports JALLEVIO.CYLEBEX.SQLClient

''' <summary>
''' POKdb (014) against the database stand-in: terminals 9301-9303 in TERMINALER, clockings of user
''' 9301 in INN.
''' </summary>
Public Class SQLClientTests
    ''' <summary>
    ''' The database is created once for the class, and every test reuses the same ids 9301-9303.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio", False)
    Private Shared ReadOnly ConnStr As String = Db.ConnStr

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this cleanup runs before every test and each
    ''' one starts without these terminals or clockings.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM INN WHERE BRUKER_ID = @p0", 9301)
        Exec("DELETE FROM TERMINALER WHERE ID BETWEEN @p0 AND @p1", 9301, 9303)
    End Sub

    Private Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Columns are added without a type, so every value is stored as a string. The tests below show
    ''' that the update parses the date, the decimal time and the code.
    ''' </summary>
    Private Shared Function Clockings(ByVal ParamArray employeeIds As Integer()) As DataTable
        Dim dt As New DataTable
        For Each col As String In {"EmployeeId", "Type", "sDate", "TimeClocked", "ClockingCode"}
            dt.Columns.Add(col)
        Next
        For Each id As Integer In employeeIds
            ' Every row has type 1, date "2024-3-5", time "8.5" and code 7; only the employee id
            ' varies.
            dt.Rows.Add(id, 1, "2024-3-5", "8.5", 7)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub ConnectionTestAndSelects()
        Assert.True(POKdb.TestSysXconStr(ConnStr))
        ' Port 1 with a two-second timeout fails quickly, and the check returns False rather than
        ' throwing.
        Assert.False(POKdb.TestSysXconStr("Data Source=localhost,1;Connect Timeout=2;User ID=sa"))

        Exec("INSERT INTO TERMINALER (ID, Navn, IP_Adresse) VALUES (@p0, @p1, @p2)", 9301, "Door", "10.9.9.1")
        Dim dt As DataTable = Nothing
        Assert.True(POKdb.ExecuteQuery("SELECT ID, Navn FROM TERMINALER WHERE ID = 9301", dt, "Terminals", ConnStr))
        Assert.Equal("Door", dt.Rows(0)("Navn"))
        Dim ds As DataSet = Nothing
        Assert.True(POKdb.ExecuteQuery("SELECT Navn FROM TERMINALER WHERE ID = 9301", ds, ConnStr))
        Assert.Equal(1, ds.Tables(0).Rows.Count)

        ' On a failing query ExecuteQuery returns False and replaces dt with an empty table that
        ' keeps the requested name, even though dt held a row before.
        Assert.False(POKdb.ExecuteQuery("SELECT Nothing FROM NoSuchTable", dt, "Terminals", ConnStr))
        Assert.Equal(0, dt.Rows.Count)
        Assert.Equal("Terminals", dt.TableName)
    End Sub

    <Fact>
    Public Sub ClockingsGoIntoInnWithTheTerminalFoundByAddressOrHostName()
        Exec("INSERT INTO TERMINALER (ID, Navn, IP_Adresse) VALUES (@p0, @p1, @p2)", 9301, "Door", "10.9.9.1")
        Exec("INSERT INTO TERMINALER (ID, Navn, IP_Adresse) VALUES (@p0, @p1, @p2)", 9302, Net.Dns.GetHostEntry("127.0.0.1").HostName, "10.9.9.2")
        Dim count As Integer

        ' Employee 0 is skipped.
        POKdb.UpdateRegistrationTableInBRARALIX(Clockings(5, 0, 6), ConnStr, "10.9.9.1", 9301, count, String.Empty)
        ' Three rows were given and employee 0 was skipped, so count is 2.
        Assert.Equal(2, count)
        POKdb.UpdateRegistrationTableInBRARALIX(Clockings(7), ConnStr, "127.0.0.1", 9301, count, String.Empty)
        ' An address that matches no terminal and no terminal name stores KLOKKE_ID 0.
        POKdb.UpdateRegistrationTableInBRARALIX(Clockings(8), ConnStr, "10.9.9.3", 9301, count, String.Empty)

        Dim inn As DataTable = Nothing
        POKdb.ExecuteQuery("SELECT NUMMER, TYPE, DATO, TID, KODE, REC_NR, KLOKKE_ID FROM INN WHERE BRUKER_ID = 9301 ORDER BY NUMMER", inn, "INN", ConnStr)
        ' REC_NR is the row's position in its batch, counting skipped rows. Employee 6 was the
        ' third row, after 5 and 0, so it gets 3; each single-row batch gives 1.
        Assert.Equal({"5 9301 1", "6 9301 3", "7 9302 1", "8 0 1"}, inn.Rows.Cast(Of DataRow).Select(Function(r) String.Format("{0} {1} {2}", r("NUMMER"), r("KLOKKE_ID"), r("REC_NR"))).ToArray)
        Assert.Equal(New Date(2024, 3, 5), CDate(inn.Rows(0)("DATO")))
        Assert.Equal(8.5D, CDec(inn.Rows(0)("TID")))
        Assert.Equal(7, CInt(inn.Rows(0)("KODE")))
    End Sub

    <Fact>
    Public Sub BadClockingAbortsTheBatch()
        Dim dt As DataTable = Clockings(5)
        dt.Columns.Remove("sDate")
        Dim count As Integer
        ' Without the sDate column the batch stops: count becomes -1 and the returned log says
        ' ABORTED.
        Dim log As String = POKdb.UpdateRegistrationTableInBRARALIX(dt, ConnStr, "10.9.9.1", 9301, count, String.Empty)
        Assert.Equal(-1, count)
        Assert.Contains("ABORTED", log)
    End Sub
End Class
