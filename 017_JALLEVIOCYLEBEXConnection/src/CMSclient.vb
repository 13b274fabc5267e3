Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.SQLClient
Imports JALLEVIO.CYLEBEX.Procedures
Imports System.Net
Imports JALLEVIO.Common.Max
Imports JALLEVIO.Security.Cryptography

Public Class CMSclient
    ''' <summary>
    ''' Shared by every instance and call: ManagePOKclientRequest resets it to the defaults and sets
    ''' the connection string for each request, and the clockings path of ReceivedObjectAnalyzer
    ''' reuses whatever connection string the last request left here.
    ''' </summary>
    Public Shared m_settings As CustomDataTypes.AppSettings
    Private Shared m_clockingsResults() As clockingsResults = Nothing
    Public Structure clockingsResults
        Dim CMSclientIP As String
        Dim sTerminalsIPs() As String
    End Structure

    ''' <summary>
    ''' Sends clockings messages to the database and replies to the sender, and hands request
    ''' messages to ManagePOKclientRequest. Any other message type falls through and returns
    ''' Nothing.
    ''' </summary>
    Public Function ReceivedObjectAnalyzer(ByVal MsgType As CustomDataTypes.MessageType, ByVal data As Object, ByVal ClientIP As System.Net.IPAddress) As String
        Select Case MsgType
            Case CustomDataTypes.MessageType.msgUpdateINNtable
                System.Diagnostics.Trace.WriteLine("Clockings from Terminal received !!! ")
                'Receive the clockings 
                Dim _receivedClockings As CustomDataTypes.ClockingsToCMS = CType(data, CustomDataTypes.ClockingsToCMS)
                Dim nSavedRowsToFromDB As Integer = 0
                Dim sError, strToSend As String
                ' Covers clockings that arrive before any request has set a connection string; the
                ' default connection string is used then.
                If IsNothing(m_settings.ConnectionString) Then
                    m_settings.ConnectionString = CustomDataTypes.defaultAppSettings.ConnectionString
                End If


                ' nSavedRowsToFromDB starts at 0 and is tested below, where -1 selects the failure
                ' reply instead of the saved-row count.
                sError = POKdb.UpdateRegistrationTableInBRARALIX(_receivedClockings.Clockings, m_settings.ConnectionString, ClientIP.ToString, _receivedClockings.iUserID, nSavedRowsToFromDB, String.Empty)
                'Send Confirmation

                strToSend = Integer.MaxValue.ToString & "|" & ClientIP.ToString & "|"
                If nSavedRowsToFromDB = -1 Then
                    strToSend &= CInt(CustomDataTypes.ReplyToBRARALIX.failed).ToString & "|0"
                Else
                    strToSend &= CInt(CustomDataTypes.ReplyToBRARALIX.terminalClockingsReceived).ToString & "|" & nSavedRowsToFromDB.ToString
                End If

                If _receivedClockings.iUserID = -33 Then ' Special user: no confirmation is sent
                    Return sError
                End If
                ' sPOKip goes to the two-argument SendResult, which splits it on ':' and so
                ' expects "address:port" text. Any send outcome is appended to the database error
                ' text.
                Return sError & SendResult(_receivedClockings.sPOKip, strToSend)
            Case CustomDataTypes.MessageType.msgPOKclient, CustomDataTypes.MessageType.msgDataSet
                System.Diagnostics.Trace.WriteLine("BRARALIX request received !!! ")
                Dim dstrueq As New DataSet
                dstrueq = CType(data, DataSet)
                Return ManagePOKclientRequest(dstrueq, ClientIP)
        End Select
        ' Reached only for message types not listed above.
        Return Nothing
    End Function

    ''' <summary>
    ''' SplitDataSet gives the header table at index 0 (Id, connection string, msgType, port,
    ''' UserID, CMSRequestType), the terminals at index 1 and, optionally, a query list at index 2.
    ''' Returns the summary text for the log.
    ''' </summary>
    Private Function ManagePOKclientRequest(ByVal RequestDs As DataSet, ByVal ClientIP As System.Net.IPAddress) As String
        Dim timeStart As Date
        timeStart = Now
        Dim bSendResult As Boolean = True
        Dim dsServados() As DataTable = CommonProcedures.SplitDataSet(RequestDs)

        ' A dataset that cannot be split is rejected before anything is sent or any settings are
        ' changed.
        If IsNothing(dsServados) Then
            Dim strFailure As String = "Request from client " & ClientIP.ToString & " is not recognized and all commands were aborted."
            Return strFailure
        End If

        ' Done for each request so that values from an earlier client do not carry over, apart
        ' from the connection string set just below.
        m_settings = CustomDataTypes.defaultAppSettings ' getting defaults

        Dim myTerminals(dsServados(1).Rows.Count - 1) As CustomDataTypes.Terminals
        myTerminals = CommonProcedures.DataTableToTerminals(dsServados(1), m_settings.sDepartmentsIds)

        Dim strSummary As String = "Request id" & vbNewLine & dsServados(0).Rows(0).Item("Id") & vbNewLine

        ' When the plain connection string is DBNull, the coded column is decoded instead;
        ' otherwise the "Provider" part is stripped from the plain string.
        If IsDBNull(dsServados(0).Rows(0).Item("connectionStr")) Then ' SysX clients send it coded
            m_settings.ConnectionString = TwoWayCoding.Decode(CStr(dsServados(0).Rows(0).Item("codedConStr")), 85264)
        Else
            m_settings.ConnectionString = Sql.RemoveConnStrSubSection(CStr(dsServados(0).Rows(0).Item("connectionStr")), "Provider") ' getting connectionString of current BRARALIX
        End If
        If (m_settings.ConnectionString.LastIndexOf("=") = m_settings.ConnectionString.Length - 1) Then
            m_settings.ConnectionString &= ClientIP.ToString
        End If

        Dim cms As New SenderCMS

        ' msgType is stored as text, so it is compared with the enum member names.
        Select Case dsServados(0).Rows(0).Item("msgType")
            Case ((CustomDataTypes.MessageType.All_Data_Request).ToString)
                ' Handles the CMS table request
                Dim dstrueq() As CustomDataTypes.QueryToTable
                Dim sysXTables()() As DataTable = Nothing
                ' Without a third table, each terminal's table set is fetched separately. The
                ' query list is then built from the first terminal's tables, and Enum.Parse throws
                ' for a table name that is not a TableNames member. With no terminals, the list is
                ' empty.
                If dsServados.Length > 2 Then
                    dstrueq = CommonProcedures.DataTableToQueryList(dsServados(2))
                Else ' SysX names its tables: they come from its database, as the web clocks get them (007)
                    Dim tableSource As New JALLEVIO.CRegWeb.Remoting.SyncClient.clsSyncClient(m_settings.SchedulesWeekRange)
                    sysXTables = myTerminals.Select(Function(t) tableSource.GetRequestTables(RequestDs, t.TerminalId, t.sDepIDs)).ToArray()
                    dstrueq = If(sysXTables.Length = 0, New CustomDataTypes.QueryToTable() {}, sysXTables(0).Select(Function(t) New CustomDataTypes.QueryToTable With { _
                        .TableName = CType([Enum].Parse(GetType(CustomDataTypes.TableNames), t.TableName), CustomDataTypes.TableNames), .TableCaption = t.TableName}).ToArray())
                End If
                ' sysXTables stays Nothing when the query list came from the third table.
                strSummary &= cms.SendTables(myTerminals, dstrueq, sysXTables)  ' Send the CMS table UPDATE to the BRARALIX 
                bSendResult = True

            Case ((CustomDataTypes.MessageType.Data_Request).ToString)
                Try
                    ' A parse failure here is caught below. That handler replaces the whole
                    ' summary, including the request id line.
                    Dim CMSreqType As CustomDataTypes.CMSRequestType = CType([Enum].Parse(GetType(CustomDataTypes.CMSRequestType), CStr(dsServados(0).Rows(0).Item("CMSRequestType"))), CustomDataTypes.CMSRequestType)
                    Dim ClientIPendPoint As String = Nothing

                    Try
                        ' A missing or invalid port does not stop the deletion; the endpoint is
                        ' simply passed as Nothing.
                        ClientIPendPoint = CommonProcedures.ConvertIpPortToIPEndPoint(ClientIP, CInt(dsServados(0).Rows(0).Item("port"))).ToString

                    Catch ex As Exception
                        System.Diagnostics.Trace.WriteLine("@ManagePOKclientRequest/" & "Could not get BRARALIX client IP address or port.")
                        System.Diagnostics.Trace.WriteLine("@ManagePOKclientRequest/" & "ERROR: " & ex.Message)
                        ClientIPendPoint = Nothing
                    End Try

                    ' Sends the request for deletion to the terminals
                    ' Waits for each callback to confirm the terminal has received the command and sends individual confirmations to the BRARALIX 
                    strSummary &= cms.ReceiveDeleteClocking(myTerminals, CMSreqType, ClientIPendPoint, CInt(dsServados(0).Rows(0).Item("UserID")), m_settings)
                    bSendResult = False  ' don't send  SUMMARY because individual confirmations are sent

                Catch ex As Exception
                    strSummary = "ERROR: " & ex.Message & vbNewLine & "Sending ABORTED."
                End Try


            ' No work is done here, but the elapsed time and the sending report are still added
            ' and sent below.
            Case ((CustomDataTypes.MessageType.msgDataSet).ToString)
        End Select


        ' Check the time taken 
        Dim ts As TimeSpan = (Now).Subtract(timeStart)
        strSummary &= "Time taken: " & ts.ToString & "." & vbNewLine

        ' Send the report lines to BRARALIX through the Net; the summary stays in the log
        If bSendResult Then
            ' The report goes to the address the request came from, on the port given in the
            ' header table.
            strSummary &= SendResult(ClientIP.ToString, CInt(dsServados(0).Rows(0).Item("port")), String.Join(vbCrLf, cms.SendingReport))
        End If

        Return strSummary ' Means all commands were sent
    End Function

    ' This for calling from callbacks and deletin clockings
    Private Function SendResult(ByVal ClientIPendPoint As String, ByVal textToSend As String) As String
        Dim ipEndPoint() As String = Nothing

        Try
            ' Splitting a Nothing endpoint throws, and that is reported as "not sent" instead of
            ' being raised.
            ipEndPoint = ClientIPendPoint.Split(":"c)
        Catch ex As Exception
            Return "SUMMARY to BRARALIX client was NOT sent."
        End Try

        Return SendResult(ipEndPoint(0), Int32.Parse(ipEndPoint(1)), textToSend)
    End Function

    ' This for calling specifically from Summaries 
    Private Function SendResult(ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal textToSend As String) As String
        Dim summaryResult As String = Nothing
        Dim cms As New SenderCMS
        ' The report is queued before the ping, so it stays available for the client even when the
        ' ping or the send fails.
        Listener.AddReport(ClientPort, textToSend) ' the client polls for it by request id (the port)

        ' Just a quick check
        summaryResult &= "Ping to client. Pinging " & ClientIP & vbNewLine
        ' Waits up to 1000 ms. With no reply, no send is attempted at all.
        If My.Computer.Network.Ping(ClientIP, 1000) Then
            summaryResult &= "Reply from " & ClientIP & vbNewLine
        Else
            summaryResult &= "Request timed out." & vbNewLine
            summaryResult &= "SUMMARY to BRARALIX client was NOT sent."
            Return summaryResult
        End If

        Dim iNoOfRetries As Byte = 0
        ' Tries at most three times. Two failures and then a success leave the counter at 2, which
        ' counts as sent; three failures leave it at 3.
        While Not cms.SendMessage(textToSend, ClientIP, ClientPort, CustomDataTypes.MessageType.msgQueryToDataTable)
            iNoOfRetries = CByte(iNoOfRetries + 1)

            If iNoOfRetries = 3 Then
                Exit While
            End If
        End While


        ' The counter reaches 3 only when all three attempts failed.
        If iNoOfRetries = 3 Then
            summaryResult &= "SUMMARY to BRARALIX client was NOT sent."
        Else
            summaryResult &= "SUMMARY to BRARALIX client is sent."
        End If

        Return summaryResult
    End Function
End Class
