Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class Queries

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.BRARALIX.DBActions.Queries", GetType(Queries).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Lic_Delete() As String
            Get
                Return ResourceManager.GetString("Lic_Delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lic_Insert() As String
            Get
                Return ResourceManager.GetString("Lic_Insert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lic_Select() As String
            Get
                Return ResourceManager.GetString("Lic_Select", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lic_Update() As String
            Get
                Return ResourceManager.GetString("Lic_Update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_EmpBySchedule() As String
            Get
                Return ResourceManager.GetString("old_sql_EmpBySchedule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectEmployees() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectEmployees", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectEmployeesBySchedule_Condition1() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectEmployeesBySchedule_Condition1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectEmployeesBySchedule_Condition2() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectEmployeesBySchedule_Condition2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectEmployeesBySchedule1() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectEmployeesBySchedule1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectEmployeesBySchedule2() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectEmployeesBySchedule2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property old_sql_SelectGrpDepartments() As String
            Get
                Return ResourceManager.GetString("old_sql_SelectGrpDepartments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property braralixClient_storeSentSMS() As String
            Get
                Return ResourceManager.GetString("braralixClient_storeSentSMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property slq_SelectAllAccessibleDeps() As String
            Get
                Return ResourceManager.GetString("slq_SelectAllAccessibleDeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CheckObject() As String
            Get
                Return ResourceManager.GetString("sql_CheckObject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CheckURL() As String
            Get
                Return ResourceManager.GetString("sql_CheckURL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_Create_DeleteGroup() As String
            Get
                Return ResourceManager.GetString("sql_Create_DeleteGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateBillingTable() As String
            Get
                Return ResourceManager.GetString("sql_CreateBillingTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateEmployeePool() As String
            Get
                Return ResourceManager.GetString("sql_CreateEmployeePool", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateGroupEmployees() As String
            Get
                Return ResourceManager.GetString("sql_CreateGroupEmployees", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateGroups() As String
            Get
                Return ResourceManager.GetString("sql_CreateGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateLicenseTable() As String
            Get
                Return ResourceManager.GetString("sql_CreateLicenseTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateSessionSendInfoView() As String
            Get
                Return ResourceManager.GetString("sql_CreateSessionSendInfoView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateSessionSendView() As String
            Get
                Return ResourceManager.GetString("sql_CreateSessionSendView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateSessionTable() As String
            Get
                Return ResourceManager.GetString("sql_CreateSessionTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateSMSlog() As String
            Get
                Return ResourceManager.GetString("sql_CreateSMSlog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_CreateSMSTable() As String
            Get
                Return ResourceManager.GetString("sql_CreateSMSTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_DeleteEmployeeFromGroup() As String
            Get
                Return ResourceManager.GetString("sql_DeleteEmployeeFromGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_DeleteGroup() As String
            Get
                Return ResourceManager.GetString("sql_DeleteGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_EmpBySchedule() As String
            Get
                Return ResourceManager.GetString("sql_EmpBySchedule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_EmpBySchedule_Dep() As String
            Get
                Return ResourceManager.GetString("sql_EmpBySchedule_Dep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_EmpBySchedule_Grp() As String
            Get
                Return ResourceManager.GetString("sql_EmpBySchedule_Grp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_Exists_SMScom_SchSMS_ShowName() As String
            Get
                Return ResourceManager.GetString("sql_Exists_SMScom_SchSMS_ShowName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_GetLicenceID() As String
            Get
                Return ResourceManager.GetString("sql_GetLicenceID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_GetRemObjURL() As String
            Get
                Return ResourceManager.GetString("sql_GetRemObjURL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_GroupExist() As String
            Get
                Return ResourceManager.GetString("sql_GroupExist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_InsertEmployeeToGroup() As String
            Get
                Return ResourceManager.GetString("sql_InsertEmployeeToGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_InsertGroup() As String
            Get
                Return ResourceManager.GetString("sql_InsertGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_InsertSMScom_SchSMS_ShowName() As String
            Get
                Return ResourceManager.GetString("sql_InsertSMScom_SchSMS_ShowName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_InsertURL() As String
            Get
                Return ResourceManager.GetString("sql_InsertURL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_RenameGroup() As String
            Get
                Return ResourceManager.GetString("sql_RenameGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectAccessibleDepByManager() As String
            Get
                Return ResourceManager.GetString("sql_SelectAccessibleDepByManager", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectChildDepartments() As String
            Get
                Return ResourceManager.GetString("sql_SelectChildDepartments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectChildDepartments_Condition_1() As String
            Get
                Return ResourceManager.GetString("sql_SelectChildDepartments_Condition_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectChildDepartments_Condition_2() As String
            Get
                Return ResourceManager.GetString("sql_SelectChildDepartments_Condition_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectDepartments_Permission() As String
            Get
                Return ResourceManager.GetString("sql_SelectDepartments_Permission", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectDepsByGrp() As String
            Get
                Return ResourceManager.GetString("sql_SelectDepsByGrp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectEmployeeName() As String
            Get
                Return ResourceManager.GetString("sql_SelectEmployeeName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectEmployees() As String
            Get
                Return ResourceManager.GetString("sql_SelectEmployees", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectEmployees_ByDepID() As String
            Get
                Return ResourceManager.GetString("sql_SelectEmployees_ByDepID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectEmployees_byGrpID() As String
            Get
                Return ResourceManager.GetString("sql_SelectEmployees_byGrpID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectEmployees_Permission() As String
            Get
                Return ResourceManager.GetString("sql_SelectEmployees_Permission", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectGroups() As String
            Get
                Return ResourceManager.GetString("sql_SelectGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectGrpDepartments() As String
            Get
                Return ResourceManager.GetString("sql_SelectGrpDepartments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectManagerData() As String
            Get
                Return ResourceManager.GetString("sql_SelectManagerData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectManagerList() As String
            Get
                Return ResourceManager.GetString("sql_SelectManagerList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectSchedule() As String
            Get
                Return ResourceManager.GetString("sql_SelectSchedule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectSessionReceivers1() As String
            Get
                Return ResourceManager.GetString("sql_SelectSessionReceivers1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SelectSessionReceivers2() As String
            Get
                Return ResourceManager.GetString("sql_SelectSessionReceivers2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_SMScom_SchSMS_ShowName() As String
            Get
                Return ResourceManager.GetString("sql_SMScom_SchSMS_ShowName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_UpdateSMScom_SchSMS_ShowName() As String
            Get
                Return ResourceManager.GetString("sql_UpdateSMScom_SchSMS_ShowName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sql_UpdateURL() As String
            Get
                Return ResourceManager.GetString("sql_UpdateURL", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
