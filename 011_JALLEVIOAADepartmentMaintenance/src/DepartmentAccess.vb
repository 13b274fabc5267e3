''' <summary>
''' Indicates what access level you have when using data grid
''' </summary>
Public Enum DepartmentAccess
    ''' <summary>Administration</summary>
    Admin = 0
    ''' <summary>Creation of new departments</summary>
    CanCreate = 1
    ''' <summary>User level</summary>
    User = 2
End Enum
