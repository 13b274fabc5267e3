' Numbers sixteen settings keys from 0 to 15 as Byte values, covering service, database, logging,
' listener, SMS, resend, schedule and automatic-action options; each value equals its position.
Namespace CMSdataTypes
Public Class Enums
    Public Enum Settings As Byte
        ServiceName = 0
        ServiceMode = 1
        SqlConnectionStr = 2
        LogFileName = 3
        ListenerPort = 4
        SMSserverAddress = 5
        SMSformat = 6
        WinCEterminalTypeInDB = 7
        WeekRange = 8
        ResendPause = 9
        MaxResend = 10
        AutoActionEnabled = 11
        AllTerminalsForAutoAction = 12
        schedule = 13
        scheduleExtra = 14
        AllTerminalsQuery = 15
    End Enum
End Class
End Namespace
