Public Enum NodeType As Byte
    Group
    Department
End Enum

Public Enum TableTypes As Byte
    ''' <summary>
    ''' Only the first member is numbered explicitly; every later one is its predecessor plus 1, so
    ''' inserting a member shifts all the values after it.
    ''' </summary>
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
End Enum 'TableTypes

''' <summary>
''' Numbered from 0 in declaration order; adding members anywhere but the end renumbers the rest.
''' </summary>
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
End Enum


Public Enum DBAction As Byte
    Insert
    Delete
    Update
End Enum
