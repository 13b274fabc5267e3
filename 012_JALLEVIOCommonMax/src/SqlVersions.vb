''' <summary>
''' Names SQL Server releases by major version number, with -1 for an unknown version.
''' </summary>
Public Enum SqlVersions
    SqlUnknown = -1
    Sql7 = 7
    Sql2000 = 8
    Sql2005 = 9
    Sql2008 = 10
    Sql2012 = 11
End Enum
