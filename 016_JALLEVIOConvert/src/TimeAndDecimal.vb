Imports System.Globalization

Public Class TimeAndDecimal

	Private Sub New()
	End Sub

	''' <summary>
	''' Seconds and smaller parts are ignored.
	''' </summary>
	Public Shared Function HHMMToDec(ByVal dtmDateTime As Date) As Decimal
		Return HHMMToDec(dtmDateTime.Hour, dtmDateTime.Minute)
	End Function

	''' <summary>
	''' Pads both parts to two digits to build "hh:mm", e.g. 8 and 5 give "08:05", which converts to
	''' 8.0833. Hours above 99 make the string longer than five characters, and the call throws
	''' OverflowException.
	''' </summary>
	Public Shared Function HHMMToDec(ByVal iHour As Integer, ByVal iMinute As Integer) As Decimal
		Dim sHour As String = iHour.ToString
		Dim sMinute As String = iMinute.ToString
		If sHour.Length = 1 Then
			sHour = "0" + sHour
		End If
		If sMinute.Length = 1 Then
			sMinute = "0" + sMinute
		End If

		Return HHMMToDec(sHour + ":" + sMinute)
	End Function

	''' <summary>
	''' Converts hour-minute text to decimal hours. A four-character sFormat means two hour digits
	''' (hhmm); any other length means one hour digit (hmm). Only the length of sFormat is used.
	''' </summary>
	Public Shared Function HHMMToDec(ByVal sValue As String, ByVal sFormat As String) As Decimal
		'FUNCTION HHMMToDec returns decimal
		'Bugs:
		'1.Does not work ok if the strValue has more or less than 4 symbols

		If IsNothing(sValue) = True Then
			Throw New ArgumentNullException("To the Function HHMMToDec the supplied string is either DbNull or Nothing")
		End If

		If IsDBNull(sValue) = True Then
			Throw New ArgumentNullException("To the Function HHMMToDec the supplied string is either DbNull or Nothing")
		End If

		'check the number of symbols and put them in a string

		If sValue.Length > 5 Or sValue.Length < 1 Then
			Throw New OverflowException("To the Function HHMMToDec the supplied string " + sValue + " has more than 5 symbols in it")
		End If

		' The colon is removed only after the length check, so five-character "hh:mm" passes.
		If sValue.IndexOf(":") > -1 Then
			sValue = sValue.Replace(":", String.Empty)
		End If

		Dim strTime As String = Nothing
		Dim boolNegative As Boolean
		Dim decMinutes As Decimal
		' The sign is removed here so the padding below only sees digits.
		If sValue.Substring(0, 1) = "-" Then
			Dim sTimeNew As String = sValue.Substring(1)
			sValue = sTimeNew
			boolNegative = True
		Else
			boolNegative = False
		End If

		If sFormat.Length = 4 Then
			' Three digits get a leading zero ("830" is 08:30), while one or two digits are hours
			' only ("12" is 12:00, "5" is 05:00).
			Select Case sValue.ToString.Length
				Case 4
					strTime = sValue
				Case 3
					strTime = "0" + sValue
				Case 2
					strTime = sValue + "00"
				Case 1
					strTime = "0" + sValue + "00"
			End Select

			Dim sHour As String = strTime.Substring(0, 2)
			Dim sMinutes As String = strTime.Substring(2, 2)

			decMinutes = CType(sMinutes, Decimal)
			' Minutes become a fraction of an hour, e.g. "0845" gives 8 + 45/60 = 8.75.
			decMinutes /= 60
			If boolNegative = True Then
				Return -(CType(sHour, Decimal) + decMinutes)
			End If

			Return CType(sHour, Decimal) + decMinutes
		Else
			' The hour is the first digit, e.g. "830" gives 8.5, and "45" becomes "045", giving
			' 0.75.
			Select Case sValue.ToString.Length
				Case 3
					strTime = sValue
				Case 2
					strTime = "0" + sValue
				Case 1
					strTime = "00" + sValue
			End Select

			Dim sHour As String = strTime.Substring(0, 1)
			Dim sMinutes As String = strTime.Substring(1, 2)

			decMinutes = CType(sMinutes, Decimal)
			decMinutes /= 60
			If boolNegative = True Then
				Return -(CType(sHour, Decimal) + decMinutes)
			Else
				Return CType(sHour, Decimal) + decMinutes
			End If
		End If

	End Function

	''' <summary>
	''' Same parsing as HHMMToDec, but returns Single and returns -1 instead of throwing when sValue
	''' is Nothing.
	''' </summary>
	Public Shared Function HHMMToSng(ByVal sValue As String, ByVal sFormat As String) As Single
		'FUNCTION HHMMToSng returns single
		'Bugs:
		'1.Does not work ok if the strValue has more or less than 4 symbols

		If sValue Is Nothing Then
			Return -1
		End If
		If sValue Is DBNull.Value Then
			Return -1
		End If
		If IsNothing(sValue) = True Then
			Throw New ArgumentNullException("To the Function HHMMToDec the supplied string is either DbNull or Nothing")
		End If

		If IsDBNull(sValue) = True Then
			Throw New ArgumentNullException("To the Function HHMMToDec the supplied string is either DbNull or Nothing")
		End If

		'check the number of symbols and put them in a string - This is because we need it to convert it from string to Decimal

		If sValue.Length > 5 Or sValue.Length < 1 Then
			Throw New OverflowException("To the Function HHMMToDec the supplied string " + sValue + " has more than 5 or less than 1 symbols in it")
		End If

		If sValue.IndexOf(":") > -1 Then
			sValue = sValue.Replace(":", String.Empty)
		End If

		Dim strTime As String = Nothing
		Dim boolNegative As Boolean
		If sValue.Substring(0, 1) = "-" Then
			Dim sTimeNew As String = sValue.Substring(1)
			sValue = sTimeNew
			boolNegative = True
		Else
			boolNegative = False
		End If

		Dim fltMinutes As Single

		If sFormat.Length = 4 Then
			Select Case sValue.ToString.Length
				Case 4
					strTime = sValue
				Case 3
					strTime = "0" + sValue
				Case 2
					strTime = sValue + "00"
				Case 1
					strTime = "0" + sValue + "00"
			End Select

			Dim sHour As String = strTime.Substring(0, 2)
			Dim sMinutes As String = strTime.Substring(2, 2)

			fltMinutes = CType(CType(sMinutes, Decimal), Single)
			fltMinutes = fltMinutes / CType(60, Single)
			If boolNegative = True Then
				Return -(CType(sHour, Single) + fltMinutes)
			Else
				Return CType(sHour, Single) + fltMinutes
			End If
		Else
			Select Case sValue.ToString.Length
				Case 3
					strTime = sValue
				Case 2
					strTime = "0" + sValue
				Case 1
					strTime = "00" + sValue
			End Select

			Dim sHour As String = strTime.Substring(0, 1)
			Dim sMinutes As String = strTime.Substring(1, 2)

			fltMinutes = CType(sMinutes, Single)
			fltMinutes = fltMinutes / CType(60, Single)
			If boolNegative = True Then
				Return -(CType(sHour, Single) + fltMinutes)
			Else
				Return CType(sHour, Single) + fltMinutes
			End If
		End If

	End Function

	Public Shared Function HHMMToDec(ByVal sValue As String) As Decimal
		Return HHMMToDec(sValue, "0000")
	End Function

	Public Shared Function HHMMToSng(ByVal sValue As String) As Single
		Return HHMMToSng(sValue, "0000")
	End Function

	''' <summary>
	''' Decimal hours to hour-minute text. The fraction is taken as hundredths of an hour: 2.75
	''' gives 2 hours and 75 * 0.6 = 45 minutes, so 245 formatted with "0000" is "0245", and "00:00"
	''' gives "02:45".
	''' </summary>
	Public Shared Function DecToHHMM(ByVal decInput As Decimal, ByVal sFormat As String) As String
		'FUNCTION DecToHHMM returns String
		'Bugs:
		'1.Does not work with the hhmm sFormat i.e. will not convert 3:60 (3 hours 60 minutes) - Work around this by using only the mm:ss sFormat
		'2.Does not work if you need to round your minutes up from 5 to 10 Hundred part. Work around this by adding 1 to the hundreds part of your sFormated number because of the Floor() function which onl;y cuts the values after .

		If Not IsDBNull(decInput) Then
			If (decInput = 0) Then
				GoTo LetsReturnTheZeroWithTheRightFormat
			ElseIf (decInput <> 0) Then
				GoTo LetsCalculateTheTime
			End If
		Else
			GoTo LetsReturnTheZeroWithTheRightFormat
		End If

LetsReturnTheZeroWithTheRightFormat:

		' Return 0 converts to "0" for formats of zero or one character.
		If sFormat.Length = 0 Or sFormat.Length = 1 Then
			Return 0
		End If

		Dim strZero As String = "0", i As Integer

		For i = 1 To sFormat.Length - 1
			strZero += "0"
		Next

		' Needed because the loop above would give "00000" for this five-character format.
		If sFormat = "00:00" Then
			Return "00:00"
		End If

		Return strZero

LetsCalculateTheTime:

		Dim decimalTime As Decimal
		Dim lngHour, lngMinutes As Integer
		Dim boolIsNegative As Boolean

		If decInput < 0 Then
			decimalTime = -decInput
			boolIsNegative = True
		Else
			decimalTime = decInput
			boolIsNegative = False
		End If

		lngHour = decimal.Floor(decimalTime)
		' Assigning to Integer rounds, so only two decimal places count, e.g. 1.333 gives 33
		' hundredths and then 20 minutes.
		lngMinutes = (decimalTime - decimal.Floor(decimalTime)) * 100
		lngMinutes = CInt(lngMinutes * 0.6)

		If sFormat = "00:00" Then
			If boolIsNegative = True Then
				Return "-" & lngHour.ToString("00") & ":" & lngMinutes.ToString("00")
			Else
				Return lngHour.ToString("00") & ":" & lngMinutes.ToString("00")
			End If
		End If
		If boolIsNegative = True Then
			' The sign is prefixed to the absolute value, e.g. -2.75 gives "-0245".
			Return "-" & Format(((lngHour * 100) + lngMinutes), sFormat)
		Else
			Return Format(((lngHour * 100) + lngMinutes), sFormat)
		End If
	End Function

	''' <summary>
	''' Zero returns Nothing, which is TimeSpan.Zero. 1.5 gives 1:30:00.
	''' </summary>
	Public Shared Function DecToTimeSpan(ByVal decInput As Decimal) As TimeSpan
		If Not IsDBNull(decInput) Then
			If (decInput = 0) Then
				GoTo LetsReturnTheZeroWithTheRightFormat
			ElseIf (decInput <> 0) Then
				GoTo LetsCalculateTheTime
			End If
		Else
			GoTo LetsReturnTheZeroWithTheRightFormat
		End If

