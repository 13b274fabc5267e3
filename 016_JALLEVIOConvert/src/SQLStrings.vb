''' <summary>
''' Formats dates, times and decimals as literal text for SQL statements, and parses such date and
''' time text back. Most date output is unpadded year-month-day inside apostrophes, while the string
''' overload emits month/day/year. The parsers swallow bad input and return a default value instead
''' of throwing.
''' </summary>
Public Class SQLStrings

	Private Sub New()
	End Sub

	Public Shared Function ConvertToSQLDate(ByVal datShortDateString As String, ByVal chBeginEnd As Char) As String
		'kriarame nov objekt tekushtata data,
		'this object will be used mainly to
		'build the output SQL string.
		Dim datToLoadDate As Date = CDate(datShortDateString)

		' CDate throws on text that is not a date. Day and month are not padded, so 5 March 2002
		' becomes '3/5/2002'.
		Return chBeginEnd & datToLoadDate.Month.ToString() & "/" & datToLoadDate.Day.ToString() & _
		  "/" & datToLoadDate.Year.ToString() & chBeginEnd
		'     "'2/15/2002'"
		'vrushtame SQL-o converted data.
	End Function


	Public Shared Function ConvertToSQLDate(ByVal datShortDateString As String) As String
		'vrushtame SQL-o converted data.
		Return ConvertToSQLDate(datShortDateString, "'"c)
	End Function


	Public Shared Function ConvertToSQLDate(ByVal dtm As Date) As String
		Return "'" & dtm.Year.ToString() & "-" & dtm.Month.ToString() & "-" & dtm.Day.ToString() & "'"
		'vrushtame SQL-o converted data.

	End Function

	Public Shared Function ConvertToSQLDate(ByVal dtm As Date, ByVal bracket As String) As String
		' A bracket that is Nothing, empty or a single space gives the bare form, such as
		' 2002-3-5. Any other string wraps both ends.
		If IsNothing(bracket) = True Or bracket = "" Or bracket = " " Then
			Return dtm.Year.ToString() & "-" & dtm.Month.ToString() & "-" & dtm.Day.ToString()
		Else
			Return bracket & dtm.Year.ToString() & "-" & dtm.Month.ToString() & "-" & dtm.Day.ToString() & bracket
			'vrushtame SQL-o converted data.
		End If


	End Function


	Public Shared Function ConvertSQLDateToDate(ByVal sDate As String) As Date
		Dim sDateSplit() As String = sDate.Split("-"c)
		Dim datDate As Date = Nothing
		Try
			' Any missing or non-numeric part is caught and leaves Date.MinValue. For example,
			' "2002-3-5 10:00" fails on "5 10:00".
			datDate = New Date(Int32.Parse(sDateSplit(0)), Int32.Parse(sDateSplit(1)), Int32.Parse(sDateSplit(2)))
		Catch ex As Exception

		End Try
		Return datDate
	End Function

	Public Shared Function ConvertSQLDateToDateTime(ByVal sDate As String) As Date
		' Removing apostrophes lets quoted output such as '2002-3-5' parse back.
		sDate = sDate.Replace("'", "")
		Dim sDateSplit() As String = sDate.Split("-"c)
		Dim datDate As Date = Nothing
		Try
			datDate = New Date(Int32.Parse(sDateSplit(0)), Int32.Parse(sDateSplit(1)), Int32.Parse(sDateSplit(2)))
		Catch ex As Exception

		End Try
		Return datDate
	End Function

	Public Shared Function ConvertSQLTimeToTimeSpan(ByVal sTime As String) As TimeSpan
		Dim datSpan As TimeSpan = New TimeSpan(0, 0, 0)
		Try
			Dim sTimeSplit() As String = sTime.Split(":"c)
			' Three parts give hours, minutes and seconds, and two give hours and minutes. Any
			' other count, or a parse failure, returns a zero span.
			If sTimeSplit.Length = 3 Then
				datSpan = New TimeSpan(Int32.Parse(sTimeSplit(0)), Int32.Parse(sTimeSplit(1)), Int32.Parse(sTimeSplit(2)))
			ElseIf sTimeSplit.Length = 2 Then
				datSpan = New TimeSpan(Int32.Parse(sTimeSplit(0)), Int32.Parse(sTimeSplit(1)), 0)
			End If

		Catch ex As Exception

		End Try

		Return datSpan
	End Function

	Public Shared Function ConvertToSQLDateTime(ByVal dtm As Date) As String
		' The time parts are unpadded, so 9:05:03 becomes 9:5:3.
		Return "'" & dtm.Year.ToString() & "-" & dtm.Month.ToString() & "-" & dtm.Day.ToString() & _
		  " " & dtm.Hour & ":" & dtm.Minute & ":" & dtm.Second & "'"

		'vrushtame SQL-o converted data.
	End Function

	Public Shared Function ConvertToSQLDateTimeShort(ByVal dtm As Date) As String
		Return "'" & dtm.Year.ToString() & "-" & dtm.Month.ToString() & "-" & dtm.Day.ToString() & _
		  " " & dtm.Hour.ToString() & ":" & dtm.Minute.ToString() & "'"
		'vrushtame SQL-o converted data.
	End Function

	Public Shared Function ConvertToSQLDateTimeBetween(ByVal dtm As Date) As String
		' Returns both quoted ends of a whole-day range, such as '2002-3-5 00:00:00' AND '2002-3-5
		' 23:59:59'.
		Return "'" & dtm.Year.ToString & "-" & dtm.Month.ToString() & _
		  "-" & dtm.Day.ToString() & " 00:00:00' AND '" & dtm.Year.ToString() & "-" & dtm.Month.ToString() & _
		 "-" & dtm.Day.ToString() & " 23:59:59'"
	End Function

	Public Shared Function ConvertToSQLTime(ByVal dtm As Date) As String
		Return "'" & dtm.Hour.ToString() & ":" & dtm.Minute.ToString() & _
		  ":" & dtm.Second.ToString() & "'"
	End Function

	Public Shared Function ConvertToSQLTimeNoBrackets(ByVal dtm As TimeSpan) As String
		' Only the Hours component is used, so a 26-hour span prints 2:0:0.
		Return dtm.Hours.ToString() & ":" & dtm.Minutes.ToString() & _
		  ":" & dtm.Seconds.ToString()
	End Function

	Public Shared Function ConvertToSQLDecimal(ByVal decValue As Decimal) As String
		Dim strDecimal As String = decValue.ToString()
		' Decimal.ToString follows the current culture. On comma-decimal cultures, 12,5 becomes
		' 12.5, and the default format adds no group separators.
		strDecimal = strDecimal.Replace(","c, "."c)
		Return "'" & strDecimal & "'"
	End Function

	Public Shared Function ConvertToSQLDecNoApostrophe(ByVal decValue As Decimal) As String
		Dim strDecimal As String = decValue.ToString()
		Return strDecimal.Replace(","c, "."c)
	End Function
End Class
