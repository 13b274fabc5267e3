' Loads, filters and updates department records for a department-maintenance screen through one
' shared SQL Server connection, using query text kept in resources. The constructor works out the
' company, the user's accessible department IDs and the user's access level, and these drive every
' later query and update. The department lists are held in DataTables that stay the same objects
' for the whole lifetime of the class; refresh and filter methods clear and refill them, so
' anything bound to them sees the changes. The class also suggests free department and clock
' numbers, checks that values are unique, and saves and loads the form's size and position.
Option Strict On
Imports JALLEVIO.Common.Max

Public Class clsDataAccess

    ''' <summary>
    ''' Exposes the shared connection that every query here opens and closes per call.
    ''' </summary>
    Public ReadOnly Property Connection_BRARALIX() As SqlClient.SqlConnection
        Get
            Return BRARALIXConnection
        End Get
    End Property

    ''' <summary>
    ''' Returned table is refilled in place by the refresh and filter methods, so a caller can bind
    ''' to it once.
    ''' </summary>
    Public ReadOnly Property ActiveDepartmentList() As DataTable
        Get
            Return dtActiveDepartments

        End Get
    End Property

    Public ReadOnly Property InactiveDepartmentList() As DataTable
        Get
            Return dtInactiveDepartments

        End Get
    End Property

    Public ReadOnly Property RootDepartmentList() As DataTable
        Get
            Return dtRootDepartments
        End Get
    End Property

    Public ReadOnly Property ColorList() As DataTable
        Get
            Return dtColors
        End Get
    End Property

    Public ReadOnly Property GroupList() As DataTable
        Get
            Return dtGroups
        End Get
    End Property

    Public ReadOnly Property KommuneList() As DataTable
        Get
            Return dtKommune
        End Get
    End Property

    Public ReadOnly Property DepartmentAccess() As DepartmentAccess
        Get
            Return pAccess
        End Get
    End Property

    Public ReadOnly Property FirmaName() As String
        Get
            Return pFirmaName
        End Get
    End Property

    Public ReadOnly Property ActiveCaption() As String
        Get
            Return pActiveCaption
        End Get
    End Property

#Region " Member variables "
    ''' <summary>
    ''' The department and lookup tables are built in the constructor or on first refresh and then
    ''' reused; refreshes clear rows instead of replacing the objects.
    ''' </summary>
    Private dtActiveDepartments As DataTable
    Private dtInactiveDepartments As DataTable
    Private dtGroups As DataTable
    Private dtRootDepartments As DataTable
    Private dtColors As DataTable
    Private dtKommune As DataTable

    Private dvActiveDepartmetns As DataView
    Private dvInactiveDepartments As DataView

    ''' <summary>
    ''' The single connection used by all methods; each query opens it and closes it again, so calls
    ''' must not overlap.
    ''' </summary>
    Private BRARALIXConnection As SqlClient.SqlConnection
    Private pUserID As Integer
    Private pFirma As Integer
    Private pFirmaName As String
    Private pActiveCaption As String
    ''' <summary>
    ''' Comma-separated IDs of the departments the user may see, such as "4, 9, 12"; an empty string
    ''' means no access clause is added to queries.
    ''' </summary>
    Private AccessList As String

    Private Const FormSettingsComment As String = "Avdelingsform parametere"

    Private pAccess As DepartmentAccess

#End Region

    ''' <summary>
    ''' The order of steps matters: the company is read before its name, the tables must exist
    ''' before GetTableSchemas gives them columns, and AccessList must be set before any refresh,
    ''' because the refresh methods read AccessList.Length.
    ''' </summary>
    Public Sub New(ByVal UserID As Integer, ByVal ConnectionString As String)
        BRARALIXConnection = New SqlClient.SqlConnection(ConnectionString)
        pUserID = UserID
        pFirma = GetFirma()
        pFirmaName = GetFirmaName(pFirma)

        dtGroups = New DataTable
        dtRootDepartments = New DataTable
        dtActiveDepartments = New DataTable
        dtInactiveDepartments = New DataTable
        dtColors = New DataTable

        GetTableSchemas()

        AccessList = GetAccessibleDepString()
        pAccess = GetAccess()
        pActiveCaption = GetActiveCaption()

    End Sub

