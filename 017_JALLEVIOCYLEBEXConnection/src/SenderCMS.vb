' Sends requests and database tables to networked terminals and reports progress to the user.
' LoadCheckedListBox loads the query list from an XML file and then the terminal list from a
' database query. It keeps both arrays in the same order as the check-box items, so checked
' indices pick entries straight from them. SendTables runs each chosen table through
' DataFromPOKtoTerminal, which builds one DataTable per terminal and pushes it through the shared
' Sender in passes, pausing and retrying unanswered terminals. ReceiveDeleteClocking does the same
' with a CMSRequest, and the per-terminal status kept in the Terminals entries feeds
' GenerateSendingSummary and SendingReport.
Imports JALLEVIO.CYLEBEX.SQLClient
Imports JALLEVIO.CYLEBEX.DataSetManagement
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.Convert.SQLStrings
Imports System.IO

Imports System.Windows.Forms
Imports System.Threading
Imports System.Net
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes

Public Class SenderCMS

    ''' <summary>
    ''' The values are terminals = 0 and queries = 1, the same numbers LoadCheckedListBox switches
    ''' on.
    ''' </summary>
    Private Enum chkListType As Byte
        terminals
        queries
    End Enum

    ''' <summary>
    ''' Filled by LoadCheckedListBox in the same order as the check-box items, so a checked index is
    ''' also an index into these arrays.
    ''' </summary>
    Private m_terminals As CustomDataTypes.Terminals()
    Private m_tables As CustomDataTypes.QueryToTable()

    Private m_LogOutput As ListBox
    Private m_OutputForUser As ListBox
    ''' <summary>
    ''' Supplies the listener port for the Integer() overload of ReceiveDeleteClocking; it is set
    ''' only by the constructor that takes a listener.
    ''' </summary>
    Private m_Listener As Listener

    ''' <summary>
    ''' Every send in this class goes through this one Sender, which is built with MsgSent as its
    ''' result delegate.
    ''' </summary>
    Private m_Sender As Sender
    ''' <summary>
    ''' SendTables' results as the CMS client's report grid reads them, one per terminal and table:
    ''' "endpoint|name|table~OK, NO or No data~resend count, No such data in data base or Failed to get
    ''' data from data base" (a terminal whose table could not be built is never tried).
    ''' </summary>
    Public SendingReport As New List(Of String)

    ''' <summary>
    ''' Leaves m_Listener as Nothing, so ReceiveDeleteClocking with checked indices cannot get a
    ''' port when this constructor is used.
    ''' </summary>
    Public Sub New()
        m_Sender = New Sender(Nothing, New Sender.SendingResult(AddressOf MsgSent))
    End Sub
    ''' <summary>
    ''' Passes the window control on to Sender and keeps the listener whose port is put into
    ''' clocking requests.
    ''' </summary>
    Public Sub New(ByRef MainWindow As Control, ByVal CMS_Listener As Listener)

        m_Listener = CMS_Listener
        m_Sender = New Sender(MainWindow, New Sender.SendingResult(AddressOf MsgSent))

    End Sub

    ''' <summary>
    ''' Registered with Sender as its SendingResult delegate by both constructors; it receives a
    ''' success flag and an id.
    ''' </summary>
    Private Sub MsgSent(ByVal b As Boolean, ByVal id As Integer)
        If b = True Then
        End If
    End Sub

    ''' <summary>
    ''' Turns the text IP and port into an IPEndPoint first. When the conversion yields Nothing,
    ''' nothing is sent and False is returned.
    ''' </summary>
    Public Function SendMessage(ByVal myMessage As Object, ByVal shostIP As String, ByVal hostPort As Integer, ByVal msgType As CustomDataTypes.MessageType) As Boolean

        Dim hostEndPoint As IPEndPoint
        hostEndPoint = CommonProcedures.ConvertIpPortToIPEndPoint(shostIP, hostPort)
        If IsNothing(hostEndPoint) = True Then

            Trace.WriteLine("@SendMessage / Sending aborted because of invalid IP address and/or port.")
            Return False

        End If

        Return SendMessage(myMessage, hostEndPoint, msgType)

    End Function
    ''' <summary>
    ''' Hands the message straight to the shared Sender and returns its success flag.
    ''' </summary>
    Public Function SendMessage(ByVal myMessage As Object, ByVal endPoint As IPEndPoint, ByVal msgType As CustomDataTypes.MessageType) As Boolean

        Return m_Sender.SendMessage(myMessage, endPoint, msgType)

    End Function
