' Numbers six settings keys from 0 to 5 as Byte values.
Namespace CMSadminDataTypes
Public Class Enums
    Public Enum Settings As Byte
        CMSip = 0
        CMSport = 1
        ShowConnection = 2
        UIlang = 3
        autoAction = 4
        upgradeToSysX = 5
    End Enum
End Class
End Namespace