#Region " Filtering "
    ''' <summary>
    ''' GroupID -1 gives an empty filter, which removes any row filter; otherwise a department
    ''' matches if any of its four group columns equals the ID, e.g. 3 gives
    ''' "AVD_GRUPPE1_FOR_SORTING = 3 OR AVD_GRUPPE2_FOR_SORTING = 3 OR ...".
    ''' </summary>
    Private Function CreateFilter(ByVal GroupID As Integer) As String
        Dim Filter As String = ""
        If GroupID > -1 Then
            Filter = "AVD_GRUPPE1_FOR_SORTING = " & GroupID.ToString & _
                " OR AVD_GRUPPE2_FOR_SORTING = " & GroupID.ToString & _
                " OR AVD_GRUPPE3_FOR_SORTING = " & GroupID.ToString & _
                " OR AVD_GRUPPE4_FOR_SORTING = " & GroupID.ToString

        End If

        Return Filter
    End Function

    ''' <summary>
    ''' Sets the RowFilter on the table's DefaultView, so only bound views change and the rows in
    ''' the table stay as they are.
    ''' </summary>
    Public Sub FilterView(ByVal GroupID As Integer, ByVal DepType As DepartmentGridType)
        Dim sFilter As String = CreateFilter(GroupID)
        Select Case DepType
            Case DepartmentGridType.Active
                dtActiveDepartments.DefaultView.RowFilter = sFilter
            Case DepartmentGridType.Inactive
                dtInactiveDepartments.DefaultView.RowFilter = sFilter
        End Select

    End Sub
#End Region

#Region " Data retrieval "
    ''' <summary>
    ''' Runs a query into a new DataTable; the Finally block closes the shared connection even when
    ''' loading fails.
    ''' </summary>
    Private Function GetTable(ByVal SelectQuery As String) As DataTable
        Dim dr As SqlClient.SqlDataReader
        Dim dt As New DataTable
        Dim cmd As New SqlClient.SqlCommand(SelectQuery, BRARALIXConnection)
        Try
            cmd.Connection.Open()
            dr = cmd.ExecuteReader
            dt.Load(dr)
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Clears the existing rows instead of replacing the table, adds a "no filter" row with ID -1
    ''' first, then appends the queried groups. The -1 row matches the GroupID -1 that CreateFilter
    ''' treats as no filter.
    ''' </summary>
    Public Sub RefreshGroupList()
        Dim dtNew As New DataTable
        Dim NewGroupRow As DataRow
        Dim StrQuery As String = My.Resources.Queries.cbGroups

        Sql.RefillTable(StrQuery, dtNew, BRARALIXConnection)

        If Not dtGroups Is Nothing Then
            dtGroups.Rows.Clear()
        Else
            ' Only reached if the table was never created; the clone takes the query's columns but
            ' none of its rows.
            dtGroups = dtNew.Clone
        End If

        NewGroupRow = dtGroups.NewRow
        NewGroupRow.Item(0) = -1
        NewGroupRow.Item(1) = My.Resources.Dynamic_controls.cbNoFilter

        dtGroups.Rows.Add(NewGroupRow)
        dtGroups.Merge(dtNew)

    End Sub

    ''' <summary>
    ''' Builds the list of departments used as a root filter in the same way as RefreshGroupList: a
    ''' -1 "no filter" row first, then the queried rows. The company number is read again from the
    ''' database on each call.
    ''' </summary>
    Public Sub RefreshRootDeparmentList()
        Dim GetOverDeps As String
        Dim dtNew As New DataTable
        Dim NewDeptRow As DataRow

        Dim FirmaNR As Integer = GetFirma()
        Dim AccessString As String

        ' When the user has a restricted list, an access clause is inserted as argument {0} of the
        ' query; the company number is argument {1}.
        If AccessList.Length > 0 Then
            AccessString = String.Format(My.Resources.Queries.DetDepsAccess, AccessList)
        Else
            AccessString = ""
        End If

        GetOverDeps = String.Format(My.Resources.Queries.GetOverDeps, AccessString, FirmaNR.ToString)

        Sql.RefillTable(GetOverDeps, dtNew, BRARALIXConnection)

        If Not dtRootDepartments Is Nothing Then
            dtRootDepartments.Rows.Clear()
        Else
            dtRootDepartments = dtNew.Clone
        End If

        NewDeptRow = dtRootDepartments.NewRow
        NewDeptRow.Item(0) = -1
        NewDeptRow.Item(1) = My.Resources.Dynamic_controls.cbNoFilter

        dtRootDepartments.Rows.Add(NewDeptRow)
        dtRootDepartments.Merge(dtNew)

    End Sub

    ''' <summary>
    ''' Public overload that always uses today's date to decide whether a department counts as
    ''' active or inactive.
    ''' </summary>
    Public Sub RefreshDepartments(ByVal DepType As DepartmentGridType)
        Dim today As Date = Date.Today
        RefreshDepartments(today, DepType)

    End Sub

    ''' <summary>
    ''' Builds the department query from three parts: the base query, an optional access clause,
    ''' then the active or inactive date clause. " AND " is put before the date clause only when an
    ''' access clause comes before it, so the resource texts are expected to join correctly in both
    ''' cases.
    ''' </summary>
    Private Sub RefreshDepartments(ByVal Today As Date, ByVal DType As DepartmentGridType)
        If dtInactiveDepartments Is Nothing Then
            dtInactiveDepartments = New DataTable
        End If

        Dim AccessClause As String = ""
        Dim ActiveClause As String = ""

        Dim QText As String
        Dim dtTarget As DataTable = Nothing
        Select Case DType
            Case DepartmentGridType.Active
                dtTarget = dtActiveDepartments
                ' The date is passed as yyyy-MM-dd text, so it does not depend on the machine's
                ' regional settings.
                ActiveClause = String.Format(My.Resources.Queries.GetDepTableActive, Today.ToString("yyyy-MM-dd"))
            Case DepartmentGridType.Inactive
                dtTarget = dtInactiveDepartments
                ActiveClause = String.Format(My.Resources.Queries.GetDepTableInactive, Today.ToString("yyyy-MM-dd"))

        End Select

        QText = My.Resources.Queries.GetDepTable
        If AccessList.Length > 0 Then
            AccessClause = String.Format(My.Resources.Queries.GetDepTableAccess, AccessList)
            QText &= AccessClause

        End If

        If AccessClause.Length > 0 Then
            ActiveClause = " AND " & ActiveClause
        End If

        QText &= ActiveClause

        ' Fills the same table object that ActiveDepartmentList or InactiveDepartmentList returns.
        Sql.RefillTable(QText, dtTarget, BRARALIXConnection)

    End Sub

    ''' <summary>
    ''' -1 for both arguments reloads both grids with no root filter.
    ''' </summary>
    Public Sub FullRefreshDepartments()
        FullRefreshDepartments(-1, -1)
    End Sub

    ''' <summary>
    ''' Reloads the access list first so that departments the user has just been given access to
    ''' (see AddDepartment) appear in the reload.
    ''' </summary>
    Public Sub FullRefreshDepartments(ByVal ActiveFilter As Integer, ByVal InactiveFilter As Integer)
        Dim Today As Date = Date.Today

        RefreshAccessList()

        RefreshDepartments(Today, DepartmentGridType.Active)
        ' A root ID other than -1 narrows the freshly loaded grid to that department's subtree;
        ' FilterByRoot reloads the table again before filtering.
        If ActiveFilter <> -1 Then
            FilterByRoot(ActiveFilter, DepartmentGridType.Active)

        End If

        RefreshDepartments(Today, DepartmentGridType.Inactive)
        If InactiveFilter <> -1 Then
            FilterByRoot(InactiveFilter, DepartmentGridType.Inactive)

        End If

    End Sub

    ''' <summary>
    ''' Builds the item table for one of the edit combo boxes, with columns ID and NAME. NullValue
    ''' is the ID that stands for "no value" for that combo, and WriteEmtyRow says whether a
    ''' selectable row for it is added at the top.
    ''' </summary>
    Public Function GetComboTable(ByVal CbType As ComboboxTable, ByVal ID As Integer) As DataTable
        Dim QText, RText As String


        Dim dtNew, dtTarget As DataTable
        Dim NullValue As Integer

        Dim TargetRow As DataRow
        Dim IDCol As String = "ID"

        Dim Filter As String
        Dim Rows() As DataRow

        Dim WriteEmtyRow As Boolean

        QText = ""
        Filter = "ID = "

        Select Case CbType
            Case ComboboxTable.DEP_AVD_GRUPPE1
                QText = My.Resources.Queries.cbGroups
                NullValue = 0
                WriteEmtyRow = True
            Case ComboboxTable.DEP_AVD_GRUPPE2
                QText = My.Resources.Queries.cbGroups
                NullValue = 0
                WriteEmtyRow = True
            Case ComboboxTable.DEP_AVD_GRUPPE3
                QText = My.Resources.Queries.cbGroups
                NullValue = 0
                WriteEmtyRow = True
            Case ComboboxTable.DEP_AVD_GRUPPE4
                QText = My.Resources.Queries.cbGroups
                NullValue = 0
                WriteEmtyRow = True
            Case ComboboxTable.DEP_AVD_TYPE
                QText = My.Resources.Queries.cbType
                NullValue = 0
                WriteEmtyRow = False
            Case ComboboxTable.DEP_FIRMA
                QText = My.Resources.Queries.cbFirma
                NullValue = 0
                WriteEmtyRow = False
            Case ComboboxTable.DEP_KOMMUNE
                QText = My.Resources.Queries.cbKommune
                NullValue = -1
                WriteEmtyRow = True
            Case ComboboxTable.DEP_FARGE
                QText = My.Resources.Queries.cbColors
                NullValue = -1
                WriteEmtyRow = True
            Case ComboboxTable.DEP_OVER_AVD
                ' Parent-department choices are limited to the user's accessible departments when
                ' an access list exists.
                Dim AccessString As String = ""

                If AccessList.Length > 0 Then
                    AccessString = String.Format(My.Resources.Queries.DetDepsAccess, AccessList)
                End If

                QText = String.Format(My.Resources.Queries.cbOverDeps, AccessString)
                NullValue = 0
                WriteEmtyRow = True

            Case ComboboxTable.DEP_EKSPORT_DEP
                Dim AccessClause As String = ""
                If AccessList.Length > 0 Then
                    AccessClause = String.Format(My.Resources.Queries.GetDepsForTreeAccess, AccessList)
                End If
                QText = String.Format(My.Resources.Queries.cbEksport, AccessClause)
                NullValue = -1
                WriteEmtyRow = True
        End Select

        ' The ID and NAME columns are declared before filling so the combo always has these two
        ' columns with fixed types.
        dtTarget = New DataTable
        dtTarget.Columns.Add(New DataColumn("ID", GetType(Integer)))
        dtTarget.Columns.Add(New DataColumn("NAME", GetType(String)))
        Sql.RefillTable(QText, dtTarget, BRARALIXConnection)
        ' The clone is an empty copy of the structure; the placeholder rows are added to it first
        ' so they come before the real rows.
        dtNew = dtTarget.Clone

        If WriteEmtyRow Then
            TargetRow = dtNew.NewRow
            TargetRow.Item(0) = NullValue
            TargetRow.Item(1) = My.Resources.Dynamic_controls.cbNullValue
            dtNew.Rows.Add(TargetRow)
        End If

        ' Keeps a stored ID that is missing from the lookup visible instead of losing it. For
        ' example, a municipality ID 7 not in the list gives the rows -1 (null text), 7 ("unknown"
        ' text followed by ": 7"), and then the real municipalities.
        If ID <> NullValue Then
            Filter &= ID.ToString
            Rows = dtTarget.Select(Filter)
            If Rows.Length = 0 Then
                TargetRow = dtNew.NewRow
                TargetRow.Item(0) = ID
                TargetRow.Item(1) = My.Resources.Dynamic_controls.cbUnknownValue & ": " & ID.ToString

                dtNew.Rows.Add(TargetRow)
            End If

        End If

        If dtTarget.Rows.Count > 0 Then
            ' The tables have no primary key, so Merge appends the queried rows after the
            ' placeholder rows.
            dtNew.Merge(dtTarget)
        End If


        Return dtNew

    End Function

    ''' <summary>
    ''' Reads one department into a clsDepartment, or returns Nothing if the ID does not exist.
    ''' Nullable columns are mapped to sentinel values: -1 for IDs, "" for the short description,
    ''' and New Date(0) for a missing end date.
    ''' </summary>
    Public Function GetDepartmentData(ByVal DepID As Integer) As clsDepartment
        Dim QText As String = String.Format(My.Resources.Queries.GetDep, DepID.ToString)
        Dim Dep As clsDepartment = New clsDepartment
        Dim cmd As New SqlClient.SqlCommand(QText, BRARALIXConnection)
        Dim dr As SqlClient.SqlDataReader

        Try
            cmd.Connection.Open()
            dr = cmd.ExecuteReader
            If dr.Read Then
                Dep.AVD_NR = CInt(dr.Item("AVD_NR"))
                Dep.FIRMA_NR = CInt(dr.Item("FIRMA_NR"))
                Dep.AVDELING = CInt(dr.Item("AVDELING"))
                Dep.TEKST = CStr(dr.Item("TEKST"))
                If dr.Item("KLOKKE_AVD") Is DBNull.Value Then
                    Dep.KLOKKE_AVD = -1
                Else
                    Dep.KLOKKE_AVD = CInt(dr.Item("KLOKKE_AVD"))
                End If

                If dr.Item("OVER_AVD") Is DBNull.Value Then
                    Dep.OVER_AVD = -1
                Else
                    Dep.OVER_AVD = CInt(dr.Item("OVER_AVD"))
                End If
                Dep.AKTIV = CBool(dr.Item("AKTIV"))

                If dr.Item("FARGE") Is DBNull.Value Then
                    Dep.FARGE = -1

                Else
                    Dep.FARGE = CInt(dr.Item("FARGE"))

                End If

                If dr.Item("EKSPORT_AVD") Is DBNull.Value Then
                    Dep.EKSPORT_AVD = -1
                Else
                    ' The export department is read as text and parsed; a value that is not
                    ' numeric, such as "A1", becomes -1 just like a null.
                    Dim sExp As String = CStr(dr.Item("EKSPORT_AVD"))
                    If Not Integer.TryParse(sExp, Dep.EKSPORT_AVD) Then
                        Dep.EKSPORT_AVD = -1
                    End If
                End If

                Dep.AVD_TYPE = CInt(dr.Item("AVD_TYPE"))
                If dr.Item("KORT_BESKRIVELSE") Is DBNull.Value Then
                    Dep.KORT_BESKRIVELSE = ""
                Else
                    Dep.KORT_BESKRIVELSE = CStr(dr.Item("KORT_BESKRIVELSE"))
                End If

                Dep.AVD_GRUPPE1 = CInt(dr.Item("AVD_GRUPPE1"))
                Dep.AVD_GRUPPE2 = CInt(dr.Item("AVD_GRUPPE2"))
                Dep.AVD_GRUPPE3 = CInt(dr.Item("AVD_GRUPPE3"))
                Dep.AVD_GRUPPE4 = CInt(dr.Item("AVD_GRUPPE4"))

                If dr.Item("KOMMUNE_NR") Is DBNull.Value Then
                    Dep.KOMMUNE_NR = -1
                Else
                    Dep.KOMMUNE_NR = CInt(dr.Item("KOMMUNE_NR"))
                End If

                If dr.Item("SLUTT_DATO") Is DBNull.Value Then
                    Dep.SLUTT_DATO = New Date(0)
                Else
                    Dep.SLUTT_DATO = CDate(dr.Item("SLUTT_DATO"))
                End If
                Return Dep
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Closes the shared connection whether a row was found, no row was found, or the read
            ' failed.
            Sql.TryToCloseConnection(BRARALIXConnection)
        End Try
    End Function


    ''' <summary>
    ''' Department rows for the tree, limited to the accessible departments when an access list
    ''' exists.
    ''' </summary>
    Public Function GetDepTableForTree() As DataTable
        Dim Deps As DataTable = New DataTable
        Dim TreeAccess As String = ""

        If AccessList.Length > 0 Then
            TreeAccess = String.Format(My.Resources.Queries.GetDepsForTreeAccess, AccessList)
        End If

        Dim QText As String = String.Format(My.Resources.Queries.GetDepsForTree, TreeAccess)
        Sql.RefillTable(QText, Deps, BRARALIXConnection)

        Return Deps

    End Function

    ''' <summary>
    ''' Same tree query with an empty access clause, so it is never limited by AccessList.
    ''' </summary>
    Public Function GetAllDepTableForTree() As DataTable
        Dim Deps As DataTable = New DataTable
        Dim TreeAccess As String = ""


        Dim QText As String = String.Format(My.Resources.Queries.GetDepsForTree, TreeAccess)
        Sql.RefillTable(QText, Deps, BRARALIXConnection)

        Return Deps

    End Function


    Private Sub RefreshAccessList()
        AccessList = GetAccessibleDepString()
    End Sub

    ''' <summary>
    ''' Reads the department IDs the user is linked to and joins them into the comma list used by
    ''' the access clauses; no rows gives "".
    ''' </summary>
    Private Function GetAccessibleDepString() As String
        Dim dtAccess As DataTable
        Dim QText As String = String.Format(My.Resources.Queries.GetAccessibleDeps, pUserID.ToString())

        dtAccess = GetTable(QText)
        If dtAccess.Rows.Count > 0 Then

            Return GetIDString("AVD_NR", dtAccess)

        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Joins one column of every row with ", " in row order, e.g. rows 4, 9, 12 give "4, 9, 12"; an
    ''' empty table gives "". The column is looked up by name once and then read by ordinal.
    ''' </summary>
    Public Shared Function GetIDString(ByVal IDMemberName As String, ByVal dtSrc As DataTable) As String
        Dim nr As Integer
        Dim ID As Integer


        Dim IDString As String = ""


        Dim sNr As String = ""

        ID = dtSrc.Columns(IDMemberName).Ordinal

        For nr = 0 To dtSrc.Rows.Count - 1
            sNr = dtSrc.Rows(nr).Item(ID).ToString

            If IDString.Length > 0 Then
                IDString &= ", "
            End If

            IDString &= sNr.ToString

        Next

        Return IDString

    End Function

#End Region

#Region " Data update "

    ''' <summary>
    ''' The parameters come from the department object itself, so the query must use the parameter
    ''' names that CreateParams produces.
    ''' </summary>
    Public Sub UpdateDepartment(ByVal Dep As clsDepartment)
        Dim dpp As SqlClient.SqlParameter() = Dep.CreateParams()

        Dim StrQuery As String = My.Resources.Queries.UpdateDep
        Sql.ExecuteNonQuery(StrQuery, dpp, BRARALIXConnection)


    End Sub

    Private Sub InsertDepartment(ByVal Dep As clsDepartment)

        Dim dpp As SqlClient.SqlParameter() = Dep.CreateParams()
        Dim StrQuery As String = My.Resources.Queries.InsertDep
        Sql.ExecuteNonQuery(StrQuery, dpp, BRARALIXConnection)


    End Sub

    ''' <summary>
    ''' Users with User access cannot create departments, and the call returns silently without
    ''' inserting. A user who can create but is not an admin is also given access to the new
    ''' department, so it shows up in their access-limited lists after the next
    ''' FullRefreshDepartments.
    ''' </summary>
    Public Sub AddDepartment(ByVal Dep As clsDepartment)
        If pAccess = DepartmentAccess.User Then
            Exit Sub
        End If

        InsertDepartment(Dep)

        If pAccess <> DepartmentAccess.Admin Then
            AddDepAccess(Dep.AVD_NR)
        End If


    End Sub

    ''' <summary>
    ''' Returns True when no other row has Value in FieldName. RecordID -1 means a new record, so no
    ''' row is excluded; any other ID adds a clause that leaves the record being edited out of the
    ''' count, so saving a record with its own value still passes.
    ''' </summary>
    Public Function FieldIsUnique(ByVal FieldName As String, ByVal Value As Integer, ByVal RecordID As Integer) As Boolean
        Dim UniqueEdit As String = ""
        If RecordID <> -1 Then
            UniqueEdit = String.Format(My.Resources.Queries.CheckUniqueEdit, RecordID.ToString)
        End If

        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckUnique, FieldName, Value.ToString, UniqueEdit)

        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return (Nr = 0)

    End Function

    ''' <summary>
    ''' Returns True when the count query returns 0.
    ''' </summary>
    Public Function CheckExistingWorkers(ByVal DepID As Integer) As Boolean
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckExistingWorkers, DepID)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return (Nr = 0)

    End Function

    ''' <summary>
    ''' Returns True when the count query returns 0.
    ''' </summary>
    Public Function CheckExistingSubDeps(ByVal DepID As Integer) As Boolean
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckExistingSubDeps, DepID)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return (Nr = 0)

    End Function

    ''' <summary>
    ''' A clock number must first be unique among the other departments (DepId is left out of the
    ''' check), then lie in the allowed range worked out by KlokeeFits.
    ''' </summary>
    Public Function CheckKlokke(ByVal KlokkeID As Integer, ByVal DepId As Integer) As Boolean
        If Not FieldIsUnique("KLOKKE_AVD", KlokkeID, DepId) Then
            Return False
        End If

        Dim MinKlokke, MaxKlokke As Integer

        GetKlokkeAvdRange(MinKlokke, MaxKlokke)
        CheckKlokke = KlokeeFits(KlokkeID, MinKlokke, MaxKlokke)

    End Function

    Public Function SuggestNewAVD_NR() As Integer
        Dim StrQuery As String = My.Resources.Queries.GetSugestedAVD_NR
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return Nr

    End Function

    ''' <summary>
    ''' Tries DepID and then each following number until NummerExists is false, one query per
    ''' candidate; for example, if 10 and 11 are taken, SuggestNummer(10) returns 12.
    ''' </summary>
    Public Function SuggestNummer(ByVal DepID As Integer) As Integer
        Dim NewNr As Integer = DepID
        While NummerExists(NewNr)
            NewNr += 1

        End While

        Return NewNr

    End Function


    Private Function NummerExists(ByVal Nummer As Integer) As Boolean
        Dim Nr As Integer
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckNummerExists, Nummer.ToString)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Nr = Data.DBResultToInt(Obj)

        Return Nr > 0

    End Function
