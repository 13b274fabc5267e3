''' <summary>
''' Two integer enums name SMS modes, with matching values 0 and 1; SMS_Mode adds GROUPS as 2.
''' </summary>
Public Enum SMSFormMode As Integer
    INFO = 0
    SCHEDULE = 1
End Enum

Public Enum SMS_Mode As Integer
    INFO = 0
    SCHEDULE = 1
    GROUPS = 2
End Enum
