''' <summary>
''' Keeps a watch's start and end as two DateTime fields and exposes their times either as decimal
''' hours or as DateTime values. Each time setter rebuilds only the time of day on the field's
''' existing date, while DateFrom moves the start to another day. SchEnd joins the start's date with
''' the end's time, so a watch is treated as lying on one day. GetTimeString turns decimal hours
''' back into text such as 8:30 or 0830. ViewOptions turns group, department and free-only choices
''' into a DataView row filter, and EmployeeInfo carries one employee's contact data and SMS send
''' result.
''' </summary>
Public Structure TimeOfWatch
    Public Property sTimeFrom() As Single
        Get
            ' Minutes become a fraction of an hour rounded to two places and seconds are dropped,
            ' so 08:20 reads as 8.33 and 08:45 as 8.75.
            Return CSng(pDateFrom.Hour + Math.Round(pDateFrom.Minute / 60, 2))
        End Get
        Set(ByVal Value As Single)
            Dim iHour As Integer
            Dim dMin As Single
            Dim iMin As Integer

            ' Whole hours come from truncation, and the remainder times 60 is rounded by CInt. So
            ' 8.33 gives 8 h and 19.8, rounded to 20 min, restoring 08:20.
            iHour = CInt(Math.Truncate(Value))
            dMin = Value - iHour
            iMin = CInt(dMin * 60)

            ' Starting again from the date part discards the old time and seconds, so the value
            ' replaces the time rather than adding to it. A value of 24 or more rolls into the
            ' next day.
            pDateFrom = pDateFrom.Date.AddHours(iHour)
            pDateFrom = pDateFrom.AddMinutes(iMin)
        End Set
    End Property

    Public Property sTimeTo() As Single
        Get
            Return CSng(pDateTo.Hour + Math.Round(pDateTo.Minute / 60, 2))
        End Get
        Set(ByVal Value As Single)
            Dim iHour As Integer
            Dim dMin As Single
            Dim iMin As Integer

            iHour = CInt(Math.Truncate(Value))
            dMin = Value - iHour
            iMin = CInt(dMin * 60)

            pDateTo = pDateTo.Date.AddHours(iHour)
            pDateTo = pDateTo.AddMinutes(iMin)
        End Set
    End Property

    Public Property TimeFrom() As DateTime
        Get
            Dim iH As Integer = pDateFrom.Hour
            Dim iM As Integer = pDateFrom.Minute
            Dim [iS] As Integer = pDateFrom.Second
            ' Puts the time on the first day of year 1, so only the time of day carries over.
            ' Seconds are kept here, although the setters drop them.
            TimeFrom = New DateTime(1, 1, 1, iH, iM, [iS])
        End Get
        Set(ByVal Value As DateTime)
            Dim iHour As Integer
            Dim iMin As Integer

            iHour = Value.Hour
            iMin = Value.Minute

            ' Only the hour and minute of Value are used; its date and seconds are ignored.
            pDateFrom = pDateFrom.Date.AddHours(iHour)
            pDateFrom = pDateFrom.AddMinutes(iMin)
        End Set
    End Property

    Public Property TimeTo() As DateTime
        Get
            Dim iH As Integer = pDateTo.Hour
            Dim iM As Integer = pDateTo.Minute
            Dim [iS] As Integer = pDateTo.Second
            TimeTo = New DateTime(1, 1, 1, iH, iM, [iS])
        End Get
        Set(ByVal Value As DateTime)
            Dim iHour As Integer
            Dim iMin As Integer

            iHour = Value.Hour
            iMin = Value.Minute

            pDateTo = pDateTo.Date.AddHours(iHour)
            pDateTo = pDateTo.AddMinutes(iMin)
        End Set
    End Property

    Public ReadOnly Property SchStart() As DateTime
        Get
            SchStart = pDateFrom
        End Get
    End Property

    Public ReadOnly Property SchEnd() As DateTime
        Get
            Dim iHour, iMin As Integer
            Dim dtValue As New DateTime

            ' The end's own date is ignored. An end of 06:00 with a start of 22:00 therefore
            ' yields an SchEnd earlier than SchStart on the same day.
            dtValue = pDateFrom.Date
            iHour = pDateTo.Hour
            iMin = pDateTo.Minute

            dtValue = dtValue.AddHours(iHour)
            dtValue = dtValue.AddMinutes(iMin)

            Return dtValue
        End Get
    End Property

    Public Property DateFrom() As DateTime
        Get
            Return pDateFrom.Date
        End Get
        Set(ByVal Value As DateTime)
            ' Moves the start to the given day and keeps its time.
            pDateFrom = Value.Date.Add(pDateFrom.TimeOfDay)
        End Set
    End Property
    Private ReadOnly Property DateTo() As DateTime
        Get
            Return pDateTo.Date
        End Get
    End Property

    ''' <summary>
    ''' Both fields start at DateTime.MinValue in a default structure, so time setters called before
    ''' DateFrom land in year 1.
    ''' </summary>
    Private pDateFrom As DateTime
    Private pDateTo As DateTime

    Public Shared Function GetTimeString(ByVal Input As Single, ByVal UseSeparator As Boolean) As String
        Dim iHour As Integer
        Dim sHour As String
        Dim dMin As Single
        Dim sMin As String
        Dim sDelim As String = ""

        iHour = CInt(Math.Truncate(Input))
        sHour = iHour.ToString
        dMin = Input - iHour

        ' Minutes are rounded and padded to two digits. The hour is padded only when there is no
        ' separator, so 8.5 gives "8:30" with a separator and "0830" without.
        sMin = Math.Round((dMin) * 60, 0).ToString
        If sMin.Length = 1 Then
            sMin = "0" + sMin
        End If

        If sHour.Length = 1 And Not UseSeparator Then
            sHour = "0" + sHour
        End If

        If UseSeparator Then
            sDelim = ":"
        End If


        GetTimeString = sHour + sDelim + sMin
    End Function

    Public Shared Function GetTimeString(ByVal Input As Single) As String
        Return GetTimeString(Input, True)
    End Function

End Structure


Public Structure ViewOptions
    Public ShowFreeOnly As Boolean
    Public CurrentDepartment As Integer
    Public CurrentGroup As Integer


    Public Sub New(ByVal GroupID As Integer, ByVal DepID As Integer, ByVal FreeOnly As Boolean)
        CurrentGroup = GroupID
        CurrentDepartment = DepID
        ShowFreeOnly = FreeOnly
    End Sub

    ''' <summary>
    ''' Adds a condition for each choice that is set, treating -1 or less as unset, and joins them
    ''' with AND. It then applies the result to MyView and returns it. Group 3, department -1 and
    ''' free-only give "GRP_ID = 3 AND Free = 0"; nothing set gives an empty filter. A default
    ''' structure has both IDs at 0, so it filters on them.
    ''' </summary>
    Public Function CreateFilterString(ByVal MyView As DataView) As String
        Dim sFilter As String = String.Empty

        If CurrentGroup > -1 Then
            sFilter = "GRP_ID = " + CurrentGroup.ToString
        End If

        If CurrentDepartment > -1 Then
            If sFilter.Length > 0 Then sFilter = sFilter + " AND "
            sFilter = sFilter + "DEP_ID = " + CurrentDepartment.ToString
        End If

        If ShowFreeOnly Then
            If sFilter.Length > 0 Then sFilter = sFilter + " AND "
            sFilter = sFilter + "Free = 0"
        End If

        MyView.RowFilter = sFilter
        Return sFilter
    End Function

End Structure

Public Class Objects
    <Serializable()> Public Class EmployeeInfo
        Private empID As Integer
        Private phNr As String
        Private name As String
        Private sentResults As Boolean
        Private sentTime As Date
        Private iErrorType As Byte


        Public ReadOnly Property GetEmployeeID() As Integer
            Get
                Return empID
            End Get
        End Property

        Public ReadOnly Property GetName() As String
            Get
                Return name
            End Get
        End Property

        Public ReadOnly Property GetPhoneNumber() As String
            Get
                Return phNr
            End Get
        End Property

        Public Property IsSMSsent() As Boolean
            Get
                Return sentResults
            End Get
            Set(ByVal Value As Boolean)
                sentResults = Value
            End Set
        End Property

        Public Property SMSsentTime() As Date
            Get
                Return sentTime
            End Get
            Set(ByVal Value As Date)
                sentTime = Value
            End Set
        End Property

        Public Property SendingError() As Byte
            Get
                Return iErrorType
            End Get
            Set(ByVal value As Byte)
                iErrorType = value
            End Set
        End Property

        Public Sub New(ByVal employeeID As Integer, ByVal employeeName As String, ByVal phoneNumber As String)
            empID = employeeID
            name = employeeName
            phNr = phoneNumber
            sentResults = False
            ' CDate(Nothing) gives DateTime.MinValue, which stands as the send time until one is
            ' set.
            sentTime = CDate(Nothing)
            iErrorType = 0
        End Sub

    End Class
End Class
