''' <summary>
''' DataTable with an integer WEEK column and a string DATE_RANGE column, one row per week of a
''' year. Both FillData overloads take the last week from Dates.GetLastWeekOfYear under the given
''' rules. The range overload throws ArgumentException if start exceeds end, start is below 1 or end
''' is past that week. AddWeek gets each week's dates from Dates.SetWeekBorders and writes the
''' number plus a label, for example week 7 becomes "07 | start — end", with no spaces around the
''' bar in the range overload. Rows are filled by column position, so the constructor's column order
''' matters.
''' </summary>
Public Class WeekIntervals
    Inherits DataTable
    Public Const FIELD_WEEK As String = "WEEK"
    Public Const FIELD_WEEKDATES As String = "DATE_RANGE"
    Public Sub New()
        With Me.Columns
            .Add(FIELD_WEEK, GetType(Integer))
            .Add(FIELD_WEEKDATES, GetType(String))
        End With
    End Sub
    Public Sub FillData(ByVal iYear As Integer, ByVal sDateFormat As String, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        Dim iWeek As Integer
        Dim LastWeekOfYear As Integer = Dates.GetLastWeekOfYear(iYear, DayOfWeekFirst, WeekOfYearFirst)
        Dim sStringFormat As String = "{0} | {1} — {2}"

        For iWeek = 1 To LastWeekOfYear
            AddWeek(iYear, iWeek, sStringFormat, "D2", sDateFormat, DayOfWeekFirst, WeekOfYearFirst)
        Next

    End Sub
    Public Sub FillData(ByVal iYear As Integer, ByVal sDateFormat As String, ByVal iWeekStart As Integer, ByVal iWeekEnd As Integer, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        Dim iWeek As Integer
        Dim LastWeekOfYear As Integer = Dates.GetLastWeekOfYear(iYear, DayOfWeekFirst, WeekOfYearFirst)
        Dim sStringFormat As String = "{0}|{1} — {2}"

        If iWeekStart > iWeekEnd Then
            Throw New ArgumentException("Start week larger that end week")
        End If
        If iWeekStart < 1 Then
            Throw New ArgumentException("Min allowed start week value is 1")
        End If
        If iWeekEnd > LastWeekOfYear Then
            Throw New ArgumentException("Max allowed end week value is last week of year")
        End If

        For iWeek = iWeekStart To iWeekEnd
            AddWeek(iYear, iWeek, sStringFormat, "D2", sDateFormat, DayOfWeekFirst, WeekOfYearFirst)
        Next

    End Sub
    Private Sub AddWeek(ByVal iYear As Integer, ByVal iWeek As Integer, ByVal sStringFormat As String, ByVal sIntFormat As String, ByVal sDateFormat As String, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        Dim DateStart As Date
        Dim DateEnd As Date
        Dim Row As DataRow
        Dim sDateStart As String
        Dim sDateEnd As String
        Dim sWeek As String
        Dim sWeekRange As String

        Dates.SetWeekBorders(iWeek, iYear, DateStart, DateEnd, DayOfWeekFirst, WeekOfYearFirst)

        sDateStart = DateStart.ToString(sDateFormat)
        sDateEnd = DateEnd.ToString(sDateFormat)
        sWeek = iWeek.ToString(sIntFormat)

        sWeekRange = String.Format(sStringFormat, sWeek, sDateStart, sDateEnd)
        Row = NewRow()

        Row(0) = iWeek
        Row(1) = sWeekRange

        Rows.Add(Row)

    End Sub
End Class
