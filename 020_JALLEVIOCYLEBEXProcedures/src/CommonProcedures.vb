' Shared helper functions that parse addresses and ports, find the start of a week, and pack
' terminal lists, query lists and client request parameters into DataTables, then unpack them
' again. A terminal list makes a round trip through these helpers: TerminalsToDataTable writes
' each terminal's departments as one comma-separated string, and DataTableToTerminals expands that
' string into one row per department with DepartmentRows. ExtractTerminals then filters and
' deduplicates those rows, and AssignDepartments rebuilds each terminal's department string.
' FillQueryWithDepartments fills SQL templates, using ToSafeIdList and CurrentWeekFirstDay. No
' member holds state, so calls can come in any order.
Imports JALLEVIO.Security.Cryptography.TwoWayCoding
Imports JALLEVIO.Common.Max
Imports JALLEVIO.Convert
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports System.Text

Public Class CommonProcedures

#Region "STRING parsing"

  ''' <summary>
  ''' Returns Nothing for any text Parse rejects, including Nothing itself, instead of letting the
  ''' exception reach the caller.
  ''' </summary>
  Public Shared Function StringToIPAddress(ByVal sIpStringAddress As String) As Net.IPAddress
    Dim IPAddress As Net.IPAddress = Nothing
    Try
      IPAddress = Net.IPAddress.Parse(sIpStringAddress)
    Catch ex As Exception
      Return Nothing
    End Try
    Return IPAddress
  End Function


  ''' <summary>
  ''' The string overload passes an unparsable address on as Nothing, so the result is Nothing
  ''' instead of an exception.
  ''' </summary>
  Public Shared Function ConvertIpPortToIPEndPoint(ByVal sHostIP As String, ByVal HostPort As Int32) As Net.IPEndPoint
    Return ConvertIpPortToIPEndPoint(StringToIPAddress(sHostIP), HostPort)
  End Function

  Public Shared Function ConvertIpPortToIPEndPoint(ByVal HostIP As Net.IPAddress, ByVal HostPort As Int32) As Net.IPEndPoint
    If IsNothing(HostIP) Then
      Return Nothing
    End If
    ' Ports are accepted only from 1 to 65535, so port 0 is rejected here even though IPEndPoint
    ' would accept it.
    If HostPort > 65535 Or HostPort < 1 Then
      Return Nothing
    End If


    Dim HostIE As New Net.IPEndPoint(HostIP, HostPort)
    Return HostIE
  End Function

  ''' <summary>
  ''' Converts Domain name to IP Address
  ''' </summary>
  ''' <param name="domainName">Domain name or IP Address</param>
  ''' <returns>Returns IP Address if one is provided as a domainName, Nothing if unsuccessfull</returns>
  Public Shared Function ConvertDomainNameToIP(ByVal domainName As String) As Net.IPAddress
    Dim ipAddress As Net.IPAddress = Nothing
    Try
      ' A host that does not answer a ping within 2000 ms returns Nothing before any DNS lookup is
      ' made. A ping or lookup that throws leaves ipAddress as Nothing, because the Catch below is
      ' empty.
      If Not My.Computer.Network.Ping(domainName, 2000) Then
        Return Nothing
      End If
      Dim ipEntry As Net.IPHostEntry = Net.Dns.GetHostEntry(domainName)
      ' Takes only the first address DNS returns. On a dual-stack host this can be an IPv6 address
      ' rather than IPv4.
      ipAddress = ipEntry.AddressList(0)
    Catch ex As Exception
    End Try

    Return ipAddress
  End Function

#End Region

#Region "Convert enumeration values"

  ''' <summary>
  ''' Steps back by the weekday number minus the start day's number. Example with Monday forced:
  ''' Wednesday (3) gives AddDays(-3+1), which is the Monday two days earlier. Sunday is first
  ''' raised from 0 to 7, giving AddDays(-6), the Monday before it. Any exception returns Nothing,
  ''' which for a DateTime is DateTime.MinValue.
  ''' </summary>
  Public Shared Function CurrentWeekFirstDay(ByVal datDay As DateTime, Optional ByVal bForceMondayAsFirstDayOfWeek As Boolean = False) As DateTime
    Try
      Dim datFirstDayOfWeek As DateTime
      Dim iDayOfWeek As Byte
      Dim iWeekStartDay As DayOfWeek
      If bForceMondayAsFirstDayOfWeek Then
        iWeekStartDay = DayOfWeek.Monday
      Else
        iWeekStartDay = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
      End If
      iDayOfWeek = CType(datDay.DayOfWeek, Byte)
      ' Without this step, a Sunday with a Monday week start would give AddDays(+1), the following
      ' Monday, instead of the Monday that began its week.
      If iDayOfWeek = DayOfWeek.Sunday And iWeekStartDay = DayOfWeek.Monday Then
        iDayOfWeek = 7
      End If
      datFirstDayOfWeek = datDay.AddDays(-iDayOfWeek + iWeekStartDay)
      Return datFirstDayOfWeek
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

#End Region

#Region "CREATE DATATABLEs with custom structure"

  ''' <summary>
  ''' The short overload passes empty strings for the table list and the time bank range. Those
  ''' values are written only for an All_Data_Request from SystemX.
  ''' </summary>
  Public Shared Function CreateCMSclientDataTable(ByVal msgType As CustomDataTypes.MessageType, _
                                                  ByVal sendingIndex As Integer, _
                                                  ByVal listenerPort As Integer, _
                                                  ByVal requestType As CustomDataTypes.CMSRequestType, _
                                                  ByVal clientType As CustomDataTypes.ClientApplication, _
                                                  ByVal ConStr As String, ByVal userID As Integer) As DataTable
    Return CreateCMSclientDataTable(msgType, sendingIndex, listenerPort, requestType, clientType, String.Empty, ConStr, String.Empty, String.Empty, userID)
  End Function

  Public Shared Function CreateCMSclientDataTable(ByVal msgType As CustomDataTypes.MessageType, _
                                                   ByVal sendingIndex As Integer, _
                                                   ByVal listenerPort As Integer, _
                                                   ByVal requestType As CustomDataTypes.CMSRequestType, _
                                                   ByVal clientType As CustomDataTypes.ClientApplication, _
                                                   ByVal sendingTablesIndexes As String, _
                                                   ByVal ConStr As String, _
                                                   ByVal timeBankFrom As String, _
                                                   ByVal timeBankTo As String, ByVal userID As Integer) As DataTable

    ' Builds a single-row table of eleven columns, and the positions in tableRow must match the
    ' order the columns are added. Every optional cell starts as Nothing; the Select Case below
    ' fills cells by message type and client type.
    Dim cmsClientTable As New DataTable
    cmsClientTable.TableName = CustomDataTypes.TableNames.POKclientConfig.ToString
    'column names
    cmsClientTable.Columns.Add("Id", GetType(Integer))
    cmsClientTable.Columns.Add("port", GetType(Integer))
    cmsClientTable.Columns.Add("msgType", GetType(String))
    cmsClientTable.Columns.Add("connectionStr", GetType(String))
    cmsClientTable.Columns.Add("CMSRequestType", GetType(String))
    cmsClientTable.Columns.Add("UserID", GetType(Integer))
    cmsClientTable.Columns.Add("clientApplication", GetType(Byte))
    cmsClientTable.Columns.Add("tables", GetType(String))
    cmsClientTable.Columns.Add("codedConStr", GetType(String))
    cmsClientTable.Columns.Add("timeBankFrom", GetType(String))
    cmsClientTable.Columns.Add("timeBankTo", GetType(String))
    Dim tableRow(10) As Object


    tableRow(0) = sendingIndex
    tableRow(1) = listenerPort
    tableRow(2) = msgType.ToString
    ' The plain connection string goes into connectionStr only for WEB_MANAGER clients. SystemX
    ' clients instead get an encoded copy in codedConStr, set below.
    If clientType = CustomDataTypes.ClientApplication.WEB_MANAGER Then
      tableRow(3) = ConStr
    Else
      tableRow(3) = Nothing
    End If


    tableRow(4) = Nothing
    tableRow(5) = userID
    tableRow(6) = clientType
    tableRow(7) = Nothing
    tableRow(8) = Nothing
    tableRow(9) = Nothing
    tableRow(10) = Nothing

    Select Case msgType
      Case CustomDataTypes.MessageType.Data_Request

        tableRow(4) = requestType.ToString
        tableRow(5) = userID

        'add connection string parameters if it's SaaS version
        If clientType = CustomDataTypes.ClientApplication.SystemX Then
          tableRow(6) = CustomDataTypes.ClientApplication.SystemX
          ' ConStr is encoded with Encode and the fixed value shown before it is stored in
          ' codedConStr. Other message types never fill CMSRequestType, tables, codedConStr or the
          ' time bank columns.
          tableRow(8) = Encode(ConStr, 85264)
        End If

      Case CustomDataTypes.MessageType.All_Data_Request
        'specify parameters, depending on a SaaS version
        If clientType = CustomDataTypes.ClientApplication.SystemX Then
          tableRow(5) = userID
          tableRow(6) = CustomDataTypes.ClientApplication.SystemX
          tableRow(7) = sendingTablesIndexes
          tableRow(8) = Encode(ConStr, 85264)
          tableRow(9) = timeBankFrom
          tableRow(10) = timeBankTo
        End If
    End Select

    cmsClientTable.Rows.Add(tableRow)

    Return cmsClientTable
  End Function


  ''' <summary>
  ''' Nothing entries are skipped. DataSet.Tables.Add throws if a table already belongs to another
  ''' DataSet or has the same name as one already added. Tables returned by SplitDataSet still
  ''' belong to their DataSet, so they must be removed from it before being joined here.
  ''' </summary>
  Public Shared Function JoinDataTables(ByVal DataTableArray() As DataTable) As DataSet
    Dim JoinedDataSet As New DataSet

    For i As Integer = 0 To DataTableArray.Length - 1
      If Not IsNothing(DataTableArray(i)) Then
        JoinedDataSet.Tables.Add(DataTableArray(i))
      End If

    Next

    Return JoinedDataSet
  End Function

  ''' <summary>
  ''' Returns the DataSet's own table objects, not copies. An empty DataSet gives an empty array,
  ''' and Nothing gives Nothing.
  ''' </summary>
  Public Shared Function SplitDataSet(ByVal JoinedDataSet As DataSet) As DataTable()
    If IsNothing(JoinedDataSet) Then
      Return Nothing
    End If
    Dim DataTableArray(JoinedDataSet.Tables.Count - 1) As DataTable

    For i As Integer = 0 To JoinedDataSet.Tables.Count - 1
      DataTableArray(i) = JoinedDataSet.Tables(i)
    Next

    Return DataTableArray
  End Function

