' Builds filter and sort expression strings from column names and values. Week filters get their
' start and end dates from Dates.SetWeekBorders and then reuse the date-range builder. Every date
' is formatted with the caller's format string and put in single quotes. The equality and sort
' builders take flat argument lists of name/value pairs. Both check those pairs with CheckArgs
' first and join the parts they build with " AND " or ", ".
Imports System.Text

Public Class TableFilters
    ''' <summary>
    ''' Gets the week's first and last dates from Dates.SetWeekBorders under the given first-day and
    ''' first-week rules, and returns an inclusive range filter between them.
    ''' </summary>
    Public Shared Function CreateFilterWeek(ByVal iYear As Integer, ByVal iWeek As Integer, ByVal sDateColumn As String, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear, ByVal sDateFormat As String) As String

        Dim DateStart As Date
        Dim DateEnd As Date

        Dates.SetWeekBorders(iWeek, iYear, DateStart, DateEnd, DayOfWeekFirst, WeekOfYearFirst)

        Return CreateFilterDate(sDateColumn, DateStart, DateEnd, sDateFormat)

    End Function
    ''' <summary>
    ''' Inclusive at both ends. Times are kept only if sDateFormat includes them, so the format
    ''' decides how precise the bounds are.
    ''' </summary>
    Public Shared Function CreateFilterDate(ByVal sDateColName As String, ByVal DateStart As Date, ByVal DateEnd As Date, ByVal sDateFormat As String) As String

        Dim Filter As String

        Dim Equality = Data.SqBr(sDateColName) & " >= '{0}' AND " & _
            Data.SqBr(sDateColName) & " <= '{1}'"

        Filter = String.Format(Equality, DateStart.ToString(sDateFormat), DateEnd.ToString(sDateFormat))

        Return Filter

    End Function
    ''' <summary>
    ''' Tests the column for equality with the single formatted date.
    ''' </summary>
    Public Shared Function CreateFilterDate(ByVal sDateColName As String, ByVal DateCurrent As Date, ByVal sDateFormat As String) As String

        Dim Filter As String

        Dim Equality = Data.SqBr(sDateColName) & " = '{0}'"

        Filter = String.Format(Equality, DateCurrent.ToString(sDateFormat))

        Return Filter

    End Function
    ''' <summary>
    ''' Matches rows whose own start and end columns enclose the given date, with both bounds
    ''' inclusive. In the format, {0} is the quoted date and {1} and {2} are the two column names.
    ''' </summary>
    Public Shared Function CreateFilterDate(ByVal sDateStartColName As String, ByVal sDateEndColName As String, ByVal DateCurrent As Date, ByVal sDateFormat As String) As String

        Dim Filter As String

        Dim Equality = "{1} <= '{0}' AND '{0}' <= {2}"

        Filter = String.Format(Equality, DateCurrent.ToString(sDateFormat), Data.SqBr(sDateStartColName), Data.SqBr(sDateEndColName))

        Return Filter

    End Function
    ''' <summary>
    ''' Matches rows whose span contains the hour, with both ends inclusive. For example, iHour 8
    ''' gives "&lt;from&gt; &lt;= 8 AND &lt;to&gt; &gt;= 8". The hour is written without quotes,
    ''' unlike the dates.
    ''' </summary>
    Public Shared Function CreateFilterHour(ByVal iHour As Integer, ByVal sColFrom As String, ByVal sColTo As String) As String

        Dim sFilter As String

        sFilter = Data.SqBr(sColFrom) & " <= {0} AND " & Data.SqBr(sColTo) & " >= {1}"

        sFilter = String.Format(sFilter, CStr(iHour), CStr(iHour))

        Return sFilter

    End Function
    Public Enum SortOder
        ASC
        DESC
    End Enum
    ''' <summary>
    ''' Args alternate column name and value, e.g. ("ID", 5, "NAME", "x"). A pair whose value type
    ''' cannot be turned into a condition is skipped, and the remaining conditions are joined with "
    ''' AND ".
    ''' </summary>
    Public Shared Function CreateFilterStrictEquality(ByVal ParamArray Args() As Object) As String

        ' An odd argument count, or a column name that is not a String, makes the whole result an
        ' empty string rather than a partial filter.
        If Not CheckArgs(Args) Then Return String.Empty

        Dim i, j As Integer
        Dim ObjValue As Object
        Dim ColName As String
        Dim CurrFilter As String

        Dim filter As New StringBuilder
        Dim AndOperator = " AND "

        i = 0

        While i <= Args.Length - 1

            j = i + 1
            ColName = Args(i).ToString
            ObjValue = Args(j)

            CurrFilter = CreateEqualityFilter(ColName, ObjValue)

            ' Skipping a pair still advances by two, so the name/value alignment is kept.
            If String.IsNullOrEmpty(CurrFilter) Then
                i += 2
                Continue While
            End If

            If filter.Length > 0 Then filter.Append(AndOperator)

            filter.Append(CurrFilter)

            i += 2

        End While

        Return filter.ToString

    End Function
    ''' <summary>
    ''' Checks only the even positions, which hold the column names. The values in the odd positions
    ''' are not checked here.
    ''' </summary>
    Private Shared Function CheckArgs(ByVal ParamArray Args() As Object) As Boolean

        If Args.Length Mod 2 <> 0 Then Return False

        Dim iPairsCount As Integer = Args.Length / 2
        Dim i As Integer
        Dim ObjValue As Object

        i = 0
        While i <= Args.Length - 1
            ObjValue = Args(i)
            If Not Data.TypesEqual(ObjValue, GetType(String)) Then Return False
            i += 2
        End While

        Return True

    End Function
    ''' <summary>
    ''' Accepts numeric, String and Date values only; any other type yields an empty string, which
    ''' the caller treats as "skip this pair".
    ''' </summary>
    Private Shared Function CreateEqualityFilter(ByVal sColName As String, ByVal ObjValue As Object) As String

        Dim IsNumeric As Boolean
        Dim IsText As Boolean

        Dim Equality = "{0} = {1}"

        IsText = Data.TypeIsNumeric(ObjValue.GetType) _
            OrElse Data.TypesEqual(ObjValue, GetType(String)) _
            OrElse Data.TypesEqual(ObjValue, GetType(Date))

        If Not IsText Then Return String.Empty

        ' The flag passed on to Data.ObjectToString is true for String and Date values and false
        ' for numeric ones.
        IsNumeric = Data.TypesEqual(ObjValue, GetType(String)) _
            OrElse Data.TypesEqual(ObjValue, GetType(Date))

        Dim sColValue As String = Data.ObjectToString(ObjValue, IsNumeric)

        ' An empty converted value also drops the pair.
        If String.IsNullOrEmpty(sColValue) Then Return String.Empty

        Return String.Format(Equality, Data.SqBr(sColName), sColValue)

    End Function
    ''' <summary>
    ''' The column name is inserted as given, without going through Data.SqBr, and the order is
    ''' written as the enum name "ASC" or "DESC".
    ''' </summary>
    Private Shared Function CreateSingleColumnSortExpression(ByVal sColName As String, ByVal Order As SortOder) As String
        Dim Expr As String = "{0} {1}"
        Return String.Format(Expr, sColName, Order.ToString)
    End Function
    ''' <summary>
    ''' Args alternate column name and SortOder, e.g. ("NAME", SortOder.DESC, "ID", 0) gives "NAME
    ''' DESC, ID ASC". It uses the same CheckArgs rules as the equality filter.
    ''' </summary>
    Public Shared Function CreateSortExpression(ByVal ParamArray Args() As Object) As String

        If Not CheckArgs(Args) Then Return String.Empty

        Dim i, j As Integer
        Dim oOrder As Object
        Dim sColName As String
        Dim Order As SortOder
        Dim CurrExpression As String

        Dim Expression As New StringBuilder
        Dim Comma = ", "

        i = 0

        While i <= Args.Length - 1

            j = i + 1
            sColName = Args(i).ToString
            oOrder = Args(j)
            ' The order value goes through CInt, so a plain integer works as well: 0 is ASC and 1
            ' is DESC.
            Order = CInt(oOrder)

            CurrExpression = CreateSingleColumnSortExpression(sColName, Order)

            If String.IsNullOrEmpty(CurrExpression) Then
                i += 2
                Continue While
            End If

            If Expression.Length > 0 Then Expression.Append(Comma)

            Expression.Append(CurrExpression)

            i += 2

        End While

        Return Expression.ToString

    End Function
End Class
