''' <summary>
''' Stored as a Byte numbered 0 to 3 by declaration order.
''' </summary>
Public Enum EmployeeState As Byte
    Free
    PartiallyFree
    Busy
    NoPhone
End Enum

Public Enum ScheduleTableType As Byte
    Native
    NoFree
    WithFree
End Enum