#End Region

#Region "Data <- table functions"

  ''' <summary>
  ''' The single tableRow buffer is reused for each terminal, which works because Rows.Add copies
  ''' the values into a new row. An empty array adds no rows, since GetUpperBound(0) is -1. The end
  ''' point is stored in its ToString text form, and ExtractTerminals resolves that text back into
  ''' an end point.
  ''' </summary>
  Public Shared Function TerminalsToDataTable(ByVal terminalsList() As CustomDataTypes.Terminals) As DataTable
    Dim terminalsTable As New DataTable
    terminalsTable.TableName = CustomDataTypes.TableNames.TerminalsList.ToString
    'column names
    terminalsTable.Columns.Add("Id", GetType(Integer))
    terminalsTable.Columns.Add("Name", GetType(String))
    terminalsTable.Columns.Add("IPEndPoint", GetType(String))
    terminalsTable.Columns.Add("DepartmentId", GetType(String))
    Dim tableRow(3) As Object

    For i As Integer = 0 To terminalsList.GetUpperBound(0)
      tableRow(0) = terminalsList(i).TerminalId
      tableRow(1) = terminalsList(i).Name
      tableRow(2) = terminalsList(i).TerminalEndPoint.ToString
      tableRow(3) = terminalsList(i).sDepIDs
      terminalsTable.Rows.Add(tableRow)
    Next

    Return terminalsTable
  End Function

  ''' <summary>
  ''' Builds the same table name and Id, Name and DepartmentId layout as TerminalsToDataTable, but
  ''' for web terminals with a URI column.
  ''' </summary>
  Public Shared Function WebTerminalsToDataTable(ByVal terminalsList() As CustomDataTypes.TerminalWeb) As DataTable
    Dim terminalsTable As New DataTable
    terminalsTable.TableName = CustomDataTypes.TableNames.TerminalsList.ToString
    'column names
    terminalsTable.Columns.Add("Id", GetType(Integer))
    terminalsTable.Columns.Add("Name", GetType(String))
    terminalsTable.Columns.Add("URI", GetType(String))
    terminalsTable.Columns.Add("DepartmentId", GetType(String))
    Dim tableRow(3) As Object

    For i As Integer = 0 To terminalsList.GetUpperBound(0)
      tableRow(0) = terminalsList(i).TerminalID
      tableRow(1) = terminalsList(i).Name
      tableRow(3) = terminalsList(i).sDeps
      terminalsTable.Rows.Add(tableRow)
    Next

    Return terminalsTable
  End Function

  ''' <summary>
  ''' Passing Nothing as the allowed list turns off department filtering, so every terminal with a
  ''' resolvable end point is returned.
  ''' </summary>
  Public Shared Function DataTableToTerminals(ByVal dt As DataTable) As CustomDataTypes.Terminals()
    Return DataTableToTerminals(dt, Nothing)
  End Function

  Public Shared Function DataTableToTerminals(ByVal dt As DataTable, ByVal sAllowedDepartments As String) As CustomDataTypes.Terminals()
    ' The table must be normalised before both ExtractTerminals and AssignDepartments. Both read
    ' DepartmentId as one integer or null per row, and both treat null as "no department limit".
    dt = DepartmentRows(dt)
    Dim depColumn As String
    Dim terminalList As List(Of CustomDataTypes.Terminals) = ExtractTerminals(dt, sAllowedDepartments)
    depColumn = "DepartmentId"
    If dt.Columns.Contains(depColumn) Then
      AssignDepartments(dt, terminalList, sAllowedDepartments)
    End If
    Return terminalList.ToArray
  End Function

  ''' <summary>
  ''' The table as it is, unless its DepartmentId is text, a terminal's departments in one row as
  ''' TerminalsToDataTable writes them ("3,7"): then a copy with one row per terminal and department
  ''' (Integer), and a null one for a terminal with none, as the code above reads them.
  ''' </summary>
  Private Shared Function DepartmentRows(ByVal dt As DataTable) As DataTable
    Dim depColumn As String = "DepartmentId"
    If Not dt.Columns.Contains(depColumn) OrElse dt.Columns(depColumn).DataType IsNot GetType(String) Then Return dt
    Dim depRows As DataTable = dt.Clone()
    depRows.Columns(depColumn).DataType = GetType(Integer)
    For Each row As DataRow In dt.Rows
      For Each depId As String In row(depColumn).ToString.Split(","c)
        Dim values() As Object = row.ItemArray
        ' Example: a row whose DepartmentId is "3,7" becomes two rows, one for 3 and one for 7. An
        ' empty DepartmentId becomes one row with no department, which marks the terminal as
        ' unlimited.
        values(dt.Columns.IndexOf(depColumn)) = If(depId.Trim = "", Nothing, depId)
        depRows.Rows.Add(values)
      Next
    Next
    ' Rows added to the clone are in the Added state. ExtractTerminals filters with
    ' DataViewRowState.Unchanged, which would drop every one of them without this call.
    depRows.AcceptChanges()
    Return depRows
  End Function

  Private Shared Function ExtractTerminals(ByVal dt As DataTable, ByVal AllowedDepList As String) As List(Of CustomDataTypes.Terminals)
    Dim idColumn As String = "Id"
    Dim nameColumn As String = "Name"
    Dim endPointColumn As String = "IPEndPoint"
    Dim depColumn As String = "DepartmentId"
    Dim distinctRows As Boolean = True
    Dim terminalsTable As DataTable
    Dim comParam As ComParameter
    Dim terminalList As List(Of CustomDataTypes.Terminals)
    Dim terminalsView As DataView

    ' With no allowed list, or no department column, all rows are kept. Otherwise a row is kept
    ' when its department is in the list or its department is null, which ISNULL turns into -1.
    ' AllowedDepList is inserted into the filter as raw text, so it must be a comma-separated list
    ' of numbers.
    If String.IsNullOrEmpty(AllowedDepList) OrElse Not dt.Columns.Contains(depColumn) Then
      terminalsView = dt.DefaultView
    Else
      terminalsView = New DataView(dt, String.Format("{0} IN ({1}) OR ISNULL({0}, -1)= -1", depColumn, AllowedDepList), String.Empty, DataViewRowState.Unchanged)
    End If

    Dim endPoint As Net.IPEndPoint
    Dim hostName As String
    Dim terminal As CustomDataTypes.Terminals

    ' Distinct over Id, Name and IPEndPoint folds the one-row-per-department layout back into one
    ' row per terminal.
    terminalsTable = terminalsView.ToTable(distinctRows, idColumn, nameColumn, endPointColumn)
    comParam = New ComParameter
    terminalList = New List(Of CustomDataTypes.Terminals)

    For Each row As DataRow In terminalsTable.Rows
      hostName = JALLEVIO.Common.Max.Data.DBResultToString(row(endPointColumn))
      ' Terminals whose end point text HostNameToEndPoint cannot turn into an end point are left
      ' out of the result entirely.
      endPoint = comParam.HostNameToEndPoint(hostName)
      If endPoint IsNot Nothing Then
        terminal = New CustomDataTypes.Terminals
        With terminal
          .TerminalId = JALLEVIO.Common.Max.Data.DBResultToInt(row(idColumn))
          .Name = JALLEVIO.Common.Max.Data.DBResultToString(row(nameColumn))
          .TerminalEndPoint = endPoint
        End With
        terminalList.Add(terminal)
      End If
    Next

    Return terminalList
  End Function

  ''' <summary>
  ''' A terminal that has any row with a null department is given the caller's allowed list
  ''' unchanged, which may be Nothing. Every other terminal gets only the departments from its own
  ''' rows that pass the allowed list.
  ''' </summary>
  Private Shared Sub AssignDepartments(ByVal dt As DataTable, ByVal TerminalList As List(Of CustomDataTypes.Terminals), ByVal AllowedDepList As String)
    For Each terminal As CustomDataTypes.Terminals In TerminalList
      If Not TerminalHasDepartmentLimitations(dt, terminal) Then
        terminal.sDepIDs = AllowedDepList
      Else
        AssignDepartments(dt, terminal, AllowedDepList)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns True only when no row for this terminal id has a null DepartmentId. One null row is
  ''' enough to mark the terminal as unlimited.
  ''' </summary>
  Private Shared Function TerminalHasDepartmentLimitations(ByVal dt As DataTable, ByVal Terminal As CustomDataTypes.Terminals) As Boolean
    Dim depColumn As String = "DepartmentId"
    Dim idColumn As String = "Id"
    Dim filter As String = String.Format("{0} = {1} AND ISNULL({2}, -1)= -1", idColumn, Terminal.TerminalId, depColumn)
    Dim unlimitedRows() As DataRow = dt.Select(filter)
    Return unlimitedRows.Length = 0
  End Function

  ''' <summary>
  ''' Example: terminal 5 has rows for departments 3, 7 and 9, and the allowed list is "3,9".
  ''' GetIdList then selects only departments 3 and 9. With an empty allowed list, all of the
  ''' terminal's departments are kept.
  ''' </summary>
  Private Shared Sub AssignDepartments(ByVal dt As DataTable, ByVal Terminal As CustomDataTypes.Terminals, ByVal AllowedDepList As String)
    Dim depColumn As String = "DepartmentId"
    Dim idColumn As String = "Id"
    Dim depFilter As String
    Dim depIdList As List(Of Integer)
    Dim terminalFilter As String

    terminalFilter = TableFilters.CreateFilterStrictEquality(idColumn, Terminal.TerminalId)
    depFilter = String.Format(" AND ({0} in ({1}))", depColumn, AllowedDepList)
    If String.IsNullOrEmpty(AllowedDepList) Then
      depFilter = String.Empty
    End If
    depIdList = JALLEVIO.Common.Max.Data.GetIdList(dt, depColumn, terminalFilter & depFilter)
    Terminal.sDepIDs = JALLEVIO.Common.Max.Data.CollectionToCommaSepString(Of Integer)(depIdList)
  End Sub

  ''' <summary>
  ''' Stores TableName through its ToString form. DataTableToQueryList parses it back by that enum
  ''' name.
  ''' </summary>
  Public Shared Function QueryListToDataTable(ByVal queryList() As CustomDataTypes.QueryToTable) As DataTable
    Dim queryTable As New DataTable
    queryTable.TableName = CustomDataTypes.TableNames.AllTables.ToString
    'column names
    queryTable.Columns.Add("TableName", GetType(String))
    queryTable.Columns.Add("TableCaption", GetType(String))
    queryTable.Columns.Add("Query", GetType(String))
    Dim tableRow(2) As Object

    For i As Integer = 0 To queryList.GetUpperBound(0)
      tableRow(0) = queryList(i).TableName
      tableRow(1) = queryList(i).TableCaption
      tableRow(2) = queryList(i).Query
      queryTable.Rows.Add(tableRow)
    Next

    Return queryTable
  End Function

  ''' <summary>
  ''' An empty table gives an empty array, since Dim queryList(-1) has no elements.
  ''' </summary>
  Public Shared Function DataTableToQueryList(ByVal dt As DataTable) As CustomDataTypes.QueryToTable()
    Dim queryList(dt.Rows.Count - 1) As CustomDataTypes.QueryToTable

    For i As Integer = 0 To dt.Rows.Count - 1
      Try
        ' TableName must hold an enum member name of TableNames, and the parsed value is stored as
        ' a Byte. A bad name, a null cell or a missing column in any row makes the whole call
        ' return Nothing rather than a partial list.
        queryList(i).TableName = CByte([Enum].Parse(GetType(CustomDataTypes.TableNames), CStr(dt.Rows(i)("TableName"))))
        queryList(i).TableCaption = CStr(dt.Rows(i)("TableCaption"))
        queryList(i).Query = CStr(dt.Rows(i)("Query"))
      Catch ex As Exception
        Trace.WriteLine("@QueryListToDataTable /  Failed to convert data.")
        Trace.WriteLine("@ERROR: " & ex.Message)
        Return Nothing
      End Try
    Next

    Return queryList
  End Function

