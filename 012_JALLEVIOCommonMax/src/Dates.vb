' Validates calendar values and converts between dates and week numbers under the Visual Basic
' FirstDayOfWeek and FirstWeekOfYear rules. It also provides SQL date text, summer/winter
' clock-change dates and weekday enum mappings. The week methods first replace System settings
' with the current thread culture's values through GetSystemFirstDayOfWeek and
' GetSystemFirstWeekOfYear, then ask DatePart for week numbers. GetDateFromWeek does the core
' arithmetic; GetFirstDayOfWeek, GetLastDayOfWeek and both SetWeekBorders overloads call it and
' clip week 1 and the last week to 1 January and 31 December. GetWeekLength builds on
' SetWeekBorders, IsWeekFull on GetWeekLength, and GetLastFullWeekOfYear on both.
Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Threading

Public Class Dates
    ''' <summary>
    ''' Uses a 24-hour clock with zero-padded fields, so the text sorts chronologically, e.g.
    ''' 2015-03-04 17:05:09.
    ''' </summary>
    Public Const DATE_SQL_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

    Public Shared Function DateToSqlString(ByVal InputDate As Date) As String
        ' The invariant culture keeps separators and digits fixed whatever the thread culture is.
        Return InputDate.ToString(DATE_SQL_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns True only when the year is 1..9999, the month is 1..12 and the day fits that month;
    ''' e.g. (2024, 2, 29) passes, while (2023, 2, 29) fails because DaysInMonth gives 28.
    ''' </summary>
    Public Shared Function CheckMonthDay(ByVal iYear As Integer, ByVal iMonth As Integer, _
                                         ByVal iDay As Integer) As Boolean

        ' Year and month are checked first because Date.DaysInMonth throws
        ' ArgumentOutOfRangeException for a year outside 1..9999 or a month outside 1..12.
        Dim bCheckYearValid As Boolean = CheckYearInt(iYear)
        If Not bCheckYearValid Then Return False

        Dim bCheckMonthValid As Boolean = CheckMonthInt(iMonth)
        If Not bCheckMonthValid Then Return False

        Dim iMinDayMonth, iMaxDayMonth, iDayOfMonth As Integer

        'The minimum day in month is always 1
        iMinDayMonth = 1
        'The maximum day depends on the given month
        'System function is used to obtain the valid day number
        iMaxDayMonth = Date.DaysInMonth(iYear, iMonth)

        'Testing Day value is performed
        If iDay >= iMinDayMonth AndAlso iDay <= iMaxDayMonth Then
            iDayOfMonth = 1
        Else
            iDayOfMonth = 0
        End If
        Dim bCheckDayOfMonth As Boolean = iDayOfMonth = 1

        If Not bCheckDayOfMonth Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Returns True when the week number lies between 1 and the year's last week number under the
    ''' given rules; an invalid year gives False.
    ''' </summary>
    Public Shared Function CheckWeekInt(ByVal iYear As Integer, ByVal iWeekOfYear As Integer, _
                                        ByVal DayOfWeekFirst As FirstDayOfWeek, _
                                        ByVal WeekOfYearFirst As FirstWeekOfYear) As Boolean
        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        Dim bCheckYearValid As Boolean = CheckYearInt(iYear)
        If Not bCheckYearValid Then Return False

        Dim iMaxWeekOfYear As Integer = GetLastWeekOfYear(iYear, DayOfWeekFirst, WeekOfYearFirst)
        If 1 > iWeekOfYear OrElse iWeekOfYear > iMaxWeekOfYear Then
            'Take care!!! This is date borders borders/
            'If we throw here an exception then we will generate a date from
            'outside of date borders
            Return False
        End If

        Return True


    End Function

    Public Shared Function CheckYearInt(ByVal iYear As Integer) As Boolean
        ' Date.MinValue.Year is 1 and Date.MaxValue.Year is 9999, so only years a Date can hold
        ' pass.
        Dim bCheckYear As Boolean = (Date.MinValue.Year <= iYear) AndAlso (iYear <= Date.MaxValue.Year)
        Return bCheckYear
    End Function

    Public Shared Function CheckMonthInt(ByVal iMonth As Integer) As Boolean
        Dim bCheckMonthInt As Boolean = (0 < iMonth AndAlso iMonth < 13)
        Return bCheckMonthInt
    End Function

    ''' <summary>
    ''' Returns the week number DatePart gives 31 December, or 0 for a year outside 1..9999;
    ''' FirstWeekDay is passed to DatePart as given, and DatePart accepts System itself.
    ''' </summary>
    Public Shared Function GetLastWeekOfYear(ByVal iYear As Integer, ByVal FirstWeekDay As FirstDayOfWeek, _
                                             ByVal WeekOfYearFirst As FirstWeekOfYear) As Integer

        If Not CheckYearInt(iYear) Then Return 0

        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        'Always 31th Dec. is in last week
        Dim LastDay As New Date(iYear, 12, 31)

        Dim LastWeekOfYear As Integer = DatePart(DateInterval.WeekOfYear, LastDay, FirstWeekDay, WeekOfYearFirst)

        Return LastWeekOfYear
    End Function

    ''' <summary>
    ''' Same as the five-argument overload with year borders respected, so the last week ends on 31
    ''' December.
    ''' </summary>
    Public Shared Function GetLastDayOfWeek(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                            ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear) As Date
        Return GetLastDayOfWeek(iYear, iWeek, DayOfWeekFirst, WeekOfYearFirst, False)

    End Function

    ''' <summary>
    ''' For the year's last week, returns 31 December unless bIgnoreYearBorders is True; otherwise
    ''' returns day 7 of the week from GetDateFromWeek, which for the last week may fall in the next
    ''' January.
    ''' </summary>
    Public Shared Function GetLastDayOfWeek(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                            ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear, _
                                            ByVal bIgnoreYearBorders As Boolean) As Date

        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        'Everalways 31th of December has the last week of year. 
        Dim LastDay As New Date(iYear, 12, 31)

        Dim iLastWeekOfYear As Integer
        iLastWeekOfYear = DatePart(DateInterval.WeekOfYear, LastDay, DayOfWeekFirst, WeekOfYearFirst)

        If iWeek = iLastWeekOfYear AndAlso Not bIgnoreYearBorders Then
            Return LastDay
        End If

        Return GetDateFromWeek(iYear, iWeek, 7, DayOfWeekFirst, WeekOfYearFirst)

    End Function

    ''' <summary>
    ''' Under Jan1, week 1 starts on 1 January itself even when that is mid-week; every other case
    ''' takes day 1 from GetDateFromWeek, so under FirstFourDays week 1 may start in the previous
    ''' December.
    ''' </summary>
    Public Shared Function GetFirstDayOfWeek(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                             ByVal DayOfWeekFirst As FirstDayOfWeek, _
                                             ByVal WeekOfYearFirst As FirstWeekOfYear) As Date

        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        'If the first week of the year begins from Jan. 1st
        If WeekOfYearFirst = FirstWeekOfYear.Jan1 Then
            Dim LastDay As New Date(iYear, 1, 1)
            If iWeek = 1 Then Return LastDay
        End If

        Return GetDateFromWeek(iYear, iWeek, 1, DayOfWeekFirst, WeekOfYearFirst)

    End Function

    ''' <summary>
    ''' Turns a year, a week number and a day position (1 = DayOfWeekFirst .. 7) into a date by
    ''' counting days from 1 January. Inputs are not range-checked, so an out-of-range week or day
    ''' lands in a neighbouring week or year, and the Date constructor throws for a year outside
    ''' 1..9999.
    ''' </summary>
    Public Shared Function GetDateFromWeek(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                           ByVal iDayOfWeek As Integer, ByVal DayOfWeekFirst As FirstDayOfWeek, _
                                           ByVal WeekOfYearFirst As FirstWeekOfYear) As Date
        Dim SomeDay As New Date(iYear, 1, 1)


        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If
        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        Dim iSomeDayOfWeek As Integer
        ' Position of 1 January within its week, 1..7 counted from DayOfWeekFirst.
        iSomeDayOfWeek = DatePart(DateInterval.Weekday, SomeDay, DayOfWeekFirst, WeekOfYearFirst)

        ' Days from 1 January's weekday to the wanted weekday, -6..6 for iDayOfWeek 1..7.
        Dim iDayOfWeekOffset As Integer = iDayOfWeek - iSomeDayOfWeek

        Dim iWeekOfYearOffset As Integer
        'I you specify iWeek=1 then we take a first 
        'full week of year. 
        If WeekOfYearFirst = FirstWeekOfYear.FirstFullWeek _
            OrElse WeekOfYearFirst = FirstWeekOfYear.FirstFourDays Then
            ' Under FirstFullWeek week 1 begins on the first DayOfWeekFirst on or after 1 January;
            ' under FirstFourDays 1 January's own week is week 1 when at least four of its days
            ' fall in the year. In those cases the offset is -1; otherwise the following week is
            ' week 1 (offset 0).
            If iSomeDayOfWeek = 1 OrElse (WeekOfYearFirst = FirstWeekOfYear.FirstFourDays AndAlso iSomeDayOfWeek <= 4) Then
                iWeekOfYearOffset = -1
            Else
                iWeekOfYearOffset = 0
            End If

        Else
            ' Under Jan1 the week holding 1 January is always week 1, so week N begins N - 1 weeks
            ' after it.
            iWeekOfYearOffset = -1
        End If
        Dim iReturnWeek As Integer = iWeek + iWeekOfYearOffset

        ' Example for 2015, Monday first: 1 January is a Thursday, so iSomeDayOfWeek = 4. Under
        ' Jan1, week 2 day 1 gives offset -3, iReturnWeek 1 and 7 - 3 = 4, i.e. Monday 5 January.
        ' Under FirstFourDays, week 1 day 1 gives 0 - 3 = -3, i.e. Monday 29 December 2014. Under
        ' FirstFullWeek the offset is 0 and week 1 day 1 is 5 January.
        Dim iReturnDayOffset As Integer = iReturnWeek * 7 + iDayOfWeekOffset

        Dim ReturnDay As Date = SomeDay.AddDays(iReturnDayOffset)

        Return ReturnDay

    End Function

    ''' <summary>
    ''' Returns the weekday before the given one, wrapping Sunday to Saturday; e.g. Monday (2) gives
    ''' Sunday (1), since the enum counts Sunday = 1 .. Saturday = 7.
    ''' </summary>
    Public Shared Function GetLastDayOfWeek(ByVal FirstWeekDay As Microsoft.VisualBasic.FirstDayOfWeek) As Microsoft.VisualBasic.FirstDayOfWeek
        If FirstWeekDay = FirstDayOfWeek.Sunday Then
            Return FirstDayOfWeek.Saturday
        Else
            Dim iFirstWeek As Integer = CInt(FirstWeekDay)
            Dim iLastWeek As Integer = iFirstWeek - 1
            Dim LastDayOfWeek As FirstDayOfWeek = CType(iLastWeek, FirstDayOfWeek)
            Return LastDayOfWeek
        End If
    End Function

    ''' <summary>
    ''' Renumbers the enum's Sunday = 1 .. Saturday = 7 into Monday = 1 .. Saturday = 6 and Sunday =
    ''' 7; e.g. Wednesday (4) gives 3.
    ''' </summary>
    Public Shared Function ConvertFirstDayOfWeekToInt(ByVal Weekday As FirstDayOfWeek) As Integer
        If Weekday = FirstDayOfWeek.Sunday Then
            Return 7
        Else
            Return CInt(Weekday) - 1
        End If
    End Function

    ''' <summary>
    ''' Widens a date range inside one year to whole weeks: the start moves to the first day of its
    ''' week and the end to the last day of its week, with edge weeks clipped to 1 January or 31
    ''' December. Throws ArgumentException when the dates lie in different years or the start is
    ''' after the end.
    ''' </summary>
    Public Shared Sub SetWeekBorders(ByVal InStartDate As Date, ByVal InEndDate As Date, _
                                     ByRef OutStartDate As Date, ByRef OutEndDate As Date, _
                                     ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)
        If InStartDate.Year <> InEndDate.Year Then Throw New ArgumentException("Dates should belong to same year")
        If InStartDate.Ticks > InEndDate.Ticks Then Throw New ArgumentException("Start date should be lesser that end date")

        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        Dim iYear As Integer = InStartDate.Year
        Dim FirstDay As Date = New Date(iYear, 1, 1)
        Dim LastDay As Date = New Date(iYear, 12, 31)
        Dim iFirstWeek As Integer = 1
        Dim iLastWeek As Integer = DatePart(DateInterval.WeekOfYear, LastDay, DayOfWeekFirst, WeekOfYearFirst)

        Dim iStartWeek As Integer = DatePart(DateInterval.WeekOfYear, InStartDate.Date, DayOfWeekFirst, WeekOfYearFirst)
        Dim iEndWeek As Integer = DatePart(DateInterval.WeekOfYear, InEndDate.Date, DayOfWeekFirst, WeekOfYearFirst)

        ' An early-January start that precedes week 1 (see IsYearBudgetDateValid) also snaps to 1
        ' January. Example for 2015, Monday first, Jan1: 4 March (Wednesday) is in week 10, and
        ' GetDateFromWeek gives Monday 2 March.
        If iStartWeek = iFirstWeek OrElse Not IsYearBudgetDateValid(InStartDate.Date, DayOfWeekFirst, WeekOfYearFirst) Then
            OutStartDate = FirstDay
        Else
            Dim iStartDayOfWeek As Integer = 1
            OutStartDate = GetDateFromWeek(iYear, iStartWeek, iStartDayOfWeek, DayOfWeekFirst, WeekOfYearFirst)
        End If

        ' Mirrors the start rule: an end date in the last week becomes 31 December instead of a
        ' date in the next January.
        If iEndWeek = iLastWeek Then
            OutEndDate = LastDay
        Else
            Dim iEndDayOfWeek As Integer = 7
            OutEndDate = GetDateFromWeek(iYear, iEndWeek, iEndDayOfWeek, DayOfWeekFirst, WeekOfYearFirst)
        End If
    End Sub

    'Returns the start and the end if the given week
    Public Shared Sub SetWeekBorders(ByVal iWeekNumber As Integer, ByVal iYear As Integer, _
                                     ByRef OutStartDate As Date, ByRef OutEndDate As Date, _
                                     ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        ' Resolves the System values before the DatePart call below, so the last-week number and
        ' GetDateFromWeek use the same rules.
        If WeekOfYearFirst = FirstWeekOfYear.System Then
            WeekOfYearFirst = GetSystemFirstWeekOfYear()
        End If

        If DayOfWeekFirst = FirstDayOfWeek.System Then
            DayOfWeekFirst = GetSystemFirstDayOfWeek()
        End If

        Dim FirstDayOfYear As New Date(iYear, 1, 1)
        Dim LastDayOfYear As New Date(iYear, 12, 31)
        Dim iFirstWeekOfYear As Integer = 1

        'Last week of current year
        Dim iLastWeekOfYear As Integer = DatePart(DateInterval.WeekOfYear, LastDayOfYear, DayOfWeekFirst, WeekOfYearFirst)

        Dim iFirstWeekDayNumber As Integer

        '*************************************************************************
        'This is Start date calculation.See also bug 41460
        If iWeekNumber = iFirstWeekOfYear AndAlso WeekOfYearFirst = FirstWeekOfYear.Jan1 Then
            'FirstWeekOfYear.Jan1 - system type Brazilian
            OutStartDate = FirstDayOfYear

            iFirstWeekDayNumber = DatePart(DateInterval.Weekday, FirstDayOfYear, DayOfWeekFirst, WeekOfYearFirst)
        Else

            'Sunday(for German calendar it is Monday) is the first day of the week. 
            'This is a number before which week begins.
            iFirstWeekDayNumber = 1

            ' Under FirstFullWeek GetDateFromWeek puts week 1 on or after 1 January; under
            ' FirstFourDays week 1 may begin in late December of the previous year.
            OutStartDate = GetDateFromWeek(iYear, iWeekNumber, iFirstWeekDayNumber, DayOfWeekFirst, WeekOfYearFirst)
        End If

        '******************************************************************************
        'Assigning end date
        If iWeekNumber = iLastWeekOfYear Then
            'This is Brazilian date problem
            OutEndDate = LastDayOfYear
        Else
            'Vsere najdennoe (rezultat) opredjaetsja ot togo 
            'kak opredeleno kakoj den javljaetsja pervym dnjom nedeli.
            'Poetomu skladyvaem
            Dim iLastWeekDayNumber As Integer = 7   'Saturday is a last day of the week
            ' For a mid-year week the end is exactly six days after the start; e.g. 2015 week 10
            ' (Monday first, Jan1) runs Monday 2 to Sunday 8 March.
            OutEndDate = GetDateFromWeek(iYear, iWeekNumber, iLastWeekDayNumber, DayOfWeekFirst, WeekOfYearFirst)

        End If

    End Sub

    ''' <summary>
    ''' Returns the date's position 1..7 within a week that starts on DayOfWeekFirst; e.g. Wednesday
    ''' 4 March 2015 with Monday first gives 3. The Date constructor throws for an impossible date.
    ''' </summary>
    Public Shared Function GetWeekDayIndex(ByVal Year As Integer, ByVal Month As Integer, ByVal DayIndex As Integer, ByVal DayOfWeekFirst As FirstDayOfWeek) As Integer


        Dim dateDay As New Date(Year, Month, DayIndex)

        Dim weekDayIndex As Integer = DatePart(DateInterval.Weekday, dateDay, DayOfWeekFirst, FirstWeekOfYear.Jan1)
        Return weekDayIndex

    End Function

    ''' <summary>
    ''' Joins the first three characters of ObjName to the current tick count in lowercase hex; an
    ''' ObjName shorter than three characters makes Substring throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function GenerateDelName(ByVal ObjName As String) As String
        Return ObjName.Substring(0, 3) & Date.Now.Ticks.ToString("x")
    End Function

    ''' <summary>
    ''' Maps each System.DayOfWeek value to the VB FirstDayOfWeek member of the same name.
    ''' </summary>
    Public Shared Function SystemDayOfWeekToFirstDayOfWeek(ByVal Day As System.DayOfWeek) As Microsoft.VisualBasic.FirstDayOfWeek
        Select Case Day
            Case DayOfWeek.Monday
                Return FirstDayOfWeek.Monday
            Case DayOfWeek.Tuesday
                Return FirstDayOfWeek.Tuesday
            Case DayOfWeek.Wednesday
                Return FirstDayOfWeek.Wednesday
            Case DayOfWeek.Thursday
                Return FirstDayOfWeek.Thursday
            Case DayOfWeek.Friday
                Return FirstDayOfWeek.Friday
            Case DayOfWeek.Saturday
                Return FirstDayOfWeek.Saturday
            Case DayOfWeek.Sunday
                Return FirstDayOfWeek.Sunday
        End Select
    End Function

    ''' <summary>
    ''' Rejects impossible dates through CheckMonthDay, accepts any month other than January, and
    ''' hands January dates to the Date overload.
    ''' </summary>
    Public Shared Function IsYearBudgetDateValid(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, _
                                                 ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear) _
    As Boolean

        Dim bCheckDateValid As Boolean = CheckMonthDay(iYear, iMonth, iDay)
        If Not bCheckDateValid Then Return False

        'If month is not January, then no invalid dates possible
        If iMonth <> 1 Then Return True

        Dim Day As New Date(iYear, iMonth, iDay)

        Return IsYearBudgetDateValid(Day, DayOfWeekFirst, WeekOfYearFirst)
    End Function

    ''' <summary>
    ''' Returns False only for a January day before the year's first week. Candidates are days 1-3
    ''' under FirstFourDays and days 1-6 under FirstFullWeek, and a candidate fails when DatePart
    ''' numbers its week above 1. Example for 2016, Monday first, FirstFourDays: 1 January is a
    ''' Friday and week 1 starts on 4 January, so 2 January (week 53) is invalid and 4 January is
    ''' valid.
    ''' </summary>
    Public Shared Function IsYearBudgetDateValid(ByVal Day As Date, ByVal DayOfWeekFirst As FirstDayOfWeek, _
                                                 ByVal WeekOfYearFirst As FirstWeekOfYear) As Boolean
        If Day.Month <> 1 Then Return True

        Dim bInvalidDate As Boolean

        Select Case WeekOfYearFirst
            Case FirstWeekOfYear.FirstFourDays
                bInvalidDate = (Day.Day < 4)

            Case FirstWeekOfYear.FirstFullWeek
                bInvalidDate = (Day.Day < 7)

            Case Else
                'Jan1 is the beginning of week 1
                Return True

        End Select

        'The date can be invalid only if iDay < 7 always. 
        'Business logic
        If bInvalidDate AndAlso DatePart(DateInterval.WeekOfYear, Day, DayOfWeekFirst, WeekOfYearFirst) > 1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns True when SetWeekBorders spans seven days, i.e. the week is not clipped at 1 January
    ''' or 31 December.
    ''' </summary>
    Public Shared Function IsWeekFull(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                  ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear) _
    As Boolean
        Dim iWeekLength As Integer = GetWeekLength(iYear, iWeek, DayOfWeekFirst, WeekOfYearFirst)
        Return (iWeekLength = 7)
    End Function

    ''' <summary>
    ''' Counts the days from start to end inclusive; e.g. 2015, Monday first, Jan1: week 1 runs 1-4
    ''' January, so 3 + 1 = 4.
    ''' </summary>
    Public Shared Function GetWeekLength(ByVal iYear As Integer, ByVal iWeek As Integer, _
                                         ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear) _
    As Integer

        Dim EndWeek As Date
        Dim StartWeek As Date
        SetWeekBorders(iWeek, iYear, StartWeek, EndWeek, DayOfWeekFirst, WeekOfYearFirst)
        Dim iDayNumber As Integer = EndWeek.Subtract(StartWeek).Days
        Return iDayNumber + 1
    End Function

    ''' <summary>
    ''' Returns the last week number, or the one before it when 31 December cuts the last week
    ''' short. Example for 2015, Monday first, Jan1: the last week runs Monday 28 to Thursday 31
    ''' December, four days, so the previous week number is returned.
    ''' </summary>
    Public Shared Function GetLastFullWeekOfYear(ByVal iYear As Integer, _
                                                 ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearLast As FirstWeekOfYear) As Integer
        Dim iLastWeek As Integer = GetLastWeekOfYear(iYear, DayOfWeekFirst, WeekOfYearLast)
        If IsWeekFull(iYear, iLastWeek, DayOfWeekFirst, WeekOfYearLast) Then
            Return iLastWeek
        Else
            Return iLastWeek - 1
        End If

    End Function

    ''' <summary>
    ''' Maps the current thread culture's CalendarWeekRule to the FirstWeekOfYear value of the same
    ''' meaning.
    ''' </summary>
    Public Shared Function GetSystemFirstWeekOfYear() As Microsoft.VisualBasic.FirstWeekOfYear
        Dim DateTimeFormatInfo As Globalization.DateTimeFormatInfo = Thread.CurrentThread.CurrentCulture.DateTimeFormat

        Select Case DateTimeFormatInfo.CalendarWeekRule
            Case CalendarWeekRule.FirstDay
                Return Microsoft.VisualBasic.FirstWeekOfYear.Jan1
            Case CalendarWeekRule.FirstFourDayWeek
                Return Microsoft.VisualBasic.FirstWeekOfYear.FirstFourDays
            Case CalendarWeekRule.FirstFullWeek
                Return Microsoft.VisualBasic.FirstWeekOfYear.FirstFullWeek
        End Select

    End Function

    ''' <summary>
    ''' Returns the current thread culture's first weekday as a VB FirstDayOfWeek value.
    ''' </summary>
    Public Shared Function GetSystemFirstDayOfWeek() As Microsoft.VisualBasic.FirstDayOfWeek
        Dim dayWeek As System.DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
        Return SystemDayOfWeekToFirstDayOfWeek(dayWeek)
    End Function

    ''' <summary>
    ''' Returns the last Sunday of March at 02:00, or Date.MinValue for a year outside 1..9999; e.g.
    ''' 2015 gives 29 March 02:00.
    ''' </summary>
    Public Shared Function GetSummertTimeSwitchTime(ByVal iYear As Integer) As Date

        Dim iMonth As Integer = 3

        Dim SummerSwitch As Date

        SummerSwitch = GetLastWeekdayInMonth(iYear, iMonth, DayOfWeek.Sunday)

        If SummerSwitch = Date.MinValue Then
            Return Date.MinValue
        Else
            Return SummerSwitch.AddHours(2)
        End If

    End Function

    ''' <summary>
    ''' Returns the last Sunday of October at 02:00, or Date.MinValue for a year outside 1..9999;
    ''' e.g. 2015 gives 25 October 02:00.
    ''' </summary>
    Public Shared Function GetWinterTimeSwitchTime(ByVal iYear As Integer) As Date
        Dim iMonth As Integer = 10

        Dim WinterSwitch As Date

        WinterSwitch = GetLastWeekdayInMonth(iYear, iMonth, DayOfWeek.Sunday)

        If WinterSwitch = Date.MinValue Then
            Return Date.MinValue
        Else
            Return WinterSwitch.AddHours(2)
        End If
    End Function

    'Determines next time change and season
    'True means from winter to summer
    Public Shared Function GetNextTimeSwitch(ByVal DateCurrent As Date, ByRef bIsSummer As Boolean) As Date
        ' Example for 2015: 4 July is summer and returns 25 October 02:00, and 10 February returns
        ' 29 March 02:00. 1 November returns 27 March 2016 02:00 with bIsSummer False. After the
        ' October switch in year 9999, the next-year lookup gives Date.MinValue.
        Dim dateSummer As Date = GetSummertTimeSwitchTime(DateCurrent.Year)
        Dim dateWinter As Date = GetWinterTimeSwitchTime(DateCurrent.Year)
        ' The instant of the March switch counts as winter and the instant of the October switch
        ' as summer; after the October switch the next March switch is taken from the following year.
        bIsSummer = dateSummer < DateCurrent AndAlso DateCurrent <= dateWinter
        If bIsSummer Then
            Return dateWinter
        ElseIf DateCurrent > dateWinter Then
            Return GetSummertTimeSwitchTime(DateCurrent.Year + 1)
        Else
            Return dateSummer
        End If
    End Function

    ''' <summary>
    ''' Walks back from the month's last day until the weekday matches, at most six steps; returns
    ''' Date.MinValue for an invalid year or month.
    ''' </summary>
    Private Shared Function GetLastWeekdayInMonth(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal WeekDay As DayOfWeek) As Date
        If Not CheckYearInt(iYear) Then Return Date.MinValue

        If Not CheckMonthInt(iMonth) Then Return Date.MinValue

        Dim iLastDayMonth As Integer = Date.DaysInMonth(iYear, iMonth)
        Dim SomeDay As New Date(iYear, iMonth, iLastDayMonth)

        Dim FindDay As Date = SomeDay

        ' DatePart with Sunday first yields 1 (Sunday) .. 7 (Saturday); subtracting 1 gives 0..6,
        ' the System.DayOfWeek numbering.
        While DatePart(DateInterval.Weekday, FindDay, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - 1 <> WeekDay
            FindDay = FindDay.AddDays(-1)
        End While

        Return FindDay
    End Function

    ''' <summary>
    ''' Returns 7 for Sunday and the DayOfWeek value (Monday = 1 .. Saturday = 6) for the other
    ''' days.
    ''' </summary>
    Private Shared Function DayOfWeekToCalendarDayIndex(ByVal WeekDay As DayOfWeek, _
                                                        ByVal DayOfWeekFirst As FirstDayOfWeek) As Integer

        If WeekDay = DayOfWeek.Sunday Then Return 7

        Return CInt(WeekDay)
    End Function


End Class
