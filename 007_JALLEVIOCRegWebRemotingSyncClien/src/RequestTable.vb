''' <summary>
''' Gives fixed integer codes 0 through 2 to three named tables.
''' </summary>
Public Enum RequestTable
    Table_Config = 0
    Table_Terminals = 1
    Table_Tables = 2
End Enum