#End Region

#Region "User functions"

  ''' <summary>
  ''' Returns True as soon as one department id appears in both comma lists. Items are compared as
  ''' exact text with no trimming, so " 3" does not match "3". Two empty strings each split into one
  ''' empty item, and those match.
  ''' </summary>
  Private Shared Function TerminalIsAllowedToUser(ByVal sTerminalDep As String, ByVal sDepAllowedForUser As String) As Boolean
    Dim allowedDeps() As String
    Dim terminalDeps() As String

    terminalDeps = sTerminalDep.Split(","c)
    allowedDeps = sDepAllowedForUser.Split(","c)

    For i As Integer = 0 To terminalDeps.Length - 1
      For j As Integer = 0 To allowedDeps.Length - 1
        If terminalDeps(i) = allowedDeps(j) Then
          Return True
        End If
      Next
    Next

    Return False
  End Function

  ''' <summary>
  ''' Keeps the terminal's departments that the user is also allowed, in the terminal's order, using
  ''' the same exact-text match. Example: "3,7,9" with "7,3" gives "3,7". When nothing is shared,
  ''' "-1" is returned, so the result is never an empty list.
  ''' </summary>
  Private Shared Function LimitDepartmentArray(ByVal sTerminalDep As String, ByVal sDepAllowedForUser As String) As String
    Dim bFound As Boolean
    Dim allowedDeps() As String
    Dim sb As New StringBuilder
    Dim terminalDeps() As String

    terminalDeps = sTerminalDep.Split(","c)
    allowedDeps = sDepAllowedForUser.Split(","c)

    For i As Integer = 0 To terminalDeps.Length - 1
      bFound = False
      For j As Integer = 0 To allowedDeps.Length - 1
        If terminalDeps(i) = allowedDeps(j) Then
          bFound = True
          Exit For
        End If
      Next
      If bFound Then
        If sb.Length = 0 Then
          sb.Append(terminalDeps(i))
        Else
          sb.Append("," & terminalDeps(i))
        End If
      End If
    Next

    If sb.Length = 0 Then
      sb.Append("-1")
    End If

    Return sb.ToString
  End Function

