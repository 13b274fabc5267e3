''' <summary>
''' Type of grid used in a particular form
''' </summary>
Public Enum DepartmentGridType
    ''' <summary>Grid with active records</summary>
    Active = 0
    ''' <summary>Grid with inactive records</summary>
    Inactive = 1
End Enum
