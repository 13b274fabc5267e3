' Groups the Session constants, enums and a formatter for watch times. Result codes are plain
' strings that session functions hand back, so callers compare text with these constants.
' FormatWatchTimeToSMS writes a watch as the start's day, month and full year, then the start and
' end as hhmm joined by a hyphen. It can prefix the text with the start's weekday, taken from
' localized resources and upper-cased.
Namespace Session
''' <summary>
''' Changing any of these string values changes the text that callers receive and compare against.
''' </summary>
Public Class Consts
    Public Const RemoteConfFile As String = "App_Data\remoting.config"

    ' Constants, that define return values of Session functions.
    Public Const SesResult_IdExists As String = "exists"
    Public Const SesResult_EmpListEmpty As String = "empty"
    Public Const SesResult_SessionIsCreated As String = "created"
    Public Const SesResult_SessionNotCreated As String = "notCreated"
    Public Const tables_EmpID As String = "EMPLOYEE_ID"

    Public Const SesResult_NoCredit As String = "NoCredit"
    Public Const SesResult_RemException As String = "Exception"
    Public Const SesResult_ErOnClientSide As String = "ErrorOnClientSide"
    Public Const SesResult_SMStoLong As String = "SMStextToLong"
    Public Const SesResult_SMSSent As String = "SMSsent"
    Public Const RemObj_URLnotSet As String = "RemObjURLnotSet"
    Public Const RemObj_AbortedBySQLer As String = "serverSQLerror"
    Public Const RemObj_AbortedBySendEr As String = "serverSENDerror"
    Public Const RemObj_AbortedByLegthLimit As String = "serverSMSlegthLimit"

    Public Const MaxSchMonthCount As Integer = 1
End Class

<Serializable()> _
Public Class Enums
    <Serializable()> Enum type As Byte
        all
        pri
        info
    End Enum

    <Serializable()> Enum status As Byte
        not_started
        sending
        opened
        closed
    End Enum

    Enum resultAction As Byte
        closeSession
    End Enum
End Class

Public Class Procedures
    ''' <summary>
    ''' Shorter overload that always includes the weekday.
    ''' </summary>
    Public Shared Function FormatWatchTimeToSMS(ByVal schStart As Date, _
                                                ByVal schEnd As Date) As String

        Return FormatWatchTimeToSMS(schStart, schEnd, True)

    End Function

    Public Shared Function FormatWatchTimeToSMS(ByVal schStart As Date, _
                                                ByVal schEnd As Date, _
                                                ByVal showWeekDay As Boolean) As String
        'Format
        '[вск] DD.MM.YYYY hhmm-hhmm
        'Where [вск]  - day of the week

        'length should be less than 32 chars

        Dim strReturn As String = ""
        Dim strDayOfWeek As String

        ' The weekday comes from schStart only and is read from My.Resources, so its text follows
        ' the current UI culture; ToUpper also uses the current culture.
        If showWeekDay Then
            With schStart
                strDayOfWeek = ""
                Select Case schStart.DayOfWeek
                    Case DayOfWeek.Sunday
                        strDayOfWeek = My.Resources.weekDays.Sunday

                    Case DayOfWeek.Monday
                        strDayOfWeek = My.Resources.weekDays.Monday

                    Case DayOfWeek.Tuesday
                        strDayOfWeek = My.Resources.weekDays.Tuesday

                    Case DayOfWeek.Wednesday
                        strDayOfWeek = My.Resources.weekDays.Wednesday

                    Case DayOfWeek.Thursday
                        strDayOfWeek = My.Resources.weekDays.Thursday

                    Case DayOfWeek.Friday
                        strDayOfWeek = My.Resources.weekDays.Friday

                    Case DayOfWeek.Saturday
                        strDayOfWeek = My.Resources.weekDays.Saturday
                End Select

                ' Only the start's date is printed, and the end adds just its hour and minute. A
                ' start of 8:05 and end of 20:30 on day 5 of month 3 gives "05.03.", the year, a
                ' space and "0805-2030".
                strReturn = strDayOfWeek.ToUpper & " " & _
                       schStart.Day.ToString("00") & "." & _
                       schStart.Month.ToString("00") & "." & schStart.Year.ToString & " " & _
                       schStart.Hour.ToString("00") & _
                       schStart.Minute.ToString("00") & "-" & _
                       schEnd.Hour.ToString("00") & _
                       schEnd.Minute.ToString("00")
            End With
        Else
            ' Builds the same text without the weekday and its following space.
            strReturn = schStart.Day.ToString("00") & "." & _
                   schStart.Month.ToString("00") & "." & schStart.Year.ToString & " " & _
                   schStart.Hour.ToString("00") & _
                   schStart.Minute.ToString("00") & "-" & _
                   schEnd.Hour.ToString("00") & _
                   schEnd.Minute.ToString("00")

        End If

        Return strReturn

    End Function

End Class

End Namespace