#End Region

#Region "Application technical information"

  ''' <summary>
  ''' A relative file path as the code writes it ("XML files\configs.xml"), with this system's separator.
  ''' </summary>
  Public Shared Function LocalFilePath(ByVal sFile As String) As String
    ' On a system whose separator is already a backslash, the path comes back unchanged.
    Return sFile.Replace("\"c, IO.Path.DirectorySeparatorChar)
  End Function

  ''' <summary>
  ''' Reads the first row of the first table in the XML file. For each setting index whose column
  ''' name is in that table, the file's value is stored. Columns the file lacks are skipped and keep
  ''' whatever value settings already holds.
  ''' </summary>
  Public Shared Function LoadApplicationSettings(ByVal sConfigFile As String) As CustomDataTypes.AppSettings
    Dim settings As CustomDataTypes.AppSettings
    settings = Nothing
    Dim configSet As DataSet
    Dim configRow As DataRow

    sConfigFile = LocalFilePath(sConfigFile)
    If IO.File.Exists(sConfigFile) Then
      configSet = New DataSet
      configSet.ReadXml(sConfigFile)
      configRow = configSet.Tables(0).Rows(0)
      For i As Integer = 0 To settings.GetColumnCount - 1
        Try
          If configSet.Tables(0).Columns.Contains(CStr(settings.GetColumnName(CByte(i)))) Then
            settings.AddValue(CByte(i), configRow.Item(settings.GetColumnName(CByte(i))))
          End If
        Catch ex As Exception
          ' If reading or storing one value throws, only that setting falls back to its default,
          ' and the remaining settings are still read from the file.
          settings.AddValue(CByte(i), settings.GetDefaultValue(CByte(i)))
        End Try
      Next
    Else
      ' Without a file, defaults are written for indexes 0 through 8 only, whatever GetColumnCount
      ' reports.
      For i As Integer = 0 To 8
        settings.AddValue(CByte(i), settings.GetDefaultValue(CByte(i)))
      Next
      Trace.WriteLine("Application config file " & sConfigFile & " is not found. Default settings are load.")
    End If

    Return settings
  End Function