LetsReturnTheZeroWithTheRightFormat:
		Return Nothing
LetsCalculateTheTime:

		Dim lngHour, lngMinutes As Integer

		lngHour = decimal.Floor(decInput)
		lngMinutes = (decInput - decimal.Floor(decInput)) * 100
		lngMinutes = CInt(lngMinutes * 0.6)

		Dim spanNewTime As TimeSpan = New TimeSpan(lngHour, lngMinutes, 0)
		Return spanNewTime

	End Function

	''' <summary>
	''' Total minutes, e.g. 2.75 gives 2 * 60 + 45 = 165.
	''' </summary>
	Public Shared Function DecToMinutes(ByVal decInput As Decimal) As Integer
		If Not IsDBNull(decInput) Then
			If (decInput = 0) Then
				GoTo LetsReturnTheZeroWithTheRightFormat
			ElseIf (decInput <> 0) Then
				GoTo LetsCalculateTheTime
			End If
		Else
			GoTo LetsReturnTheZeroWithTheRightFormat
		End If

LetsReturnTheZeroWithTheRightFormat:
		Return 0
LetsCalculateTheTime:

		Dim lngHour, lngMinutes As Integer

		lngHour = decimal.Floor(decInput)
		lngMinutes = (decInput - decimal.Floor(decInput)) * 100
		lngMinutes = CInt(lngMinutes * 0.6)

		Return (lngHour * 60 + lngMinutes)

	End Function

	Public Shared Function DateTimeToTimeSpan(ByVal timeInput As Date) As TimeSpan
		Return New TimeSpan(timeInput.Hour, timeInput.Minute, 0)
	End Function

	Public Shared Function DateTimeToTimeAsString(ByVal timeInput As Date) As String
		Return DateTimeToTimeAsString(timeInput, ":"c)
	End Function

	Public Shared Function DateTimeToTimeAsString(ByVal timeInput As Date, ByVal separator As Char) As String
		Dim sHour As String = timeInput.Hour.ToString("00")
		Dim sMinutes As String = timeInput.Minute.ToString("00")

		Return sHour & separator & sMinutes
	End Function

	''' <summary>
	''' Same scheme as DecToHHMM, but zero always returns "000" whatever sFormat is. 1.5 gives
	''' "0130".
	''' </summary>
	Public Shared Function SngToHHMM(ByVal sngInput As Single, ByVal sFormat As String) As String
		'FUNCTION SngToHHMM returns String
		'Bugs:
		'1.Does not work with the hhmm sFormat i.e. will not convert 3:60 (3 hours 60 minutes) - Work around this by using only the mm:ss sFormat
		'2.Does not work if you need to round your minutes up from 5 to 10 Hundred part. Work around this by adding 1 to the hundreds part of your sFormated number because of the Floor() function which onl;y cuts the values after .

		If IsDBNull(sngInput) Then
			Return "000"
		ElseIf (sngInput = 0) Then
			Return "000"
		End If

		Dim intHour, intMinutes As Integer
		Dim fltTime As Single
		Dim boolIsNegative As Boolean

		If sngInput < 0 Then
			fltTime = -sngInput
			boolIsNegative = True
		Else
			fltTime = sngInput
			boolIsNegative = False
		End If

		intHour = Decimal.Floor(fltTime)
		intMinutes = CType((fltTime - CType(Decimal.Floor(fltTime), Single)) * 100, Integer) * 0.6

		If boolIsNegative = True Then
			Return "-" & Format(((intHour * 100) + intMinutes), sFormat)
		Else
			Return Format(((intHour * 100) + intMinutes), sFormat)
		End If
	End Function

	Public Shared Function DecToHHMM(ByVal decInput As Decimal) As String
		Return DecToHHMM(decInput, "0000")
	End Function

	Public Shared Function SngToHHMM(ByVal sngInput As Single) As String
		Return SngToHHMM(sngInput, "0000")
	End Function

	''' <summary>
	''' Time of day is dropped first. The result is positive when date1 is later, e.g. 3 March
	''' against 1 March gives 2. Counts one day per loop pass, so the cost grows with the distance.
	''' </summary>
	Public Shared Function DateDiffInDays(ByVal date1 As Date, ByVal date2 As Date) As Integer
		Dim myDate1 As New Date(date1.Year, date1.Month, date1.Day)
		Dim myDate2 As New Date(date2.Year, date2.Month, date2.Day)
		Dim iDay As Integer = 0
		Select Case Date.Compare(myDate1, myDate2)
			Case 0 'Son dve danni se ravnqt 
				Return 0
			Case 1 '1-va data e po-golqma
				While True
					If myDate1.Equals(myDate2.AddDays(iDay)) Then
						Return iDay
					Else
						iDay += 1
					End If
				End While
			Case -1
				While True
					If myDate1.Equals(myDate2.AddDays(-iDay)) Then
						Return -iDay
					Else
						iDay += 1
					End If
				End While
		End Select
	End Function

	''' <summary>
	''' Sets the two ByRef dates to the first day of this week and six days later. Returns False
	''' only if an exception is caught here.
	''' </summary>
	Public Shared Function WeekRangeForToday(ByRef datStartingDate As Date, ByRef datEndingDate As Date, ByVal bForceMondayAsFirstDayOfWeek As Boolean) As Boolean
		Try
			Dim datInput As Date = CurrentWeekFirstDay(Today.Date, bForceMondayAsFirstDayOfWeek)
			datStartingDate = datInput
			datEndingDate = datInput.AddDays(6)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Shared Function CurrentWeekFirstDay(ByVal datDay As Date, Optional ByVal bForceMondayAsFirstDayOfWeek As Boolean = False) As Date
		Try
			'Calculates the expected value for dayOfWeek
			Dim firstdayOfWeek As DayOfWeek
			If bForceMondayAsFirstDayOfWeek = True Then
				firstdayOfWeek = DayOfWeek.Monday
			Else
				firstdayOfWeek = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
			End If

			' DayOfWeek runs from Sunday = 0 to Saturday = 6; the days back wrap at seven, so with
			' Monday as first day Sunday closes the week that began six days before.
			Dim dayIndex As Byte = CByte(datDay.DayOfWeek)
			' For example, Wednesday (3) with Sunday (0) as first day moves back three days.
			Dim startOfWeek As Date = datDay.AddDays(-((dayIndex - firstdayOfWeek + 7) Mod 7))
			Return startOfWeek
		Catch ex As Exception
			Return Date.MinValue
		End Try
	End Function

	''' <summary>
	''' Drops milliseconds and smaller ticks; the Kind of the result is Unspecified.
	''' </summary>
	Public Shared Function DateWithoutMs(ByVal dtmDateTime As Date) As Date
		Return New Date(dtmDateTime.Year, dtmDateTime.Month, dtmDateTime.Day, dtmDateTime.Hour, dtmDateTime.Minute, dtmDateTime.Second)
	End Function

End Class
