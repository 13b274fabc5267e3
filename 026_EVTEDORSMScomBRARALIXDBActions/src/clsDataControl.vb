Imports System.Data.SqlClient
Imports EVTEDOR.SMScom.Common
Public Class clsDataControl


#Region "Data members"

    ''' <summary>
    ''' Connection string kept for the ConnectionString property; MyConnection is created from the
    ''' constructor argument directly.
    ''' </summary>
    Private pConnectionString As String
    Private initialLanguage As String = ""

    ''' <summary>
    ''' One connection shared by every command in the class, each command opening it if needed and
    ''' closing it in its Finally block. Calls on one instance therefore must not overlap, because a
    ''' nested command would close the connection under an open reader.
    ''' </summary>
    Private MyConnection As SqlClient.SqlConnection

    Private HavePermissions As Boolean

    ''' <summary>
    ''' Details of the current manager, set by the ManagerID setter. Its ID is sent as the manager
    ''' parameter by RefreshTable(Type), CreateGroup, ManagerArgs and the license methods.
    ''' </summary>
    Private pManagerInfo As Common.ManagerData
    ''' <summary>
    ''' Read once in the constructor and returned unchanged by BraralixLicence.
    ''' </summary>
    Private pBraralixLicence As String
    ''' <summary>
    ''' Cache for the SMS license, but SMSLicense and ReadSMSLicense overwrite it from the database
    ''' on every read.
    ''' </summary>
    Private pSMSLicense As String

    ' base tables
    Private tblEmployeesByDeps As DataTable
    ''' <summary>
    ''' These tables are created once by CreateTables and then cleared and refilled in place by
    ''' RefreshTable. The DataTable instances returned by the properties therefore stay the same
    ''' objects across refreshes.
    ''' </summary>
    Private tblGroups As DataTable
    Private tblEmployeesByGroups As DataTable
    Private tblDepartments As DataTable
    Private tblEmployeesBySchedule As DataTable
    Private tblSMSReceivers As DataTable
    Private tblTotalDepartments As DataTable
    Private tblEmployeeList As DataTable
    ''' <summary>
    ''' Department IDs the current manager may see, filled when ManagerID is set. An empty table
    ''' means no department filter is added to queries.
    ''' </summary>
    Private tblPermissions As DataTable

    ' image of db objects

    Private Const Const_RemOmjOptionID As Integer = 620
    ''' <summary>
    ''' Object names that DBObjectExists looks up and CreateObject creates when missing.
    ''' </summary>
    Private Const Const_TEmployeePool As String = "SMS_POOL_EMPLOYEES"
    Private Const Const_TGroups As String = "SMS_POOL_GROUPS"
    Private Const Const_TEmployeesInGroups As String = "EMP_BY_GROUPS"
    Private Const Const_PDeleteGroup As String = "IES_DELETE_GROUP"
    Private Const Const_TSessions As String = "SESSIONS"
    Private Const Const_TSMSlog As String = "SMSlog"
    Private Const Const_TSMS As String = "SMS"
    Private Const Const_VSentSMS As String = "SESSIONS_SentSMS"
    Private Const Const_VInfoSMS As String = "SESSIONS_SentInfoSMS"
    Private Const Const_TSMSlicense As String = "SMS_LICENSE"

    Private Const Const_UserTable As String = "U"
    Private Const Const_Procedure As String = "P"
    Private Const Const_View As String = "V"

#End Region


#Region "Properties"
    ReadOnly Property TotalDepartments() As DataTable
        Get
            Return tblTotalDepartments
        End Get
    End Property


    ReadOnly Property EmployeesByDeps() As DataTable
        Get
            Return tblEmployeesByDeps
        End Get
    End Property

    ReadOnly Property EmployeesByGroups() As DataTable
        Get
            Return tblEmployeesByGroups
        End Get
    End Property

    ReadOnly Property Groups() As DataTable
        Get
            Return tblGroups
        End Get
    End Property

    ReadOnly Property EmployeesBySchedule() As DataTable
        Get
            Return tblEmployeesBySchedule
        End Get
    End Property

    Public ReadOnly Property SMSReceivers() As DataTable
        Get
            Return tblSMSReceivers
        End Get
    End Property

    Public ReadOnly Property EmployeeList() As DataTable
        Get
            Return tblEmployeeList
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
        Get
            Return pConnectionString
        End Get
    End Property

    Public Property SelectedLanguage() As String
        Get
            Return initialLanguage
        End Get
        Set(ByVal value As String)
            initialLanguage = value
        End Set
    End Property

    ''' <summary>
    ''' True once the permissions table holds at least one department. Every query branch in
    ''' RefreshTable that checks this adds the IN-list from PermissionString.
    ''' </summary>
    Public ReadOnly Property HasRestrictions() As Boolean
        Get
            Return (tblPermissions.Rows.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' Reads the ID from ManagerInfo, so ManagerInfo must already have been set by this setter
    ''' before anything reads ManagerID.
    ''' </summary>
    Public Property ManagerID() As Integer
        Get
            Return ManagerInfo.ID
        End Get
        Set(ByVal value As Integer)
            ' The permissions are refreshed before the manager record is read, so HasRestrictions
            ' reflects the new manager as soon as the setter returns. The ID is stored after
            ' GetManager because GetManager returns a ManagerData without it.
            RefreshTable(TableTypes.Permissions, value)
            pManagerInfo = GetManager(value)
            pManagerInfo.ID = value
        End Set
    End Property

    Public ReadOnly Property ManagerInfo() As ManagerData
        Get
            Return pManagerInfo
        End Get
    End Property

    Public ReadOnly Property BraralixLicence() As String
        Get
            Return pBraralixLicence
        End Get
    End Property
    ''' <summary>
    ''' Each access runs a query and overwrites pSMSLicense, so a license changed in the database is
    ''' seen at once. It needs ManagerID to be set, because the query is parameterised by it.
    ''' </summary>
    Public ReadOnly Property SMSLicense() As String
        Get
            pSMSLicense = ReadSMSLicense()
            Return pSMSLicense
        End Get
    End Property

#End Region


#Region "New - create tables"

    ''' <summary>
    ''' The order matters. The connection is opened and closed once so a bad connection string fails
    ''' here, before anything else runs. Missing database objects are then created, the in-memory
    ''' tables are built, and finally the license is read.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)

        Try
            MyConnection = New System.Data.SqlClient.SqlConnection(ConnectionString)

            MyConnection.Open()
            MyConnection.Close()

            pConnectionString = ConnectionString

            ' Runs before any query because later queries read tables that CheckForObjects creates
            ' when absent.
            CheckForObjects()

            CreateTables()

            ReadBRARALIXLicence()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub New()

        Try
            ' Builds the connection from the ConnectionString property, i.e. from
            ' pConnectionString.
            MyConnection = New System.Data.SqlClient.SqlConnection(ConnectionString)

            MyConnection.Open()
            MyConnection.Close()

            CheckForObjects()

            CreateTables()

            ReadBRARALIXLicence()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds empty, schema-only tables for the cached fields. RefreshTable relies on these
    ''' instances existing because it clears and fills them rather than creating new ones.
    ''' </summary>
    Private Sub CreateTables()
        tblEmployeesByDeps = MakeTable(TableTypes.EmployeesByDeps)
        tblEmployeesByGroups = MakeTable(TableTypes.EmployeesByGroups)
        tblGroups = MakeTable(TableTypes.Groups)
        tblEmployeesBySchedule = MakeTable(TableTypes.EmployeesBySchedule)
        tblSMSReceivers = MakeTable(TableTypes.SMSReceivers)
        ' Uses the GroupsByEmployee schema, which MakeTable defines as DEP_ID and DEP_NAME. These
        ' are the two columns GetAllDepartments writes.
        tblTotalDepartments = MakeTable(TableTypes.GroupsByEmployee)
        tblEmployeeList = MakeTable(TableTypes.EmployeeList)
        tblPermissions = MakeTable(TableTypes.Permissions)
    End Sub

    Private Sub ReadBRARALIXLicence()
        ' Passes Nothing as arguments, which ExecuteScalar accepts, so the license query takes no
        ' parameters.
        pBraralixLicence = ExecuteScalar(ScalarTypes.BRARALIX_License, Nothing)
    End Sub
#End Region


