''' <summary>
''' Defines the Byte-backed enumerations the program shares for node kinds, table and scalar query
''' kinds, SMS kinds, database objects and data actions. Members without an explicit value number on
''' from the one before, so TableTypes runs from ScheduleSMS_ShowName = 0 up to SMS_License = 19.
''' Each later member reuses an earlier value, so TableTypes.Employees, EmployeesByDeps and
''' EmployeesWithDeps all equal 8 and compare equal, and NodeType.Stores equals Department, which is
''' 1. An alias follows its target, so inserting a member above shifts both names together but
''' changes any byte value already stored. TableTypes.Departments equals DepartmentsChild, not
''' DepartmentsAll, and ToString on such a shared value may return either name.
''' </summary>
Public Enum NodeType As Byte
    Group
    Department
    ' The names 027 uses for the members above
    GROUP_NODE = Group
    DEP_NODE = Department
    Stores = Department
End Enum

Public Enum TableTypes As Byte
    ScheduleSMS_ShowName = 0

    ASP_EmployeesBySchedule

    Configuration

    DepartmentsAll

    DepartmentsTotal
    DepartmentsChild

    DepartmentsWithGroups

    DepartmentsByGroup

    EmployeesWithDeps
    EmployeesByDep
    EmployeesFromSession    ' Employees for session
    EmployeesByGroups       ' Employees by diffrent groups
    EmployeeForInsert       ' Employees for inserting into pool of employees

    EmployeesSMS
    EmployeesBySchedule

    Groups
    ManagerList

    Permissions

    ScheduleTotal

    SMS_License

    ' The names 026 and 027 use for the members above
    AllDepartments = DepartmentsAll
    ChildDepartments = DepartmentsChild
    Departments = DepartmentsChild
    GroupsByEmployee = DepartmentsTotal
    GroupDepartment = DepartmentsWithGroups
    SCH_DEPARTMENTS = DepartmentsWithGroups
    EmployeesByDeps = EmployeesWithDeps
    Employees = EmployeesWithDeps
    DepartmentEmployees = EmployeesByDep
    SessionReceivers = EmployeesFromSession
    Groups_and_Employers = EmployeesByGroups
    EMPLOYEES_BY_GROUP = EmployeesByGroups
    DataForInsert = EmployeeForInsert
    SMSReceivers = EmployeesSMS
    SMS_RECEIVERS = EmployeesSMS
    EMPLOYEES_BY_SCHEDULE_FULL_INFO = EmployeesBySchedule
    ScheduleEmployees = ASP_EmployeesBySchedule
    EmployeeList = ManagerList
    GroupSchedule = ScheduleTotal
    SCHEDULE = ScheduleTotal
    RemoteObjectURL = Configuration
    License = SMS_License
End Enum 'TableTypes

Public Enum ScalarTypes As Byte
    Manager
    GroupExist
    RemObjExists
    RemObjURL

    SMScom_SchSMS_ShowName
    Exists_SMScom_SchSMS_ShowName

    DBObjectExists
    BRARALIXLicence
    SMSLicense

    ' The names 026 uses for the members above
    ManagerData = Manager
    GroupExistence = GroupExist
    URLExistence = RemObjExists
    Get_URL = RemObjURL
    ScheduleSMS_ShowName = SMScom_SchSMS_ShowName
    ConfigExistence_ScheduleSMS_ShowName = Exists_SMScom_SchSMS_ShowName
    BRARALIX_Exist = DBObjectExists
    BRARALIX_License = BRARALIXLicence
    SMS_License = SMSLicense
End Enum
Public Enum SMSType As Byte
    INFO
    SCHEDULE
End Enum

Public Enum DBObjectType As Byte
    PDeleteGroup
    TEmployeePool   ' Пул сотрудников
    TEmployeesInGroups  ' Сотрудники в Группах
    TGroups
    TSMSlog
    TSMSlicense

    ' The names 026 uses for the members above
    DeleteGroup = PDeleteGroup
    EmployeePool = TEmployeePool
    GroupEmployee = TEmployeesInGroups
    GroupList = TGroups
    SMSlog = TSMSlog
    License = TSMSlicense
End Enum


Public Enum DBAction As Byte
    Insert
    Delete
    Update
End Enum
