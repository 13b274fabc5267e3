Imports System.Data.SqlClient
Imports JALLEVIO.CYLEBEX.Msgs.My.Resources

Public Class clsDBcontrol
    ''' <summary>
    ''' Each adapter below is bound to one select string and to DBConnection by InitAdapters;
    ''' GetTable chooses among them by message type and table type.
    ''' </summary>
    Private WelMsgAdapter As SqlDataAdapter
    Private DepMsgAdapter As SqlDataAdapter
    Private IndMsgAdapter As SqlDataAdapter
    Private TopDepListAdapter As SqlDataAdapter
    Private DepListAdapter As SqlDataAdapter
    Private IndListAdapter As SqlDataAdapter
    Private DefMsgAdapter As SqlDataAdapter

    ''' <summary>
    ''' The single connection shared by every adapter and command here; the methods open it only
    ''' when it is closed and close it again once their work is done.
    ''' </summary>
    Private DBConnection As SqlConnection

    ''' <summary>
    ''' Message queries for the welcome, department and personal types, built once by InitAdapters
    ''' for either every record or one department filter.
    ''' </summary>
    Private WSelectString As String
    Private DSelectString As String
    Private PSelectString As String

    ''' <summary>
    ''' Receiver-list queries matching the three message queries above, in the same welcome,
    ''' department and personal order.
    ''' </summary>
    Private WRSelectString As String
    Private DRSelectString As String
    Private PRSelectString As String

    ''' <summary>
    ''' Only the first constructor uses this builder; TestConnection builds its own local one.
    ''' </summary>
    Private ConnStringBuilder As New SqlConnectionStringBuilder

    ''' <summary>
    ''' Raised by CreateDBObjects with the enum name of each object it created without error.
    ''' </summary>
    Public Event ObjectCreated(ByVal ObjectName As String)
    ''' <summary>
    ''' Raised by CreateDBObjects with the enum name and the exception message of each object that
    ''' could not be created.
    ''' </summary>
    Public Event FailedToCreate(ByVal ObjectName As String, ByVal ErrorString As String)

    ''' <summary>
    ''' Builds the connection string from the four ConnData parts, then passes an empty department
    ''' string so InitAdapters picks the queries that cover all records.
    ''' </summary>
    Public Sub New(ByVal DBdata As ConnData, ByVal IsSystemX As Boolean)
        Dim ConnectionString As String

        ConnStringBuilder = New SqlConnectionStringBuilder


        ConnStringBuilder.Add("Server", DBdata.Server)
        ConnStringBuilder.Add("User Id", DBdata.User)
        ConnStringBuilder.Add("Password", DBdata.Password)
        ConnStringBuilder.Add("Database", DBdata.Database)
        ConnectionString = ConnStringBuilder.ConnectionString

        DBConnection = New SqlConnection(ConnectionString)

        InitAdapters(String.Empty, IsSystemX)


    End Sub

    ''' <summary>
    ''' Takes a finished connection string as it is; a non-empty DepString makes InitAdapters pick
    ''' the department-filtered queries.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, ByVal DepString As String, ByVal IsSystemX As Boolean)
        DBConnection = New SqlConnection(ConnectionString)
        InitAdapters(DepString, IsSystemX)
    End Sub

    ''' <summary>
    ''' Opens and closes a throwaway connection with the same four keys the first constructor uses.
    ''' It returns an empty string on success and the exception message on any failure, so callers
    ''' test the result's length rather than catching.
    ''' </summary>
    Public Shared Function TestConnection(ByVal DBdata As ConnData) As String
        Dim ConnStringBuilder As New SqlConnectionStringBuilder
        Dim ConnectionString As String

        ConnStringBuilder.Add("Server", DBdata.Server)
        ConnStringBuilder.Add("User Id", DBdata.User)
        ConnStringBuilder.Add("Password", DBdata.Password)
        ConnStringBuilder.Add("Database", DBdata.Database)
        ConnectionString = ConnStringBuilder.ConnectionString

        Try
            Dim DBConn As New SqlConnection(ConnectionString)
            DBConn.Open()
            DBConn.Close()
        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reduces a receiver table to an id column and a display-name column whose names depend on the
    ''' message type. The input is copied first and never changed. LoadDataRow with True accepts
    ''' each row as it loads, so the result has no pending changes.
    ''' </summary>
    Public Shared Function TrimReceiverTable(ByVal tblReceiver As DataTable, ByVal Type As MessageType) As DataTable
        Dim TrimmedTable As DataTable
        Dim tmpTable As DataTable
        Dim i As Integer
        Dim IdColumnName As String = String.Empty
        Dim NameColumnName As String = String.Empty
        Dim RowData(1) As Object

        tmpTable = tblReceiver.Copy
        TrimmedTable = New DataTable
        ' Welcome and department only choose column names and fall through to the shared loop
        ' below; personal builds its own columns and returns early.
        Select Case Type
            Case JALLEVIO.CYLEBEX.Msgs.MessageType.Welcome
                IdColumnName = "ID"
                NameColumnName = "NAME"
            Case JALLEVIO.CYLEBEX.Msgs.MessageType.Department
                IdColumnName = "DEP_ID"
                NameColumnName = "FULL_NAME"
            Case JALLEVIO.CYLEBEX.Msgs.MessageType.Personal
                TrimmedTable.Columns.Add("EMPLOYEE_ID", GetType(Integer))
                TrimmedTable.Columns.Add("NAME", GetType(String))
                TrimmedTable.BeginLoadData()
                For i = 0 To tmpTable.Rows.Count - 1
                    RowData(0) = tmpTable.Rows(i)("EMPLOYEE_ID")
                    ' The display name is the last name, one space, then the first name, so
                    ' LAST_NAME "A" and FIRST_NAME "B" give "A B".
                    RowData(1) = tmpTable.Rows(i)("LAST_NAME") & " " & tmpTable.Rows(i)("FIRST_NAME")
                    TrimmedTable.LoadDataRow(RowData, True)
                Next
                TrimmedTable.EndLoadData()
                Return TrimmedTable
        End Select


        ' The id and name columns keep the same names they had in the source table, so the loop
        ' below reads and writes them under one name.
        TrimmedTable.Columns.Add(IdColumnName, GetType(Integer))
        TrimmedTable.Columns.Add(NameColumnName, GetType(String))
        TrimmedTable.BeginLoadData()
        For i = 0 To tmpTable.Rows.Count - 1
            RowData(0) = tmpTable.Rows(i)(IdColumnName)
            RowData(1) = tmpTable.Rows(i)(NameColumnName)
            TrimmedTable.LoadDataRow(RowData, True)
        Next
        TrimmedTable.EndLoadData()
        Return TrimmedTable

    End Function

    ''' <summary>
    ''' Picks one of four query sets: filtered or all, crossed with SysX or BRARALIX resources. All
    ''' six select strings must be set before the adapters are built, because each adapter copies
    ''' its string when it is created.
    ''' </summary>
    Private Sub InitAdapters(ByVal DepString As String, ByVal IsSystemX As Boolean)

        ' DepString is inserted verbatim between each Start and End resource text, so it must form
        ' valid SQL together with those fragments.
        If DepString.Length > 0 Then
            If IsSystemX Then


                WSelectString = SelectQueries.SysX_DepMsgWelcomeStart & DepString & SelectQueries.SysX_DepMsgWelcomeEnd
                DSelectString = SelectQueries.SysX_DepMsgDepartmentStart & DepString & SelectQueries.SysX_DepMsgDepartmentEnd
                PSelectString = SelectQueries.SysX_DepMsgPersonalStart & DepString & SelectQueries.SysX_DepMsgPersonalEnd

                WRSelectString = SelectQueries.SysX_DepListTerminalsStart & DepString & SelectQueries.SysX_DepListTerminalsEnd
                DRSelectString = SelectQueries.SysX_DepListDepartmentStart & DepString & SelectQueries.SysX_DepListDepartmentEnd
                PRSelectString = SelectQueries.SysX_DepListPersonStart & DepString & SelectQueries.SysX_DepListPersonEnd

            Else
                WSelectString = SelectQueries.BRARALIX_DepMsgWelcomeStart & DepString & SelectQueries.BRARALIX_DepMsgWelcomeEnd
                DSelectString = SelectQueries.BRARALIX_DepMsgDepartmentStart & DepString & SelectQueries.BRARALIX_DepMsgDepartmentEnd
                PSelectString = SelectQueries.BRARALIX_DepMsgPersonalStart & DepString & SelectQueries.BRARALIX_DepMsgPersonalEnd

                WRSelectString = SelectQueries.BRARALIX_DepListTerminalsStart & DepString & SelectQueries.BRARALIX_DepListTerminalsEnd
                DRSelectString = SelectQueries.BRARALIX_DepListDepartmentStart & DepString & SelectQueries.BRARALIX_DepListDepartmentEnd
                PRSelectString = SelectQueries.BRARALIX_DepListPersonStart & DepString & SelectQueries.BRARALIX_DepListPersonEnd

            End If

        Else
            If IsSystemX Then


                WSelectString = SelectQueries.SysX_AllMsgWelcome
                DSelectString = SelectQueries.SysX_AllMsgDepartment
                PSelectString = SelectQueries.SysX_AllMsgPersonal

                WRSelectString = SelectQueries.SysX_AllListTerminals
                DRSelectString = SelectQueries.SysX_AllListDepartments
                PRSelectString = SelectQueries.SysX_AllListPerson

            Else
                WSelectString = SelectQueries.BRARALIX_AllMsgWelcome
                DSelectString = SelectQueries.BRARALIX_AllMsgDepartment
                PSelectString = SelectQueries.BRARALIX_AllMsgPersonal

                WRSelectString = SelectQueries.BRARALIX_AllListTerminals
                DRSelectString = SelectQueries.BRARALIX_AllListDepartments
                PRSelectString = SelectQueries.BRARALIX_AllListPerson
            End If

        End If


        ' Each adapter pairs a query with the shared connection; Fill opens a closed connection
        ' itself and closes it afterwards, so GetTable needs no explicit open.
        WelMsgAdapter = New SqlDataAdapter(WSelectString, DBConnection)
        TopDepListAdapter = New SqlDataAdapter(WRSelectString, DBConnection)

        DepMsgAdapter = New SqlDataAdapter(DSelectString, DBConnection)
        DepListAdapter = New SqlDataAdapter(DRSelectString, DBConnection)

        IndMsgAdapter = New SqlDataAdapter(PSelectString, DBConnection)
        IndListAdapter = New SqlDataAdapter(PRSelectString, DBConnection)

        ' Created with no select command; GetTable gives it a new command on every default-message
        ' request.
        DefMsgAdapter = New SqlDataAdapter

    End Sub

    ''' <summary>
    ''' Fills a fresh table from the adapter matching tblType and MsgType, then makes the first
    ''' column the primary key. The three If blocks are independent and at most one matches. The
    ''' filled table must have at least one column whose values are unique, or the primary-key step
    ''' throws.
    ''' </summary>
    Public Function GetTable(ByVal MsgType As JALLEVIO.CYLEBEX.Msgs.MessageType, ByVal tblType As JALLEVIO.CYLEBEX.Msgs.TableType) As DataTable
        Dim tbl As New DataTable
        Dim PKColumn(0) As DataColumn
        Dim SQLString As String

        If tblType = JALLEVIO.CYLEBEX.Msgs.TableType.DefaultMessage Then
            ' The message type's numeric value times 100 is appended to the query text and then
            ' closed with " )"; for example, a value of 2 appends "200 )".
            SQLString = SelectQueries.SysX_DefMsgSelectString & Convert.ToString(100 * MsgType) & " )"
            DefMsgAdapter.SelectCommand = New SqlCommand(SQLString, DBConnection)
            DefMsgAdapter.Fill(tbl)

        End If

        If tblType = JALLEVIO.CYLEBEX.Msgs.TableType.Message Then
            Select Case MsgType
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Welcome
                    WelMsgAdapter.Fill(tbl)
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Department
                    DepMsgAdapter.Fill(tbl)
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Personal
                    IndMsgAdapter.Fill(tbl)
            End Select

        End If

        If tblType = JALLEVIO.CYLEBEX.Msgs.TableType.Receiver Then
            Select Case MsgType
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Welcome
                    TopDepListAdapter.Fill(tbl)
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Department
                    DepListAdapter.Fill(tbl)
                Case JALLEVIO.CYLEBEX.Msgs.MessageType.Personal
                    IndListAdapter.Fill(tbl)
            End Select
        End If

        ' The key is set after Fill, so Fill itself never enforces uniqueness; a duplicate id
        ' shows up here as an exception instead.
        PKColumn(0) = tbl.Columns(0)
        tbl.PrimaryKey = PKColumn
        Return tbl
    End Function

    ''' <summary>
    ''' A RecordID of -1 makes the message call TryToSave with True, and any other id passes False.
    ''' The message runs its own SQL on the shared connection, and its Integer result comes back
    ''' unchanged.
    ''' </summary>
    Public Function TryToSaveMessage(ByVal MsgToSave As JALLEVIO.CYLEBEX.Msgs.clsMsg) As Integer
        If MsgToSave.RecordID <> -1 Then
            Return MsgToSave.TryToSave(False, DBConnection)
        Else
            Return MsgToSave.TryToSave(True, DBConnection)
        End If
    End Function

    ''' <summary>
    ''' Returns False rather than throwing when building or running the delete command fails. The
    ''' connection is closed on both paths, but opening it happens before the Try, so a failed open
    ''' still throws to the caller.
    ''' </summary>
    Public Function TryToDeleteMessage(ByVal MsgToSave As JALLEVIO.CYLEBEX.Msgs.clsMsg) As Boolean
        Dim dbExec As SqlCommand

        If DBConnection.State = ConnectionState.Closed Then
            DBConnection.Open()
        End If

        Try
            dbExec = MsgToSave.GetDeleteCommand(DBConnection)
            dbExec.ExecuteNonQuery()
            DBConnection.Close()
        Catch ex As Exception
            DBConnection.Close()
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs the check query for one database object and reads its first scalar as an Integer. Any
    ''' nonzero value means True.
    ''' </summary>
    Public Function ObjectExists(ByVal ObjectType As JALLEVIO.CYLEBEX.Msgs.DBObjectType) As Boolean
        Dim SQLString As String = String.Empty
        Dim DBcommand As SqlCommand
        Dim CheckInt As Integer
        Dim ret As Boolean

        Select Case ObjectType
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.MessageTable
                SQLstring = My.Resources.CheckQueries.CheckTable
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.InTimeInterval
                SQLstring = My.Resources.CheckQueries.CheckInTimeInterval
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.IsOverlap
                SQLstring = My.Resources.CheckQueries.CheckIsOverlap
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckDateTime
                SQLstring = My.Resources.CheckQueries.CheckDateTime
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckMessage
                SQLstring = My.Resources.CheckQueries.CheckNewMessage
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractDate
                SQLstring = My.Resources.CheckQueries.CheckExtractDate
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractTime
                SQLstring = My.Resources.CheckQueries.CheckExtractTime
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.Insert
                SQLstring = My.Resources.CheckQueries.CheckInsert
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.InsertDefault
                SQLstring = My.Resources.CheckQueries.CheckInsertDefault
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.Update
                SQLstring = My.Resources.CheckQueries.CheckUpdate
            Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.UpdateDefault
                SQLstring = My.Resources.CheckQueries.CheckUpdateDefault
        End Select

        DBcommand = New SqlCommand(SQLString, DBConnection)

        If DBcommand.Connection.State = ConnectionState.Closed Then
            DBcommand.Connection.Open()
        End If

        ' If the query yields no row, ExecuteScalar returns Nothing, which CType turns into 0, so
        ' the result is False rather than an error.
        CheckInt = CType(DBcommand.ExecuteScalar, Integer)
        ret = Convert.ToBoolean(CheckInt)

        DBcommand.Connection.Close()

        Return ret

    End Function

    ''' <summary>
    ''' Runs the create script for one object type and returns an empty string on success or the
    ''' exception message on failure. The Finally closes the shared connection on both paths.
    ''' </summary>
    Public Function CreateDBObject(ByVal ObjectType As JALLEVIO.CYLEBEX.Msgs.DBObjectType) As String
        Dim SQLString As String = String.Empty
        Dim DBCommand As SqlCommand

        Try
            Select Case ObjectType
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.MessageTable
                    SQLstring = My.Resources.CheckQueries.CreateMsg
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.InTimeInterval
                    SQLstring = My.Resources.CheckQueries.CreateInTimeInterval
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.IsOverlap
                    SQLstring = My.Resources.CheckQueries.CreateIsOverlap
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckDateTime
                    SQLstring = My.Resources.CheckQueries.CreateCheckDateTime
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckMessage
                    SQLstring = My.Resources.CheckQueries.CreateCheckMessage
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractDate
                    SQLstring = My.Resources.CheckQueries.CreateExtractDate
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractTime
                    SQLstring = My.Resources.CheckQueries.CreateExtractTime
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.Insert
                    SQLstring = My.Resources.CheckQueries.CreateInsert
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.InsertDefault
                    SQLstring = My.Resources.CheckQueries.CreateInsertDefault
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.Update
                    SQLstring = My.Resources.CheckQueries.CreateUpdate
                Case JALLEVIO.CYLEBEX.Msgs.DBObjectType.UpdateDefault
                    SQLstring = My.Resources.CheckQueries.CreateUpdateDefault
                Case Else
                    Throw New Exception("Invalid DB object type")
            End Select

            DBCommand = New SqlCommand(SQLstring, DBConnection)
            If DBCommand.Connection.State = ConnectionState.Closed Then
                DBCommand.Connection.Open()
            End If
            DBCommand.ExecuteNonQuery()

            ' The message table needs a second script for its primary key, run on the same command
            ' and open connection right after the table is created.
            If ObjectType = DBObjectType.MessageTable Then
                SQLstring = My.Resources.CheckQueries.CreateMsgPK
                DBCommand.CommandText = SQLstring
                DBCommand.ExecuteNonQuery()
            End If

            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        Finally
            DBConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns 11 flags, indexed in the same order as the DBObjectType cases, from MessageTable at
    ''' 0 to UpdateDefault at 10; CreateDBObjects reads them by that index.
    ''' </summary>
    Public Function CheckObjects() As Boolean()
        ' Declaring an upper bound of 10 gives 11 elements, one for each object checked below.
        Dim retArray(10) As Boolean

        retArray(0) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.MessageTable)
        retArray(1) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.InTimeInterval)
        retArray(2) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.IsOverlap)
        retArray(3) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckDateTime)
        retArray(4) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.CheckMessage)
        retArray(5) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractDate)
        retArray(6) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.ExtractTime)
        retArray(7) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.Insert)
        retArray(8) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.InsertDefault)
        retArray(9) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.Update)
        retArray(10) = ObjectExists(JALLEVIO.CYLEBEX.Msgs.DBObjectType.UpdateDefault)

        Return retArray
    End Function

    ''' <summary>
    ''' Returns False at the first missing object and True only when every flag is True; an empty
    ''' array also gives True. The array is passed ByRef but never changed.
    ''' </summary>
    Public Shared Function ObjectsState(ByRef DBObjects() As Boolean) As Boolean
        For Each Checked As Boolean In DBObjects
            If Checked = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Creates each object whose flag is False and raises one event per attempt. It returns the
    ''' number of failures, so 0 means every missing object was created.
    ''' </summary>
    Public Function CreateDBObjects(ByVal ObjectStates() As Boolean) As Integer

        Dim CreateResult As Integer = 0
        Dim CreateResultstring As String = String.Empty
        Dim i As Byte
        Dim tmpObjName As String


        ' The loop below addresses indexes 0 to 10 directly, so any other length is rejected
        ' before anything is created.
        If ObjectStates.Length <> 11 Then
            Throw New Exception("Invalid object array length")
        End If

        For i = 0 To 10
            If ObjectStates(i) = False Then
                ' The Byte index is converted to the DBObjectType with that numeric value. The
                ' flag order from CheckObjects therefore has to match the enum values 0 through
                ' 10.
                CreateResultstring = CreateDBObject(i)
                tmpObjName = System.Enum.GetName(GetType(JALLEVIO.CYLEBEX.Msgs.DBObjectType), i)
                If CreateResultstring.Length > 0 Then
                    RaiseEvent FailedToCreate(tmpObjName, CreateResultstring)
                    CreateResult += 1
                Else
                    RaiseEvent ObjectCreated(tmpObjName)
                End If
            End If


        Next

        Return CreateResult


    End Function

    ''' <summary>
    ''' Runs one scalar check query per required source table and adds up the results. It returns
    ''' True only when the sum equals the query count: 3 for SysX and 4 for BRARALIX, which holds,
    ''' for example, when each query returns 1.
    ''' </summary>
    Public Function CheckBraralixTables(ByVal IsSystemX As Boolean) As Boolean
        Dim TestCommand As SqlCommand
        Dim tmpObj As Object
        Dim i As Integer
        Dim SQLStrings() As String
        Dim ObjectCount As Integer

        ObjectCount = 0

        TestCommand = New SqlCommand
        SQLStrings = New String(2) {}

        If IsSystemX Then
            SQLStrings(0) = CheckQueries.SysX_CheckTerminals
            SQLStrings(1) = CheckQueries.SysX_CheckDepartment
            SQLStrings(2) = CheckQueries.SysX_CheckPerson
        Else
            ' With SQLStrings.Length at 3, this ReDim sets an upper bound of 3, so the array grows
            ' to four empty slots; all four are filled on the lines below.
            ReDim SQLStrings(SQLStrings.Length)
            SQLStrings(0) = CheckQueries.BRARALIX_CheckKlokker
            SQLStrings(1) = CheckQueries.BRARALIX_CheckDepartment
            SQLStrings(2) = CheckQueries.BRARALIX_CheckPerson
            SQLStrings(3) = CheckQueries.BRARALIX_CheckTilgang
        End If


        TestCommand.Connection = DBConnection
        If DBConnection.State = ConnectionState.Closed Then
            DBConnection.Open()
        End If

        For i = 0 To SQLStrings.Length - 1
            TestCommand.CommandText = SQLStrings(i)
            tmpObj = TestCommand.ExecuteScalar
            ' A query that returns no row yields Nothing and adds nothing to the count, so the
            ' total falls short and the method returns False.
            If tmpObj IsNot Nothing Then
                ObjectCount += Convert.ToInt32(tmpObj)
            End If
        Next
        DBConnection.Close()

        If IsSystemX Then
            Return ObjectCount = 3
        Else
            Return ObjectCount = 4
        End If

    End Function


End Class