#Region "Retrieving data - RefreshTable / ExecuteScalar "
    Public Function RefreshTable(ByVal Type As TableTypes, ByVal ID As Integer) As DataTable
        Dim params As New QueryParameters
        Dim sqlParamID() As SqlParameter
        ReDim sqlParamID(0)
        sqlParamID(0) = New SqlParameter("@PARAMETER", SqlDbType.Int)
        sqlParamID(0).Value = ID
        params.SQLParameters = sqlParamID
        Return RefreshTable(Type, params)
    End Function

    Public Function RefreshTable(ByVal Type As TableTypes) As DataTable
        Return RefreshTable(Type, pManagerInfo.ID)
    End Function

    ''' <summary>
    ''' Works in two phases. The first builds the SQL text from resource fragments and picks the
    ''' target table: the cached field table for some types, a fresh MakeTable result for others.
    ''' The second runs the command and copies each reader row into the table by position. The copy
    ''' order depends on the type, so reader column order and MakeTable's column order must agree.
    ''' </summary>
    Public Function RefreshTable(ByVal Type As TableTypes, ByVal Arg As QueryParameters) As DataTable

        Dim mySqlCommand As SqlClient.SqlCommand
        Dim WhatasTable As DataTable = Nothing
        Dim sSQL As String
        Dim rowout As DataRow
        Dim haveBrackets As Boolean
        Dim Bracketcondition As Boolean
        Dim spResponse2Main As SqlClient.SqlDataReader
        Dim i As Integer
        Dim depCondition As String
        Dim grpCondition As String
        Dim rstrPermission As String

        Select Case Type

            Case TableTypes.ChildDepartments


                sSQL = My.Resources.Queries.sql_SelectChildDepartments

                ' The first SQL parameter equal to 0 adds the second condition. It also wraps both
                ' conditions in parentheses when a permission filter will be appended. Example:
                ' with value 0 and restrictions, the text becomes base + " (" + cond1 + cond2 +
                ' ")" + " AND " + permission text + "3, 8" + ")".
                Bracketcondition = (Arg.SQLParameters(0).Value = 0)
                haveBrackets = Bracketcondition AndAlso (HasRestrictions)

                If (haveBrackets) Then
                    sSQL &= " ("
                End If
                sSQL &= My.Resources.Queries.sql_SelectChildDepartments_Condition_1
                If Bracketcondition Then
                    sSQL &= My.Resources.Queries.sql_SelectChildDepartments_Condition_2
                End If
                If haveBrackets Then
                    sSQL &= ")"
                End If
                ' The permission fragment is followed by the comma-separated department IDs and a
                ' closing parenthesis.
                If HasRestrictions Then
                    sSQL &= " AND " & My.Resources.Queries.sql_SelectDepartments_Permission & PermissionString() & ")"
                End If

                WhatasTable = MakeTable(Type)


            Case TableTypes.DepartmentsByGroup

                sSQL = My.Resources.Queries.sql_SelectDepsByGrp

                WhatasTable = MakeTable(Type)

            Case TableTypes.GroupDepartment

                sSQL = My.Resources.Queries.sql_SelectGrpDepartments

                WhatasTable = MakeTable(Type)

            Case TableTypes.EmployeesByDeps

                sSQL = My.Resources.Queries.sql_SelectEmployees
                ' Fills the cached table, so the EmployeesByDeps property sees the new rows.
                ' ASP_GetEmployees copies it before altering columns.
                WhatasTable = tblEmployeesByDeps
                If HasRestrictions Then

                    sSQL &= " WHERE" & My.Resources.Queries.sql_SelectEmployees_Permission & PermissionString() & ")"
                End If

            Case TableTypes.Groups

                sSQL = My.Resources.Queries.sql_SelectGroups
                WhatasTable = tblGroups

            Case TableTypes.EmployeesByGroups

                ' Group filter text is appended to the base employee query, then the optional
                ' permission clause.
                sSQL = My.Resources.Queries.sql_SelectEmployees & My.Resources.Queries.sql_SelectEmployees_byGrpID

                If HasRestrictions Then
                    sSQL &= " WHERE" & My.Resources.Queries.sql_SelectEmployees_Permission & PermissionString() & ")"
                End If

                WhatasTable = tblEmployeesByGroups


            ' The number of SQL parameters chooses the filters. Two (date, manager) add none,
            ' three add the group condition, and four add both group and department.
            ' GetEmployeePool sizes its parameter array to match.
            Case TableTypes.ScheduleEmployees

                depCondition = String.Empty
                grpCondition = String.Empty
                rstrPermission = String.Empty

                sSQL = My.Resources.Queries.sql_EmpBySchedule
                If Arg.SQLParameters.Length > 2 Then
                    grpCondition = My.Resources.Queries.sql_EmpBySchedule_Grp
                    If Arg.SQLParameters.Length > 3 Then
                        depCondition = My.Resources.Queries.sql_EmpBySchedule_Dep
                    End If

                End If

                If HasRestrictions Then
                    rstrPermission = " AND " & My.Resources.Queries.sql_SelectEmployees_Permission & PermissionString() & ")"
                End If


                ' Placeholders in the resource query: {0} takes the department condition, {1} the
                ' permission clause and {2} the group condition. An unused filter becomes an empty
                ' string.
                sSQL = String.Format(sSQL, depCondition, rstrPermission, grpCondition)

                ' A new table is built on every call, because GetEmployeePool passes the result to
                ' UpdateScheduleTable, which removes columns. A cached table would then lack the
                ' columns this method writes on the next refresh.
                WhatasTable = MakeTable(TableTypes.ScheduleEmployees)




            Case TableTypes.EmployeesBySchedule

                depCondition = String.Empty
                grpCondition = String.Empty
                rstrPermission = String.Empty


                sSQL = My.Resources.Queries.sql_EmpBySchedule
                If Arg.SQLParameters.Length > 2 Then
                    grpCondition = My.Resources.Queries.sql_EmpBySchedule_Grp
                    If Arg.SQLParameters.Length > 3 Then
                        depCondition = My.Resources.Queries.sql_EmpBySchedule_Dep
                    End If
                End If

                If HasRestrictions Then
                    rstrPermission = " AND " & My.Resources.Queries.sql_SelectEmployees_Permission & PermissionString() & ")"
                End If

                sSQL = String.Format(sSQL, depCondition, rstrPermission, grpCondition)


                ' Fills the cached table, which GetSheduleTable later post-processes as a
                ' GeneralSchedule. That mode keeps all columns, so the cache stays reusable.
                WhatasTable = tblEmployeesBySchedule

            Case TableTypes.EmployeeList

                sSQL = My.Resources.Queries.sql_SelectManagerList
                WhatasTable = tblEmployeeList

            Case TableTypes.Permissions

                ' Fills tblPermissions, which HasRestrictions and PermissionString read.
                ' Refreshing this table changes the filtering of every later query.
                sSQL = My.Resources.Queries.sql_SelectAccessibleDepByManager
                WhatasTable = tblPermissions

            Case TableTypes.AllDepartments

                sSQL = My.Resources.Queries.slq_SelectAllAccessibleDeps

                If HasRestrictions Then
                    sSQL &= My.Resources.Queries.sql_SelectDepartments_Permission & PermissionString() & ")"
                End If

                WhatasTable = MakeTable(Type)

            Case TableTypes.SessionReceivers

                ' The caller's QueryFragment text is placed between the two resource parts as is.
                sSQL = My.Resources.Queries.sql_SelectSessionReceivers1
                sSQL &= Arg.QueryFragment
                sSQL &= My.Resources.Queries.sql_SelectSessionReceivers2

                WhatasTable = MakeTable(Type)

            Case TableTypes.DepartmentEmployees

                sSQL = My.Resources.Queries.sql_SelectEmployees & My.Resources.Queries.sql_SelectEmployees_ByDepID

                If HasRestrictions Then
                    sSQL &= " AND" & My.Resources.Queries.sql_SelectEmployees_Permission & PermissionString() & ")"
                End If

                WhatasTable = MakeTable(Type)

            Case TableTypes.GroupSchedule
                WhatasTable = MakeTable(TableTypes.GroupSchedule)

                ' The employee IDs are written into the {0} slot as a literal list such as "4, 7,
                ' 9". The dates still travel as parameters.
                sSQL = String.Format(My.Resources.Queries.sql_SelectSchedule, CreateIntListString(Arg.IDArray))

            Case Else
                sSQL = Nothing
        End Select

        mySqlCommand = New SqlCommand(sSQL, MyConnection)
        Try
            ' The caller's parameter objects are attached directly, so the same array cannot be
            ' reused on another command while this one still holds them.
            If Not (Arg.SQLParameters Is Nothing) Then
                mySqlCommand.Parameters.AddRange(Arg.SQLParameters)
            End If

            If (mySqlCommand.Connection.State = ConnectionState.Closed) Then
                mySqlCommand.Connection.Open()
            End If

            ' Clearing before reading keeps a cached table from collecting rows from earlier
            ' refreshes.
            WhatasTable.Rows.Clear()

            spResponse2Main = mySqlCommand.ExecuteReader

            Do While (spResponse2Main.Read())

                rowout = WhatasTable.NewRow

                Select Case Type

                    ' Copies reader fields into columns by position, one per table column. The
                    ' reader must return at least as many fields as the table has columns, in the
                    ' same order.
                    Case TableTypes.DepartmentsByGroup, TableTypes.ChildDepartments, TableTypes.AllDepartments, TableTypes.GroupDepartment, TableTypes.DepartmentsByGroup, TableTypes.SessionReceivers, TableTypes.Groups, TableTypes.EmployeeList, TableTypes.Permissions, TableTypes.GroupSchedule

                        For i = 0 To (rowout.Table.Columns.Count - 1)
                            rowout.Item(i) = spResponse2Main.Item(i)
                        Next i

                    ' Column 0 (CHECKED) starts as False for every row. Reader fields 0 to 5 fill
                    ' columns 1 to 6: EMPLOYEE_ID, DEP_ID, EMP_NAME, DEP_NAME, PHONE_NUM and
                    ' Work_title.
                    Case TableTypes.EmployeesByDeps, TableTypes.DepartmentEmployees, TableTypes.EmployeesByGroups

                        rowout.Item(0) = False
                        rowout.Item(1) = spResponse2Main.Item(0)
                        rowout.Item(2) = spResponse2Main.Item(1)
                        rowout.Item(3) = spResponse2Main.Item(2)
                        rowout.Item(4) = spResponse2Main.Item(3)
                        rowout.Item(5) = spResponse2Main.Item(4)
                        rowout.Item(6) = spResponse2Main.Item(5)

                    ' Mapping against the schedule schema: fields 0–3 go to columns 1–4, fields 7
                    ' and 8 to columns 5 and 6, fields 4–6 to columns 7–9 (INN, UT, GRP_ID), and
                    ' field 9 to column 13 (SCH_DEP_NAME). Columns 10–12 are left for
                    ' UpdateScheduleTable.
                    Case TableTypes.EmployeesBySchedule, TableTypes.ScheduleEmployees
                        rowout.Item(0) = False
                        rowout.Item(1) = spResponse2Main.Item(0)
                        rowout.Item(2) = spResponse2Main.Item(1)
                        rowout.Item(3) = spResponse2Main.Item(2)
                        rowout.Item(4) = spResponse2Main.Item(3)
                        rowout.Item(5) = spResponse2Main.Item(7) '"Inn")
                        rowout.Item(6) = spResponse2Main.Item(8) '"Ut")
                        rowout.Item(7) = spResponse2Main.Item(4)
                        rowout.Item(8) = spResponse2Main.Item(5)
                        rowout.Item(9) = spResponse2Main.Item(6)
                        rowout.Item(13) = spResponse2Main.Item(9) '"Work_title")


                End Select
                WhatasTable.Rows.Add(rowout)

            Loop

            spResponse2Main.Close()
            ' Marks every loaded row Unchanged. AddEmployeesToGroup(table) then inserts only rows
            ' the caller adds afterwards, not rows that came from the database.
            WhatasTable.AcceptChanges()
            Return WhatasTable

        Catch ex As Exception

            Throw ex
        Finally
            ' Closing here also ends any open reader, including when the read throws.
            mySqlCommand.Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Picks the insert, update or delete text for the table type and action, binds the caller's
    ''' parameters, and returns the affected row count. Combinations not listed leave the SQL text
    ''' empty.
    ''' </summary>
    Private Function ExecuteNonQuery(ByVal Type As TableTypes, ByVal Action As DBAction, ByVal QueryArguments As QueryParameters) As Object


        Dim mySqlCommand As New SqlClient.SqlCommand
        Dim sSQL As String = String.Empty
        Dim b As Integer

        ' A delete of group members with no IDs returns 0 without touching the database. This
        ' covers GetIDArray returning Nothing when no rows are checked.
        If Type = TableTypes.EmployeesByGroups AndAlso Action = DBAction.Delete AndAlso (QueryArguments.IDArray Is Nothing OrElse QueryArguments.IDArray.Length = 0) Then
            Return 0
        End If

        Try

            Select Case Type
                Case TableTypes.ScheduleSMS_ShowName
                    Select Case Action
                        Case DBAction.Insert : sSQL = My.Resources.Queries.sql_InsertSMScom_SchSMS_ShowName
                        Case DBAction.Update : sSQL = My.Resources.Queries.sql_UpdateSMScom_SchSMS_ShowName
                    End Select
                Case TableTypes.Groups
                    Select Case Action
                        Case DBAction.Insert : sSQL = My.Resources.Queries.sql_InsertGroup
                        Case DBAction.Delete : sSQL = My.Resources.Queries.sql_DeleteGroup
                        Case DBAction.Update : sSQL = My.Resources.Queries.sql_RenameGroup
                    End Select
                Case TableTypes.EmployeesByGroups
                    Select Case Action
                        Case DBAction.Insert : sSQL = My.Resources.Queries.sql_InsertEmployeeToGroup
                        ' The member IDs are written into the statement as a literal list, closed
                        ' by the appended parenthesis. The group ID stays a parameter.
                        Case DBAction.Delete : sSQL = My.Resources.Queries.sql_DeleteEmployeeFromGroup & CreateIntListString(QueryArguments.IDArray) & ")"
                    End Select
                Case TableTypes.RemoteObjectURL
                    Select Case Action
                        Case DBAction.Insert : sSQL = My.Resources.Queries.sql_InsertURL
                        Case DBAction.Update : sSQL = My.Resources.Queries.sql_UpdateURL
                    End Select
                Case TableTypes.License
                    Select Case Action
                        Case DBAction.Delete : sSQL = My.Resources.Queries.Lic_Insert
                        Case DBAction.Insert : sSQL = My.Resources.Queries.Lic_Insert
                        Case DBAction.Update : sSQL = My.Resources.Queries.Lic_Update
                    End Select
            End Select

            With mySqlCommand
                .Connection = MyConnection
                .CommandText = sSQL

                .Parameters.AddRange(QueryArguments.SQLParameters)

                .Connection.Open()
                b = .ExecuteNonQuery()
            End With

            Return b

        Catch ex As Exception
            Throw ex

        Finally
            ' A SqlParameter can belong to only one command's collection at a time. Clearing lets
            ' callers such as AddEmployeesToGroup reuse the same parameter array on the next call.
            mySqlCommand.Parameters.Clear()
            mySqlCommand.Connection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Runs the query for the result type and reads only the first row. On no row it returns False
    ''' for ScheduleSMS_ShowName and Nothing for every other type.
    ''' </summary>
    Private Function ExecuteScalar(ByVal ResultType As ScalarTypes, ByVal Arg As QueryParameters) As Object

        Dim mySqlCommand As SqlClient.SqlCommand
        Dim ObjHolder As SqlClient.SqlDataReader
        Dim sSQL As String = String.Empty

        Select Case ResultType

            Case ScalarTypes.ManagerData
                sSQL = My.Resources.Queries.sql_SelectManagerData

            Case ScalarTypes.GroupExistence
                sSQL = My.Resources.Queries.sql_GroupExist

            Case ScalarTypes.URLExistence
                sSQL = My.Resources.Queries.sql_CheckURL

            Case ScalarTypes.Get_URL
                sSQL = My.Resources.Queries.sql_GetRemObjURL

            Case ScalarTypes.ScheduleSMS_ShowName
                sSQL = My.Resources.Queries.sql_SMScom_SchSMS_ShowName

            Case ScalarTypes.ConfigExistence_ScheduleSMS_ShowName
                sSQL = My.Resources.Queries.sql_Exists_SMScom_SchSMS_ShowName

            Case ScalarTypes.BRARALIX_Exist
                sSQL = My.Resources.Queries.sql_CheckObject
            Case ScalarTypes.BRARALIX_License
                sSQL = My.Resources.Queries.sql_GetLicenceID
            Case ScalarTypes.SMS_License
                sSQL = My.Resources.Queries.Lic_Select

        End Select

        mySqlCommand = New SqlCommand(sSQL, MyConnection)
        Try
            ' Arg may be Nothing (the license read does this) or carry no parameters.
            If Not (Arg Is Nothing) AndAlso Not (Arg.SQLParameters Is Nothing) Then
                mySqlCommand.Parameters.AddRange(Arg.SQLParameters)
            End If

            If (mySqlCommand.Connection.State = ConnectionState.Closed) Then
                mySqlCommand.Connection.Open()
            End If

            ObjHolder = mySqlCommand.ExecuteReader

            If (ObjHolder.Read()) Then

                Select Case ResultType

                    Case ScalarTypes.ManagerData
                        Dim result As New ManagerData
                        ' Columns 0, 1 and 3 are read with GetString, so a NULL first name, second
                        ' name or user name raises an error. Only the phone number has a fallback.
                        result.FirstName = ObjHolder.GetString(0)
                        result.SecondName = ObjHolder.GetString(1)
                        If ObjHolder.Item(2) Is DBNull.Value Then
                            result.PhoneNumber = "N/A"
                        Else
                            result.PhoneNumber = CType(ObjHolder(2), String)
                        End If
                        result.UserName = ObjHolder.GetString(3)
                        ObjHolder.Close()
                        Return result

                    Case ScalarTypes.GroupExistence, ScalarTypes.URLExistence, ScalarTypes.ConfigExistence_ScheduleSMS_ShowName, ScalarTypes.BRARALIX_Exist
                        ' These queries return a count or flag in column 0. Callers turn it into
                        ' Boolean, where any non-zero value means present.
                        Dim Existence As Integer = CInt(ObjHolder.Item(0))
                        Return Existence

                    Case ScalarTypes.Get_URL, ScalarTypes.BRARALIX_License, ScalarTypes.SMS_License
                        ' Shared by URL and license reads. The first column is cast straight to
                        ' String.
                        Dim URL As String = CType(ObjHolder(0), String)
                        Return URL

                    Case ScalarTypes.ScheduleSMS_ShowName
                        ' The setting is stored as text: only "1" counts as True, and NULL or any
                        ' other value gives False.
                        If ObjHolder.Item(0) Is DBNull.Value Then
                            Return False
                        Else
                            Dim str As String = CType(ObjHolder.Item(0), String)
                            If str = "1" Then
                                Return True
                            Else
                                Return False
                            End If
                        End If

                End Select
            Else
                Select Case ResultType

                    Case ScalarTypes.ScheduleSMS_ShowName
                        Return False

                End Select

            End If

            Return Nothing

        Catch ex As Exception

            Throw ex

        Finally
            mySqlCommand.Connection.Close()
        End Try
    End Function
#End Region


#Region "Data lookup - GetIDArray / CreateIntListString  / ContainsValue"

    ''' <summary>
    ''' Joins the integers with ", ", for example {3, 7, 9} gives "3, 7, 9", one value gives "3",
    ''' and an empty array gives an empty string. The result is placed into IN-lists by the callers.
    ''' </summary>
    Public Shared Function CreateIntListString(ByVal Params() As Integer) As String
        Dim SQLQueryString As New System.Text.StringBuilder
        Dim i As Integer

        Dim imax = Params.Length

        For i = 0 To imax - 1
            If (i > 0) AndAlso (i < imax) Then
                SQLQueryString.Append(", ")
            End If
            SQLQueryString.Append(Params(i).ToString)
        Next

        Return SQLQueryString.ToString()
    End Function

    Public Shared Function GetIDArray(ByVal tblSrc As DataTable, ByVal ColumnName As String) As Integer()
        ' Unconditional form: returns every row's value from the column.
        Return GetIDArray(tblSrc, ColumnName, Nothing, Nothing)
    End Function

    Public Shared Function GetIDArray(ByVal tblSrc As DataTable, ByVal ColumnName As String, ByVal ConditionColumnName As String, ByVal ConditionValue As Object) As Integer()

        ' Returns Nothing, not an empty array, when the table has no rows, lacks the column, or
        ' the column is not Integer. Callers must check for Nothing.
        If (tblSrc.Rows.Count = 0) OrElse Not (tblSrc.Columns.Contains(ColumnName)) OrElse Not (tblSrc.Columns.Item(ColumnName).DataType Is GetType(Integer)) Then
            Return Nothing
        End If

        Dim i As Integer

        Dim tblRowCount As Integer = tblSrc.Rows.Count

        Dim resArraySize As Integer
        Dim resIDArray As Integer()
        Dim resIDIndex As Integer

        ' The condition column and condition value must be given together or both omitted; exactly
        ' one of them raises ArgumentException.
        If ((ConditionColumnName Is Nothing) And (Not (ConditionValue Is Nothing))) OrElse ((Not (ConditionColumnName Is Nothing)) And (ConditionValue Is Nothing)) Then
            Throw New ArgumentException(My.Resources.Messages.msg_GetIDArray_WrongArgumentException2)
        End If

        If ConditionValue Is Nothing Then
            ' Sizes are upper bounds, so the array length equals the row count or the match count.
            ' Example: 5 rows, 2 with Checked = True gives length 2. Zero matches gives upper
            ' bound -1, an empty array.
            resArraySize = tblRowCount - 1
        Else
            resArraySize = ContainsValue(tblSrc, ConditionColumnName, ConditionValue) - 1
        End If

        ReDim resIDArray(resArraySize)

        If ConditionValue Is Nothing Then

            For i = 0 To tblRowCount - 1

                resIDArray(i) = CType(tblSrc.Rows.Item(i).Item(ColumnName), Integer)

            Next i

        Else

            resIDIndex = 0

            For i = 0 To tblRowCount - 1

                ' Uses VB's late-bound equality on the cell value. The same test is used by
                ' ContainsValue, so the count and the fill loop agree on which rows match.
                If (tblSrc.Rows.Item(i).Item(ConditionColumnName) = ConditionValue) Then
                    resIDArray(resIDIndex) = CType(tblSrc.Rows.Item(i).Item(ColumnName), Integer)
                    resIDIndex += 1
                End If

            Next i

        End If

        Return resIDArray

    End Function

    ''' <summary>
    ''' Counts the rows whose column equals the value, using late-bound comparison. Returns 0 for an
    ''' empty table. GetAllDepartments uses it as an existence test.
    ''' </summary>
    Public Shared Function ContainsValue(ByVal tblSrc As DataTable, ByVal ColumnName As String, ByVal Value As Object) As Integer

        Dim TotalOccurences As Integer = 0
        Dim currow As DataRow
        For Each currow In tblSrc.Rows
            If currow.Item(ColumnName) = Value Then
                TotalOccurences += 1
            End If
        Next
        Return TotalOccurences

    End Function
#End Region

#Region "Modifying Tables - AddEmployeesToGroup / DeleteSelectedFromGroup"
    ''' <summary>
    ''' Inserts only rows in the Added state, one command per row. Rows loaded by RefreshTable are
    ''' Unchanged after AcceptChanges and are skipped. The single parameter array is reused, which
    ''' works because ExecuteNonQuery clears it from the command each time.
    ''' </summary>
    Public Sub AddEmployeesToGroup(ByVal GrpID As Integer, ByVal tblEmployees As DataTable)
        Dim rowEmployee As DataRow
        Dim Arg As New QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(1)
        sqlParamList(0) = New SqlParameter("@GRP_ID", SqlDbType.Int)
        sqlParamList(1) = New SqlParameter("@EMP_ID", SqlDbType.Int)
        sqlParamList(0).Value = GrpID
        Arg.SQLParameters = sqlParamList
        For Each rowEmployee In tblEmployees.Rows
            If rowEmployee.RowState = DataRowState.Added Then
                Arg.SQLParameters(1).Value = rowEmployee.Item("EMP_ID")
                ExecuteNonQuery(TableTypes.EmployeesByGroups, DBAction.Insert, Arg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inserts every ID in the array, duplicates included, one command per ID.
    ''' </summary>
    Public Sub AddEmployeesToGroup(ByVal GrpID As Integer, ByVal iEmployees() As Integer)
        Dim EmpID As Integer
        Dim Arg As New QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(1)
        sqlParamList(0) = New SqlParameter("@GRP_ID", SqlDbType.Int)
        sqlParamList(1) = New SqlParameter("@EMP_ID", SqlDbType.Int)
        sqlParamList(0).Value = GrpID
        Arg.SQLParameters = sqlParamList
        For Each EmpID In iEmployees
            Arg.SQLParameters(1).Value = EmpID
            ExecuteNonQuery(TableTypes.EmployeesByGroups, DBAction.Insert, Arg)
        Next
    End Sub

    Public Sub DeleteSelectedFromGroup(ByVal GrpID As Integer, ByVal tblEmployees As DataTable)
        Dim Arg As New QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(0)
        sqlParamList(0) = New SqlParameter("@GRP_ID", SqlDbType.Int)
        sqlParamList(0).Value = GrpID
        Arg.SQLParameters = sqlParamList
        ' Collects EMPLOYEE_ID from rows whose Checked column is True. If none are checked, the ID
        ' array is Nothing or empty and no delete is sent.
        Arg.IDArray = GetIDArray(tblEmployees, "EMPLOYEE_ID", "Checked", True)
        ExecuteNonQuery(TableTypes.EmployeesByGroups, DBAction.Delete, Arg)
    End Sub
    Public Sub DeleteSelectedFromGroup(ByVal GrpID As Integer, ByVal iEmployees() As Integer)
        Dim Arg As New QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(0)
        sqlParamList(0) = New SqlParameter("@GRP_ID", SqlDbType.Int)
        sqlParamList(0).Value = GrpID
        Arg.SQLParameters = sqlParamList
        ' The IDs are used as given. An empty or Nothing array makes ExecuteNonQuery return 0
        ' without a query.
        Arg.IDArray = iEmployees
        ExecuteNonQuery(TableTypes.EmployeesByGroups, DBAction.Delete, Arg)
    End Sub
    ''' <summary>
    ''' Creates the group under the current manager, so ManagerID must be set first. GroupExists can
    ''' be called beforehand to find a duplicate name for that manager.
    ''' </summary>
    Public Sub CreateGroup(ByVal GrpName As String)
        Dim Args As QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(1)
        Args = New QueryParameters
        sqlParamList(0) = New SqlParameter("GRP_NAME", SqlDbType.NVarChar, 50)
        sqlParamList(1) = New SqlParameter("MANAGER_ID", SqlDbType.Int)
        sqlParamList(0).Value = GrpName
        sqlParamList(1).Value = pManagerInfo.ID
        Args.SQLParameters = sqlParamList

        ExecuteNonQuery(TableTypes.Groups, DBAction.Insert, Args)

    End Sub

    ''' <summary>
    ''' The name parameter is NVarChar(50).
    ''' </summary>
    Public Sub RenameGroup(ByVal GrpID As Integer, ByVal NewName As String)
        Dim sqlParamList() As SqlParameter
        Dim Args As New QueryParameters
        ReDim sqlParamList(1)
        sqlParamList(0) = New SqlParameter("@GRP_ID", SqlDbType.Int)
        sqlParamList(1) = New SqlParameter("@GRP_NAME", SqlDbType.NVarChar, 50)

        sqlParamList(0).Value = GrpID
        sqlParamList(1).Value = NewName
        Args.SQLParameters = sqlParamList
        ExecuteNonQuery(TableTypes.Groups, DBAction.Update, Args)
    End Sub

    Public Sub DeleteGroup(ByVal GroupID As Integer)
        Dim Args As QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(0)
        Args = New QueryParameters
        sqlParamList(0) = New SqlParameter("GRP_ID", SqlDbType.Int)
        sqlParamList(0).Value = GroupID
        Args.SQLParameters = sqlParamList

        ' Runs the group delete statement with the ID as the only parameter.
        ExecuteNonQuery(TableTypes.Groups, DBAction.Delete, Args)

    End Sub
#End Region


#Region "Inner stuff - schedule / departments - GetSheduleTable / GetAllDepartments "

    ''' <summary>
    ''' Uses only DateFrom for the query. The interval's times matter only in UpdateScheduleTable,
    ''' where they decide each row's Free state. The result is the cached tblEmployeesBySchedule,
    ''' with all columns kept.
    ''' </summary>
    Public Function GetSheduleTable(ByVal Interval As TimeOfWatch) As DataTable

        Dim Args As New QueryParameters
        Dim sqlParamList() As SqlParameter
        ReDim sqlParamList(1)

        sqlParamList(0) = New SqlParameter("@Date", SqlDbType.DateTime)
        sqlParamList(0).Value = Interval.DateFrom
        sqlParamList(1) = New SqlParameter("@MANAGER_ID", SqlDbType.Int)
        sqlParamList(1).Value = ManagerID
        Args.SQLParameters = sqlParamList

        RefreshTable(TableTypes.EmployeesBySchedule, Args)

        UpdateScheduleTable(tblEmployeesBySchedule, Interval, ScheduleTableType.GeneralSchedule)

        Return tblEmployeesBySchedule

    End Function

    ''' <summary>
    ''' Builds a distinct DEP_ID/DEP_NAME list from the rows last loaded into
    ''' tblEmployeesBySchedule. Call GetSheduleTable first, or the list reflects stale or empty
    ''' data. The first row seen for a DEP_ID supplies its name.
    ''' </summary>
    Public Function GetAllDepartments() As DataTable
        Dim EmployeeDEP_id As Integer
        Dim RowsCount As Integer
        Dim m As Integer

        m = tblEmployeesBySchedule.Rows.Count
        RowsCount = 0
        tblTotalDepartments.Rows.Clear()

        If m > 0 Then

            For RowsCount = 0 To m - 1

                EmployeeDEP_id = CType(tblEmployeesBySchedule.Rows.Item(RowsCount).Item("DEP_ID"), Integer)

                ' The table is rescanned for each row, so the cost grows with rows times distinct
                ' departments.
                If ContainsValue(tblTotalDepartments, "DEP_ID", EmployeeDEP_id) = 0 Then

                    Dim nextRow() As Object = {CType(tblEmployeesBySchedule.Rows.Item(RowsCount).Item("DEP_ID"), Object), CType(tblEmployeesBySchedule.Rows.Item(RowsCount).Item("DEP_NAME"), Object)}

                    tblTotalDepartments.Rows.Add(nextRow)

                End If

            Next RowsCount

        End If

        ' Only the default view is sorted. Rows in the table keep insertion order, so readers of
        ' Rows rather than DefaultView see them unsorted.
        TotalDepartments.DefaultView.Sort = "DEP_NAME ASC"
        Return TotalDepartments

    End Function
#End Region


#Region "SMS-related functions - GetReceivers / GetManager / GroupExists / GetRemObjURL / ScheduleSMS_ShowName"
    ''' <summary>
    ''' The text becomes the QueryFragment between the two session-receiver query parts. The result
    ''' has EMP_NAME and DEP_NAME columns.
    ''' </summary>
    Public Function GetReceivers(ByVal ReceverString As String)
        Dim Params As New QueryParameters
        Params.QueryFragment = ReceverString
        Dim result As DataTable = RefreshTable(TableTypes.SessionReceivers, Params)
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty ManagerData when no manager row is found. Otherwise the name fields are
    ''' trimmed, while the phone number is kept as read or "N/A". The ID is not set here; the
    ''' ManagerID setter assigns it.
    ''' </summary>
    Public Function GetManager(ByVal ID As Integer) As Common.ManagerData
        Dim Args As New QueryParameters
        Dim result As New ManagerData
        Dim sqlARams(0) As SqlParameter
        sqlARams(0) = New SqlParameter("@PARAMETER", SqlDbType.Int)
        sqlARams(0).Value = ID
        Args.SQLParameters = sqlARams
        result = ExecuteScalar(ScalarTypes.ManagerData, Args)
        If IsNothing(result) Then
            result = New ManagerData
        Else
            result.FirstName = result.FirstName.Trim
            result.SecondName = result.SecondName.Trim
            result.UserName = result.UserName.Trim
        End If
        Return result
    End Function

    ''' <summary>
    ''' True when the current manager already has a group with this name, with the name matched by
    ''' the database query.
    ''' </summary>
    Public Function GroupExists(ByVal GrpName As String) As Boolean
        Dim queryParams As New QueryParameters, Ret As Integer

        Dim sqlParamList(1) As SqlParameter

        sqlParamList(0) = New SqlParameter("@MANAGER_ID", SqlDbType.Int)
        sqlParamList(1) = New SqlParameter("@GRP_NAME", SqlDbType.NVarChar, 50)
        sqlParamList(0).Value = ManagerID
        sqlParamList(1).Value = GrpName
        queryParams.SQLParameters = sqlParamList
        Ret = CType(ExecuteScalar(ScalarTypes.GroupExistence, queryParams), Integer)
        Return (Ret > 0)

    End Function

    ''' <summary>
    ''' Checks existence first and returns an empty string when no URL is stored, so two queries run
    ''' on the found path.
    ''' </summary>
    Public Function GetRemObjURL() As String
        If Not URLExists() Then
            Return String.Empty
        Else
            Dim URL As String = CType(ExecuteScalar(ScalarTypes.Get_URL, ManagerArgs()), String)
            Return URL
        End If
    End Function

    ''' <summary>
    ''' A missing setting reads as False, because ExecuteScalar returns False when no row comes
    ''' back.
    ''' </summary>
    Public Function ScheduleSMS_ShowName() As Boolean
        Dim isShown As Boolean = CType(ExecuteScalar(ScalarTypes.ScheduleSMS_ShowName, ManagerArgs()), Boolean)
        Return isShown
    End Function

    Private Function URLExists() As Boolean
        Dim Exists As Boolean = CType(ExecuteScalar(ScalarTypes.URLExistence, ManagerArgs()), Boolean)
        Return Exists
    End Function

    Private Function ConfigExists_ScheduleSMS_ShowName() As Boolean
        Dim ConfigExists As Boolean = CType(ExecuteScalar(ScalarTypes.ConfigExistence_ScheduleSMS_ShowName, ManagerArgs()), Boolean)
        Return ConfigExists
    End Function

    ''' <summary>
    ''' The settings are stored per manager, so they are read for the same manager.
    ''' </summary>
    Private Function ManagerArgs() As QueryParameters
        Dim Args As New QueryParameters
        Args.SQLParameters = New SqlParameter() {New SqlParameter("@MANAGER_ID", SqlDbType.Int)}
        Args.SQLParameters(0).Value = ManagerID
        Return Args
    End Function

    ''' <summary>
    ''' Picks Update when a URL row exists for the manager and Insert otherwise, so each manager
    ''' keeps at most one row written through this method.
    ''' </summary>
    Public Sub StoreRemObjURL(ByVal URL As String)
        Dim Args As New QueryParameters
        Dim sqlParamList(1) As SqlParameter
        Dim action As DBAction
        sqlParamList(0) = New SqlParameter("@URL", SqlDbType.VarChar)
        sqlParamList(1) = New SqlParameter("@MANAGER_ID", SqlDbType.Int)

        sqlParamList(0).Value = URL
        sqlParamList(1).Value = ManagerID

        Args.SQLParameters = sqlParamList
        If URLExists() Then
            action = DBAction.Update
        Else
            action = DBAction.Insert
        End If
        ExecuteNonQuery(TableTypes.RemoteObjectURL, action, Args)
    End Sub

    ''' <summary>
    ''' Stores the flag as "1" or "0" text, the form ScheduleSMS_ShowName reads back. It updates an
    ''' existing row or inserts one, like StoreRemObjURL.
    ''' </summary>
    Public Sub Store_ScheduleSMS_ShowName(ByVal isShown As Boolean)
        Dim Args As New QueryParameters
        Dim sqlParamList(1) As SqlParameter
        Dim action As DBAction
        sqlParamList(0) = New SqlParameter("@value", SqlDbType.VarChar)
        sqlParamList(1) = New SqlParameter("@MANAGER_ID", SqlDbType.Int)

        If isShown Then
            sqlParamList(0).Value = "1"
        Else
            sqlParamList(0).Value = "0"
        End If
        sqlParamList(1).Value = ManagerID

        Args.SQLParameters = sqlParamList
        If ConfigExists_ScheduleSMS_ShowName() Then
            action = DBAction.Update
        Else
            action = DBAction.Insert
        End If
        ExecuteNonQuery(TableTypes.ScheduleSMS_ShowName, action, Args)
    End Sub
#End Region


#Region "Create db objects - CheckForObjects"

    ''' <summary>
    ''' Looks up one object by name and type code. The count from the existence query becomes
    ''' Boolean, with any non-zero count meaning it exists.
    ''' </summary>
    Private Function DBObjectExists(ByVal Type As DBObjectType) As Boolean

        Dim Args As New QueryParameters
        Dim sqlParamList() As SqlParameter

        ReDim sqlParamList(1)
        sqlParamList(0) = New SqlParameter("@TABLE_NAME", SqlDbType.VarChar)
        sqlParamList(1) = New SqlParameter("@XTYPE", SqlDbType.Char, 2)
        Args.SQLParameters = sqlParamList

        Dim result As Boolean

        Select Case Type
            Case DBObjectType.DeleteGroup
                Args.SQLParameters(0).Value = Const_PDeleteGroup
                Args.SQLParameters(1).Value = Const_Procedure
            Case DBObjectType.EmployeePool
                Args.SQLParameters(0).Value = Const_TEmployeePool
                Args.SQLParameters(1).Value = Const_UserTable
            Case DBObjectType.GroupEmployee
                Args.SQLParameters(0).Value = Const_TEmployeesInGroups
                Args.SQLParameters(1).Value = Const_UserTable
            Case DBObjectType.GroupList
                Args.SQLParameters(0).Value = Const_TGroups
                Args.SQLParameters(1).Value = Const_UserTable
            Case DBObjectType.SMSlog
                Args.SQLParameters(0).Value = Const_TSMSlog
                Args.SQLParameters(1).Value = Const_UserTable
            Case DBObjectType.License
                Args.SQLParameters(0).Value = Const_TSMSlicense
                Args.SQLParameters(1).Value = Const_UserTable
        End Select

        result = CType(ExecuteScalar(ScalarTypes.BRARALIX_Exist, Args), Boolean)
        Return result

    End Function

    ''' <summary>
    ''' Checks six objects in a fixed order and creates the missing ones. AddMissedObjects passes
    ''' each array position as the DBObjectType value, so the position of each entry here must equal
    ''' its enum value.
    ''' </summary>
    Public Function CheckForObjects() As Boolean

        Dim ObjExist4Ex() As DBObjectType = {DBObjectType.DeleteGroup, DBObjectType.EmployeePool, DBObjectType.GroupEmployee, DBObjectType.GroupList, DBObjectType.SMSlog, DBObjectType.License}
        Dim ObjStatus(5) As Boolean
        Dim j As Integer
        For j = 0 To ObjExist4Ex.Length - 1
            ObjStatus(j) = DBObjectExists(ObjExist4Ex(j))
        Next
        ' Runs before CreateTables and any query in the constructors, so later selects find the
        ' objects.
        AddMissedObjects(ObjStatus)
    End Function

    ''' <summary>
    ''' Runs the creation script from resources for the type on the shared connection, closing the
    ''' connection even when the script fails.
    ''' </summary>
    Private Sub CreateObject(ByVal ObjType As DBObjectType)
        Dim sqlCommand As String = ""

        Try
            Dim insertCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand

            Select Case ObjType
                Case DBObjectType.DeleteGroup : sqlCommand = My.Resources.Queries.sql_Create_DeleteGroup
                Case DBObjectType.EmployeePool : sqlCommand = My.Resources.Queries.sql_CreateEmployeePool
                Case DBObjectType.GroupEmployee : sqlCommand = My.Resources.Queries.sql_CreateGroupEmployees
                Case DBObjectType.GroupList : sqlCommand = My.Resources.Queries.sql_CreateGroups
                Case DBObjectType.SMSlog : sqlCommand = My.Resources.Queries.sql_CreateSMSlog
                Case DBObjectType.License : sqlCommand = My.Resources.Queries.sql_CreateLicenseTable
            End Select

            With insertCommand

                .Connection = MyConnection
                .CommandText = sqlCommand
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                .ExecuteNonQuery()

            End With
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
        End Try
    End Sub

    Private Sub AddMissedObjects(ByVal ObjExists As Boolean())
        Dim i As Integer

        For i = 0 To ObjExists.Length - 1
            If Not (ObjExists(i)) Then
                ' The loop index is used as the object type, so index i creates DBObjectType value
                ' i.
                CreateObject(CType(i, Byte))
            End If
        Next
    End Sub
#End Region

#Region "ASP interface"

    Public Function ASP_GetGroups() As DataTable
        Return RefreshTable(Common.TableTypes.Groups)
    End Function
    Public Function ASP_GetAllDepartments() As DataTable
        Return RefreshTable(Common.TableTypes.AllDepartments)
    End Function
    Public Function ASP_GetEmployees() As DataTable
        ' Copies the cached table before removing CHECKED, so the column stays in
        ' tblEmployeesByDeps, which later refreshes still write to.
        Dim result As DataTable = RefreshTable(TableTypes.EmployeesByDeps).Copy
        result.Columns.Remove("CHECKED")
        Return result
    End Function
    Public Function ASP_GetEmployeesByDep(ByVal DepID As Integer) As DataTable
        Dim result As DataTable = RefreshTable(Common.TableTypes.DepartmentEmployees, DepID)
        Return result
    End Function
    Public Function ASP_GetGroupEmployees(ByVal GRP_ID As Integer) As DataTable
        Return RefreshTable(Common.TableTypes.EmployeesByGroups, GRP_ID)
    End Function

    Public Function ASP_GetDepartmentsByGroup(ByVal GroupID As Integer) As DataTable
        Return RefreshTable(Common.TableTypes.DepartmentsByGroup, GroupID)
    End Function
    Public Function ASP_GetEmployeePool(ByVal TimeInterval As TimeOfWatch, ByVal GrpID As Integer) As DataTable
        ' Group view for a caller-given interval, without a department filter. GroupSchedule mode
        ' drops the helper columns but keeps Free.
        Return GetEmployeePool(TimeInterval, GrpID, Nothing, ScheduleTableType.GroupSchedule)
    End Function

    ''' <summary>
    ''' Department view for today. Date.Parse of a time-only string gives today's date at that time,
    ''' so the window covers today from 00:00:01 to 23:59:59. DepartmentSchedule mode also drops
    ''' Free.
    ''' </summary>
    Public Function ASP_GetEmployeePool(ByVal GrpID As Integer, ByVal DepID As Integer) As DataTable
        Dim dtInterval As New TimeOfWatch
        With dtInterval
            .DateFrom = Date.Today
            .TimeFrom = Date.Parse("00:00:01")
            .TimeTo = Date.Parse("23:59:59")
        End With

        Dim result As DataTable = GetEmployeePool(dtInterval, GrpID, DepID, ScheduleTableType.DepartmentSchedule)
        Return result
    End Function

    Public Function ASP_GetEmployeePool(ByVal TimeInterval As TimeOfWatch, ByVal GrpID As Integer, ByVal DepID As Integer) As DataTable
        Return GetEmployeePool(TimeInterval, GrpID, DepID, ScheduleTableType.GroupSchedule)
    End Function

    ''' <summary>
    ''' Today's department view filtered by group only: DepID is Nothing, so three parameters are
    ''' sent.
    ''' </summary>
    Public Function ASP_GetEmployeePool(ByVal GrpID As Integer) As DataTable
        Dim dtInterval As New TimeOfWatch
        With dtInterval
            .DateFrom = Date.Today
            .TimeFrom = Date.Parse("00:00:01")
            .TimeTo = Date.Parse("23:59:59")
        End With
        Dim result As DataTable = GetEmployeePool(dtInterval, GrpID, Nothing, ScheduleTableType.DepartmentSchedule)
        Return result
    End Function

    Private Function GetEmployeePool(ByVal TimeInterval As TimeOfWatch, ByVal GrpID As Object, ByVal DepID As Object, ByVal Type As ScheduleTableType) As DataTable
        Dim ArgCounter As Integer = 2
        Dim Args As New QueryParameters
        If Not IsNothing(GrpID) Then
            ArgCounter = 3
        End If
        If Not IsNothing(DepID) Then
            ArgCounter = 4
        End If
        Dim sqlParamList(ArgCounter - 1) As SqlParameter
        sqlParamList(0) = New SqlParameter("@DATE", SqlDbType.DateTime)
        sqlParamList(0).Value = TimeInterval.DateFrom
        sqlParamList(1) = New SqlParameter("@MANAGER_ID", SqlDbType.Int)
        sqlParamList(1).Value = ManagerID

        If ArgCounter > 2 Then
            sqlParamList(2) = New SqlParameter("@GRP_ID", SqlDbType.Int)
            sqlParamList(2).Value = GrpID
        End If

        If ArgCounter > 3 Then
            sqlParamList(3) = New SqlParameter("@DEP_ID", SqlDbType.Int)
            sqlParamList(3).Value = DepID
        End If

        Args.SQLParameters = sqlParamList

        Dim result As DataTable = RefreshTable(TableTypes.ScheduleEmployees, Args)

        UpdateScheduleTable(result, TimeInterval, Type)

        Return result
    End Function

#End Region


#Region "Schedule data functions - GroupSchedules / GetSchedules / GetSame / GetTempSchedule"

    ''' <summary>
    ''' Builds one ScheduleTemplate per distinct schedule among the SMS receivers. One query loads
    ''' all receivers' rows, which are split per employee without EMP_ID. Employees with identical
    ''' rows then share a template. Example: receivers 4, 7 and 9 where 4 and 9 match give templates
    ''' {4, 9} and {7}.
    ''' </summary>
    Public Function GroupSchedules(ByVal SchBegin As DateTime, ByVal SchEnd As DateTime) As List(Of ScheduleTemplate)

#Region "Implimentation"

        Dim SchTables As New List(Of DataTable)
        Dim EmpIDs As New List(Of Integer)

        Dim AllTables As DataTable
        Dim ReceiverArray() As Integer

        ReceiverArray = GetIDArray(SMSReceivers, "EMPLOYEE_ID")
        ' GetIDArray returns Nothing for an empty receiver table, which yields an empty list here.
        If ReceiverArray Is Nothing Then
            Return New List(Of ScheduleTemplate)
        End If
        Array.Sort(ReceiverArray)

        AllTables = GetSchedules(SchBegin, SchEnd, ReceiverArray)

        Dim SchCount As Integer

        ' TempTables(k) belongs to ReceiverArray(k). CreateSchCollection relies on this index
        ' pairing between the ID list and the table list.
        Dim TempTables(ReceiverArray.Length - 1) As DataTable
        For SchCount = 0 To ReceiverArray.Length - 1
            TempTables(SchCount) = GetTempSchedule(ReceiverArray(SchCount), AllTables)
        Next

        EmpIDs.AddRange(ReceiverArray)
        SchTables.AddRange(TempTables)

        Return CreateSchCollection(EmpIDs, SchTables)
#End Region

    End Function

    ''' <summary>
    ''' Equal only when both tables have the same shape and every cell matches at the same row and
    ''' column position. Row order therefore matters, and column names are not compared.
    ''' </summary>
    Public Function CompareTables(ByVal Table1 As DataTable, ByVal Table2 As DataTable) As Boolean
        If (Table1.Rows.Count <> Table2.Rows.Count) OrElse (Table1.Columns.Count <> Table2.Columns.Count) Then
            Return False
        End If

        Dim RowCount As Integer
        Dim ColCount As Integer

        For RowCount = 0 To Table1.Rows.Count - 1
            For ColCount = 0 To Table1.Columns.Count - 1
                If Table1.Rows(RowCount).Item(ColCount) <> Table2.Rows(RowCount).Item(ColCount) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Copies every column except the first (EMP_ID) and only the rows for one employee. Leaving
    ''' EMP_ID out lets CompareTables find two employees' schedules equal.
    ''' </summary>
    Private Function GetTempSchedule(ByVal EmpID As Integer, ByVal tblSchedules As DataTable) As DataTable
        Dim tmpSchedule As New DataView(tblSchedules)
        Dim ColIndex As Integer
        Dim tmpRowIndex As Integer
        Dim result As DataTable
        Dim TmpRow As DataRow
        Dim SrcCol As DataColumn

        result = New DataTable

        For ColIndex = 1 To tblSchedules.Columns.Count - 1
            SrcCol = tblSchedules.Columns(ColIndex)
            result.Columns.Add(New DataColumn(SrcCol.ColumnName, SrcCol.DataType))
        Next

        ' Filters on the view, so the shared source table is not changed. Each cell is read at
        ' ColIndex + 1 to skip EMP_ID.
        tmpSchedule.RowFilter = "EMP_ID = " & EmpID.ToString
        For tmpRowIndex = 0 To tmpSchedule.Count - 1
            TmpRow = result.NewRow
            For ColIndex = 0 To result.Columns.Count - 1
                TmpRow(ColIndex) = tmpSchedule(tmpRowIndex)(ColIndex + 1)
            Next
            result.Rows.Add(TmpRow)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Repeatedly takes the first remaining table, finds every table equal to it, records them as
    ''' one template and removes them. The loop ends because GetSame always includes index 0, so
    ''' each pass removes at least one table.
    ''' </summary>
    Private Function CreateSchCollection(ByVal EmpList As List(Of Integer), ByVal SchTables As List(Of DataTable)) As List(Of ScheduleTemplate)
        Dim SameTables As List(Of Integer)
        Dim resList As New List(Of ScheduleTemplate)
        While SchTables.Count > 0
            SameTables = GetSame(0, SchTables)
            CreateSchTemplate(SameTables, SchTables(0), EmpList, resList)
            RemoveItems(SameTables, SchTables, EmpList)
        End While
        Return resList
    End Function

    ''' <summary>
    ''' Collects the objects first and removes them by value afterwards. Removing by index would
    ''' shift the later indices in ToRemove. Tables are removed by reference; IDs are removed by the
    ''' first equal value.
    ''' </summary>
    Private Sub RemoveItems(ByVal ToRemove As List(Of Integer), ByRef SchTables As List(Of DataTable), ByRef EmpIDs As List(Of Integer))
        Dim TmpTables(ToRemove.Count - 1) As DataTable
        Dim tmpIDs(ToRemove.Count - 1) As Integer
        Dim i As Integer
        Dim TableIndex As Integer
        Dim RemTable As DataTable
        Dim RemID As Integer

        For i = 0 To ToRemove.Count - 1
            TableIndex = ToRemove(i)
            TmpTables(i) = SchTables(TableIndex)
            tmpIDs(i) = EmpIDs(TableIndex)
        Next

        For Each RemTable In TmpTables
            SchTables.Remove(RemTable)
        Next

        For Each RemID In tmpIDs
            EmpIDs.Remove(RemID)
        Next
    End Sub

    ''' <summary>
    ''' Adds EmpIDs(i) for each index in the list and stores the shared schedule table. The indices
    ''' must refer to the same list positions as the table list that GetSame searched.
    ''' </summary>
    Public Sub CreateSchTemplate(ByVal IndexList As List(Of Integer), ByRef SchTable As DataTable, ByRef EmpIDs As List(Of Integer), ByRef SchedList As List(Of ScheduleTemplate))

        Dim i As Integer = 0
        Dim newTemplate As New ScheduleTemplate
        For Each i In IndexList
            newTemplate.RECEIVERS.Add(EmpIDs(i))
            i += 1
        Next
        newTemplate.SCHEDULE = SchTable
        SchedList.Add(newTemplate)

    End Sub
    ''' <summary>
    ''' Returns Index first, then every other index whose table equals it under CompareTables.
    ''' </summary>
    Private Function GetSame(ByVal Index As Integer, ByVal SchTables As List(Of DataTable)) As List(Of Integer)
        Dim res As New List(Of Integer)
        Dim tblCurrent As DataTable
        Dim i As Integer
        tblCurrent = SchTables(Index)
        res.Add(Index)

        For i = 0 To SchTables.Count - 1
            If i <> Index Then
                If CompareTables(tblCurrent, SchTables(i)) Then
                    res.Add(i)
                End If
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Sends the period bounds as parameters. The employee IDs reach the query through IDArray as a
    ''' literal list.
    ''' </summary>
    Private Function GetSchedules(ByVal SchBegin As DateTime, ByVal SchEnd As DateTime, ByVal EmpArray() As Integer) As DataTable
        Dim params As New QueryParameters
        Dim sqlParamList(1) As SqlParameter
        Dim Result As DataTable
        sqlParamList(0) = New SqlParameter("@SCH_BEGIN", SqlDbType.DateTime)
        sqlParamList(1) = New SqlParameter("@SCH_END", SqlDbType.DateTime)
        sqlParamList(0).Value = SchBegin
        sqlParamList(1).Value = SchEnd
        params.SQLParameters = sqlParamList
        params.IDArray = EmpArray
        Result = RefreshTable(TableTypes.GroupSchedule, params)
        Return Result
    End Function
#End Region


#Region "Schedule processing - AssembleMessage / CreateSchSTring / GetValueIndex"
    ''' <summary>
    ''' Walks every calendar day from SchStart to SchEnd inclusive, comparing dates only. Each day
    ''' adds one line per schedule row, or one empty-schedule line when it has none. Lines are
    ''' joined with NewLine and no leading or trailing separator. Example: a three-day span with two
    ''' rows on the middle day gives four lines.
    ''' </summary>
    Public Shared Function AssembleMessage(ByVal tblSchedules As DataTable, ByVal SchStart As DateTime, ByVal SchEnd As DateTime) As String
        Dim SchRow As DataRow
        Dim CurrentDate As DateTime
        Dim Content As String
        Dim strDepartment As String
        Dim Inn As Single
        Dim Ut As Single
        Dim Breaks As Single
        Dim CurrentDateMessages() As DataRow
        Dim ResultString As New System.Text.StringBuilder

        CurrentDate = SchStart
        While CurrentDate.Date <= SchEnd.Date

            ' WORK_DAY is matched against the day written as yyyy-MM-dd in the row filter, so a
            ' time part on SchStart does not affect the match.
            CurrentDateMessages = tblSchedules.Select("WORK_DAY = '" & CurrentDate.ToString("yyyy-MM-dd") & "'")
            If CurrentDateMessages.Length = 0 Then
                Content = CreateSchSTring(CurrentDate)
                If ResultString.Length > 0 Then
                    ResultString.Append(Environment.NewLine)
                End If
                ResultString.Append(Content)
            Else

                For Each SchRow In CurrentDateMessages
                    Inn = CType(SchRow.Item("START"), Single)
                    Ut = CType(SchRow.Item("END"), Single)
                    Ut = CType(SchRow.Item("END"), Single)
                    Breaks = CType(SchRow.Item("BREAKS"), Single)
                    strDepartment = CType(SchRow.Item("DEP_NAME"), String)
                    Content = CreateSchSTring(CurrentDate, Inn, Ut, Breaks, strDepartment)
                    If ResultString.Length > 0 Then
                        ResultString.Append(Environment.NewLine)
                    End If

                    ResultString.Append(Content)
                Next

            End If


            CurrentDate = CurrentDate.AddDays(1)
        End While

        Return ResultString.ToString
    End Function

    ''' <summary>
    ''' Returns the index of the first row whose column equals the value, or -1 when no row matches.
    ''' </summary>
    Private Shared Function GetValueIndex(ByVal srcTable As DataTable, ByVal ColName As String, ByVal value As Object) As Integer
        Dim i As Integer
        For i = 0 To srcTable.Rows.Count - 1
            If srcTable.Rows(i)(ColName) = value Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Form with times: the last argument True selects the time-slot text.
    ''' </summary>
    Public Shared Function CreateSchSTring(ByVal SchDate As DateTime, ByVal SchStart As Single, ByVal SchEnd As Single, ByVal Breaks As Single, ByVal Dep As String) As String
        Return CreateSchSTring(SchDate, SchStart, SchEnd, Breaks, Dep, True)

    End Function

    ''' <summary>
    ''' Date-only form: passes False, which produces the empty-schedule text.
    ''' </summary>
    Public Shared Function CreateSchSTring(ByVal SchDate As DateTime) As String
        Return CreateSchSTring(SchDate, 0, 0, 0, "", False)

    End Function

    ''' <summary>
    ''' Builds "Day dd.MM.yy" followed by either "-start:end(breaks)department" or "-" plus the
    ''' empty-schedule message. IsEmpty True selects the time-slot branch.
    ''' </summary>
    Private Shared Function CreateSchSTring(ByVal SchDate As DateTime, ByVal SchStart As Single, ByVal SchEnd As Single, ByVal Breaks As Single, ByVal Dep As String, ByVal IsEmpty As Boolean) As String
        Dim tmpTime As String
        Dim WeekDay As String
        Dim normDate As String

        ' The first three characters of the full day name in the current culture, for example
        ' "Monday" gives "Mon" under an English culture.
        WeekDay = SchDate.ToString("dddd").Substring(0, 3)

        normDate = SchDate.ToString("dd.MM.yy")

        Dim Messagepart2 As String

        If IsEmpty Then
            Dim TimeSlot As String
            TimeSlot = TimeOfWatch.GetTimeString(SchStart, False) & ":" & TimeOfWatch.GetTimeString(SchEnd, False)
            tmpTime = TimeOfWatch.GetTimeString(Breaks, False)
            ' When the break string is longer than two characters and starts with "00", only the
            ' two characters after that prefix are kept.
            If tmpTime.Length > 2 And tmpTime.Substring(0, 2) = "00" Then
                tmpTime = tmpTime.Substring(2, 2)
            End If

            Messagepart2 = "-" & TimeSlot & "(" & tmpTime & ")" & Dep

        Else
            Messagepart2 = "-" & My.Resources.Messages.msg_EmptySchedule
        End If

        Return WeekDay & " " & normDate & Messagepart2
      
    End Function
#End Region


#Region "SMS wrappers - CreateInfoMessage/CreateSchMessage/CreateReceiverTable"
    ''' <summary>
    ''' One message for all current receivers. The receiver table comes from tblSMSReceivers and the
    ''' SMS license is re-read through the property.
    ''' </summary>
    Public Function CreateInfoMessage(ByVal Msg As String) As SMS_ForSending
        Dim result As New Common.SMS_ForSending
        Dim info As New clsSMSwithReceivers
        result.PersonalData = pManagerInfo
        result.SMSLicense = SMSLicense
        result.BRARALIXLicense = BraralixLicence
        result.Receivers = CreateReceiverTable(tblSMSReceivers)
        info.SMS = Msg
        result.SMSes.Add(info)
        Return result
    End Function
    ''' <summary>
    ''' Builds one SMS per distinct schedule from GroupSchedules, each listing the employees who
    ''' share it. The receiver details for all of them travel once in Receivers.
    ''' </summary>
    Public Function CreateSchMessage(ByVal SchBegin As DateTime, ByVal SchEnd As DateTime) As SMS_ForSending

        Dim result As New Common.SMS_ForSending
        result.PersonalData = pManagerInfo
        result.SMSLicense = SMSLicense
        result.BRARALIXLicense = pBraralixLicence
        result.Receivers = CreateReceiverTable(tblSMSReceivers)
        Dim SMSHeader As String
        Dim tmpReceiver As clsSMSwithReceivers
        Dim CurrSchedule As ScheduleTemplate
        Dim AllSchedules As List(Of ScheduleTemplate) = GroupSchedules(SchBegin, SchEnd)
        For Each CurrSchedule In AllSchedules
            tmpReceiver = New clsSMSwithReceivers
            SMSHeader = ""
            ' The show-name setting is queried again for each template. When set, the manager's
            ' name and a line break are placed before the schedule lines.
            If ScheduleSMS_ShowName() Then SMSHeader = pManagerInfo.FirstName & " " & pManagerInfo.SecondName & Environment.NewLine
            tmpReceiver.SMS = SMSHeader & AssembleMessage(CurrSchedule.SCHEDULE, SchBegin, SchEnd)
            Dim Employee As Integer
            For Each Employee In CurrSchedule.RECEIVERS
                tmpReceiver.Receivers.Add(Employee)
            Next
            result.SMSes.Add(tmpReceiver)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps each employee ID to an EmployeeInfo built from EMPLOYEE_ID, EMP_NAME and PHONE_NUM. The
    ''' table must have those columns, and Hashtable.Add fails on a repeated ID.
    ''' </summary>
    Private Function CreateReceiverTable(ByVal PhoneTable As DataTable) As Hashtable
        Dim Result As Object = New Hashtable
        Dim ToSave As Common.Objects.EmployeeInfo
        Dim rowCounter As Integer
        For rowCounter = 0 To PhoneTable.Rows.Count - 1
            ToSave = New Common.Objects.EmployeeInfo(CType(PhoneTable.Rows(rowCounter).Item("EMPLOYEE_ID"), Integer), CType(PhoneTable.Rows(rowCounter).Item("EMP_NAME"), String), CType(PhoneTable.Rows(rowCounter).Item("PHONE_NUM"), String))
            Result.Add(ToSave.GetEmployeeID, ToSave)
        Next
        Return Result
    End Function
#End Region

#Region "License-related"

    Private Function ReadSMSLicense() As String
        Dim QParams As New QueryParameters
        Dim sqlParamList(0) As SqlParameter
        sqlParamList(0) = New SqlParameter("@USER_ID", SqlDbType.Int)
        sqlParamList(0).Value = ManagerID
        QParams.SQLParameters = sqlParamList
        pSMSLicense = CType(ExecuteScalar(ScalarTypes.SMS_License, QParams), String)

        Return pSMSLicense
    End Function

    ''' <summary>
    ''' Caches the new value as well. ChangeLicense does not, but the SMSLicense property re-reads
    ''' from the database anyway.
    ''' </summary>
    Public Sub InsertLicense(ByVal License As String)
        EditLicense(License, DBAction.Insert)
        pSMSLicense = License
    End Sub

    Public Sub ChangeLicense(ByVal License As String)
        EditLicense(License, DBAction.Update)
    End Sub

    ''' <summary>
    ''' Sends the current manager ID and the license text to the insert or update statement for the
    ''' license table.
    ''' </summary>
    Private Function EditLicense(ByVal License As String, ByVal Action As DBAction) As Boolean
        Dim args As New QueryParameters
        Dim sqlParamList(1) As SqlParameter
        sqlParamList(0) = New SqlParameter("@USER_ID", SqlDbType.Int)
        sqlParamList(1) = New SqlParameter("@LICENSE", SqlDbType.NChar)

        sqlParamList(0).Value = ManagerID
        sqlParamList(1).Value = License
        args.SQLParameters = sqlParamList

        Dim result As Boolean
        ExecuteNonQuery(TableTypes.License, Action, args)

        Return result
    End Function

    Private Sub DeleteLicense()

    End Sub
#End Region


#Region "Shared functions - Service table / Update schedule table - MakeTable / UpdateScheduleTable"

    ''' <summary>
    ''' Defines the column layout that RefreshTable writes into by position. Changing the order or
    ''' count of columns here also changes which reader field lands where.
    ''' </summary>
    Private Function MakeTable(ByVal Type As TableTypes) As DataTable
        Dim resultTable As New DataTable

        Select Case Type

            Case TableTypes.AllDepartments, Common.TableTypes.ChildDepartments, Common.TableTypes.GroupsByEmployee, Common.TableTypes.DepartmentsByGroup
                resultTable.TableName = "Departments"
                resultTable.Columns.Add("DEP_ID", GetType(Integer))
                resultTable.Columns.Add("DEP_NAME", GetType(String))

            Case Common.TableTypes.GroupDepartment
                resultTable.TableName = "Departments"
                resultTable.Columns.Add("DEP_ID", GetType(Integer))
                resultTable.Columns.Add("DEP_NAME", GetType(String))
                resultTable.Columns.Add("GRP_ID", GetType(Integer))

            Case TableTypes.Groups
                resultTable.TableName = "Groups"
                resultTable.Columns.Add("GROUP_ID", GetType(Integer))
                resultTable.Columns.Add("GROUP_NAME", GetType(String))

            ' Shared employee layout. Column 0 (CHECKED) is filled only in memory, and columns 1–6
            ' take the reader fields in order.
            Case Common.TableTypes.EmployeesByDeps, Common.TableTypes.DepartmentEmployees, TableTypes.EmployeesByGroups, Common.TableTypes.SMSReceivers
                resultTable.TableName = "Employees"
                resultTable.Columns.Add("CHECKED", GetType(Boolean))
                resultTable.Columns.Add("EMPLOYEE_ID", GetType(Integer))
                resultTable.Columns.Add("DEP_ID", GetType(Integer))
                resultTable.Columns.Add("EMP_NAME", GetType(String))
                resultTable.Columns.Add("DEP_NAME", GetType(String))
                resultTable.Columns.Add("PHONE_NUM", GetType(String))
                resultTable.Columns.Add("Work_title", GetType(String)) ' Duty 

            Case TableTypes.DataForInsert
                resultTable.TableName = "For insertion"
                resultTable.Columns.Add("GRP_ID", GetType(Integer))
                resultTable.Columns.Add("EMP_ID", GetType(Integer))


            Case TableTypes.EmployeesBySchedule, TableTypes.ScheduleEmployees
                ' Starts from the employee layout, so columns 0–6 match it. INN, UT and GRP_ID
                ' become columns 7–9, the display columns 10–12 and SCH_DEP_NAME column 13, as
                ' RefreshTable's schedule mapping expects.
                resultTable = MakeTable(Common.TableTypes.EmployeesByDeps)
                resultTable.TableName = "Employees by schedule"
                resultTable.Columns.Add("INN", GetType(Single))
                resultTable.Columns.Add("UT", GetType(Single))
                resultTable.Columns.Add("GRP_ID", GetType(Integer))
                resultTable.Columns.Add("Time from", GetType(String))
                resultTable.Columns.Add("Time to", GetType(String))
                resultTable.Columns.Add("Free", GetType(Byte))
                resultTable.Columns.Add("SCH_DEP_NAME", GetType(String))

            Case Common.TableTypes.EmployeeList
                resultTable.Columns.Add("EMP_ID", GetType(Integer))
                resultTable.Columns.Add("EMP_NAME", GetType(String))

            Case Common.TableTypes.Permissions
                resultTable.Columns.Add("DEP_ID", GetType(Integer))

            Case Common.TableTypes.SessionReceivers
                resultTable.Columns.Add("EMP_NAME", GetType(String))
                resultTable.Columns.Add("DEP_NAME", GetType(String))

            Case Common.TableTypes.GroupSchedule
                resultTable.Columns.Add("EMP_ID", GetType(Integer))
                resultTable.Columns.Add("WORK_DAY", GetType(DateTime))
                resultTable.Columns.Add("START", GetType(Single))
                resultTable.Columns.Add("END", GetType(Single))
                resultTable.Columns.Add("BREAKS", GetType(Single))
                resultTable.Columns.Add("DEP_NAME", GetType(String))

        End Select

        ' The new table has no rows, so this only sets a clean starting state.
        resultTable.AcceptChanges()

        Return resultTable

    End Function

    ''' <summary>
    ''' Empty GRP_ID/EMP_ID table for callers to fill.
    ''' </summary>
    Public Function MakeTableForInsert() As DataTable
        Return MakeTable(Common.TableTypes.DataForInsert)
    End Function

    Public Function MakeTableForSMSes() As DataTable
        ' Same layout as tblSMSReceivers, so a caller-filled table has the columns
        ' CreateReceiverTable and TrimReceiverTable use.
        Return MakeTable(Common.TableTypes.SMSReceivers)
    End Function

    ''' <summary>
    ''' Fills the display columns from INN and UT and sets Free per row, then removes columns by
    ''' mode. GeneralSchedule keeps all columns, other modes drop the helper columns, and
    ''' DepartmentSchedule also drops Free. The table is changed in place and also returned.
    ''' </summary>
    Public Function UpdateScheduleTable(ByRef SourceTable As DataTable, ByVal Interval As TimeOfWatch, ByVal Type As ScheduleTableType) As DataTable
        Dim currRow As DataRow
        Dim cmpteInn As Single
        Dim cmpteUt As Single
        Dim rowCounter As Integer

        For rowCounter = 0 To SourceTable.Rows.Count - 1

            currRow = SourceTable.Rows(rowCounter)
            ' A NULL INN means no schedule row. Placeholders are shown, a missing phone becomes
            ' "N/A" with state NoPhoneNum, and otherwise NoSchedule is set except in department
            ' mode.
            If (currRow.Item("INN") Is DBNull.Value) Then
                currRow.Item("Time from") = "———"
                currRow.Item("Time to") = "———"
                currRow.Item("SCH_DEP_NAME") = "———"
                If currRow.Item("PHONE_NUM") Is DBNull.Value Then
                    currRow.Item("PHONE_NUM") = "N/A"
                    currRow.Item("Free") = Common.EmployeeState.NoPhoneNum
                Else
                    If Not (Type = ScheduleTableType.DepartmentSchedule) Then
                        currRow.Item("Free") = Common.EmployeeState.NoSchedule
                    End If
                End If
            Else
                cmpteInn = CType(currRow.Item("INN"), Single)
                cmpteUt = CType(currRow.Item("UT"), Single)

                currRow.Item("Time from") = TimeOfWatch.GetTimeString(cmpteInn)
                currRow.Item("Time to") = TimeOfWatch.GetTimeString(cmpteUt)

                If Not (Type = ScheduleTableType.DepartmentSchedule) Then
                    ' Free when the shift starts after the interval ends or ends before it starts,
                    ' with INN and UT in the interval's units. Example: INN 13, UT 17 against
                    ' sTimeFrom 8, sTimeTo 12 gives 13 > 12, so FreeOnSchedule; INN 10 overlaps,
                    ' so WorkOnSchedule.
                    If (cmpteInn > Interval.sTimeTo) OrElse (cmpteUt < Interval.sTimeFrom) Then
                        currRow.Item("Free") = Common.EmployeeState.FreeOnSchedule
                    Else
                        currRow.Item("Free") = Common.EmployeeState.WorkOnSchedule
                    End If
                End If

            End If
        Next

        ' Removing columns is why RefreshTable builds a fresh ScheduleEmployees table per call.
        ' GeneralSchedule is used on the cached table and keeps its columns.
        If Not (Type = ScheduleTableType.GeneralSchedule) Then
            SourceTable.Columns.Remove("CHECKED")
            SourceTable.Columns.Remove("INN")
            SourceTable.Columns.Remove("UT")
            SourceTable.Columns.Remove("GRP_ID")

        End If

        If (Type = ScheduleTableType.DepartmentSchedule) Then
            ' DataColumnCollection finds "Free" here because it falls back to a case-insensitive
            ' name match.
            SourceTable.Columns.Remove("FREE")
        End If

        Return SourceTable
    End Function

    ''' <summary>
    ''' Copies the receivers and drops three columns, leaving EMPLOYEE_ID, EMP_NAME, DEP_NAME and
    ''' PHONE_NUM. The cached table keeps all columns.
    ''' </summary>
    Public Function TrimReceiverTable() As DataTable
        Dim result As DataTable = tblSMSReceivers.Copy
        With result.Columns
            .Remove("CHECKED")
            .Remove("DEP_ID")
            .Remove("Work_title")
        End With

        Return result
    End Function

    ''' <summary>
    ''' Comma-separated permitted DEP_IDs, for example "3, 8". Callers use it only after checking
    ''' HasRestrictions, so the permissions table has rows and GetIDArray returns an array.
    ''' </summary>
    Private Function PermissionString() As String

        Dim dPermissions As Integer()

        dPermissions = GetIDArray(tblPermissions, "DEP_ID")
        Dim tmpPermissions As String = CreateIntListString(dPermissions)

        Return (tmpPermissions)

    End Function

#End Region

#Region "Additional functions - GetApplicationDir / SwapRows"
    ''' <summary>
    ''' Directory of the first module of the executing assembly.
    ''' </summary>
    Public Shared Function GetApplicationDir() As String
        Dim currModule() As System.Reflection.Module = System.Reflection.Assembly.GetExecutingAssembly.GetModules
        Dim AssemblyDir As String = currModule(0).FullyQualifiedName
        Return System.IO.Path.GetDirectoryName(AssemblyDir)
    End Function

    ''' <summary>
    ''' Moves rather than swaps. The row's values are copied into a new row, the original is
    ''' removed, and the copy is inserted at DestinationRowIndex counted after the removal. Example:
    ''' rows A, B, C with (0, 2) give B, C, A. The moved row ends up in the Added state.
    ''' </summary>
    Public Sub SwapRows(ByVal TargetRowIndex As Integer, ByVal DestinationRowIndex As Integer, ByVal tblSrc As DataTable)
        Dim tmpRow As DataRow = tblSrc.NewRow
        tmpRow.ItemArray = tblSrc.Rows(TargetRowIndex).ItemArray
        tblSrc.Rows.RemoveAt(TargetRowIndex)
        tblSrc.Rows.InsertAt(tmpRow, DestinationRowIndex)
    End Sub
#End Region
End Class