#End Region


#Region "SQL <- data functions"

  ''' <summary>
  ''' Placeholders %1, %2 and %3 mean different things for each query name. Both id lists are
  ''' cleaned first, so only numbers reach the SQL. When departments is empty, the department clause
  ''' is removed by exact text, so those strings must match the template character for character,
  ''' including the case of "in".
  ''' </summary>
  Public Shared Function FillQueryWithDepartments(ByVal query As String, _
                                                  ByVal queryName As CustomDataTypes.TableNames, _
                                                  ByVal departments As String, _
                                                  ByVal iSchedulesWeekRange As Byte, _
                                                  ByVal WinCEterminalType As String, _
                                                  ByVal sTerminalIds As String) As String
    ' After cleaning, Nothing and "" stay as they are, so the clause-removal branches below still
    ' see them. A list with no numeric items becomes "-1" and is filled in as IN (-1).
    departments = ToSafeIdList(departments)
    sTerminalIds = ToSafeIdList(sTerminalIds)

    Select Case queryName
      Case CustomDataTypes.TableNames.DEPARTMENTS, CustomDataTypes.TableNames.EMPLOYEES, CustomDataTypes.TableNames.EMPLOYEE_CARDS
        If IsNothing(departments) OrElse departments = String.Empty Then
          If queryName = CustomDataTypes.TableNames.DEPARTMENTS Then
            query = query.Replace("WHERE AVD_NR in (%1)", "")
          Else
            query = query.Replace("AND PERSON.AVD_NR IN (%1)", "")
          End If
        Else
          query = query.Replace("%1", departments)
        End If

      Case CustomDataTypes.TableNames.AllTerminals
        query = query.Replace("%1", WinCEterminalType)

      Case CustomDataTypes.TableNames.SelectedTerminals
        query = query.Replace("%1", sTerminalIds)

      Case CustomDataTypes.TableNames.Messages
        If IsNothing(departments) OrElse departments = String.Empty Then
          query = query.Replace("AND AVDELING.AVD_NR in (%1)", "").Replace("AND PERSON.AVD_NR in (%1)", "").Replace("%2", sTerminalIds).Replace("%3", SQLStrings.ConvertToSQLDate(Now))
        Else
          query = query.Replace("%1", departments).Replace("%2", sTerminalIds).Replace("%3", SQLStrings.ConvertToSQLDate(Now))
        End If

      Case CustomDataTypes.TableNames.TerminalsList
        ' When departments is Nothing, String.Replace with a null new value simply deletes every
        ' "%1".
        query = query.Replace("%1", departments).Replace("%2", WinCEterminalType)

      Case CustomDataTypes.TableNames.SCHEDULES, CustomDataTypes.TableNames.PlannedBreaks
        Dim datLastDay As DateTime
        Dim sFilledQuery As String
        ' The range starts on Monday of the current week. Example: a week range of 2 gives a last
        ' day 2*7-1 = 13 days later, the Sunday of the following week. A range of 0 falls back to
        ' that same two-week span.
        Dim datFirstDay As DateTime = CurrentWeekFirstDay(Now, True)
        If iSchedulesWeekRange > 0 Then
          datLastDay = datFirstDay.AddDays(iSchedulesWeekRange * 7 - 1)
        Else
          datLastDay = datFirstDay.AddDays(13)
        End If
        sFilledQuery = query.Replace("%1", SQLStrings.ConvertToSQLDate(datFirstDay))
        sFilledQuery = sFilledQuery.Replace("%2", SQLStrings.ConvertToSQLDate(datLastDay))
        If IsNothing(departments) OrElse departments = String.Empty Then
          query = sFilledQuery.Replace("AND AVD_NR in (%3)", "")
        Else
          query = sFilledQuery.Replace("%3", departments)
        End If
    End Select

    Return query
  End Function

  ''' <summary>
  ''' Example: " 3, x ,07" gives "3,7". Each item is trimmed and kept only if it parses as a Long,
  ''' then written back in invariant digits. Nothing and "" are returned unchanged.
  ''' </summary>
  Private Shared Function ToSafeIdList(ByVal idList As String) As String
    If String.IsNullOrEmpty(idList) Then
      Return idList
    End If
    Dim ids As New List(Of String)
    Dim id As Long
    For Each item As String In idList.Split(","c)
      If Long.TryParse(item.Trim, id) Then
        ids.Add(id.ToString(Globalization.CultureInfo.InvariantCulture))
      End If
    Next
    If ids.Count = 0 Then
      Return "-1"
    End If
    Return String.Join(",", ids)
  End Function

