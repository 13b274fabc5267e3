Imports Xunit
Imports JALLEVIO.Convert

Public Class ConvertTests
    <Fact>
    Public Sub SqlDateAndDecimalStrings()
        ' Month and day are written without zero padding and wrapped in single quotes.
        Assert.Equal("'2002-2-5'", SQLStrings.ConvertToSQLDate(New Date(2002, 2, 5)))
        Assert.Equal(New Date(2002, 2, 5), SQLStrings.ConvertSQLDateToDate("2002-2-5"))
        ' Month 13 cannot be parsed, and the result is Date.MinValue rather than an exception.
        Assert.Equal(Date.MinValue, SQLStrings.ConvertSQLDateToDate("2002-13-5"))
        ' The decimal uses a period and is quoted like the date.
        Assert.Equal("'12.5'", SQLStrings.ConvertToSQLDecimal(12.5D))
    End Sub

    <Fact>
    Public Sub TimeToDecimalAndBack()
        ' 8 hours 30 minutes gives 8 + 30/60 = 8.5.
        Assert.Equal(8.5D, TimeAndDecimal.HHMMToDec(8, 30))
        ' A negative text keeps its minutes on the negative side, as DecToHHMM writes it.
        Assert.Equal("-0130", TimeAndDecimal.DecToHHMM(-1.5D, "0000"))
        ' The reverse is -(1 + 30/60) = -1.5, so the round trip holds for negatives.
        Assert.Equal(-1.5D, TimeAndDecimal.HHMMToDec("-0130", "0000"))
        Assert.Equal(New TimeSpan(8, 30, 0), TimeAndDecimal.DecToTimeSpan(8.5D))
        ' 8.5 hours is 8 × 60 + 30 = 510 minutes.
        Assert.Equal(510, TimeAndDecimal.DecToMinutes(8.5D))
    End Sub
End Class
