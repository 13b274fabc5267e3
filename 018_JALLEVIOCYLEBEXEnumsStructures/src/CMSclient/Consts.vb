' Holds the client's fixed names: a log subfolder, updater and clock-collection log files, a
' settings file, and a status lifetime.
Namespace CMSclient
Public Class Consts
    Public Const clientLogInnerPath As String = "cmslog"
    Public Const updaterLogFile As String = "CmsUpdate.log"
    Public Const collectClockLogFile As String = "CollectClockings.log"
    Public Const POKsettingFile As String = "ComObjectsUserSettings.xml"
    Public Const statusLifeTime As Integer = 5
End Class
End Namespace