#Region " getters "
    ''' <summary>
    ''' Maps positions in the terminals check list to m_terminals entries, keeping their order; for
    ''' example, {0, 2} gives m_terminals(0) and m_terminals(2), and an empty array gives an empty
    ''' result. m_terminals must already be loaded.
    ''' </summary>
    Private Function GetCheckedTerminals(ByVal checkedTerminals As Integer()) As CustomDataTypes.Terminals()

        Dim checkedTerminalsList As CustomDataTypes.Terminals()
        checkedTerminalsList = New CustomDataTypes.Terminals(checkedTerminals.Length - 1) {}

        Dim i As Integer
        Dim index As Integer = 0

        For Each i In checkedTerminals
            checkedTerminalsList(index) = m_terminals(i)
            index = index + 1
        Next
        Return checkedTerminalsList

    End Function

    ''' <summary>
    ''' Same mapping as GetCheckedTerminals, over m_tables; it needs LoadCheckedListBox to have been
    ''' called with type 1.
    ''' </summary>
    Private Function GetCheckedTables(ByVal checkedTables As Integer()) As CustomDataTypes.QueryToTable()

        Dim checkedTablesList As CustomDataTypes.QueryToTable()
        checkedTablesList = New CustomDataTypes.QueryToTable(checkedTables.Length - 1) {}

        Dim i As Integer
        Dim index As Integer = 0

        For Each i In checkedTables
            checkedTablesList(index) = m_tables(i)
            index = index + 1
        Next
        Return checkedTablesList

    End Function

#End Region

    ''' <summary>
    ''' Sends one CMSRequest to each checked terminal, with no retry. The request carries the
    ''' listener's port, which a negative value marks as unavailable. Returns False on that, or as
    ''' soon as any send throws, which leaves later terminals untried; it returns True otherwise,
    ''' even when some sends reported failure.
    ''' </summary>
    Public Function ReceiveDeleteClocking(ByVal checkedTerminals As Integer(), ByVal type As CMSRequestType) As Boolean

        Dim terminalsToDelClck As CustomDataTypes.Terminals()
        Dim request As CustomDataTypes.CMSRequest

        terminalsToDelClck = GetCheckedTerminals(checkedTerminals)

        request = New CustomDataTypes.CMSRequest
        request.Type = type
        ' Requires the constructor that sets m_Listener.
        request.Port = m_Listener.GetListenerPort

        If request.Port < 0 Then

            Trace.WriteLine("@AskDeleteClocking / Failed to get Listener Port. Probably it is not running.")
            Trace.WriteLine("@AskDeleteClocking / Sending request to Terminals is aborted.")
            Return False

        End If
        Me.OutputForUser("Sending Clocking Request for " & (terminalsToDelClck.GetUpperBound(0) + 1).ToString & " terminal(s).")
        For i As Integer = 0 To terminalsToDelClck.GetUpperBound(0)
            OutputForUser("Sending request for terminal " & terminalsToDelClck(i).TerminalEndPoint.ToString())
            Try
                If m_Sender.SendMessage(request, terminalsToDelClck(i).TerminalEndPoint, CustomDataTypes.MessageType.msgCMSRequest) = True Then
                    OutputForUser("Request sent to Terminal " & terminalsToDelClck(i).TerminalEndPoint.ToString())
                Else
                    OutputForUser("Failed to sent request to Terminal " & terminalsToDelClck(i).TerminalEndPoint.ToString())
                End If
            Catch ex As Exception
                OutputForUser(ex.Message)
                Return False
            End Try
        Next
        OutputForUser("Requests sent to all selected terminals.")
        OutputForUser("")
        Return True

    End Function

    ''' <summary>
    ''' Sends a send-clocking or delete-clocking request to the given terminals in retry passes and
    ''' returns the user-facing text plus the summary. The port comes from settings; the retry limit
    ''' and pause come from defaultAppSettings.
    ''' </summary>
    Public Function ReceiveDeleteClocking(ByVal checkedTerminals As CustomDataTypes.Terminals(), _
                                     ByVal type As CMSRequestType, _
                                     ByVal sPOKendpoint As String, _
                                     ByVal iUserID As Integer, ByVal settings As AppSettings) As String

        Dim request As CustomDataTypes.CMSRequest
        Dim sResult As String
        Dim res As String = Nothing

        request = New CustomDataTypes.CMSRequest
        request.Type = type
        request.Port = settings.ListenerPort
        request.sPOKip = sPOKendpoint
        request.iUserID = iUserID


        ' A negative port stops the run before anything is sent, and the returned text holds only
        ' this message.
        If request.Port < 0 Then

            Trace.WriteLine("@AskDeleteClocking / Failed to get Listener Port. Probably it is not running.")
            Trace.WriteLine("@AskDeleteClocking / Sending request to Terminals is aborted.")
            res = "Enable to send clocking request to Terminal(s)."
            Return res

        End If
        sResult = "Sending Clocking Request for " & (checkedTerminals.GetUpperBound(0) + 1).ToString & " terminal(s)."

        OutputForUser(sResult)
        Try
            Dim isAllSent As Boolean = False
            ' Without this, Sent or no-data flags left over from an earlier run would make the
            ' pass loop skip terminals.
            For i As Integer = 0 To checkedTerminals.GetUpperBound(0)
                'reinitialize sending status
                checkedTerminals(i).Clear()
            Next
            ' Any other request type keeps the count message in sResult as the next output.
            Select Case type
                Case CMSRequestType.rqSendClocking
                    sResult = "Sending request for getting Clockings to selected terminal(s)."
                Case CMSRequestType.rqDeleteClocking
                    sResult = "Sending request for deleting Clockings from selected terminal(s)."
            End Select

            OutputForUser(sResult)
            res = res & sResult & vbCrLf

            Try
                ' Each pass tries only terminals that are not yet sent and whose try count is at
                ' most MaxRetryCount. A pass with no failed send ends the loop, and so does a pass
                ' that skips every unsent terminal.
                Do
                    isAllSent = True
                    For i As Integer = 0 To checkedTerminals.GetUpperBound(0)
                        If checkedTerminals(i).RequestIsSent = True Then Continue For
                        If checkedTerminals(i).GetSendingTimes > defaultAppSettings.MaxRetryCount Then Continue For
                        sResult = "Sending request for terminal " & checkedTerminals(i).TerminalEndPoint.ToString()
                        OutputForUser(sResult)
                        Try
                            LogsWriteLine("trying to send request to terminal " &
                                           checkedTerminals(i).TerminalEndPoint.ToString() &
                                           ". Retry number: " &
                                           checkedTerminals(i).GetSendingTimes.ToString())
                            ' Lets the form repaint and handle input, because this loop runs on
                            ' the calling thread.
                            Application.DoEvents()
                            If m_Sender.SendMessage(request, checkedTerminals(i).TerminalEndPoint, CustomDataTypes.MessageType.msgCMSRequest) = True Then
                                checkedTerminals(i).MarkAsSent = True
                                sResult = "Request sent to Terminal " & checkedTerminals(i).TerminalEndPoint.ToString()
                                OutputForUser(sResult)
                            Else
                                isAllSent = False
                                checkedTerminals(i).MarkAsSent = False
                                sResult = "Failed to sent request to Terminal " & checkedTerminals(i).TerminalEndPoint.ToString()
                                OutputForUser(sResult)
                            End If
                        Catch ex As Exception
                            sResult = "ERROR: " & ex.Message & vbCrLf & "Action Aborted."
                            OutputForUser(sResult)
                            res = res & sResult & vbCrLf
                            ' An exception on a single send ends the whole run at once, so the
                            ' summary is not appended to the result.
                            Return res
                        End Try
                    Next
                    ' Unlike DataFromPOKtoTerminal, a fully sent pass exits at once without the
                    ' processing pause.
                    If isAllSent Then
                        Exit Do
                    Else

                        sResult = "One or more terminals did not reply."
                        LogsWriteLine(sResult)
                        OutputForUser(sResult)

                        LogsWriteLine("viaTCP.DataFromPOKtoTerminal / PAUSE")
                        OutputForUser("Waiting for unanswered terminals ...")
                        Application.DoEvents()
                        ' SendingPause is in seconds, so a value of 5 blocks the thread for 5000
                        ' ms before the next pass.
                        Thread.Sleep(defaultAppSettings.SendingPause * 1000)
                        LogsWriteLine("viaTCP.DataFromPOKtoTerminal / RESUME")
                        OutputForUser("Continue sending ...")
                    End If
                Loop While (Not isAllSent)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        ' Exceptions caught by the outer Try blocks are swallowed, so the summary is still
        ' produced for whatever status the terminals reached.
        sResult = GenerateSendingSummary(checkedTerminals)
        res = res + sResult
        sResult = "Clocking Request sending is completed." & vbCrLf

        OutputForUser(sResult)
        Return res

    End Function

    ''' <summary>
    ''' Type 0 loads terminals and type 1 loads queries. Type 1 must be loaded first, because
    ''' LoadTerminalList looks up its query in m_tables. Items go in at positions 0 to n-1, so in an
    ''' empty list each item index equals the array index that the Get… methods use.
    ''' </summary>
    Public Sub LoadCheckedListBox(ByRef chkList As CheckedListBox.ObjectCollection, ByVal type As Byte)

        Select Case type
            Case 0 'load terminals
                m_terminals = LoadTerminalList()
                If Not IsNothing(m_terminals) Then
                    For i As Integer = 0 To m_terminals.GetUpperBound(0)
                        chkList.Insert(i, m_terminals(i).TerminalEndPoint.ToString())
                    Next
                End If
            Case 1 'load "simple tables"
                m_tables = LoadQueryList()
                If Not IsNothing(m_tables) Then
                    For i As Integer = 0 To m_tables.GetUpperBound(0)
                        chkList.Insert(i, m_tables(i).TableCaption.ToString())
                    Next
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Runs the TerminalsList query from m_tables and builds one entry per row whose "IPEndPoint"
    ''' column parses as "ip:port". Rows that fail to parse are dropped, and the array is trimmed to
    ''' the rows kept. Any error in building the array shows a message box and returns Nothing.
    ''' </summary>
    Private Function LoadTerminalList() As CustomDataTypes.Terminals()

        Dim sqlforTerminals As String = Nothing

        ' m_tables must be filled, by LoadQueryList through LoadCheckedListBox type 1, before this
        ' runs.
        For i As Integer = 0 To m_tables.GetUpperBound(0)

            If m_tables(i).TableName = CustomDataTypes.TableNames.TerminalsList Then

                sqlforTerminals = m_tables(i).Query
                Exit For

            End If

        Next

        Dim table As DataTable = Nothing
        POKdb.ExecuteQuery(sqlforTerminals, table, "Table List", defaultAppSettings.ConnectionString)
        Dim terminals As CustomDataTypes.Terminals()

        Try

            terminals = New CustomDataTypes.Terminals(table.Rows.Count - 1) {}
            Dim i As Integer = 0
            For Each row As DataRow In table.Rows

                Dim rowEndPoint As EndPoint = Nothing
                Dim objList() As String

                Try
                    ' Splits on ':' and uses the parts at index 0 and 1 as IP and port; a missing
                    ' port or a non-numeric one throws and is traced here.
                    objList = row.Item("IPEndPoint").ToString.Split(CType(":", Char))
                    rowEndPoint = CommonProcedures.ConvertIpPortToIPEndPoint(objList(0), Integer.Parse(objList(1)))
                Catch ex As Exception
                    Trace.WriteLine("@LoadTerminalList / Error converting IP address or port.")
                    Trace.WriteLine("@ERROR: " & ex.Message)
                End Try
                ' The counter i moves only for good rows, so with 3 rows of which 1 is bad, slots
                ' 0 and 1 are filled and the ReDim below trims the array to length 2.
                If Not IsNothing(rowEndPoint) Then

                    terminals(i).TerminalId = CInt(row.Item("Id"))
                    terminals(i).Name = CStr(row.Item("Name"))
                    terminals(i).TerminalEndPoint = CType(rowEndPoint, IPEndPoint)
                    i += 1

                End If

            Next
            ' With no good rows this gives ReDim Preserve terminals(-1), which is an empty array.
            ReDim Preserve terminals(i - 1)
            Return terminals

        Catch ex As Exception

            MessageBox.Show("Error occupied while trying to load terminals list from BRARALIX DB." & _
                            vbCrLf & "Error message: " & ex.Message, "Error loading query list", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Reads configs\tables_list.xml, a path relative to the current directory. Each row becomes a
    ''' QueryToTable with placeholders filled. Rows whose TableName is not a member of TableNames
    ''' are skipped. Returns Nothing when the file is missing or reading it throws.
    ''' </summary>
    Private Function LoadQueryList() As CustomDataTypes.QueryToTable()

        Try

            If File.Exists("configs\tables_list.xml") = True Then 'xml file exists

                Dim queryArray As CustomDataTypes.QueryToTable()
                Dim ds As New DataSet
                Dim tablename As CustomDataTypes.TableNames

                ds.ReadXml("configs\tables_list.xml")

                ' Sized for every row and trimmed later, because rows with unknown names are
                ' skipped.
                queryArray = New CustomDataTypes.QueryToTable(ds.Tables(0).Rows.Count - 1) {}
                Dim i As Integer = 0
                For Each row As DataRow In ds.Tables(0).Rows

                    Try

                        tablename = CByte(System.Enum.Parse(GetType(CustomDataTypes.TableNames), CStr(row.Item("TableName"))))

                    Catch ex As Exception
                        Trace.WriteLine("@LoadQueryList / Unknown table name: " & CStr(row.Item("TableName")))
                        ' Skipping before i += 1 lets the next valid row reuse this slot.
                        Continue For
                    End Try

                    queryArray(i).TableName = tablename
                    queryArray(i).TableCaption = CStr(row.Item("TableCaption"))
                    queryArray(i).Query = CStr(row.Item("Query"))

                    Select Case queryArray(i).TableName

                        Case CustomDataTypes.TableNames.Schedules

                            Dim dtNow, dtNowPlusWeek As DateTime

                            ' %1 becomes the first day of the current week. %2 becomes that date
                            ' plus SchedulesWeekRange × 7 − 1 days, so a range of 2 covers 14 days
                            ' ending on day 13; a range of 0 or less makes both dates the same.
                            dtNow = CommonProcedures.CurrentWeekFirstDay(Now, True)

                            If defaultAppSettings.SchedulesWeekRange > 0 Then
                                dtNowPlusWeek = dtNow.AddDays((defaultAppSettings.SchedulesWeekRange * 7) - 1)
                            Else
                                dtNowPlusWeek = dtNow
                            End If

                            Dim sTemp As String
                            sTemp = queryArray(i).Query.Replace("%1", ConvertToSQLDate(dtNow))
                            queryArray(i).Query = sTemp.Replace("%2", ConvertToSQLDate(dtNowPlusWeek))

                        Case CustomDataTypes.TableNames.Groups_Departments

                            ' %1 becomes the department id list from the default settings.
                            queryArray(i).Query = queryArray(i).Query.Replace("%1", CustomDataTypes.defaultAppSettings.sDepartmentsIds)

                        Case CustomDataTypes.TableNames.TerminalsList

                            ' The terminal-list query gets the constant "1" for %1.
                            queryArray(i).Query = queryArray(i).Query.Replace("%1", "1")

                    End Select

                    i += 1

                Next

                ' Trims the array to the rows actually kept, for example 5 rows with 1 unknown
                ' name give length 4.
                ReDim Preserve queryArray(i - 1)
                Return queryArray

            Else
                Trace.WriteLine("@LoadQueryList / List of queries is not found.")
            End If

        Catch ex As Exception

            MessageBox.Show("Error occupied while trying to load query list. Please check file ""tables_list.xml""." & _
                            vbCrLf & "Error message: " & ex.Message, "Error loading query list", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds one DataTable per terminal for this table, or uses builtTables as given, then sends
    ''' them in passes until a pass has no failure. It returns the summary string, or False when the
    ''' sending loop throws. Status is written into the terminals array elements, so the caller sees
    ''' it after the call.
    ''' </summary>
    Private Function DataFromPOKtoTerminal(ByVal table As CustomDataTypes.QueryToTable, ByVal terminals As CustomDataTypes.Terminals(), _
                                   ByVal CurrentSettings As CustomDataTypes.AppSettings, Optional ByVal builtTables As DataTable() = Nothing) As Object


        LogsWriteLine("viaTCP.DataFromPOKtoTerminal STARTED")

        Dim res As String = Nothing
        Dim sResult As String = Nothing
        Dim terminalTables(terminals.Length - 1) As DataTable
        Dim query As String = Nothing

        'first let's "fill" query with departments (a SysX request hands the terminals' tables built)
        If builtTables IsNot Nothing Then terminalTables = builtTables
        ' When builtTables is given the upper bound is -1, so no query runs and builtTables must
        ' hold one table per terminal, in terminal order.
        For index As Integer = 0 To If(builtTables Is Nothing, terminals.GetUpperBound(0), -1)
            ' A failure for one terminal is swallowed and leaves its slot Nothing. The sending
            ' pass then throws on Rows.Count, and that exception is caught and logged, so the
            ' terminal is never sent to.
            Try
                query = CommonProcedures.FillQueryWithDepartments(table.Query, table.TableName, _
                                                              terminals(index).sDepIDs, _
                                                              CurrentSettings.SchedulesWeekRange, _
                                                              CurrentSettings.WinCEterminalType, _
                                                              terminals(index).TerminalId.ToString)

                ' Groups_Departments goes through a DataSet conversion and TerminalsList is built
                ' in memory. Every other table is filled directly by the query.
                Select Case table.TableName
                    Case CustomDataTypes.TableNames.Groups_Departments
                        Dim resultSet As DataSet = Nothing
                        POKdb.ExecuteQuery(query, resultSet, CurrentSettings.ConnectionString)
                        terminalTables(index) = DataSetManagement.DataTypeConvertor.DataSetToDataTable(resultSet, table.TableName.ToString)
                    Case CustomDataTypes.TableNames.TerminalsList
                        Dim resultTable As New DataTable
                        resultTable.TableName = table.TableName.ToString
                        resultTable.Columns.Add("Ip", GetType(String))
                        ' Lists the IP, the text before ':', of every loaded terminal except the
                        ' target itself; for terminals A, B and C, A's table holds the IPs of B
                        ' and C.
                        For iCount As Integer = 0 To m_terminals.GetUpperBound(0)
                            If terminals(index).TerminalEndPoint.Equals(CType(m_terminals(iCount).TerminalEndPoint, IPEndPoint)) = False Then
                                Dim objList() As String
                                objList = m_terminals(iCount).TerminalEndPoint.ToString.Split(CType(":", Char))
                                resultTable.Rows.Add(New Object() {objList(0)})
                            End If
                        Next
                        terminalTables(index) = resultTable
                    Case Else
                        POKdb.ExecuteQuery(query, terminalTables(index), table.TableName.ToString, CurrentSettings.ConnectionString)
                End Select

            Catch ex As Exception
            End Try
        Next
        'Now, terminalTables holds all tables ... let's sent them
        'proceed with sending if some terminals do not reply
        Try
            Dim isAllSent As Boolean = False
            ' Terminals with an empty table are marked as having no data and are not counted as
            ' failures, so they do not keep the loop going.
            Do
                isAllSent = True
                For i As Integer = 0 To terminals.GetUpperBound(0)
                    If terminals(i).RequestIsSent = True Then Continue For
                    If terminals(i).GetSendingTimes > defaultAppSettings.MaxRetryCount Then Continue For
                    ' No-data terminals are never retried, whatever their try count.
                    If terminals(i).IsNoDataToSend = True Then Continue For
                    Try
                        LogsWriteLine("trying to send request to terminal " &
                                      terminals(i).TerminalEndPoint.ToString() &
                                      ". Retry number: " &
                                      terminals(i).GetSendingTimes.ToString())
                        Application.DoEvents()
                        If terminalTables(i).Rows.Count = 0 Then
                            terminals(i).MarkAsNoData = True

                        ElseIf m_Sender.SendMessage(terminalTables(i), terminals(i).TerminalEndPoint, CustomDataTypes.MessageType.msgDataTable) = True Then
                            terminals(i).MarkAsSent = True
                            OutputForUser("Table sent to terminal " & terminals(i).TerminalEndPoint.ToString)
                        Else
                            isAllSent = False
                            terminals(i).MarkAsSent = False
                            LogsWriteLine("viaTCP.DataFromPOKtoTerminal / Error sending table """ & (table.TableName).ToString & """ to client " & terminals(i).TerminalEndPoint.ToString())
                            OutputForUser("Terminal " & terminals(i).TerminalEndPoint.ToString & " did not reply.")
                        End If
                    Catch ex As Exception
                        LogsWriteLine("Error while sending request to Terminals / " & ex.Message)
                    End Try

                Next i

                ' Even a fully sent pass waits SendingPause seconds, which gives terminals time to
                ' process the table before the next table is sent.
                If isAllSent Then
                    LogsWriteLine("Waiting for terminal to process Table.")
                    OutputForUser("Waiting for terminal to process Table.")
                    'Wait some time before send next table
                    Application.DoEvents()
                    Thread.Sleep(defaultAppSettings.SendingPause * 1000)
                Else

                    LogsWriteLine("One or more terminals did not reply.")
                    OutputForUser("One or more terminals did not reply.")

                    'Wait some time before send next table
                    LogsWriteLine("viaTCP.DataFromPOKtoTerminal / PAUSE")
                    OutputForUser("Waiting for unanswered terminals ...")
                    Application.DoEvents()
                    Thread.Sleep(defaultAppSettings.SendingPause * 1000)
                    LogsWriteLine("viaTCP.DataFromPOKtoTerminal / RESUME")
                    OutputForUser("Continue sending ...")
                End If
            Loop While (Not isAllSent)

            LogsWriteLine("viaTCP.DataFromPOKtoTerminal / Exit sending")

        Catch ex As Exception
            LogsWriteLine("@DataFromPOKtoTerminal / " & ex.Message)
            LogsWriteLine("@DataFromPOKtoTerminal END with ERROR")
            ' The Boolean overload of SendTables treats only this False as a failure; any string
            ' result counts as success.
            Return False
        End Try
        sResult = GenerateSendingSummary(terminals)
        res = res & sResult
        LogsWriteLine("viaTCP.DataFromPOKtoTerminal END")
        Return res

    End Function

    ''' <summary>
    ''' Sends each checked table to all checked terminals. Both arrays come from the check-list
    ''' indices, so LoadCheckedListBox must have loaded both lists.
    ''' </summary>
    Public Function SendTables(ByVal checkedTerminals As Integer(), ByVal checkedTables As Integer()) As Boolean

        Dim terminals As CustomDataTypes.Terminals() = GetCheckedTerminals(checkedTerminals)
        Dim res As Boolean = True 'assume that all tables will project send
        Dim tables As CustomDataTypes.QueryToTable() = GetCheckedTables(checkedTables)
        OutputForUser("Sending " & (tables.GetUpperBound(0) + 1).ToString & " table(s) to " & (terminals.GetUpperBound(0) + 1).ToString & " terminal(s).")
        For table As Integer = 0 To tables.GetUpperBound(0)
            OutputForUser((table + 1).ToString & ": Sending table '" & (tables(table).TableName).ToString & "' ... ")
            ' DataFromPOKtoTerminal returns a summary string on success, which never equals False,
            ' so res goes False only when its sending loop throws.
            If Not False.Equals(DataFromPOKtoTerminal(tables(table), terminals, CMSclient.m_settings)) Then
                Trace.WriteLine("@SendTables / Table " & (tables(table).TableName).ToString & " send  successfully to all terminals.")
            Else
                res = False
                Trace.WriteLine("@SendTables / Sending table " & (tables(table).TableName).ToString & " one or more terminals FAILED.")
            End If
            ' Resets the status so the next table's passes try every terminal again.
            For index As Integer = 0 To terminals.GetUpperBound(0)
                terminals(index).Clear()
            Next
            OutputForUser("Table '" & (tables(table).TableName).ToString & "' sending is complete.")
            OutputForUser(String.Empty)
        Next

        Return res

    End Function

    ''' <summary>
    ''' sysXTables: for a SysX request, each terminal's tables (in the order of checkedTables) instead
    ''' of the queries.
    ''' </summary>
    Public Function SendTables(ByVal checkedTerminals As CustomDataTypes.Terminals(), ByVal checkedTables As CustomDataTypes.QueryToTable(), _
                               Optional ByVal sysXTables As DataTable()() = Nothing) As String
        ' Returns the accumulated per-table text and summaries, and appends one SendingReport line
        ' per terminal and table.
        Dim res As String = Nothing
        Dim sRes As String = Nothing
        OutputForUser("Sending " & (checkedTables.GetUpperBound(0) + 1).ToString & " table(s) to " & (checkedTerminals.GetUpperBound(0) + 1).ToString & " terminal(s).")
        For table As Integer = 0 To checkedTables.GetUpperBound(0)
            sRes = (table + 1).ToString & ": Sending table '" & (checkedTables(table).TableName).ToString & "' ... "
            OutputForUser(sRes)
            res = res & sRes & vbCrLf
            ' sysXTables is indexed by terminal and then by table, so t(table) picks each
            ' terminal's table for this table index, in terminal order.
            res = res & DataFromPOKtoTerminal(checkedTables(table), checkedTerminals, CMSclient.m_settings, _
                                              If(sysXTables Is Nothing, Nothing, sysXTables.Select(Function(t) t(table)).ToArray()))
            For index As Integer = 0 To checkedTerminals.GetUpperBound(0)
                ' The count printed after OK~ or NO~ is GetSendingTimes − 1, so a terminal with 3
                ' tries that was sent gets "OK~2". A count of 0 means the terminal was never
                ' tried, as happens when its table could not be built. The status is cleared after
                ' the line is written so the next table starts fresh.
                SendingReport.Add(checkedTerminals(index).TerminalEndPoint.ToString & "|" & checkedTerminals(index).Name & "|" & checkedTables(table).TableName.ToString & "~" & _
                                  If(checkedTerminals(index).IsNoDataToSend, "No data~No such data in data base", If(checkedTerminals(index).GetSendingTimes = 0, "NO~Failed to get data from data base", _
                                  If(checkedTerminals(index).RequestIsSent, "OK~", "NO~") & (checkedTerminals(index).GetSendingTimes - 1).ToString)))
                'reinitialize sending status
                checkedTerminals(index).Clear()
            Next
            OutputForUser("Table '" & (checkedTables(table).TableName).ToString & "' sending is complete.")
            OutputForUser(String.Empty)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Optional; while unset, LogsWriteLine writes only to Trace.
    ''' </summary>
    Public Sub SetOutputForLogs(ByVal output As ListBox)
        m_LogOutput = output
    End Sub
    ''' <summary>
    ''' Always traces. With a log list box set, it appends the text, repaints at once and selects
    ''' the last item so the list scrolls to it; the repaint matters because the sending loops block
    ''' the message pump.
    ''' </summary>
    Private Sub LogsWriteLine(ByVal text As String)
        Trace.WriteLine(text)
        If IsNothing(m_LogOutput) = False Then
            m_LogOutput.Items.Add(text)
            m_LogOutput.Refresh()
            m_LogOutput.SelectedIndex = m_LogOutput.Items.Count - 1
        End If
    End Sub
    Public Sub SetOutputForUser(ByVal output As ListBox)
        m_OutputForUser = output
    End Sub
    ''' <summary>
    ''' Writes only to the user list box when one is set; the text is not traced.
    ''' </summary>
    Public Sub OutputForUser(ByVal text As String)
        If IsNothing(m_OutputForUser) = False Then
            m_OutputForUser.Items.Add(text)
            m_OutputForUser.Refresh()
            m_OutputForUser.SelectedIndex = m_OutputForUser.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Lists each terminal's status and tallies the totals. The text goes to the log, to the user
    ''' box and to the returned string.
    ''' </summary>
    Private Function GenerateSendingSummary(ByVal terminals As CustomDataTypes.Terminals()) As String
        Dim res As String = Nothing
        Dim sRes As String = Nothing
        Dim nonSucceeded As Integer = 0
        Dim allRequest As Integer = 0
        Dim noDataterminals As Integer = 0
        LogsWriteLine(String.Empty)
        LogsWriteLine("@Sending Summary")
        LogsWriteLine("---------------------------------------------")
        OutputForUser(String.Empty)
        sRes = "Summary"
        OutputForUser(sRes)
        res = res & sRes & vbCrLf
        sRes = "---------------------------------------------"
        OutputForUser(sRes)
        res = res & sRes & vbCrLf
        For i As Integer = 0 To terminals.GetUpperBound(0)
            ' A no-data terminal gets one line; every other terminal gets a line with its Sent
            ' flag and a line with its try count.
            If terminals(i).IsNoDataToSend = True Then
                sRes = "No data were collected for sending to terminal " & terminals(i).TerminalEndPoint.ToString
            Else
                sRes = "Terminal: " & terminals(i).TerminalEndPoint.ToString & ", send " & terminals(i).RequestIsSent.ToString
                LogsWriteLine(sRes)
                OutputForUser(sRes)
                res = res & sRes & vbCrLf
                sRes = "           number of tries to send " & terminals(i).GetSendingTimes.ToString
            End If

            LogsWriteLine(sRes)
            OutputForUser(sRes)
            res = res & sRes & vbCrLf
            allRequest = allRequest + 1
            ' Only unsent terminals are tallied: those with no data are counted as no data and the
            ' rest as failed.
            If terminals(i).RequestIsSent = False Then
                If terminals(i).IsNoDataToSend = True Then
                    noDataterminals = noDataterminals + 1
                Else
                    nonSucceeded = nonSucceeded + 1
                End If
            End If
        Next
        sRes = "---------------------------------------------"
        LogsWriteLine(sRes)
        OutputForUser(sRes)
        res = res & sRes & vbCrLf
        sRes = "All request number: " & allRequest.ToString
        LogsWriteLine(sRes)
        OutputForUser(sRes)
        res = res & sRes & vbCrLf
        ' Successes are derived as total − failed − no data; for example, 4 terminals with 1
        ' failed and 1 no-data give "Successfully sent: 2, failed 1, no Data to send 1".
        sRes = "Successfully sent: " & (allRequest - nonSucceeded - noDataterminals).ToString & ", failed " & nonSucceeded.ToString & ", no Data to send " & noDataterminals.ToString
        LogsWriteLine(sRes)
        OutputForUser(sRes)
        res = res & sRes & vbCrLf
        sRes = String.Empty
        LogsWriteLine(sRes)
        OutputForUser(sRes)
        res = res & sRes & vbCrLf

        Return res

    End Function
End Class