#End Region


#Region "CMS functions"

  ''' <summary>
  ''' Uses the whole second array, so a Nothing second array throws here.
  ''' </summary>
  Public Shared Function JoinByteArrays(ByVal MainByteArray() As Byte, ByVal AdditionalByteArray() As Byte) As Byte()
    Return JoinByteArrays(MainByteArray, AdditionalByteArray, AdditionalByteArray.Length)
  End Function

  ''' <summary>
  ''' AdditionalByteArrayLength allows copying only a filled prefix of a buffer. Example: a 3-byte
  ''' main array and a 1024-byte buffer with length 5 give an 8-byte result. A Nothing main array
  ''' counts as empty. A length larger than the second array throws IndexOutOfRangeException.
  ''' </summary>
  Public Shared Function JoinByteArrays(ByVal MainByteArray() As Byte, ByVal AdditionalByteArray() As Byte, ByVal AdditionalByteArrayLength As Integer) As Byte()
    Dim iAdditionalLength As Integer = AdditionalByteArrayLength
    Dim iAdditionalIndex As Integer
    Dim iMainLength As Integer

    If IsNothing(MainByteArray) Then
      iMainLength = 0
    Else
      iMainLength = MainByteArray.Length
    End If

    Dim joinedArray(iMainLength + iAdditionalLength - 1) As Byte
    iAdditionalIndex = 0

    For i As Integer = 0 To iMainLength + iAdditionalLength - 1
      ' Indexes below the main length copy from the main array, and all later indexes take the
      ' next byte of the additional array in order.
      If i <= iMainLength - 1 Then
        joinedArray(i) = MainByteArray(i)
      Else
        joinedArray(i) = AdditionalByteArray(iAdditionalIndex)
        iAdditionalIndex += 1
      End If
    Next

    Return joinedArray
  End Function

#End Region

End Class
