''' <summary>
''' List of combo boxes that require data
''' </summary>
Public Enum ComboboxTable
    ''' <remarks>DEP_FIRMA</remarks>
    DEP_FIRMA = 0
    ''' <remarks>DEP_OVER_AVD</remarks>
    DEP_OVER_AVD = 1
    ''' <remarks>DEP_EKSPORT_DEP</remarks>
    DEP_EKSPORT_DEP = 2
    ''' <remarks>DEP_AVD_TYPE</remarks>
    DEP_AVD_TYPE = 3
    ''' <remarks>DEP_KOMMUNE</remarks>
    DEP_KOMMUNE = 4
    ''' <remarks>DEP_AVD_GRUPPE1</remarks>
    DEP_AVD_GRUPPE1 = 5
    ''' <remarks>DEP_AVD_GRUPPE2</remarks>
    DEP_AVD_GRUPPE2 = 6
    ''' <remarks>DEP_AVD_GRUPPE3</remarks>
    DEP_AVD_GRUPPE3 = 7
    ''' <remarks>DEP_AVD_GRUPPE4</remarks>
    DEP_AVD_GRUPPE4 = 8
    ''' <remarks>DEP_FARGE</remarks>
    DEP_FARGE = 9
End Enum
