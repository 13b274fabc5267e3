' Builds terminal lookups from the terminal database. It turns a "host:port" string into an end
' point, and turns a set of terminal IDs into either a DataTable of selected terminals or a list
' of web clock records. Both ID paths create a TerminalInterface from the connection string, read
' all terminals with GetTerminalsNoCMS and their department links with GetTerminalDeps, keep only
' the requested IDs, and join each terminal's department IDs into a comma-separated string. Bad
' input or a failed conversion usually yields Nothing instead of an exception. The file also
' defines a sending-status enum and the structure that the table path fills.
Option Strict On
Imports JALLEVIO.BRARALIX.TerminalFacade
Imports JALLEVIO.Common.Max
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports System.Net

Public Class SysXcommon
    ''' <summary>
    ''' Analyzes the IP end point from a String. Returns Nothing if the string is wrong.
    ''' </summary>
    ''' <param name="CMSendPoint">The CM send point.</param>
    Public Shared Function AnalyzeCMSaddress(ByVal CMSendPoint As String) As EndPoint
        '0. Analyze IP String
        '0.1 Parse adress and port
        Dim CMSplitString() As String = CMSendPoint.Split(New [Char]() {":"c})
        'check if the split string is correct
        Try
            Int32.Parse(CMSplitString(1))
        Catch ex As Exception
            '0.5.0.1 The port is not an integer
            Return Nothing
        End Try
        If CMSplitString.Length < 2 Then
            Return Nothing
        Else
            ' CInt cannot fail here, because the port already parsed as an Int32 above.
            Return CommonProcedures.ConvertIpPortToIPEndPoint(CMSplitString(0), CInt(CMSplitString(1)))
        End If
    End Function

    ''' <summary>
    ''' Splits input such as "3,7,12" into {3,7,12}. If any entry does not parse as an integer, the
    ''' whole call traces a message and returns Nothing.
    ''' </summary>
    Public Shared Function CreateTerminalsDt(ByVal conStr As String, ByVal sTermIDs As String) As DataTable
        Dim selectedTerms() As TerminalsStatus = Nothing
        Dim terminalIDs As Integer() = Nothing
        Dim tempstr() As String
        Try
            tempstr = sTermIDs.Split(CChar(","))
            ReDim terminalIDs(tempstr.Length - 1)
            For i As Integer = 0 To tempstr.Length - 1
                terminalIDs(i) = Int32.Parse(tempstr(i))
            Next
        Catch ex As Exception
            Trace.WriteLine(My.Resources.TraceTxt.failedToConvertTermLstSysX)
            Return Nothing
        End Try
        ' selectedTerms is passed ByRef, so the other overload allocates and fills it.
        Return CreateTerminalsDt(conStr, terminalIDs, selectedTerms)
    End Function

    ''' <summary>
    ''' Rows follow the order of GetTerminalsNoCMS, not the order of terminalIDs. selectedTerms is
    ''' resized to terminalIDs.Length, and only the first selectedTermsCount entries are set. With
    ''' duplicate IDs or unknown IDs, the trailing entries keep default values. A Nothing or empty
    ''' list returns Nothing before selectedTerms is touched.
    ''' </summary>
    Public Shared Function CreateTerminalsDt(ByVal conStr As String, ByVal terminalIDs As Integer(), ByRef selectedTerms() As TerminalsStatus) As DataTable
        If IsNothing(terminalIDs) OrElse terminalIDs.Length < 1 Then
            Return Nothing
        End If
        Dim tab As New DataTable
        tab.TableName = "Selected_Terminals"
        tab.Columns.Add("Id", GetType(Integer))
        tab.Columns.Add("Name", GetType(String))
        tab.Columns.Add("IPEndPoint", GetType(String))
        tab.Columns.Add("DepartmentId", GetType(String))

        Dim termint As New TerminalInterface(conStr)
        Dim allTerms As DataRow() = termint.GetTerminalsNoCMS()
        ' One buffer is reused for every row, in column order Id, Name, IPEndPoint (from ADDRESS),
        ' DepartmentId. Rows.Add copies the values into a new row, so reuse is fine.
        Dim termsStr(3) As Object
        Dim IndexOfCurrentTerminal As Integer = -1
        Dim selectedTermsCount As Integer = 0
        Dim depTab As DataTable = termint.GetTerminalDeps
        ReDim selectedTerms(terminalIDs.Length - 1)
        Dim forTerminal As Integer
        For forLoop1 As Integer = 0 To allTerms.Length - 1

            termsStr(0) = allTerms(forLoop1).Item("ID")
            IndexOfCurrentTerminal = Array.IndexOf(terminalIDs, CInt(termsStr(0)))
            'If the terminal exist in the list of terminals then add data in selected terminals
            If IndexOfCurrentTerminal > -1 Then
                termsStr(1) = allTerms(forLoop1).Item("NAME")
                termsStr(2) = allTerms(forLoop1).Item("ADDRESS")
                selectedTerms(selectedTermsCount).TerminalId = CInt(termsStr(0))
                selectedTerms(selectedTermsCount).Name = CStr(termsStr(1))
                selectedTerms(selectedTermsCount).address = CStr(termsStr(2))
                selectedTermsCount += 1
                Dim strBuilder As System.Text.StringBuilder
                ' For terminal 7 with DEP_ID rows 2 and 5, the column becomes "2,5". With no rows
                ' it is "".
                Dim drDeps() As DataRow = depTab.Select("TERMINAL_ID = " & CStr(termsStr(0)))
                If IsNothing(drDeps) OrElse drDeps.Length < 1 Then
                    termsStr(3) = ""
                Else
                    strBuilder = New System.Text.StringBuilder
                    For forTerminal = 0 To drDeps.Length - 1
                        If strBuilder.Length > 0 Then
                            strBuilder.Append("," & drDeps(forTerminal).Item("DEP_ID").ToString)
                        Else
                            strBuilder.Append(drDeps(forTerminal).Item("DEP_ID"))
                        End If
                    Next
                    termsStr(3) = strBuilder.ToString
                End If
                tab.Rows.Add(termsStr)
            End If
        Next
        Return tab
    End Function

    '###################################################################################################
    Public Enum SendingStatus As Byte
        abortSending = 0
        notStarted
        sending
        sendingComplete
        listeningForReports
        closingListener
        listenerIsClosed
        ' The names the CMS client form uses.
        Ready = notStarted
        Not_Start = abortSending
        Waiting_CMS = sendingComplete
        Get_Status = listeningForReports
        Force_Close = closingListener
        Stop_GetStatus = listenerIsClosed
    End Enum
    Public Structure TerminalsStatus
        Public TerminalId As Integer
        Public address As String
        Public Name As String
    End Structure

    ''' <summary>
    ''' Returns Nothing for an empty ID list, when there are no terminals at all, or when building
    ''' the list throws.
    ''' </summary>
    Public Shared Function CreateWebClockArray(ByVal conStr As String, ByVal terminalIDs As Integer()) As List(Of CustomDataTypes.TerminalWeb)
        If IsNothing(terminalIDs) OrElse terminalIDs.Length < 1 Then
            Return Nothing
        End If
        Dim termint As New TerminalInterface(conStr)
        Dim dtDeps As DataTable
        Dim allTerms As DataRow() = termint.GetTerminalsNoCMS()
        dtDeps = termint.GetTerminalDeps
        If allTerms Is Nothing OrElse allTerms.Length = 0 Then
            Return Nothing
        End If
        ' Clone copies only the schema, and ImportRow then copies each row in. This gives one
        ' table that DataTable.Select can filter by ID.
        Dim dt As DataTable = allTerms(0).Table.Clone()
        Dim dr As DataRow
        For Each dr In allTerms
            dt.ImportRow(dr)
        Next
        Try
            Return DataTableToWebClockArray(terminalIDs, dt, dtDeps)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function DataTableToWebClockArray(ByVal WebClockIDs As Integer(), _
                                                     ByVal dtTerminals As DataTable, _
                                                     ByVal dtDeps As DataTable) As List(Of CustomDataTypes.TerminalWeb)
        ' The output follows the order of WebClockIDs. IDs with no terminal row are skipped, and
        ' duplicate IDs give duplicate entries. For each ID, only the first matching row is used.
        Dim ArrayLen As Integer = WebClockIDs.Length - 1
        Dim retArray As New List(Of CustomDataTypes.TerminalWeb)
        For forLoop As Integer = 0 To ArrayLen
            Dim webClockId As Integer = WebClockIDs(forLoop)
            Dim sSelect As String = "ID = " & webClockId
            Dim terminalRows As DataRow() = dtTerminals.Select(sSelect)
            If (Not terminalRows Is Nothing) AndAlso terminalRows.Length > 0 Then
                Dim terminal As CustomDataTypes.TerminalWeb = DataRowToWebClock(terminalRows(0))
                ' Department IDs are looked up by the requested ID, which matches the row's ID.
                terminal.sDeps = GetDepString(webClockId, dtDeps)
                retArray.Add(terminal)
            End If
        Next
        Return retArray
    End Function

    ''' <summary>
    ''' Reads only ID, license key and name. The remaining TerminalWeb fields stay at their defaults
    ''' until the caller sets them, as sDeps is set above.
    ''' </summary>
    Private Shared Function DataRowToWebClock(ByVal Row As DataRow) As CustomDataTypes.TerminalWeb
        Const COL_ID As String = "ID"
        Const COL_LICENSE As String = "WEB_LICENSE_KEY"
        Const COL_NAME As String = "NAME"
        Dim ret As New CustomDataTypes.TerminalWeb
        ret.TerminalID = DBResultToInt(Row.Item(COL_ID))
        ret.sLicense = DBResultToString(Row.Item(COL_LICENSE))
        ret.Name = DBResultToString(Row.Item(COL_NAME))
        Return ret
    End Function

    Private Shared Function GetDepString(ByVal iTerminalId As Integer, _
                                         ByVal dtDeps As DataTable) As String
        Const COL_DEP_ID As String = "DEP_ID"
        ' Same joining rule as the DataTable path. For DEP_ID values 2 and 5 the result is "2,5".
        Dim sSelect As String = "TERMINAL_ID = " & iTerminalId
        Dim retString As String = String.Empty
        Dim depRows As DataRow() = dtDeps.Select(sSelect)
        If (depRows Is Nothing) OrElse depRows.Length = 0 Then
            Return retString
        End If
        Dim depRow As DataRow
        Dim depid As Integer
        For Each depRow In depRows
            If retString.Length > 0 Then retString &= ","
            ' A DEP_ID that is DBNull makes CInt throw. That exception reaches the Try in
            ' CreateWebClockArray, so the whole list becomes Nothing.
            depid = CInt(depRow.Item(COL_DEP_ID))
            retString &= depid
        Next

        Return retString
    End Function
End Class
