Imports System.IO
Imports System.Net
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.CYLEBEX.SQLClient

''' <summary>
''' Shared settings and helpers of the CMS client: the user settings file (captions as in the SMS
''' objects' settings), the query list file, the terminal and CMS lookups and the request DataSets.
''' </summary>
Public Class CMSclientCommon
    Public Shared userSettingsCaptions() As String = {"UICulture"}
    Public Shared userSettings() As Object
    Public Shared UserConfigFile As String

    Public Shared Sub checkDir(ByVal path As String)
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
    End Sub

    ''' <summary>
    ''' Opens (appends to) the log file. False when it cannot be opened.
    ''' </summary>
    Public Shared Function CreateTraceWriter(ByVal fileName As String, ByRef listener As TextWriterTraceListener) As Boolean
        Try
            listener = New TextWriterTraceListener(New StreamWriter(fileName, True))
            Return True
        Catch ex As Exception
            listener = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rows TableName, TableCaption, Query of the query list file; Nothing when it is missing.
    ''' </summary>
    Public Shared Function GetQueryList() As QueryToTable()
        Dim queryFile As String = CommonProcedures.LocalFilePath(CustomConstants.POKclientQueryFile)
        If Not File.Exists(queryFile) Then Return Nothing
        Dim ds As New DataSet
        ds.ReadXml(queryFile)
        Return CommonProcedures.DataTableToQueryList(ds.Tables(0))
    End Function

    ''' <summary>
    ''' Runs the list's query for the table, its placeholders filled as the CMS fills them.
    ''' </summary>
    Private Shared Function RunListQuery(ByVal queries As QueryToTable(), ByVal table As TableNames) As DataTable
        Dim dt As DataTable = Nothing
        Dim settings As AppSettings = frmUpdateCMS.m_AppSettings
        For Each q As QueryToTable In queries
            If q.TableName = table Then
                POKdb.ExecuteQuery(CommonProcedures.FillQueryWithDepartments(q.Query, table, settings.sDepartmentsIds, settings.SchedulesWeekRange, settings.WinCEterminalType, settings.sTerminalsIds), dt, table.ToString, settings.ConnectionString)
                Return dt
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The terminals of the list's TerminalsList query (Id, Name, IPEndPoint[, DepartmentId]).
    ''' </summary>
    Public Shared Function GetTerminalList(ByVal queries As QueryToTable()) As Terminals()
        Dim dt As DataTable = RunListQuery(queries, TableNames.TerminalsList)
        If IsNothing(dt) Then Return Nothing
        Return CommonProcedures.DataTableToTerminals(dt, frmUpdateCMS.m_AppSettings.sDepartmentsIds)
    End Function

    Public Shared Function GetSelectedTerminals(ByVal queries As QueryToTable(), ByVal sTerminalIDs As String) As Terminals()
        Dim all() As Terminals = GetTerminalList(queries)
        If IsNothing(all) Then Return Nothing
        Dim ids As New List(Of String)(sTerminalIDs.Split(","c))
        Dim selection As New List(Of Terminals)
        For Each t As Terminals In all
            If ids.Contains(t.TerminalId.ToString) Then selection.Add(t)
        Next
        If selection.Count = 0 Then Return Nothing
        Return selection.ToArray
    End Function

    ''' <summary>
    ''' The "ip:port" of the CMS in the first row of the list's AllTerminals query (the entry the
    ''' table list never shows); Nothing if none.
    ''' </summary>
    Public Shared Function GetCMSIpEndPoint(ByVal queries As QueryToTable()) As IPEndPoint
        If IsNothing(queries) Then Return Nothing
        Dim dt As DataTable = RunListQuery(queries, TableNames.AllTerminals)
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return Nothing
        Return CType(SysXcommon.AnalyzeCMSaddress(JALLEVIO.Common.Max.Data.DBResultToString(dt.Rows(0)(0))), IPEndPoint)
    End Function

    ''' <summary>
    ''' Request header of this client, with the user's connection string.
    ''' </summary>
    Public Shared Function CreateCMSclientDataTable(ByVal msgType As MessageType, ByVal requestId As Integer, ByVal requestType As CMSRequestType) As DataTable
        Dim dt As DataTable = CommonProcedures.CreateCMSclientDataTable(msgType, requestId, requestId, requestType, ClientApplication.BRARALIX, frmUpdateCMS.m_AppSettings.ConnectionString, frmUpdateCMS.m_AppSettings.iUserID)
        dt.Rows(0)("connectionStr") = frmUpdateCMS.m_AppSettings.ConnectionString
        Return dt
    End Function

    ''' <summary>
    ''' Header (table BraralixClientConfig), terminals, tables: the order the CMS reads them in.
    ''' </summary>
    Public Shared Function CollectCMSdataSet(ByVal msgType As MessageType, ByVal tables As DataTable, ByVal terminals As DataTable, ByVal requestId As Integer) As DataSet
        Dim header As DataTable = CreateCMSclientDataTable(msgType, requestId, CMSRequestType.undefined)
        header.TableName = "BraralixClientConfig"
        Return CommonProcedures.JoinDataTables(New DataTable() {header, terminals, tables})
    End Function

    Public Shared Function GetTimeoutValue(ByVal terminalIDs As Integer(), ByVal timeoutForOneTerminal As Integer) As Integer
        Return GetTimeoutValue(terminalIDs.Length, timeoutForOneTerminal)
    End Function

    Public Shared Function GetTimeoutValue(ByVal terminalCount As Integer, ByVal timeoutForOneTerminal As Integer) As Integer
        Return terminalCount * timeoutForOneTerminal
    End Function
End Class