#End Region

    ''' <summary>
    ''' The root-department and group tables both get the column layout of the groups query, so the
    ''' -1 "no filter" rows written by item index fit both.
    ''' </summary>
    Private Sub GetTableSchemas()
        Dim StrQuery As String = My.Resources.Queries.cbGroups
        Dim dtSchema As DataTable = GetTableSchema(StrQuery)

        FillTableWithColumns(dtRootDepartments, dtSchema)
        FillTableWithColumns(dtGroups, dtSchema)

    End Sub

    ''' <summary>
    ''' The tables are ByRef, but only their contents change: existing rows and columns are cleared,
    ''' then one column is added per schema row.
    ''' </summary>
    Private Sub FillTableWithColumns(ByRef dtTarget As DataTable, ByVal dtSchema As DataTable)
        Dim ColName As String
        Dim ColType As Type

        Dim Row As DataRow

        If dtTarget.Rows.Count > 0 Then
            dtTarget.Rows.Clear()
        End If


        If dtTarget.Columns.Count > 0 Then
            dtTarget.Columns.Clear()
        End If

        For Each Row In dtSchema.Rows
            ColName = CStr(Row(0))
            ' Relies on the SqlDataReader schema-table layout, where position 0 is the column name
            ' and position 12 is the .NET data type.
            ColType = CType(Row(12), Type)

            dtTarget.Columns.Add(ColName, ColType)

        Next

    End Sub

    ''' <summary>
    ''' Runs the query only to read the result's column schema from the reader; the connection is
    ''' closed in the Finally block.
    ''' </summary>
    Private Function GetTableSchema(ByVal QText As String) As DataTable
        Dim Cmd As New SqlClient.SqlCommand(QText, BRARALIXConnection)

        Try
            Cmd = New SqlClient.SqlCommand(QText, BRARALIXConnection)
            Cmd.Connection.Open()
            Dim dr As SqlClient.SqlDataReader = Cmd.ExecuteReader
            Dim Schema As DataTable = dr.GetSchemaTable

            Return Schema

        Catch ex As Exception
            Throw ex
        Finally
            Sql.TryToCloseConnection(Cmd.Connection)
        End Try

    End Function

    ''' <summary>
    ''' Checks for an existing link first so the same user and department pair is not inserted
    ''' twice.
    ''' </summary>
    Private Sub AddDepAccess(ByVal DepID As Integer)
        If CheckDepAccess(DepID, pUserID) Then
            Exit Sub
        End If

        Dim StrQuery As String = String.Format(My.Resources.Queries.AddDepAccess, pUserID.ToString, DepID.ToString)
        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)

    End Sub

    Private Sub RemoveDepAccess(ByVal DepID As Integer, ByVal UserID As Integer)
        If CheckDepAccess(DepID, pUserID) Then
            Exit Sub
        End If

        Dim StrQuery As String = String.Format(My.Resources.Queries.DeleteAccess, pUserID.ToString, DepID.ToString)
        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)
    End Sub

    ''' <summary>
    ''' Access counts as present only when exactly one matching link row is counted.
    ''' </summary>
    Private Function CheckDepAccess(ByVal DepID As Integer, ByVal UserID As Integer) As Boolean
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckAccess, DepID.ToString, UserID.ToString)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)

        Dim Nr As Integer = Data.DBResultToInt(Obj)
        Return Nr = 1
    End Function

    ''' <summary>
    ''' Scales each value by 10 and joins them as width,height,left,top; a size of (800, 600) at
    ''' (10, 20) gives "8000,6000,100,200".
    ''' </summary>
    Private Function CreateFormSettingsString(ByVal FormSize As Point, ByVal FormLocation As Point) As String
        Dim sHeight As String = (FormSize.Y * 10).ToString
        Dim sWidth As String = (FormSize.X * 10).ToString
        Dim sLeft As String = (FormLocation.X * 10).ToString
        Dim [sTop] As String = (FormLocation.Y * 10).ToString

        Dim sForm As String = sWidth & "," & sHeight & "," & sLeft & "," & [sTop]
        Return sForm
    End Function

    ''' <summary>
    ''' Updates the user's stored settings row if one exists, otherwise inserts one, so each user
    ''' keeps a single row.
    ''' </summary>
    Public Sub StoreFormSettings(ByVal FormSize As Point, ByVal FormLocation As Point)
        Dim sForm As String = CreateFormSettingsString(FormSize, FormLocation)
        Dim HasConfig As Boolean = FormConfigExists()

        Dim StrQuery As String
        If HasConfig Then
            StrQuery = String.Format(My.Resources.Queries.UpdateFormSettings, 101.ToString, FormSettingsComment, sForm, pUserID.ToString, 101.ToString, pUserID.ToString)

        Else
            StrQuery = String.Format(My.Resources.Queries.InsertFormSettings, 101.ToString, FormSettingsComment, sForm, pUserID.ToString)
        End If

        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)

    End Sub

    ''' <summary>
    ''' Uses the user's own settings first and falls back to the settings stored under user 0 when
    ''' the user has none.
    ''' </summary>
    Public Function GetFormSettingsString() As String
        Dim StrSettings As String = ReadFormSettingsString(pUserID)

        If StrSettings.Length > 0 Then
            Return StrSettings
        End If

        StrSettings = ReadFormSettingsString(0)

        Return StrSettings

    End Function

    Private Function ReadFormSettingsString() As String
        Dim StrQuery As String = My.Resources.Queries.GetFormSettings
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim settings As String = Data.DBResultToString(Obj)

        Return settings
    End Function

    ''' <summary>
    ''' Adds the user clause to the base settings query; a query that returns no row gives Nothing,
    ''' which becomes "".
    ''' </summary>
    Private Function ReadFormSettingsString(ByVal UserID As Integer) As String
        Dim StrQuery As String = My.Resources.Queries.GetFormSettings & _
                                 String.Format(My.Resources.Queries.GetFormSettingsUser, UserID.ToString)


        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        If Obj Is Nothing Then
            Return ""
        Else
            Return CStr(Obj)
        End If

    End Function

    Private Function FormConfigExists() As Boolean
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckFormConfig, pUserID.ToString)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return Nr > 0

    End Function


    ''' <summary>
    ''' Picks a clock number in three steps: the department's own number if it is free and in range,
    ''' then the number the database suggests if it is in range, and last a scan for the first free
    ''' number, which can return -1.
    ''' </summary>
    Public Function SuggestKlokkeAvd(ByVal DepID As Integer) As Integer
        Dim MinKlokke As Integer
        Dim MaxKlokke As Integer

        GetKlokkeAvdRange(MinKlokke, MaxKlokke)

        If FieldIsUnique("KLOKKE_AVD", DepID, -1) AndAlso _
        KlokeeFits(DepID, MinKlokke, MaxKlokke) Then

            Return DepID
        End If

        Dim SuggestedKlokke As Integer = GetSuggestedKlokkeAvd()

        If KlokeeFits(SuggestedKlokke, MinKlokke, MaxKlokke) Then
            Return SuggestedKlokke
        End If

        SuggestedKlokke = PickKlokkeAvd(MinKlokke, MaxKlokke)
        Return SuggestedKlokke


    End Function

    ''' <summary>
    ''' Loads every clock number in use once, then looks for a free one: first 1 to 149, then the
    ''' configured range. A range of 0-0 makes the second loop do nothing, and -1 is returned when
    ''' no free number is found.
    ''' </summary>
    Private Function PickKlokkeAvd(ByVal MinKlokke As Integer, ByVal MaxKlokke As Integer) As Integer
        Dim StrQuery As String = My.Resources.Queries.GetKlokkeAvdList
        Dim dt As New DataTable

        Sql.RefillTable(StrQuery, dt, BRARALIXConnection)

        For nr As Integer = 1 To 149
            If Not ContainsKlokke(dt, nr) Then
                Return nr
            End If
        Next

        For nr As Integer = MinKlokke To MaxKlokke
            If Not ContainsKlokke(dt, nr) Then
                Return nr
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Checks the already loaded table for the number, so the scan does not run one query per
    ''' candidate.
    ''' </summary>
    Private Function ContainsKlokke(ByRef dtTaken As DataTable, ByVal KlokkeID As Integer) As Boolean
        Dim SelectStr As String = "KLOKKE_AVD = " & KlokkeID.ToString

        Dim dRows() As DataRow = dtTaken.Select(SelectStr)

        Return dRows.Length > 0
    End Function

    ''' <summary>
    ''' A number from 1 to 149 always fits. When a range is configured, a number outside 1 to 149
    ''' still fits if it lies inside that range. For example, with a range of 200-300, the numbers 5
    ''' and 250 fit but 180 does not; with no range (0 and 0), 250 does not fit.
    ''' </summary>
    Private Function KlokeeFits(ByVal SuggestedKloke As Integer, ByVal CustomMinKlokke As Integer, ByVal CustomMaxKlokke As Integer) As Boolean
        Dim Fits As Boolean

        Dim MinKlokke As Integer = 1
        Dim MaxKlokke As Integer = 149

        Fits = (SuggestedKloke >= MinKlokke) And (SuggestedKloke <= MaxKlokke)

        If CustomMinKlokke = 0 AndAlso CustomMaxKlokke = 0 Then
            Return Fits
        End If

        If Not Fits Then
            If SuggestedKloke < CustomMinKlokke OrElse SuggestedKloke > CustomMaxKlokke Then
                Return False
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Reads setting 405 as "min-max" text: "200-300" gives 200 and 300, "200" gives 200 and 0, and
    ''' a missing or empty setting gives 0 and 0, which KlokeeFits treats as no range. A part that
    ''' is not numeric becomes 0.
    ''' </summary>
    Private Sub GetKlokkeAvdRange(ByRef MinKlokke As Integer, ByRef MaxKlokke As Integer)
        Dim StrRange As String
        Dim RangeItems() As String
        Dim sMin, sMax As String


        StrRange = Data.DBResultToString(GetSettings(405))
        If String.IsNullOrEmpty(StrRange) Then
            MinKlokke = 0
            MaxKlokke = 0
            Exit Sub
        End If

        RangeItems = StrRange.Split("-"c)

        sMin = RangeItems(0)
        sMax = ""
        If RangeItems.Length > 1 Then sMax = RangeItems(1)

        If Not Integer.TryParse(sMin, MinKlokke) Then
            MinKlokke = 0
        End If

        If Not Integer.TryParse(sMax, MaxKlokke) Then
            MaxKlokke = 0
        End If

    End Sub

    Private Function GetSuggestedKlokkeAvd() As Integer
        Dim StrQuery As String = My.Resources.Queries.SuggestKlokkeAvd
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return Nr

    End Function

    Private Sub DeleteDepartment(ByVal DepID As Integer)
        Dim StrQuery As String = String.Format(My.Resources.Queries.DeleteDepartment, DepID.ToString)
        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)

    End Sub

    ''' <summary>
    ''' Deactivation writes today's date, as yyyy-MM-dd, into the query, and the active and inactive
    ''' grid queries compare against that date.
    ''' </summary>
    Public Sub DeactivateDepartment(ByVal DepID As Integer)
        Dim today As DateTime = Date.Today
        Dim StrQuery As String = String.Format(My.Resources.Queries.DeactivateDep, today.ToString("yyyy-MM-dd"), DepID.ToString)
        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)

    End Sub

    Public Sub RestoreDepartment(ByVal DepID As Integer)
        Dim StrQuery As String = String.Format(My.Resources.Queries.RestoreDep, DepID.ToString)
        Sql.ExecuteNonQuery(StrQuery, BRARALIXConnection)
    End Sub

    Private Function IsAdmin(ByVal UsrID As Integer) As Boolean
        Dim Obj As Object
        Dim StrQuery As String = String.Format(My.Resources.Queries.CheckAdmin, UsrID)
        Dim Nr As Integer

        Obj = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        If Not Obj Is Nothing Then
            Nr = CInt(Obj)
        End If

        Return Nr = 0

    End Function

    ''' <summary>
    ''' Only a scalar result of exactly 1 grants create rights; no result counts as 0.
    ''' </summary>
    Private Function CanCreate(ByVal UsrID As Integer) As Boolean
        Dim Obj As Object
        Dim Strquery As String = String.Format(My.Resources.Queries.CheckPrivileges, UsrID)
        Dim Nr As Integer

        Obj = Sql.ExecuteScalar(Strquery, BRARALIXConnection)
        If Not Obj Is Nothing Then
            Nr = CInt(Obj)
        Else
            Nr = 0
        End If

        Return Nr = 1

    End Function

    ''' <summary>
    ''' The levels are checked in order: Admin first, then CanCreate, and User when neither applies.
    ''' AddDepartment relies on this order.
    ''' </summary>
    Private Function GetAccess() As DepartmentAccess
        If IsAdmin(pUserID) Then
            Return DepartmentAccess.Admin
        End If

        If CanCreate(pUserID) Then
            Return DepartmentAccess.CanCreate
        End If

        Return DepartmentAccess.User

    End Function

    ''' <summary>
    ''' The company number is one scalar value; DBResultToInt turns the database result into the
    ''' integer used by the root-department query.
    ''' </summary>
    Private Function GetFirma() As Integer
        Dim StrQuery As String = My.Resources.Queries.GetFirma

        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)

        Dim Nr As Integer = Data.DBResultToInt(Obj)

        Return Nr

    End Function

    Private Function GetFirmaName(ByVal FirmaNr As Integer) As String
        Dim StrQuery As String = String.Format(My.Resources.Queries.GetFirmaName, FirmaNr.ToString)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim strName As String = Data.DBResultToString(Obj)

        Return strName

    End Function

    Public Function GetActiveCaption() As String
        Dim StrQuery As String = My.Resources.Queries.GetActivDescription

        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)
        Dim StrName As String = Data.DBResultToString(Obj)

        Return StrName
    End Function

    ''' <summary>
    ''' Reloads the grid's table, takes a copy as the source, clears the original table and refills
    ''' it with only the subtree under DepID. The bound table object stays the same, and the rows
    ''' are in tree order.
    ''' </summary>
    Public Sub FilterByRoot(ByVal DepID As Integer, ByVal DepType As DepartmentGridType)
        Dim dtFilter As DataTable = Nothing
        Dim dtTarget As DataTable = Nothing
        RefreshDepartments(DepType)
        Select Case DepType
            Case DepartmentGridType.Active
                dtFilter = dtActiveDepartments.Copy
                dtTarget = dtActiveDepartments

            Case DepartmentGridType.Inactive
                dtFilter = dtInactiveDepartments.Copy
                dtTarget = dtInactiveDepartments

        End Select
        dtTarget.Rows.Clear()

        FillSubDepTable(DepID, dtTarget, dtFilter)


    End Sub

    ''' <summary>
    ''' Depth-first walk: the children of DepID, sorted by TEKST, are copied by column name, and
    ''' each child is followed at once by its own descendants. For example, root 1 with children B
    ''' (5) and A (3), where 5 has child 8, gives A, B, 8.
    ''' </summary>
    Private Sub FillSubDepTable(ByVal DepID As Integer, ByRef dtResult As DataTable, ByVal dtDepartments As DataTable)
        Dim Filter As String = "OVER_AVD_FOR_SORTING = " & DepID.ToString
        Dim OrderBy As String = "TEKST"
        Dim Deps() As DataRow = dtDepartments.Select(Filter, OrderBy)
        Dim Dep As DataRow
        Dim col As DataColumn
        Dim ResultRow As DataRow
        Dim NewDepID As Integer

        For Each Dep In Deps
            ResultRow = dtResult.NewRow

            For Each col In dtResult.Columns
                ResultRow.Item(col.ColumnName) = Dep.Item(col.ColumnName)
            Next
            dtResult.Rows.Add(ResultRow)

            NewDepID = CInt(Dep.Item("AVD_NR"))
            ' A row whose own ID equals its parent ID would otherwise make this method call itself
            ' with the same ID without end.
            If NewDepID = DepID Then
                Exit For
            End If

            FillSubDepTable(NewDepID, dtResult, dtDepartments)

        Next
    End Sub

    ''' <summary>
    ''' Builds tree nodes recursively from rows whose FATHER matches the node's Tag. Each node's Tag
    ''' holds the department ID, and inactive departments are shown in upper case.
    ''' </summary>
    Private Sub AddDepNodes(ByVal TargetNode As TreeNode, ByVal dtDeps As DataTable)
        Dim GrpNr As Integer = CInt(TargetNode.Tag)
        Dim Filter As String = "FATHER = " & GrpNr.ToString
        Dim OrderBy As String = "NAME"
        Dim dRows() As DataRow = dtDeps.Select(Filter, OrderBy)
        Dim dr As DataRow
        Dim Node As TreeNode
        Dim DepID As Integer
        Dim NodeText As String

        For Each dr In dRows

            NodeText = CStr(dr.Item("NAME"))

            DepID = CInt(dr.Item("ID"))
            If Not CBool(dr.Item("ACTIVE")) Then
                NodeText = NodeText.ToUpper
            End If
            Node = New TreeNode(NodeText)
            Node.Tag = DepID
            TargetNode.Nodes.Add(Node)
            AddDepNodes(Node, dtDeps)
        Next
    End Sub

    ''' <summary>
    ''' Reads a setting for user 0, the same user the form-settings fallback uses.
    ''' </summary>
    Private Function GetSettings(ByVal SettingID As Integer) As Object
        Return GetSettings(SettingID, 0)

    End Function

    Private Function GetSettings(ByVal SettingsID As Integer, ByVal UserID As Integer) As Object
        Dim StrQuery As String = String.Format(My.Resources.Queries.GetSettings, SettingsID.ToString, UserID.ToString)
        Dim Obj As Object = Sql.ExecuteScalar(StrQuery, BRARALIXConnection)

        Return Obj
    End Function
End Class
