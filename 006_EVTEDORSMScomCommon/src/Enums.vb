''' <summary>
''' Stored as a Byte numbered 0 to 3 by declaration order.
''' </summary>
Public Enum EmployeeState As Byte
    Free
    PartiallyFree
    Busy
    NoPhone

    ' The names 026 uses for the members above
    NoSchedule = Free
    FreeOnSchedule = PartiallyFree
    WorkOnSchedule = Busy
    NoPhoneNum = NoPhone
End Enum

Public Enum ScheduleTableType As Byte
    Native
    NoFree
    WithFree

    ' The names 026 uses for the members above
    GeneralSchedule = Native
    DepartmentSchedule = NoFree
    GroupSchedule = WithFree
End Enum
