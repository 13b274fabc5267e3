' Runs synchronization sessions between a local database and web clock terminals reached through
' remoting over HTTP: one session pushes selected tables to each terminal, the other pulls
' clockings from each terminal into the local database and then asks the host to mark them as
' synchronized. Each public entry point follows the same steps: open a log session, clear the stop
' flag, run a worker, unregister the remoting channels, and close the log. The worker registers a
' channel, then gets and tests a proxy and reports every step through events: progress ticks,
' status text, per-table and per-clock grid rows, and SessionFailed. Errors travel between steps
' as a code, message and location passed by reference. Code 0 means no error, 1 an exception and 2
' a detected error, and the handlers pick log entries and grid templates from that code. Another
' thread can set TerminateThread to 1, and the workers check it between steps.
#Region "Option/Import Statements"
Option Explicit On
Option Strict Off
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports System.Data.SqlClient
Imports JALLEVIO.CRegWeb.Remoting.Common
#End Region

''' <summary>
''' Dispose unregisters the remoting channels once, so a host that drops an instance still releases
''' channels that a session left registered.
''' </summary>
Public Class clsSyncClient : Implements IDisposable


#Region "Declarations"
    ''' <summary>
    ''' Pairs a schedule table with the breaks table that belongs to it.
    ''' </summary>
    Private Class ScheduleData
        Public Schedule As Data.DataTable
        Public Breaks As Data.DataTable
    End Class

   
    ''' <summary>
    ''' Number of weeks, counted from the Monday of the current week, that messages, schedules and
    ''' planned breaks cover. The constructor sets it, and RunTerminalUpdate_SysX replaces it with
    ''' the session's WeekCount. GetRequestTables uses whatever value is current at that moment.
    ''' </summary>
    Private m_ScheduleWeekRange As Int32
    ''' <summary>
    ''' Every log helper in this class writes to this name, so LogProgress_Start must run at the
    ''' start of a session before any other log call.
    ''' </summary>
    Private m_LogFileName As String

    ''' <summary>
    ''' A value of 1 asks a running session to stop. The workers check it between steps and never
    ''' interrupt a step. Each entry point resets it to 0, so a stop request left over from an
    ''' earlier session does not cancel a new one.
    ''' </summary>
    Private m_TerminateThread As Int32
    Public Property TerminateThread() As Int32
        Get
            Return m_TerminateThread
        End Get
        Set(ByVal Value As Int32)
            ' The write is atomic and visible to the worker thread that polls the getter. The
            ' getter reads the field directly.
            Threading.Interlocked.Exchange(m_TerminateThread, Value)
        End Set
    End Property

#End Region

#Region "Const"

    ''' <summary>
    ''' Milliseconds to sleep after a progress tick, so the UI can show each step. A clockings
    ''' request for 10 clocks spends at least 10 × 500 ms = 5 s sleeping, and more when clocks
    ''' return data.
    ''' </summary>
    Private Const PROGRESS_DELAY As Integer = 500
    ''' <summary>
    ''' Two weeks give a 14-day range: the Monday of the current week through the Sunday of the next
    ''' week.
    ''' </summary>
    Private Const DEFAULT_SCHWEEKRANGE As Integer = 2 'Default schedules week count
    Private Const CONNECTION_TIMEOUT As Int32 = 60 'Remoting channel connection timeout in seconds
    Private Const INITIAL_PORT As Int32 = 9080 'Initial port for searching
    Private Const PORTCHANGEATTEMPTS As Int32 = 10 'n.o. connections/port
#End Region

#Region "Events"

    ''' <summary>
    ''' Cleared at the start of each update run and set by the first proxy acquired, so the extra
    ''' connection tick in UpdateWebTerminal happens only once per run.
    ''' </summary>
    Private m_bRemoteConnected As Boolean

    ''' <summary>
    ''' Raised once for each table sent or clock processed, plus once on the first connection of an
    ''' update run. Subscribers count ticks to advance a progress bar.
    ''' </summary>
    Public Event ProgressTick()
    ''' <summary>
    ''' Carries an Int32 progress value boxed as Object.
    ''' </summary>
    Public Event ProgressValueChanged(ByVal Value As Object)
    Public Event ProgressStatusChanged(ByVal Action As String)
    Public Event RequestDialogShow(ByVal Message As String)
    ''' <summary>
    ''' Args is the four-element array built by CreateArgsForSendingStatusChange, so handlers must
    ''' read it by position.
    ''' </summary>
    Public Event GridSendTerminalStatusChanged(ByVal Args() As Object)
    ''' <summary>
    ''' Args is the three-element array built by CreateArgsForClockStatusChange. Element 2 is an
    ''' Integer count on success and a String text otherwise.
    ''' </summary>
    Public Event GridClockTerminalStatusChanged(ByVal Args() As Object)
    ''' <summary>
    ''' Raised when a session stops early, with a message taken from the resource files. A user
    ''' abort also raises it, through OnAbortAttemtpt.
    ''' </summary>
    Public Event SessionFailed(ByVal Reason As String)


#End Region


#Region "Class members"

    ''' <summary>
    ''' Option Strict Off lets the Int32 be tested as a Boolean. A value of 0 selects the two-week
    ''' default, and any other value is kept, including a negative one. A negative range later falls
    ''' into the fallback branches of the date-range calculations, which add 13 days for messages
    ''' and 7 days for schedules.
    ''' </summary>
    Public Sub New(ByVal ScheduleWeekRange As Int32)
        If ScheduleWeekRange Then
            m_ScheduleWeekRange = ScheduleWeekRange
        Else
            m_ScheduleWeekRange = DEFAULT_SCHWEEKRANGE
        End If
    End Sub

    ''' <summary>
    ''' Uses the two-week default.
    ''' </summary>
    Public Sub New()
        m_ScheduleWeekRange = DEFAULT_SCHWEEKRANGE
    End Sub

#Region "Trigger event params"

    ''' <summary>
    ''' Positions are fixed: 0 is the terminal name, 1 the table enum, 2 the UpdateResult and 3 the
    ''' comment text. GridSendTerminalStatusChanged handlers depend on this order.
    ''' </summary>
    Private Function CreateArgsForSendingStatusChange(ByVal TerminalName As String, _
                                                    ByVal TableName As CustomDataTypes.TableNames, _
                                                    ByVal Status As UpdateResult, _
                                                    ByVal Comment As String) As Object()
        Dim retVal(3) As Object
        retVal(0) = TerminalName
        retVal(1) = TableName
        retVal(2) = Status
        retVal(3) = Comment
        Return retVal
    End Function

    ''' <summary>
    ''' Enforces the type contract of the clock grid event. A Success status needs an exact Integer
    ''' count, and any other status needs a String. The check compares exact types, so a Long or
    ''' Short count throws ArgumentException. A Nothing comment throws NullReferenceException at
    ''' GetType.
    ''' </summary>
    Private Function CreateArgsForClockStatusChange(ByVal TerminalName As String, _
                                                ByVal Status As ClockRequestResult, _
                                                ByVal Comment As Object) As Object()
        'Exception: when status is <success> comment is int (number of acquired dt)
        If Status = ClockRequestResult.Success Then
            If Not Comment.GetType.Equals(GetType(Integer)) Then
                Throw New ArgumentException("For status <success> comment means clocking count and should be of <integer> type")
            End If
        Else
            If Not Comment.GetType.Equals(GetType(String)) Then
                Throw New ArgumentException("For terminal status other than <success> comment must be of <string> type")
            End If
        End If

        ' Positions: 0 is the terminal name, 1 the ClockRequestResult and 2 the count or text
        ' checked above.
        Dim retVal(2) As Object
        retVal(0) = TerminalName
        retVal(1) = Status
        retVal(2) = Comment
        Return retVal
    End Function

#End Region


    ''' <summary>
    ''' Entry point for update data to SysX terminal.
    ''' </summary>
    ''' <param name="UpdateArgs"></param>
    ''' <remarks></remarks>
    Public Sub RunTerminalUpdateSysX(ByVal UpdateArgs As clsRemoteUpdateParams)
        ' The log session must open first because it creates the log name. After the worker
        ' returns, whether it finished, failed or stopped on a user abort, the channels are
        ' unregistered and the session is closed in the log.
        LogProgress_Start()
        ' Under Option Strict Off, False is stored as 0, which clears any stop request.
        Me.m_TerminateThread = False
        RunTerminalUpdate_SysX(UpdateArgs)
        JALLEVIO.Common.Max.Remoting.UnregisterChannels()
        LogProgress_End()
    End Sub

    ''' <summary>
    ''' Entry point for requesting clockings from SysX terminal.
    ''' </summary>
    ''' <param name="RequestArgs">Clocking params</param>
    ''' <remarks></remarks>
    Public Sub RequestClockingsSysX(ByVal RequestArgs As clsRemoteClockingParams)
        ' Follows the same order as RunTerminalUpdateSysX, but the worker pulls clockings instead
        ' of pushing tables.
        LogProgress_Start()
        Me.m_TerminateThread = False
        StartGetClockingsSysx(RequestArgs)
        JALLEVIO.Common.Max.Remoting.UnregisterChannels()
        LogProgress_End()
    End Sub

    ''' <summary>
    ''' For each web clock the worker gets and tests a proxy, fetches the clock's unsynchronized
    ''' clockings, saves them locally, and then asks the host to mark them as synchronized. A
    ''' failure on one clock gives that clock a Failed row and moves on to the next clock. Only a
    ''' failed channel setup or a stop request ends the session. Every path for a clock reaches the
    ''' SendEvent label, which raises one tick, sleeps and checks the stop flag.
    ''' </summary>
    Private Sub StartGetClockingsSysx(ByVal RequestArgs As clsRemoteClockingParams)
        Dim iErrorCode As Int32
        Dim sErrorMessage As String = String.Empty
        Dim sErrorLocation As String = String.Empty

        ' Without a registered channel no clock can be reached, so the session ends before any
        ' clock is touched. Code 1 is logged as an exception and code 2 as an error.
        If Me.InitChannels(iErrorCode, sErrorMessage, sErrorLocation) = False Then
            Select Case iErrorCode
                Case 1
                    LogClientException(sErrorMessage, sErrorLocation)
                Case 2
                    LogClientError(sErrorMessage, sErrorLocation)
            End Select
            RaiseEvent SessionFailed(My.Resources.Grid_reports.txtGlobalErrorNetwork)
        Else
            Dim WebClock As CustomDataTypes.TerminalWeb
            ' Each clock is handled independently, and one error triple is reused across the steps
            ' for all clocks. Each helper resets the triple before it runs.
            For Each WebClock In RequestArgs.WebClocks
                If Me.TerminateThread = 1 Then
                    OnAbortAttemtpt()
                    Exit For
                End If
                Try
                    Dim iClockingCount As Int32 = 0
                    ' A new proxy is obtained and tested for every clock, even though all clocks
                    ' share RequestArgs.RemoteURI. The host calls tell clocks apart by the license
                    ' passed with each request.
                    Dim remHost As iCRegWebDBRemoteObject = Me.GetRemoteHost( _
                                                            RequestArgs.RemoteURI, iErrorCode, sErrorMessage, sErrorLocation)
                    If Me.TerminateThread = 1 Then Exit For
                    ' GetRemoteHost raises no grid status itself, so the client-side handler here
                    ' logs the error and posts the Failed row.
                    If remHost Is Nothing Then
                        Me.HandleClockRequestError(WebClock.Name, iErrorCode, sErrorMessage, sErrorLocation, True)
                        GoTo SendEvent
                    Else
                        If Me.TerminateThread = 1 Then
                            OnAbortAttemtpt()
                            Exit For
                        End If
                        ' Client number 1 selects the clock type handled by this worker.
                        ' GetClockingsRemotely has already posted a Failed row whenever it sets an
                        ' error code, so a Nothing result here only needs the jump to SendEvent.
                        Dim dtClockings As Data.DataTable = _
                            Me.GetClockingsRemotely(WebClock.Name, _
                                                    remHost, _
                                                    WebClock.sLicense, _
                                                    1, iErrorCode, sErrorMessage, sErrorLocation)
                        If Me.TerminateThread = 1 Then
                            OnAbortAttemtpt()
                            Exit For
                        End If
                        If dtClockings Is Nothing Then
                            GoTo SendEvent
                        Else
                            ' When a clock has no clockings, it is reported as Success with a
                            ' count of 0, and neither the database nor the host is touched.
                            If dtClockings.Rows.Count = 0 Then
                                Me.ChangeWebTerminalClockingsStatus(WebClock.Name, _
                                                                    ClockRequestResult.Success, _
                                                                    iClockingCount)
                                GoTo SendEvent
                            Else
                                ' A clock that returned data gets this extra tick and pause before
                                ' saving, so it produces two ticks in total, this one and the one
                                ' at SendEvent.
                                RaiseEvent ProgressTick()
                                Threading.Thread.Sleep(PROGRESS_DELAY)
                                RaiseEvent ProgressStatusChanged(My.Resources.Messages.txtClockingsSaving)

                                ' The clockings are stored locally before the host is asked to
                                ' mark them, so the host is only asked about rows that were saved.
                                ' InsertNewClockings posts no grid status, so the handler here
                                ' reports its failure.
                                If InsertNewClockings(RequestArgs.ConnectionString, _
                                                        1, _
                                                        dtClockings, iErrorCode, sErrorMessage, sErrorLocation) = False Then

                                    HandleClockRequestError(WebClock.Name, _
                                                            iErrorCode, sErrorMessage, sErrorLocation, True)
                                    GoTo SendEvent
                                Else
                                    If Me.TerminateThread = 1 Then
                                        OnAbortAttemtpt()
                                        Exit For
                                    End If
                                    ' Uses the same proxy and license that fetched the rows. On an
                                    ' error code the method has already posted the Failed row.
                                    If Me.SetClockingsAsSyncronized(WebClock.Name, _
                                                                    dtClockings, _
                                                                    remHost, _
                                                                    WebClock.sLicense, _
                                                                    iErrorCode, sErrorMessage, sErrorLocation) = False Then
                                        GoTo SendEvent
                                    Else
                                        If Me.TerminateThread = 1 Then
                                            OnAbortAttemtpt()
                                            Exit For
                                        End If
                                        ' The count reported is the number of fetched rows. For
                                        ' example, 12 rows give Success with 12, passed as an
                                        ' Int32 so that it meets the type rule of
                                        ' CreateArgsForClockStatusChange.
                                        iClockingCount = dtClockings.Rows.Count
                                        Me.ChangeWebTerminalClockingsStatus(WebClock.Name, _
                                                                            ClockRequestResult.Success, _
                                                                            iClockingCount)
                                    End If 'MarkAsSynchronized success
                                End If 'InsertNewClockings success
                            End If
                        End If 'GetClockingsRemotely success
                    End If 'GetRemoteHost success

                Catch tae As Threading.ThreadAbortException
                    ' A thread abort during any step for a clock is reported through SessionFailed
                    ' and the log, and no further clocks are processed.
                    OnAbortAttemtpt()
                    Exit For
                Catch ex As Exception
                    ' Any other exception is logged with its stack trace. The grid shows only the
                    ' generic client text, and control falls through to SendEvent and the next
                    ' clock.
                    LogClientException(ex.Message, ex.StackTrace)
                    Dim sStatusMessage As String = String.Format(My.Resources.Grid_reports.txtClientExceptionTemplate, _
                                                        My.Resources.Grid_reports.txtInnerException)
                    Me.ChangeWebTerminalClockingsStatus(WebClock.Name, _
                                                        ClockRequestResult.Failed, _
                                                        sStatusMessage)
                End Try
' Every GoTo ends here, and so does normal completion, so each clock produces exactly one tick,
' one pause and one stop check at this point.
SendEvent:
                RaiseEvent ProgressTick() 'Shorty Cuts event - little bit weird in that place

                Threading.Thread.Sleep(PROGRESS_DELAY)
                If Me.TerminateThread = 1 Then
                    OnAbortAttemtpt()
                    Exit For
                End If
            Next
        End If
    End Sub 'StartGetClockingsSysx


    ''' <summary>
    ''' Raises the abort message to the UI and writes a ThreadAbort entry into the current session
    ''' log, so the log session must already be open.
    ''' </summary>
    Private Sub OnAbortAttemtpt()
        RaiseEvent SessionFailed(My.Resources.Grid_reports.txtAbortedByUser)
        LogProgress_ThreadAbort()
    End Sub

    ''' <summary>
    ''' The error code selects the log kind and the template, and IsClient chooses between the
    ''' client family and the host family. Any other code writes no log entry and leaves the
    ''' template empty, so String.Format returns an empty text, but the Failed row is still posted.
    ''' </summary>
    Private Sub HandleClockRequestError(ByVal sTerminalName As String, _
                                        ByVal iErrorCode As Int32, _
                                        ByVal sErrorMessage As String, _
                                        ByVal sErrorLocation As String, _
                                        ByVal IsClient As Boolean)
        Dim sTemplate As String = String.Empty
        Select Case iErrorCode
            Case 1
                If IsClient Then
                    Me.LogClientException(sErrorMessage, sErrorLocation)
                    sTemplate = My.Resources.Grid_reports.txtClientExceptionTemplate
                Else
                    Me.LogHostException(sErrorMessage, sErrorLocation)
                    sTemplate = My.Resources.Grid_reports.txtHostExceptionTemplate
                End If
            Case 2
                If IsClient Then
                    Me.LogClientError(sErrorMessage, sErrorLocation)
                    sTemplate = My.Resources.Grid_reports.txtClientErrorTemplate
                Else
                    Me.LogHostError(sErrorMessage, sErrorLocation)
                    sTemplate = My.Resources.Grid_reports.txtHostErrorTemplate
                End If
            Case Else
        End Select

        Dim sStatusMessage As String = String.Format(sTemplate, sErrorMessage)
        Me.ChangeWebTerminalClockingsStatus(sTerminalName, _
                                            ClockRequestResult.Failed, sStatusMessage)
    End Sub

    ''' <summary>
    ''' Logs the full exception message and stack trace but sends the UI only the generic
    ''' inner-exception text inside the client template. Callers exit the session right after this,
    ''' because SessionFailed means the run has ended.
    ''' </summary>
    Private Sub HandleClientExceptionGlobal(ByVal ex As Exception)
        Me.LogClientException(ex.Message, ex.StackTrace)

        Dim sErrorMessage As String = String.Format(My.Resources.Grid_reports.txtClientExceptionTemplate, _
                                                    My.Resources.Grid_reports.txtInnerException)
        RaiseEvent SessionFailed(sErrorMessage)
    End Sub
#Region "New remoting"

    ''' <summary>
    ''' Works in two stages. Activator.GetObject only builds a proxy and makes no network call, so
    ''' TestRemoteConnection is the first real round trip to the host. Any failure returns Nothing
    ''' with the triple filled: code 1 with the exception message and stack trace, or code 2 when
    ''' the test sum is wrong. A thread abort is rethrown so the caller's abort handler can stop the
    ''' session.
    ''' </summary>
    Private Function GetRemoteHost(ByVal RemoteURI As String, _
                                   ByRef iErrorCode As Int32, _
                                   ByRef sErrorMessage As String, _
                                   ByRef sErrorLocation As String) As iCRegWebDBRemoteObject
        ' Callers reuse one triple across several steps, so it is cleared here so that a success
        ' leaves code 0 rather than an older value.
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        Dim bTestResult As Boolean

        Dim remHost As iCRegWebDBRemoteObject
        Try
            remHost = Activator.GetObject(GetType(iCRegWebDBRemoteObject), RemoteURI)
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return Nothing
        End Try

        Try
            bTestResult = Me.TestRemoteConnection(remHost)
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return Nothing
        End Try
        If bTestResult = False Then
            ' The location recorded is the name of the calling method, as returned by the
            ' reflection helper.
            iErrorCode = 2
            sErrorMessage = My.Resources.Messages.txtRemoteConnectFailed
            sErrorLocation = JALLEVIO.Common.Max.Reflection.GetCallingMethodName
            Return Nothing
        Else
            Return remHost
        End If
    End Function 'GetRemoteHost

    ''' <summary>
    ''' The host fills the by-reference triple across the remoting call. Code 2 is logged as a host
    ''' error and code 1 as a host exception, and both return Nothing. Any other code returns the
    ''' table as received. A client-side exception becomes code 1 through ExceptionReportFill.
    ''' </summary>
    Private Function GetClockingsRemotely(ByVal sTerminalName As String, _
                                          ByVal RemoteHost As iCRegWebDBRemoteObject, _
                                          ByVal sLicNum As String, _
                                          ByVal iClient As Int32, _
                                          ByRef iErrorCode As Int32, _
                                          ByRef sErrorMessage As String, _
                                          ByRef sErrorLocation As String) As Data.DataTable
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)

        Dim dt As Data.DataTable
        Dim sErrMsgTemplate As String = String.Empty
        Try
            dt = RemoteHost.GetClockings(sLicNum, iClient, iErrorCode, sErrorMessage, sErrorLocation)
            Select Case iErrorCode
                Case 2
                    Me.LogHostError(sErrorMessage, sErrorLocation)
                    sErrMsgTemplate = My.Resources.Grid_reports.txtHostErrorTemplate
                    Return Nothing
                Case 1
                    Me.LogHostException(sErrorMessage, sErrorLocation)
                    sErrMsgTemplate = My.Resources.Grid_reports.txtHostExceptionTemplate
                    Return Nothing
                Case Else
                    Return dt
            End Select
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Me.LogClientException(sErrorMessage, sErrorLocation)
            sErrMsgTemplate = My.Resources.Grid_reports.txtClientExceptionTemplate
            Return Nothing
        Finally
            ' Finally runs after each Return above, so every path that leaves code 1 or 2 posts
            ' the Failed row here with the template chosen on that path.
            If iErrorCode > 0 Then
                Dim sStatusMessage As String = String.Format(sErrMsgTemplate, sErrorMessage)
                Me.ChangeWebTerminalClockingsStatus(sTerminalName, _
                                                    ClockRequestResult.Failed, sStatusMessage)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the save completes and also for any client number other than 1, where
    ''' nothing is saved. An exception becomes code 1 and returns False, and a thread abort is
    ''' rethrown to the worker's abort handler.
    ''' </summary>
    Private Function InsertNewClockings(ByVal sConnStr As String, _
                                        ByVal iClient As Int32, _
                                        ByVal dtClockings As Data.DataTable, _
                                        ByRef iErrorCode As Int32, _
                                        ByRef sErrorMessage As String, _
                                        ByRef sErrorLocation As String) As Boolean
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        Try
            Select Case iClient
                Case 0 'SysX
                    '---Not used any more, never supported---------------------------------------------------------
                Case 1 'SysX .NET
                    Dim isProxyClocking As Boolean = True
                    Dim ti As New JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface(sConnStr)
                    ti.SaveClockings(dtClockings, isProxyClocking) 'Comments: second parameter used to call Terminal Service and not Remoting.
            End Select
            Return True
        Catch tae As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return False
        End Try
    End Function


#End Region

#Region "Logging functions"

#Region "Progress"
    ''' <summary>
    ''' Creates a new log name for each session and writes the SessionStarted entry to it. Every
    ''' later log helper depends on this name.
    ''' </summary>
    Private Sub LogProgress_Start()
        m_LogFileName = JALLEVIO.CRegWeb.Remoting.SyncLogging.CreateLogName
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry(JALLEVIO.CRegWeb.Remoting.LogEntryType.SessionStarted, m_LogFileName)
    End Sub

    Private Sub LogProgress_ThreadAbort()
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_Progress(m_LogFileName, My.Resources.Log_Progress.ThreadAbort)
    End Sub

    ''' <summary>
    ''' Closes the log session under the same name that LogProgress_Start created.
    ''' </summary>
    Private Sub LogProgress_End()
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry(JALLEVIO.CRegWeb.Remoting.LogEntryType.SessionFinished, m_LogFileName)
    End Sub

    Private Sub LogProgress_SendInitStart()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.InitializeDataStart)
    End Sub

    Private Sub LogProgress_SendInitSuccess()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.InitializeDataSuccess)
    End Sub

    Private Sub LogProgress_SendInitChannelStart()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.InitializeRemoteChannelStart)
    End Sub

    Private Sub LogProgress_SendInitChannelSuccess()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.InitializeRemoteChannelSuccess)
    End Sub

    Private Sub LogProgress_ProxyAquireStart()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.RemoteProxyAcquire)
    End Sub

    Private Sub LogProgress_ProxyAquireSuccess()
        Me.AddSimpleProgressLog(My.Resources.Log_Progress.RemoteProxyAcquireSuccess)
    End Sub

    ''' <summary>
    ''' Format arguments in order: {0} the terminal ID as text, {1} the terminal name, {2} the
    ''' department list, or "N/A" when it is empty, and {3} the table list from TableArrayToString.
    ''' </summary>
    Private Sub LogProgress_FillTerminalTables(ByVal WebClock As CustomDataTypes.TerminalWeb, _
                                               ByVal TableArray() As CustomDataTypes.TableNames)
        Dim sTableList As String = TableArrayToString(TableArray)
        Dim sDepList As String
        If WebClock.sDeps.Length > 0 Then
            sDepList = WebClock.sDeps
        Else
            sDepList = "N/A"
        End If
        Dim sLogMessage As String = String.Format(My.Resources.Log_Progress.InitializeTerminalTablesStart,
                                                   CStr(WebClock.TerminalID), WebClock.Name, sDepList, sTableList)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_Progress(m_LogFileName, sLogMessage)
    End Sub

    ''' <summary>
    ''' Uses the same four arguments as LogProgress_FillTerminalTables, with the success resource
    ''' text.
    ''' </summary>
    Private Sub LogProgress_FillTerminalTablesFinish(ByVal WebClock As CustomDataTypes.TerminalWeb, _
                                                     ByVal TableArray() As CustomDataTypes.TableNames)
        Dim sTableList As String = TableArrayToString(TableArray)
        Dim sDepList As String
        If WebClock.sDeps.Length > 0 Then
            sDepList = WebClock.sDeps
        Else
            sDepList = "N/A"
        End If
        Dim sLogMessage As String = String.Format(My.Resources.Log_Progress.InitializeTermianlTableSuccess,
                                                   CStr(WebClock.TerminalID), WebClock.Name, sDepList, sTableList)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_Progress(m_LogFileName, sLogMessage)
    End Sub

    ''' <summary>
    ''' Joins enum names with commas; for example, Employees and Schedules become
    ''' "Employees,Schedules". An empty array gives "N/A".
    ''' </summary>
    Private Function TableArrayToString(ByVal TableArray() As CustomDataTypes.TableNames) As String
        Dim retVal As String = String.Empty
        If TableArray.Length = 0 Then
            retVal = "N/A"
        Else
            Dim tName As CustomDataTypes.TableNames
            For Each tName In TableArray
                ' The length is tested as a Boolean under Option Strict Off, so a comma goes
                ' before every name except the first.
                If retVal.Length Then retVal &= ","
                retVal &= tName.ToString
            Next
        End If
        Return retVal
    End Function

#Region "Command logging"
    ''' <summary>
    ''' Shared writer for the log steps that have fixed text. It writes to the current session's log
    ''' name.
    ''' </summary>
    Private Sub AddSimpleProgressLog(ByVal sLogMessage As String)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_Progress(m_LogFileName, sLogMessage)
    End Sub
#End Region
#End Region

#Region "Errors/exceptions"

    ''' <summary>
    ''' The four helpers below differ only in entry kind: client or host origin, and exception (code
    ''' 1) or error (code 2). Callers choose one of them from the error code.
    ''' </summary>
    Private Sub LogClientException(ByVal sErrorMessage As String, ByVal sErrorLocation As String)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_ClientException(m_LogFileName, sErrorMessage, sErrorLocation)
    End Sub

    Private Sub LogClientError(ByVal sErrorMessage As String, ByVal sErrorLocation As String)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_ClientError(m_LogFileName, sErrorMessage, sErrorLocation)
    End Sub

    Private Sub LogHostException(ByVal sErrorMessage As String, ByVal sErrorLocation As String)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_HostException(m_LogFileName, sErrorMessage, sErrorLocation)
    End Sub

    Private Sub LogHostError(ByVal sErrorMessage As String, ByVal sErrorLocation As String)
        JALLEVIO.CRegWeb.Remoting.SyncLogging.AddLogEntry_HostError(m_LogFileName, sErrorMessage, sErrorLocation)
    End Sub
#End Region

#End Region

#Region "Callback implementation"

    Private Delegate Sub DelRunTermUpdate(ByVal dsRequest As Data.DataSet, ByVal LicNum As String)
    Private Delegate Sub DelOneIntParam(ByVal Value As Int32)


    ''' <summary>
    ''' Expects the request DataSet to hold the configuration in table 0 (read as client 0, a plain
    ''' connection string), the terminals in table 1 and the table definitions in table 2. The URI
    ''' column name is passed on so that RunUpdate can read each terminal's address.
    ''' </summary>
    Private Sub RunTerminalUpdateBRARALIX(ByVal dsRequest As Data.DataSet, ByVal LicNum As String)
        Dim sConnStr As String = Me.GetConnectionString(dsRequest, 0)
        sConnStr = Me.RemoveProvider(sConnStr)
        Dim Connection As New SqlConnection(sConnStr)

        Dim dtTerminals As Data.DataTable = dsRequest.Tables(1)
        Dim dtTables As Data.DataTable = dsRequest.Tables(2)

        Dim URIColName As String = "URI"
        RunUpdate(dtTerminals, dtTables, Connection, LicNum, URIColName)
        Dim sAction As String = My.Resources.Messages.txtComplete
        ' Final progress value: for example, 4 definition rows × 3 terminals + 1 = 13, the same
        ' value RunUpdate reaches after its last terminal: (2 + 1) × 4 + 1.
        Dim iMaxProgress As Int32 = dtTables.Rows.Count * dtTerminals.Rows.Count + 1
        RaiseEvent ProgressValueChanged(iMaxProgress)
        RaiseEvent ProgressStatusChanged(sAction)

    End Sub

    ''' <summary>
    ''' Reads the Id, URI and Name of each terminal row, builds that terminal's containers, and then
    ''' raises progress as (index + 1) × table rows + 1. For example, the second terminal with 4
    ''' tables gives 9.
    ''' </summary>
    Private Sub RunUpdate(ByVal dtTerminals As Data.DataTable, _
                          ByVal dtTables As Data.DataTable, _
                          ByVal Connection As SqlConnection, _
                          ByVal LicNum As String, _
                          ByVal URIColName As String)
        'Called from BRARALIX routine

        Const TERMID As String = "Id"
        Const TERMNAME As String = "Name"

        Dim Container() As clsUpdateContainer
        Dim RemoteURI As String
        Dim WebTerminalName As String
        Dim drTerm As Data.DataRow

        'Iterate through required web terminals
        For iTerminalIndex As Int32 = 0 To dtTerminals.Rows.Count - 1
            Dim action As String = My.Resources.Messages.txtPreparingData
            RaiseEvent ProgressStatusChanged(action)

            drTerm = dtTerminals.Rows(iTerminalIndex)
            Dim iWebTermID As Int32 = JALLEVIO.Common.Max.Data.DBResultToInt(drTerm.Item(TERMID))

            RemoteURI = JALLEVIO.Common.Max.Data.DBResultToString(drTerm.Item(URIColName))
            WebTerminalName = JALLEVIO.Common.Max.Data.DBResultToString(drTerm.Item(TERMNAME))

            Container = Me.CreateDataPackageList(dtTerminals, dtTables, iWebTermID, Connection, LicNum)

            Dim iMaxProgress As Int32 = (iTerminalIndex + 1) * dtTables.Rows.Count + 1
            RaiseEvent ProgressValueChanged(iMaxProgress)
        Next

    End Sub 'RunUpdate


    ''' <summary>
    ''' Order of work: open the data facade, set up channels, then for each web clock of the run
    ''' collect and convert its tables and send them. The session's week count replaces the
    ''' constructor value.
    ''' </summary>
    Private Sub RunTerminalUpdate_SysX(ByVal UpdateArg As clsRemoteUpdateParams)
        Dim iErrorCode As Int32 = 0
        Dim iProgressValue As Int32
        Dim sErrorMessage As String = String.Empty
        Dim sErrorLocation As String = String.Empty
        Dim Container() As clsUpdateContainer = Nothing

        'Text
        Dim sMessage As String = My.Resources.Messages.txtRemoteConnecting
        RaiseEvent ProgressStatusChanged(sMessage)
        Me.m_bRemoteConnected = False
        ' The session's week count replaces the constructor value here, and the message and
        ' schedule date ranges then read it.
        Me.m_ScheduleWeekRange = UpdateArg.WeekCount
        Me.LogProgress_SendInitStart()

        Dim di As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface
        Try
            ' The facade is built from the session's connection string and shared by all clocks.
            ' If building it fails, no channel has been registered yet, and the session ends with
            ' the init message.
            di = New JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface(UpdateArg.ConnectionString)
        Catch tae As Threading.ThreadAbortException
            ' A thread abort during construction is reported as a user abort.
            OnAbortAttemtpt()
            Exit Sub
        Catch ex As Exception
            Me.LogClientException(ex.Message, ex.StackTrace)
            RaiseEvent SessionFailed(My.Resources.Grid_reports.txtGlobalErrorInit)
            Exit Sub
        End Try
        Me.LogProgress_SendInitSuccess()
        Me.LogProgress_SendInitChannelStart()

        'Call Abort() if user wants to terminate thread
        If Me.TerminateThread = 1 Then
            OnAbortAttemtpt()
            Exit Sub
        End If

        'Initialize channels
        If Me.InitChannels(iErrorCode, sErrorMessage, sErrorLocation) = False Then
            'Exception occured
            Select Case iErrorCode
                ' A channel failure ends the whole update, because no terminal can be reached
                ' without a channel.
                Case 1
                    Me.LogClientException(sErrorMessage, sErrorLocation)
                Case 2
                    Me.LogClientError(sErrorMessage, sErrorLocation)
            End Select

            RaiseEvent SessionFailed(My.Resources.Grid_reports.txtGlobalErrorNetwork)
            Exit Sub
        End If
        Me.LogProgress_SendInitChannelSuccess()

        'Collect and transform all data for each web clock of the run, and send it
        For Each Terminal As CustomDataTypes.TerminalWeb In UpdateArg.WebClocks
            ' Each clock gets its own container list, built from the same table names but with its
            ' own terminal ID and departments. Unlike the clockings request, any exception while
            ' collecting or sending ends the whole session.
            Me.LogProgress_FillTerminalTables(Terminal, UpdateArg.Tables)
            Try
                ' Container is overwritten for each clock, and the previous clock's list is not
                ' reused.
                Container = Me.GetContainerList(Terminal, UpdateArg, di)
                Me.LogProgress_FillTerminalTablesFinish(Terminal, UpdateArg.Tables)
            Catch ta As Threading.ThreadAbortException
                OnAbortAttemtpt()
                Exit Sub
            Catch ex As Exception
                HandleClientExceptionGlobal(ex)

                Exit Sub
            End Try

            'Abort() if required.
            If Me.TerminateThread = 1 Then
                OnAbortAttemtpt()
                Exit Sub
            End If

            Try
                ' UpdateWebTerminal posts its own per-table status rows and returns. The triple it
                ' fills is not inspected here, and only exceptions end the session.
                Me.UpdateWebTerminal(Container, Terminal.Name, UpdateArg.RemoteURI, iErrorCode, sErrorMessage, sErrorLocation)
            Catch tae As Threading.ThreadAbortException
                OnAbortAttemtpt()
                Exit Sub
            Catch ex As Exception
                HandleClientExceptionGlobal(ex)
                Exit Sub
            End Try
        Next

        RaiseEvent ProgressValueChanged(iProgressValue)

    End Sub 'RunTerminalUpdate_SysX

    ''' <summary>
    ''' Formats the time bank bounds as year-month-day text for GetTablesByNames and parses the
    ''' clock's department string, where empty means all departments. The result is Nothing when no
    ''' table names were given, a stop was requested, or nothing was queued.
    ''' </summary>
    Private Function GetContainerList(ByVal WebClock As CustomDataTypes.TerminalWeb, _
                                      ByVal UpdateArgs As clsRemoteUpdateParams, _
                                      ByVal SysXTerminalManager As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface) As clsUpdateContainer()
        Dim htTerminalData As New Hashtable

        Dim sDateFormat As String = "yyyy-MM-dd"
        Dim sBankFromDate As String = UpdateArgs.TimeBankFrom.ToString(sDateFormat)
        Dim sBankToDate As String = UpdateArgs.TimeBankTo.ToString(sDateFormat)

        Dim DepList As List(Of Int32) = DepartmentsStringToiList(WebClock.sDeps)
        Dim qTables As Queue = GetTablesByNames(UpdateArgs.Tables, WebClock.TerminalID, DepList, SysXTerminalManager, sBankFromDate, sBankToDate)

        If qTables Is Nothing Then Return Nothing
        Dim Containers() As clsUpdateContainer = Me.TableQueueToContainerList(qTables, WebClock.sLicense)

        Return Containers
    End Function

    ''' <summary>
    ''' The tables that a SysX table request to the CMS names (019's header: tables, codedConStr,
    ''' timeBankFrom, timeBankTo), read from the request's database for one clock terminal and its
    ''' departments ("3,7"; empty = all), in the order GetTablesByNames queues them.
    ''' </summary>
    Public Function GetRequestTables(ByVal dsRequest As Data.DataSet, ByVal iTermID As Int32, ByVal sDeps As String) As Data.DataTable()
        Dim TableArray() As CustomDataTypes.TableNames = Nothing
        Dim ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface = Nothing
        Dim sTimeBankFrom As String = Nothing, sTimeBankTo As String = Nothing
        Dim iErrorCode As Int32, sErrorMessage As String = Nothing, sErrorLocation As String = Nothing
        ' The first request table supplies the connection string, the time bank bounds and the
        ' table list. Any failure becomes an InvalidOperationException that carries only the
        ' message.
        If Not InitUpdateVariables(TableArray, ti, sTimeBankFrom, sTimeBankTo, dsRequest, iErrorCode, sErrorMessage, sErrorLocation) Then
            Throw New InvalidOperationException(sErrorMessage)
        End If
        ' Uses the current m_ScheduleWeekRange, which this path does not replace as an update run
        ' does.
        Dim qTables As Queue = GetTablesByNames(TableArray, iTermID, DepartmentsStringToiList(sDeps), ti, sTimeBankFrom, sTimeBankTo)
        ' When no table is produced, an empty array is returned rather than Nothing.
        If qTables Is Nothing Then Return New Data.DataTable() {}
        ' Queue.ToArray keeps FIFO order and leaves the queue intact. Each table is converted to a
        ' plain DataTable with the same columns and rows.
        Return qTables.ToArray().Select(Function(t) SysXDataTypeToDataTable(CType(t, Data.DataTable))).ToArray()
    End Function

    ''' <summary>
    ''' Checks run in order, and the first failure returns False with the triple filled. Code 2
    ''' means no request tables, an empty connection string, or no recognized table names. Code 1
    ''' covers exceptions, for example a missing row 0, a missing column, or DBNull converted to
    ''' String under Option Strict Off.
    ''' </summary>
    Private Function InitUpdateVariables(ByRef TableArray() As CustomDataTypes.TableNames, _
                                         ByRef SysXDataManager As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                         ByRef sTimeBankFrom As String, _
                                         ByRef sTimeBankTo As String, _
                                         ByVal dsRequest As Data.DataSet, _
                                         ByRef iErrorCode As Int32, _
                                         ByRef sErrorMessage As String, _
                                         ByRef sErrorLocation As String) As Boolean
        ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        If dsRequest.Tables.Count = 0 Then
            iErrorCode = 2
            sErrorMessage = My.Resources.Exceptions.prevNoTables
            sErrorLocation = JALLEVIO.Common.Max.Reflection.GetCallingMethodName
            Return False
        End If

        Dim dtConfig As Data.DataTable = dsRequest.Tables(0)

        'Get connection string
        Dim sConnStr As String
        Try
            sConnStr = Me.GetEncryptedConnStrSysX(dtConfig)
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return False
        End Try

        ' A decoded string of zero length is rejected before the facade is built.
        If sConnStr.Length = 0 Then
            iErrorCode = 2
            sErrorMessage = My.Resources.Exceptions.prevConnStrEmpty
            sErrorLocation = JALLEVIO.Common.Max.Reflection.GetCallingMethodName
            Return False
        End If

        Try
            SysXDataManager = New JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface(sConnStr)
            Me.GetTimeBankStrings(dtConfig, sTimeBankFrom, sTimeBankTo)
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return False
        End Try

        Dim sTableList As String
        Try
            sTableList = Me.GetTableString(dtConfig)
            TableArray = Me.StringListToTableNames(sTableList)
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return False
        End Try
        ' StringListToTableNames returns Nothing both for an empty list and when no name is
        ' recognized, and both cases give code 2.
        If TableArray Is Nothing OrElse TableArray.Length = 0 Then
            iErrorCode = 2
            sErrorMessage = My.Resources.Exceptions.prevNoTablesToSend
            sErrorLocation = JALLEVIO.Common.Max.Reflection.GetCallingMethodName
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Code 1 always means an exception. Its message and stack trace become the message and
    ''' location that the log helpers write.
    ''' </summary>
    Private Sub ExceptionReportFill(ByRef iErrorCode As Int32, _
                                    ByRef sErrorMessage As String, _
                                    ByRef sErrorLocation As String, _
                                    ByVal ex As Exception)
        iErrorCode = 1
        sErrorMessage = ex.Message
        sErrorLocation = ex.StackTrace
    End Sub

    ''' <summary>
    ''' Each step calls this first, so a value left by an earlier step that shares the same
    ''' variables is never read as this step's result.
    ''' </summary>
    Private Sub ExceptionReportReset(ByRef iErrorCode As Int32, _
                                    ByRef sErrorMessage As String, _
                                    ByRef sErrorLocation As String)
        iErrorCode = 0
        sErrorMessage = String.Empty
        sErrorLocation = String.Empty
    End Sub

    Private Function CreateDataPackageList(ByVal dtTerminals As Data.DataTable, _
                                            ByVal dtTables As Data.DataTable, _
                                            ByVal WebTerminalID As Int32, _
                                            ByVal Connection As SqlConnection, _
                                            ByVal LicNum As String) As clsUpdateContainer()
        Dim strDepList As String = Me.GetDepIDList(dtTerminals, WebTerminalID)

        Throw New Exception("reminding that this requires webterminal type as member of this class")

    End Function

    ''' <summary>
    ''' Acquires and tests one proxy for the terminal, then sends each container in order. Empty
    ''' tables are marked Skipped without a host call. Each container produces one status row and
    ''' one tick, so progress advances by the number of tables whether sending succeeds, fails or is
    ''' skipped. A failed proxy marks every container at once. A stop request ends the loop, and a
    ''' thread abort is rethrown to RunTerminalUpdate_SysX.
    ''' </summary>
    Private Sub UpdateWebTerminal(ByVal ContainerList() As clsUpdateContainer, _
                                  ByVal TerminalName As String, _
                                  ByVal URI As String, _
                                  ByRef iErrorCode As Int32, _
                                  ByRef sErrorMessage As String, _
                                  ByRef sErrorLocation As String)
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)

        Dim bContinueUpdate As Boolean
        Dim result As UpdateResult
        Dim sStatusMessage As String = String.Empty
        Dim sErrorTemplate As String = String.Empty
        bContinueUpdate = True

        'Aquire remote proxy.
        Me.LogProgress_ProxyAquireStart()
        Dim remHost As iCRegWebDBRemoteObject = Me.GetRemoteHost(URI, iErrorCode, sErrorMessage, sErrorLocation)
        ' Only the first proxy of a run adds this tick and pause, and later terminals skip it.
        If Me.m_bRemoteConnected = False AndAlso remHost IsNot Nothing Then
            'Terminal is being updated first time. 
            RaiseEvent ProgressTick()
            Threading.Thread.Sleep(PROGRESS_DELAY)
            Me.m_bRemoteConnected = True
        End If
        ' When no proxy is available, every container gets status 3 with the proxy-failure text
        ' and one tick, so the progress count still matches. The error is logged with the client
        ' helper for its code, and nothing is sent.
        If iErrorCode > 0 Then
            sStatusMessage = String.Format(My.Resources.Grid_reports.txtClientExceptionTemplate, My.Resources.Grid_reports.txtFailGetProxy)
            Me.ChangeWebTerminalUpdateStatus(ContainerList, TerminalName, 3, sStatusMessage)
            Select Case iErrorCode
                Case 2
                    'ClientError
                    LogClientError(sErrorMessage, sErrorLocation)
                Case 1
                    'ClientException
                    LogClientException(sErrorMessage, sErrorLocation)
            End Select
            Exit Sub
        Else
            Me.LogProgress_ProxyAquireSuccess()
        End If

        If Me.TerminateThread = 1 Then
            OnAbortAttemtpt()
            Exit Sub
        End If 'TerminateThread

        'Send data, ContainerList array to host. Try statement handles
        'possible network losses and such
        Dim iIndex As Int32
        Dim dContainer As clsUpdateContainer
        Dim sTable As CustomDataTypes.TableNames
        Dim sCMSTable As String
        Dim sDisplayTableName As String
        ' Containers are sent independently, and the failure of one table does not stop the
        ' others.
        For iIndex = 0 To ContainerList.Length - 1
            If Me.TerminateThread = 1 Then
                OnAbortAttemtpt()
                Exit For
            End If
            dContainer = ContainerList(iIndex)
            ' DataType holds the sync number from 0 to 6. It is mapped back to the enum for the
            ' status event and the display text.
            sTable = SyncTableNameToCMSTableName(dContainer.DataType)
            sCMSTable = sTable.ToString()
            sDisplayTableName = CreateTableStatusString(TerminalName, sCMSTable)
            RaiseEvent ProgressStatusChanged(sDisplayTableName)

            ' The row count is tested as a Boolean under Option Strict Off, so a table with zero
            ' rows is marked Skipped and never reaches the host.
            Try
                'Don't send empty tables.
                If dContainer.TableToUpdate.Rows.Count Then
                    If TryToUpdateTerminal(remHost, dContainer, iErrorCode, sErrorMessage, sErrorLocation) Then
                        result = UpdateResult.Success
                        sStatusMessage = String.Empty
                    Else
                        result = UpdateResult.Failed
                        ' Code 1 is logged as a host exception and code 2 as a host error, and
                        ' each code selects the matching grid template.
                        Select Case iErrorCode
                            Case 1
                                sStatusMessage = String.Format(My.Resources.Grid_reports.txtHostExceptionTemplate, sErrorMessage)
                                Me.LogHostException(sErrorMessage, sErrorLocation)
                            Case 2
                                sStatusMessage = String.Format(My.Resources.Grid_reports.txtHostErrorTemplate, sErrorMessage)
                                Me.LogHostError(sErrorMessage, sErrorLocation)
                        End Select
                    End If
                Else
                    result = UpdateResult.Skipped
                    sStatusMessage = String.Empty
                End If
            Catch ta As Threading.ThreadAbortException
                ' Rethrown so that RunTerminalUpdate_SysX reports the abort and ends the session.
                Throw
            Catch ex As Exception
                ' Any other exception is logged, and this table is marked Failed with the generic
                ' client text. The loop then continues with the next table.
                Me.LogClientException(ex.Message, ex.StackTrace)
                result = UpdateResult.Failed
                sStatusMessage = String.Format(My.Resources.Grid_reports.txtClientExceptionTemplate, My.Resources.Grid_reports.txtInnerException)
            End Try
            ' Exactly one status row and one tick are raised for each container.
            Me.TriggerSendingStatusChangedEvent(TerminalName, sTable, result, sStatusMessage)
            RaiseEvent ProgressTick()
            Threading.Thread.Sleep(PROGRESS_DELAY)
        Next

    End Sub

    ''' <summary>
    ''' Success is judged only by the code the host leaves in the triple. The triple is reset first,
    ''' so a host that leaves it untouched counts as success.
    ''' </summary>
    Private Function TryToUpdateTerminal(ByVal RemoteHost As iCRegWebDBRemoteObject, _
                                         ByVal Container As clsUpdateContainer, _
                                         ByRef iErrorCode As Int32, _
                                         ByRef sErrorMessage As String, _
                                         ByRef sErrorLocation As String) As Boolean
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        Dim iTableID As Int32 = Container.DataType

        RemoteHost.UpdateTable(iTableID, Container.CompanyID, Container.TableToUpdate, iErrorCode, sErrorMessage, sErrorLocation)

        Dim bSuccess As Boolean = (iErrorCode = 0)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Packs the values in the fixed positional order that the send-status grid event expects.
    ''' </summary>
    Private Sub TriggerSendingStatusChangedEvent(ByVal TerminalName As String, _
                                                    ByVal TableName As CustomDataTypes.TableNames, _
                                                    ByVal Status As UpdateResult, _
                                                    ByVal Comment As String)
        Dim args() As Object = Me.CreateArgsForSendingStatusChange(TerminalName, TableName, Status, Comment)
        RaiseEvent GridSendTerminalStatusChanged(args)
    End Sub

    ''' <summary>
    ''' Marks every container with the same status and raises one tick each, with no pause between
    ''' them, so progress jumps by the full table count at once.
    ''' </summary>
    Private Sub ChangeWebTerminalUpdateStatus(ByVal ContainerList() As clsUpdateContainer, _
                                              ByVal TerminalName As String, _
                                              ByVal Status As UpdateResult, _
                                              ByVal Comment As String)
        Dim Index As Int32
        For Index = 0 To ContainerList.Length - 1
            Dim dContainer As clsUpdateContainer = ContainerList(Index)
            Dim iTableID As Int32 = dContainer.DataType
            Dim TableName As CustomDataTypes.TableNames = SyncTableNameToCMSTableName(iTableID)
            TriggerSendingStatusChangedEvent(TerminalName, TableName, Status, Comment)
            RaiseEvent ProgressTick()
        Next
    End Sub

    ''' <summary>
    ''' Comments must meet the type rule of CreateArgsForClockStatusChange, or ArgumentException is
    ''' thrown before the event is raised.
    ''' </summary>
    Private Sub ChangeWebTerminalClockingsStatus(ByVal sTerminalName As String, _
                                                 ByVal Status As ClockRequestResult, _
                                                 ByVal Comments As Object)
        Dim Args() As Object = CreateArgsForClockStatusChange(sTerminalName, Status, Comments)
        RaiseEvent GridClockTerminalStatusChanged(Args)
    End Sub

    ''' <summary>
    ''' Returns one container per query in the same order. An empty query array gives a zero-length
    ''' array, because Dim Containers(-1) creates no elements.
    ''' </summary>
    Private Function TableQueryArrayToContainerList(ByVal QueryArray() As CustomDataTypes.QueryToTable, _
                                                    ByVal Connection As SqlClient.SqlConnection, _
                                                    ByVal LicNum As String) As clsUpdateContainer()
        Dim Containers(QueryArray.Length - 1) As clsUpdateContainer
        Dim iIndex As Int32

        'Add one table
        For iIndex = 0 To QueryArray.Length - 1
            Dim container As clsUpdateContainer = Me.TableQueryToContainer(QueryArray(iIndex), Connection, LicNum)
            Containers(iIndex) = container
        Next

        Return Containers
    End Function

    ''' <summary>
    ''' Converts the enum to its sync number first, so a table that has no mapping throws
    ''' ArgumentException before any query runs.
    ''' </summary>
    Private Function TableQueryToContainer(ByVal Query As CustomDataTypes.QueryToTable, _
                                            ByRef Connection As SqlClient.SqlConnection, _
                                            ByVal LicNum As String) As clsUpdateContainer
        Dim dt As Data.DataTable
        Dim TableType As Int32 = CMSTableNameToSyncTableName(Query.TableName)
        Dim SqlString As String = Query.Query

        'PATCH...
        If (Query.TableName = CustomDataTypes.TableNames.TimeBanks) Then
            ' Time banks are filled through a DataAdapter and a DataSet conversion named after the
            ' caption. All other tables are refilled into a new DataTable by the SQL helper.
            dt = Me.FillTimeBank(SqlString, Connection, Query.TableCaption)
        Else
            'Fill one table
            dt = New Data.DataTable()
            JALLEVIO.Common.Max.Sql.RefillTable(SqlString, dt, Connection)
        End If

        Dim container As New clsUpdateContainer(TableType, dt, LicNum)
        Return container
    End Function

    ''' <summary>
    ''' Empties the queue. VB evaluates the For bound once, so the loop runs the original count
    ''' while Dequeue shrinks the queue; for example, 4 queued tables give indexes 0 to 3. Each
    ''' table is copied before conversion, so the queued table stays unchanged.
    ''' </summary>
    Private Function TableQueueToContainerList(ByVal qTables As Queue, _
                                               ByVal LicNum As String) As clsUpdateContainer()
        Dim Containers(qTables.Count - 1) As clsUpdateContainer
        Dim iIndex As Int32
        For iIndex = 0 To qTables.Count - 1
            Dim dtCurr As Data.DataTable = CType(qTables.Dequeue, Data.DataTable).Copy

            'Fill one table
            Dim dtConv As Data.DataTable = Me.SysXDataTypeToDataTable(dtCurr)
            Dim sTableName As String = dtConv.TableName
            ' The name round-trips because the Include methods set TableName to the enum's
            ' ToString. Any other name throws from Enum.Parse, and an enum with no sync number
            ' throws from CMSTableNameToSyncTableName.
            Dim TableName As CustomDataTypes.TableNames = CType([Enum].Parse(GetType(CustomDataTypes.TableNames), _
                                                sTableName), CustomDataTypes.TableNames)
            Dim TableType As Int32 = CMSTableNameToSyncTableName(TableName)
            Containers(iIndex) = New clsUpdateContainer(TableType, dtConv, LicNum)
        Next

        Return Containers
    End Function

    ''' <summary>
    ''' Rebuilds the table as a plain DataTable with the same name and the same column names and
    ''' types. Constraints, keys and typed-table members are not carried over.
    ''' </summary>
    Private Function SysXDataTypeToDataTable(ByVal dtInput As Data.DataTable) As Data.DataTable
        Dim dtConverted As New Data.DataTable()
        dtConverted.TableName = dtInput.TableName

        'Copy structure
        Dim dcInCol As Data.DataColumn
        For Each dcInCol In dtInput.Columns
            dtConverted.Columns.Add(dcInCol.ColumnName, dcInCol.DataType)
        Next

        'Copy data
        Dim dr As Data.DataRow
        For Each dr In dtInput.Rows
            ' ImportRow copies the current and original values and the RowState of each row.
            dtConverted.ImportRow(dr)
        Next
        Return dtConverted
    End Function

    Private Sub SetProgressValue(ByVal iValue As Int32)
        RaiseEvent ProgressValueChanged(iValue)

    End Sub
#Region "Strings and names"

    Private Function GetTableStringForEvent(ByVal TableType As Int32) As String
        Dim TableName As CustomDataTypes.TableNames
        Dim retVal As String
        TableName = SyncTableNameToCMSTableName(TableType)
        retVal = TableName.ToString
        Return retVal
    End Function

    ''' <summary>
    ''' The table name is format argument {0} and the terminal name is {1}.
    ''' </summary>
    Private Function CreateTableStatusString(ByVal TerminalName As String, _
                                             ByVal TableName As String) As String
        Dim sMessage As String = String.Format(My.Resources.Messages.txtSendingStatus, TableName, TerminalName)
        Return sMessage
    End Function

    'This convert is helper: external calls receive value in
    'range 0<=X<=6
    'Can be used for SysX call
    Private Function CMSTableNameToSyncTableName(ByVal TableName As CustomDataTypes.TableNames) As Integer
        ' The exact inverse of SyncTableNameToCMSTableName over these seven names, so a table
        ' added here must also be added there. For example, Schedules maps to 3 and back again.
        Select Case TableName
            Case CustomDataTypes.TableNames.Schedules
                Return 3
            Case CustomDataTypes.TableNames.Departments
                Return 0
            Case CustomDataTypes.TableNames.Employees
                Return 1
            Case CustomDataTypes.TableNames.Messages
                Return 2
            Case CustomDataTypes.TableNames.PlannedBreaks
                Return 4
            Case CustomDataTypes.TableNames.TimeBanks
                Return 5
            Case CustomDataTypes.TableNames.ContactDetails
                Return 6
            Case Else
                Throw New ArgumentException
        End Select
    End Function

    ''' <summary>
    ''' Any number outside 0 to 6 throws ArgumentException, and so does any enum name not listed in
    ''' the inverse mapping.
    ''' </summary>
    Private Function SyncTableNameToCMSTableName(ByVal TableType As Int32) As CustomDataTypes.TableNames
        Select Case TableType
            Case 3
                Return CustomDataTypes.TableNames.Schedules
            Case 0
                Return CustomDataTypes.TableNames.Departments
            Case 1
                Return CustomDataTypes.TableNames.Employees
            Case 2
                Return CustomDataTypes.TableNames.Messages
            Case 4
                Return CustomDataTypes.TableNames.PlannedBreaks
            Case 5
                Return CustomDataTypes.TableNames.TimeBanks
            Case 6
                Return CustomDataTypes.TableNames.ContactDetails
            Case Else
                Throw New ArgumentException
        End Select
    End Function

#End Region

#Region "Remoting"

    ''' <summary>
    ''' Asks the host to add 2 and 3 and accepts only 5. Any other result returns False, and network
    ''' or remoting exceptions propagate to GetRemoteHost, which turns them into code 1.
    ''' </summary>
    Private Function TestRemoteConnection(ByVal RemHost As iCRegWebDBRemoteObject) As Boolean
        Dim iExpectedResult As Int32
        Dim iTestNum1 As Int32 = 2
        Dim iTestNum2 As Int32 = 3

        iExpectedResult = iTestNum1 + iTestNum2

        Dim iResult As Int32 = RemHost.Sum(iTestNum1, iTestNum2)
        Dim bResult As Boolean = (iResult = iExpectedResult)

        Return bResult
    End Function

    Private Function GetRemObj(ByVal URI As String) As Object
        Return Activator.GetObject(GetType(iCRegWebDBRemoteObject), URI)
    End Function

    ''' <summary>
    ''' Registers an HTTP channel starting at INITIAL_PORT with the connection timeout, and the
    ''' helper reports through the same triple. Each session calls this once before its first proxy,
    ''' and the entry points unregister the channels afterwards.
    ''' </summary>
    Private Function InitChannels(ByRef iErrorCode As Int32, _
                                  ByRef sErrorMessage As String, _
                                  ByRef sErrorLocation As String) As Boolean

        Dim RemotingProtocol As String = "http"
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        Try
            Dim ChannelProtocol As String = RemotingProtocol
            Dim iPort As Int32 = INITIAL_PORT
            Return JALLEVIO.Common.Max.Remoting.InitHttpChannel(ChannelProtocol, iPort, CONNECTION_TIMEOUT, iErrorCode, sErrorMessage, sErrorLocation, True)
        Catch ta As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            Return False
        End Try
    End Function

#End Region

#Region "Read data: string, bytes, list"

    ''' <summary>
    ''' Client 0 reads the plain connectionStr column and client 1 decodes codedConStr. Any other
    ''' client number gives an empty string. Both results have their first Provider segment removed.
    ''' </summary>
    Private Function GetConnectionString(ByVal dsRequest As Data.DataSet, ByVal iClient As Int32) As String
        Dim retVal As String = String.Empty
        Dim sConnStr As String = "connectionStr"
        Dim dt As Data.DataTable = dsRequest.Tables(0)

        Select Case iClient
            Case 0
                retVal = JALLEVIO.Common.Max.Data.DBResultToString(dt.Rows(0)(sConnStr))
            Case 1
                retVal = Me.GetEncryptedConnStrSysX(dt)
        End Select

        'Delete Provider param
        retVal = Me.RemoveProvider(retVal)

        Return retVal
    End Function

    ''' <summary>
    ''' Reads UserID from row 0 of the first request table.
    ''' </summary>
    Private Function GetUserID(ByVal dsRequest As Data.DataSet) As Int32
        Dim dt As Data.DataTable = dsRequest.Tables(0)
        Const COLNAME_USERID As String = "UserID"
        Dim dr As Data.DataRow = dt.Rows(0)

        Dim UserID As Object = dr.Item(COLNAME_USERID)
        Dim iResult As Int32 = JALLEVIO.Common.Max.Data.DBResultToInt(UserID)

        Return iResult
    End Function

    ''' <summary>
    ''' Removes the first "Provider" segment up to and including its semicolon. For example,
    ''' "Provider=X;Data Source=srv" gives iStart 0 and iEnd 10, so 11 characters are removed and
    ''' "Data Source=srv" is left. The match is case-sensitive.
    ''' </summary>
    Private Function RemoveProvider(ByVal ConnStr As String) As String
        Const ttt As String = "Provider"
        If Not ConnStr.Contains(ttt) Then Return ConnStr
        Dim iStart As Int32 = ConnStr.IndexOf(ttt)
        Dim iEnd As Int32 = ConnStr.IndexOf(";"c, iStart)
        Dim iDeleteLength As Int32 = iEnd - iStart + 1
        Dim sWithout As String = ConnStr.Remove(iStart, iDeleteLength)
        Return sWithout
    End Function

    'Returns arry list of departments attached to Web Terminal
    'Commemts: Web terminal must have one and only one ID
    Private Function GetDepIDList(ByVal dtTerminals As Data.DataTable, ByVal CregWebTermID As Int32) As String
        'Get and check Dep id list
        Const COL_DEPLIST As String = "DepartmentId"
        Const COL_TERMID As String = "Id"
        ' Builds a filter such as "Id = 5". The first matching row supplies the department list,
        ' and no match throws ArgumentException.
        Dim SelectPattern As String = COL_TERMID & " = " & CregWebTermID
        Dim arrFoundWterm() As Data.DataRow = dtTerminals.Select(SelectPattern)
        If arrFoundWterm.Length = 0 Then Throw New ArgumentException
        Dim DRow As Data.DataRow = arrFoundWterm(0)
        Dim DBDep As Object = DRow.Item(COL_DEPLIST)
        Dim Res As String = JALLEVIO.Common.Max.Data.DBResultToString(DBDep)
        Return Res
    End Function 'GetDepIDList

#End Region

#Region "Read data: non static values"

    'Comments: SysX specific call
    Private Function GetTermType(ByVal TermID As Int32, ByVal ConnectionString As String) As Int32
        'Sql string
        Dim sSql As String = String.Format(My.Resources.SQL.GetTermType, CStr(TermID))
        'Comext
        Dim cxSql As New SqlClient.SqlConnection(ConnectionString)
        'Fill data
        Dim ResDB As Object = JALLEVIO.Common.Max.Sql.ExecuteScalar(sSql, cxSql)
        ' The scalar result from the formatted SQL resource is converted to Int32 by the shared
        ' data helper.
        Dim RetVal As Int32 = JALLEVIO.Common.Max.Data.DBResultToInt(ResDB)

        Return RetVal
    End Function
#End Region

#End Region

#Region "Data generators"


    ''' <summary>
    ''' Reads each definition row's TableName, TableCaption and Query, fills the placeholders, and
    ''' returns the queries in row order. The week range and the terminal ID are passed to the
    ''' placeholder filler, with the terminal ID converted to text under Option Strict Off.
    ''' </summary>
    Private Function DataTableToQueryList(ByVal dtTableList As Data.DataTable, _
                                          ByVal strDepList As String, _
                                          ByVal CRegWebTermId As Int32, _
                                          ByVal WebTerminalType As Int32) As CustomDataTypes.QueryToTable()
        Dim query As String, queryName As String, queryCaption As String
        Dim TableName As CustomDataTypes.TableNames
        Dim RetArray((dtTableList.Rows.Count - 1)) As CustomDataTypes.QueryToTable

        'Loop
        For RowIndex As Int32 = 0 To dtTableList.Rows.Count - 1
            Try
                TableName = GetTableName(RowIndex, dtTableList)
                queryCaption = GetTableCaption(RowIndex, dtTableList)
                query = GetTableQuery(RowIndex, dtTableList)
                query = FillQueryWithDepartments(query, TableName, strDepList, m_ScheduleWeekRange, WebTerminalType, CRegWebTermId)
                RetArray(RowIndex) = AssembleTableQuery(TableName, queryCaption, query)
            Catch ex As Exception
                Trace.WriteLine("@QueryListToDataTable /  Failed to convert data.")
                Trace.WriteLine("@ERROR: " & ex.Message)
                ' One bad row discards the whole list: the caller gets Nothing rather than a
                ' partial array.
                Return Nothing
            End Try
        Next

        Return RetArray
    End Function

    ''' <summary>
    ''' QueryToTable is a structure, so the fields are set on a local copy that is returned by
    ''' value.
    ''' </summary>
    Private Function AssembleTableQuery(ByVal TableName As CustomDataTypes.TableNames, _
                                        ByVal TableCaption As String, _
                                        ByVal QueryText As String) As CustomDataTypes.QueryToTable
        Dim RetHold As CustomDataTypes.QueryToTable

        RetHold.TableName = TableName
        RetHold.TableCaption = TableCaption
        RetHold.Query = QueryText

        Return RetHold
    End Function

    ''' <summary>
    ''' Fills the %1, %2 and %3 placeholders according to the table type. When no departments are
    ''' given, the department clause is removed by its exact text, so a query whose clause differs
    ''' in spacing or case keeps its %1 placeholder. Table types not listed here come back
    ''' unchanged.
    ''' </summary>
    Private Function FillQueryWithDepartments(ByVal query As String, _
                                              ByVal queryName As CustomDataTypes.TableNames, _
                                              ByVal departments As String, _
                                              ByVal iSchedulesWeekRange As Int32, _
                                              ByVal WinCEterminalType As Int32, _
                                              ByVal sTerminalIds As String) As String
        Select Case queryName
            Case CustomDataTypes.TableNames.Employees, _
                    CustomDataTypes.TableNames.Departments, _
                    CustomDataTypes.TableNames.TimeBanks

                ' Departments uses the "WHERE AVD_NR in" form. Employees and TimeBanks use "AND
                ' PERSON.AVD_NR IN", in upper case.
                If IsNothing(departments) OrElse departments = String.Empty Then
                    If queryName = CustomDataTypes.TableNames.Departments Then
                        query = query.Replace("WHERE AVD_NR in (%1)", "")
                    Else
                        query = query.Replace("AND PERSON.AVD_NR IN (%1)", "")
                    End If
                Else
                    ' A department list such as "3,7" turns "IN (%1)" into "IN (3,7)".
                    query = query.Replace("%1", departments)
                End If


            ' Here %1 is the terminal type number and not a department list.
            Case CustomDataTypes.TableNames.AllTerminals
                query = query.Replace("%1", WinCEterminalType)

            Case CustomDataTypes.TableNames.SelectedTerminals
                query = query.Replace("%1", sTerminalIds)

            Case CustomDataTypes.TableNames.Messages
                'Scan for multiple and not specified 
                If IsNothing(departments) OrElse departments = String.Empty Then
                    ' %2 becomes the terminal IDs and %3 today's date in the SQL text format. The
                    ' two removed department clauses use a lower-case "in".
                    query = query.Replace("AND AVDELING.AVD_NR in (%1)", "").Replace("AND PERSON.AVD_NR in (%1)", "").Replace("%2", sTerminalIds).Replace("%3", JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(Now))
                Else
                    query = query.Replace("%1", departments).Replace("%2", sTerminalIds).Replace("%3", JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(Now))
                End If

            ' %1 is the department list and %2 the terminal type.
            Case CustomDataTypes.TableNames.TerminalsList
                query = query.Replace("%1", departments).Replace("%2", WinCEterminalType)

            Case CustomDataTypes.TableNames.PlannedBreaks, _
                    CustomDataTypes.TableNames.Schedules

                Dim datTo As DateTime
                Dim datFrom As DateTime
                Dim SqlQ As String

                ' The range starts on the Monday of the current week. With 2 weeks, the end is 2 ×
                ' 7 − 1 = 13 days later, a Sunday. Zero or a negative range also ends 13 days
                ' later.
                datFrom = CurrentWeekFirstDay(Now, True)
                If iSchedulesWeekRange > 0 Then
                    datTo = datFrom.AddDays((iSchedulesWeekRange * 7) - 1)
                Else
                    datTo = datFrom.AddDays(13)
                End If
                SqlQ = query.Replace("%1", JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(datFrom))
                SqlQ = SqlQ.Replace("%2", JALLEVIO.Convert.SQLStrings.ConvertToSQLDate(datTo))

                ' For these two tables %3 holds the departments, because %1 and %2 already hold
                ' the dates.
                If IsNothing(departments) OrElse departments = String.Empty Then
                    query = SqlQ.Replace("AND AVD_NR in (%3)", "")
                Else
                    query = SqlQ.Replace("%3", departments)
                End If
        End Select

        Return query
    End Function

    ''' <summary>
    ''' Fill opens and closes the connection itself when it is closed. The DataSet is then reduced
    ''' to one table named after the caption by the conversion helper.
    ''' </summary>
    Private Function FillTimeBank(ByVal QueryText As String, _
                                  ByVal Connection As SqlClient.SqlConnection, _
                                  ByVal ResulTableName As String) As Data.DataTable
        Dim da As New SqlClient.SqlDataAdapter(QueryText, Connection)
        Dim ds As New Data.DataSet
        da.Fill(ds)
        Dim dt As Data.DataTable = JALLEVIO.CYLEBEX.DataSetManagement.DataTypeConvertor.DataSetToDataTable(ds, ResulTableName)
        Return dt
    End Function

    Private Shared Function CurrentWeekFirstDay(ByVal datDay As DateTime, Optional ByVal bForceMondayAsFirstDayOfWeek As Boolean = False) As DateTime
        '    Name:		CurrentWeekFirstDay
        '    Purpose:	This function figures out what weekday is today and returns
        '               corresponding date. So it is possible to get monday date for
        '               wednesday next week and such. Function is used to set
        '               schedules (current week) and timebanks (last + current).
        '    In:		<datDay> - Required date, <bForceMondayAsFirstDayOfWeek> - forces monday
        '               to be first day of week regardless of country settings
        '    Out:		Start date for user week
        '    Comment:	Days are counted and modified by last day of week
        '               for correct Sunday and leap years days handling

        Dim DayShift As Byte
        Dim Week1stDay As System.DayOfWeek
        Try
            If bForceMondayAsFirstDayOfWeek Then Week1stDay = System.DayOfWeek.Monday Else Week1stDay = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            DayShift = datDay.DayOfWeek
            ' In a Monday-first week, Sunday (0) is counted as day 7. Otherwise it would move
            ' forward to the next Monday instead of back to the previous one.
            If (DayShift = 0& And Week1stDay = System.DayOfWeek.Monday) Then DayShift = 7
            ' For a Wednesday (3) with Monday (1) as the first day, the shift is −3 + 1 = −2,
            ' which gives Monday. For a Sunday, −7 + 1 = −6 gives the previous Monday. With a
            ' Sunday-first culture, a Wednesday shifts by −3 to Sunday.
            Return datDay.AddDays(-DayShift + Week1stDay)
        Catch ex As Exception
            ' Date.MinValue is returned when the calculation throws, for example when the shift
            ' would move before the earliest date.
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Both bounds are read as text from row 0. IncludeTimeBankData later parses them with the SQL
    ''' date converter.
    ''' </summary>
    Private Sub GetTimeBankStrings(ByVal dtConfig As Data.DataTable, ByRef sTimeBankFrom As String, ByRef sTimeBankTo As String)
        Const sBankFrom As String = "timeBankFrom"
        Const sBankTo As String = "timeBankTo"
        sTimeBankFrom = JALLEVIO.Common.Max.Data.DBResultToString(dtConfig.Rows(0).Item(sBankFrom))
        sTimeBankTo = JALLEVIO.Common.Max.Data.DBResultToString(dtConfig.Rows(0).Item(sBankTo))
    End Sub

    ''' <summary>
    ''' Row 0 of codedConStr is assigned to a String under Option Strict Off, so DBNull throws
    ''' InvalidCastException. The text is decoded with the two-way coder using a fixed numeric
    ''' argument.
    ''' </summary>
    Private Function GetEncryptedConnStrSysX(ByVal dtConfig As Data.DataTable) As String
        Dim sResult As String = dtConfig.Rows(0).Item("codedConStr")
        'Call security.
        sResult = JALLEVIO.Security.Cryptography.TwoWayCoding.Decode(sResult, 85264)
        Return sResult
    End Function

    ''' <summary>
    ''' Returns the raw comma-separated table names that StringListToTableNames parses.
    ''' </summary>
    Private Function GetTableString(ByVal dtConfig As Data.DataTable) As String
        Dim sColName As String = "tables"
        Dim sResult As String = dtConfig.Rows(0).Item(sColName)
        Return sResult
    End Function


    ''' <summary>
    ''' Queues the tables for each requested name in request order. Some names queue two tables:
    ''' Employees adds ContactDetails, and Schedules adds PlannedBreaks. For example,
    ''' "Employees,Schedules" gives four queued tables. A DepIDs value of Nothing means all
    ''' departments.
    ''' </summary>
    Private Function GetTablesByNames(ByVal tblNames() As CustomDataTypes.TableNames, _
                                      ByVal iTermID As Int32, _
                                      ByVal DepIDs As List(Of Int32), _
                                      ByRef ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                      ByVal timeBankFrom As String, _
                                      ByVal timeBankTo As String) As Queue
        If IsNothing(tblNames) OrElse tblNames.Length < 1 Then Return Nothing

        'Define queue
        Dim resQueue As New Queue
        Dim DepiList As New List(Of Int32)
        ' DepiList ends up as the same list object as DepIDs. IncludeDepartmentData adds
        ' department IDs to it, so the tables requested after Departments see the widened list.
        DepiList = DepIDs

        Dim dt As Data.DataTable = Nothing

        For iIndex As Int32 = 0 To tblNames.Length - 1
            dt = Nothing 'Reseting 
            ' Names without a case here, such as AllTerminals, queue nothing.
            Select Case tblNames(iIndex)
                Case CustomDataTypes.TableNames.Employees
                    IncludeEmployeeData(DepiList, ti, resQueue)
                Case CustomDataTypes.TableNames.Departments
                    IncludeDepartmentData(DepiList, ti, resQueue)
                Case CustomDataTypes.TableNames.Messages
                    IncludeMessageData(DepiList, ti, iTermID, resQueue)
                Case CustomDataTypes.TableNames.Schedules
                    IncludeScheduleData(DepiList, ti, resQueue)
                Case CustomDataTypes.TableNames.TimeBanks
                    IncludeTimeBankData(timeBankFrom, timeBankTo, DepiList, ti, resQueue)
            End Select
            ' The stop flag is checked after each name, and a stop discards the tables queued so
            ' far.
            If Me.TerminateThread = 1 Then Return Nothing
        Next

        ' Nothing is returned when no table was queued, and callers treat that the same as no
        ' table names.
        If resQueue.Count > 0 Then Return resQueue
        Return Nothing

    End Function 'GetTables

    ''' <summary>
    ''' A department list of Nothing selects all employees. The employee table is queued before its
    ''' contacts table, which is built from the employee IDs.
    ''' </summary>
    Private Sub IncludeEmployeeData(ByVal depList As List(Of Int32), _
                                    ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                    ByVal QueueTables As Queue)
        Dim DBDep As Data.DataTable
        Dim DBEmp As JALLEVIO.BRARALIX.TerminalFacade.Data.TermEmployees
        'Employees
        If IsNothing(depList) Then
            DBEmp = ti.GetEmployees()
        Else
            DBEmp = ti.GetDepEmployees(depList)
        End If
        ' A Nothing result becomes an empty table, so the queue always receives a table with the
        ' expected name.
        If DBEmp Is Nothing Then
            DBDep = New Data.DataTable
        Else
            DBDep = DBEmp
        End If
        DBDep.TableName = CustomDataTypes.TableNames.Employees.ToString
        QueueTables.Enqueue(DBDep)

        'Contacts - make table from employee ids.
        Dim dtContacts As Data.DataTable = Me.GetContacts(DBDep, ti)
        QueueTables.Enqueue(dtContacts)
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list from the Id column and asks the facade for the contacts of
    ''' those employees. A Nothing result becomes an empty table, named ContactDetails either way.
    ''' </summary>
    Private Function GetContacts(ByVal dtEmployees As Data.DataTable, ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface) As Data.DataTable
        Dim sEmpIDs As String = JALLEVIO.Common.Max.Data.GetCommaSeparatedIdString(dtEmployees, "Id", False)
        Dim dtContacts As Data.DataTable = ti.GetContacts(sEmpIDs)
        If dtContacts Is Nothing Then dtContacts = New Data.DataTable
        dtContacts.TableName = CustomDataTypes.TableNames.ContactDetails.ToString
        Return dtContacts
    End Function 'GetContacts

    ''' <summary>
    ''' Nothing selects all departments. Otherwise the given list is widened before the department
    ''' table is fetched.
    ''' </summary>
    Private Sub IncludeDepartmentData(ByVal DepList As List(Of Int32), _
                                      ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                      ByVal QueueTables As Queue)
        'Departments
        Dim DBDep As Data.DataTable
        Dim DepResult As JALLEVIO.BRARALIX.TerminalFacade.Data.TermDepartments
        If IsNothing(DepList) Then
            DepResult = ti.GetDepartments()
        Else
            Dim iDepList As New List(Of Int32)
            Dim iDepID As Int32
            ' Any IDs that this overload writes into iDepList and that are not already present are
            ' appended to DepList. For example, [3] with [3, 9] written becomes [3, 9].
            ti.GetDepEmployees(DepList, iDepList)
            For iIndex As Int32 = 0 To iDepList.Count - 1
                iDepID = iDepList.Item(iIndex)
                If Not DepList.Contains(iDepID) Then DepList.Add(iDepID)
            Next
            DepResult = ti.GetDepartments(DepList)
        End If
        If DepResult Is Nothing Then
            DepResult = New JALLEVIO.BRARALIX.TerminalFacade.Data.TermDepartments
        End If
        DBDep = DepResult
        DBDep.TableName = CustomDataTypes.TableNames.Departments.ToString
        QueueTables.Enqueue(DBDep)
    End Sub

    ''' <summary>
    ''' Uses the same date range as the schedule queries: the Monday of the current week plus weeks
    ''' × 7 − 1 days, or 13 days when the range is zero or negative.
    ''' </summary>
    Private Sub IncludeMessageData(ByVal DepList As List(Of Int32), _
                                   ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                   ByVal iTermId As Int32, _
                                   ByVal QueueTables As Queue)
        'Messages
        Dim DBMsg As Data.DataTable

        Dim datFrom As DateTime
        Dim datTo As DateTime
        Dim SendMsg As JALLEVIO.BRARALIX.Common.Data.TermMsgs
        datFrom = CurrentWeekFirstDay(Now, True)
        If m_ScheduleWeekRange > 0 Then
            datTo = datFrom.AddDays((m_ScheduleWeekRange * 7) - 1)
        Else
            datTo = datFrom.AddDays(13)
        End If
        SendMsg = Nothing
        If IsNothing(DepList) Then
            SendMsg = ti.GetTerminalMsgs(iTermId, datFrom, datTo)
        Else
            SendMsg = ti.GetTerminalMsgs(DepList, iTermId, datFrom, datTo)
        End If
        If SendMsg Is Nothing Then
            DBMsg = New Data.DataTable
        Else
            DBMsg = SendMsg
        End If
        DBMsg.TableName = CustomDataTypes.TableNames.Messages.ToString
        QueueTables.Enqueue(DBMsg)
    End Sub

    ''' <summary>
    ''' Generates schedules and breaks together from the facade for the departments in the date
    ''' range. The schedule table has its Date column converted to text, and the breaks table is
    ''' queued unchanged.
    ''' </summary>
    Private Sub IncludeScheduleData(ByVal DepList As List(Of Int32), _
                                    ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                    ByVal QueueTables As Queue)
        'Schedules (required: employees + departments)
        Dim DBSch As Data.DataTable
        Dim DBSB As Data.DataTable
        Dim dsSchedule As New JALLEVIO.BRARALIX.TerminalFacade.Data.Schedule
        Dim dsBreaks As New JALLEVIO.BRARALIX.TerminalFacade.Data.ScheduleBreaks
        Dim datTo As DateTime
        Dim datFrom As DateTime
        Dim schWeeks As Int32
        DBSch = New Data.DataTable
        ' The new list is local, so the caller's Nothing stays Nothing for the tables that follow.
        If IsNothing(DepList) Then
            'include all employees in schedule
            DepList = New List(Of Int32)
            ti.GetEmployees(DepList)
        End If
        'Get range
        Try
            schWeeks = m_ScheduleWeekRange
        Catch ex As Exception
            schWeeks = 1
        End Try
        datFrom = CurrentWeekFirstDay(Now, True)
        ' With a zero or negative range, 7 days are added here, while the message and query ranges
        ' add 13.
        If schWeeks > 0 Then
            datTo = datFrom.AddDays((schWeeks * 7) - 1)
        Else
            Trace.WriteLine("Schedule week calculation failed. Default 1 week range is taken.")
            datTo = datFrom.AddDays(7)
        End If
        'Call layer
        ti.GenerateDepSchedule(DepList, datFrom.Date, datTo.Date, dsSchedule, dsBreaks)
        If dsSchedule Is Nothing Then
            DBSch = New Data.DataTable
        Else
            DBSch = dsSchedule
        End If
        DBSch.TableName = CustomDataTypes.TableNames.Schedules.ToString
        ' Schedules are queued before planned breaks, so the container order for a Schedules
        ' request is schedule, then breaks.
        QueueTables.Enqueue(Me.SysXScheduleDateToString(DBSch))

        'Break Times
        If dsBreaks Is Nothing Then
            DBSB = New Data.DataTable
        Else
            DBSB = dsBreaks
        End If
        DBSB.TableName = CustomDataTypes.TableNames.PlannedBreaks.ToString
        QueueTables.Enqueue(DBSB)
    End Sub

    ''' <summary>
    ''' Copies the schema with the Date column retyped to String. Every row is then copied, with its
    ''' Date value converted to text in year-month-day form and all other columns copied as they
    ''' are.
    ''' </summary>
    Private Function SysXScheduleDateToString(ByVal dtSchedule As Data.DataTable) As Data.DataTable

        Dim dtResult As New Data.DataTable
        Dim dateTimeCmd As DateTime
        Dim dateString As String
        Dim format As String = "yyyy-MM-dd"
        Dim dr As Data.DataRow

        'Get Table Schema and rebuild it
        For Each dc As Data.DataColumn In dtSchedule.Columns
            If dc.ColumnName <> "Date" Then
                dtResult.Columns.Add(New Data.DataColumn(dc.ColumnName, dc.DataType))
            Else
                dtResult.Columns.Add(New Data.DataColumn(dc.ColumnName, GetType(String)))
            End If
        Next
        dtResult.TableName = dtSchedule.TableName

        'Iterate through all rows and convert data from SysX style to KM style
        'SysX uses 04.08.2005, kmSock - 2005-08-04

        For Each row As Data.DataRow In dtSchedule.Rows
            dr = dtResult.NewRow

            For Each dcIn As Data.DataColumn In dtSchedule.Columns
                If dcIn.ColumnName <> "Date" Then
                    dr(dcIn.ColumnName) = row(dcIn.ColumnName)
                Else
                    ' A default DateTime is passed as the second argument to the conversion
                    ' helper.
                    dateTimeCmd = JALLEVIO.Common.Max.Data.DBResultToDateTime(row(dcIn.ColumnName), New DateTime)
                    dateString = dateTimeCmd.ToString(format)
                    dr(dcIn.ColumnName) = dateString
                End If
            Next

            dtResult.Rows.Add(dr)

        Next

        Return dtResult
    End Function

    ''' <summary>
    ''' Both bounds are parsed from SQL date text. Nothing selects all departments, and a Nothing
    ''' result from the facade becomes an empty TimeBanks table.
    ''' </summary>
    Private Sub IncludeTimeBankData(ByVal sTimeBankFrom As String, _
                                    ByVal sTimeBankTo As String, _
                                    ByVal depList As List(Of Int32), _
                                    ByVal ti As JALLEVIO.BRARALIX.TerminalFacade.TerminalInterface, _
                                    ByVal QueueTable As Queue)
        Dim DBTmB As Data.DataTable
        Dim tmDate1 As DateTime = JALLEVIO.Convert.SQLStrings.ConvertSQLDateToDateTime(sTimeBankFrom)
        Dim tmDate2 As DateTime = JALLEVIO.Convert.SQLStrings.ConvertSQLDateToDateTime(sTimeBankTo)
        Dim tmBanks As JALLEVIO.BRARALIX.TerminalFacade.Data.TimeBanks
        If IsNothing(depList) Then
            tmBanks = ti.CalculateTimeBanks(tmDate1, tmDate2)
        Else
            tmBanks = ti.CalculateDepTimeBanks(depList, tmDate1, tmDate2)
        End If
        If tmBanks Is Nothing Then
            DBTmB = New Data.DataTable
        Else
            DBTmB = tmBanks
        End If
        DBTmB.TableName = CustomDataTypes.TableNames.TimeBanks.ToString
        QueueTable.Enqueue(DBTmB)
    End Sub

    ''' <summary>
    ''' Names that do not parse are skipped. For example, "Employees,Foo,Schedules" keeps 2 names.
    ''' Enum.Parse here is case-sensitive and also accepts numeric text. Nothing is returned when
    ''' the list is empty or no name is recognized.
    ''' </summary>
    Private Function StringListToTableNames(ByVal tblNameList As String) As CustomDataTypes.TableNames()
        If IsNothing(tblNameList) OrElse tblNameList = "" Then Return Nothing


        Dim sArray() As String = tblNameList.Split(","c)
        Dim importedCount As Int32 = 0
        Dim tblArray(sArray.Length - 1) As CustomDataTypes.TableNames

        For iIndex As Int32 = 0 To sArray.Length - 1
            Try
                tblArray(importedCount) = CType([Enum].Parse(GetType(CustomDataTypes.TableNames), _
                                            sArray(iIndex)), CustomDataTypes.TableNames)
                importedCount += 1
            Catch ex As Exception
                Trace.WriteLine("Table name was not recognized. Table will not be sent to terminal(s).")
            End Try
        Next
        If importedCount = 0 Then Return Nothing
        ' Trims the array to the number of names imported, so unrecognized names leave no default
        ' entries behind.
        If importedCount <> sArray.Length Then ReDim Preserve tblArray(importedCount - 1)

        Return tblArray
    End Function

    ''' <summary>
    ''' Parses comma-separated IDs and skips the ones that fail. For example, "3,x,7" gives [3, 7]
    ''' and one trace line. Nothing is returned for empty input or when nothing parses, and the
    ''' Include methods treat Nothing as all departments.
    ''' </summary>
    Private Function DepartmentsStringToiList(ByVal sDepartments As String) As List(Of Int32)
        If String.IsNullOrEmpty(sDepartments) Then Return Nothing
        Dim strEls() As String = sDepartments.Split(","c)
        Dim deps As New List(Of Int32)
        Dim bParsingError As Boolean = False
        For iIndex As Int32 = 0 To strEls.Length - 1
            Dim iDepId As Int32 = -1
            Try
                iDepId = Int32.Parse(strEls(iIndex))
            Catch ex As Exception
                bParsingError = True
            End Try
            ' −1 marks a failed parse, so an ID that is literally −1 is dropped as well.
            If iDepId <> -1 Then
                deps.Add(iDepId)
            End If
        Next

        If bParsingError Then
            Trace.WriteLine("One or more departments ID are not recognized.")
        End If

        If deps.Count > 0 Then Return deps
        Return Nothing
    End Function

    ''' <summary>
    ''' This reader and the two below it read one named column of a definition row. TableName must
    ''' parse to the enum, or the calling row fails.
    ''' </summary>
    Private Function GetTableQuery(ByVal RowIndex As Int32, ByVal dtTables As Data.DataTable) As String
        Const COL_QUERY As String = "Query"
        Dim DbQuery As Object = dtTables.Rows(RowIndex).Item(COL_QUERY)
        Dim sQuery As String = JALLEVIO.Common.Max.Data.DBResultToString(DbQuery)
        Return sQuery
    End Function

    Private Function GetTableName(ByVal RowIndex As Int32, ByVal dtTables As Data.DataTable) As CustomDataTypes.TableNames
        Const COL_TABNME As String = "TableName"
        Dim DbTmpName As Object = dtTables.Rows(RowIndex).Item(COL_TABNME)
        Dim TmpName As String = JALLEVIO.Common.Max.Data.DBResultToString(DbTmpName)
        Dim tblName As Object = [Enum].Parse(GetType(CustomDataTypes.TableNames), TmpName)
        Dim tblNameTrue As CustomDataTypes.TableNames = CType(tblName, CustomDataTypes.TableNames)
        Return tblNameTrue
    End Function

    Private Function GetTableCaption(ByVal RowIndex As Int32, ByVal dtTables As Data.DataTable) As String
        Const COL_CAPTN As String = "TableCaption"
        Dim DbCaption As Object = dtTables.Rows(RowIndex).Item(COL_CAPTN)
        Dim Caption As String = JALLEVIO.Common.Max.Data.DBResultToString(DbCaption)
        Return Caption
    End Function

#End Region

#Region "Insert into synchrDB"

    ''' <summary>
    ''' Column names, parameter names and parameter indexes for the clocking insert. The indexes
    ''' must match the order used in CreateParamsInsertClockings.
    ''' </summary>
    Private Class DB_Consts
        Public Const COLNAME_INN_TYPE As String = "TYPE"
        Public Const COLNAME_INN_NUMMER As String = "NUMMER"
        Public Const COLNAME_INN_KODE As String = "KODE"
        Public Const COLNAME_INN_DATO As String = "DATO"
        Public Const COLNAME_INN_TID As String = "TID"
        Public Const COLNAME_INN_BRUKERID As String = "BRUKER_ID"
        Public Const COLNAME_INN_RECNR As String = "REC_NR"
        Public Const COLNAME_INN_HENTETDATO As String = "HENTET_DATO"
        Public Const COLNAME_INN_KLOKKEID As String = "KLOKKE_ID"

        Public Const PARAMNAME_INN_TYPE As String = "@TYPE"
        Public Const PARAMNAME_INN_NUMMER As String = "@NUMMER"
        Public Const PARAMNAME_INN_KODE As String = "@KODE"
        Public Const PARAMNAME_INN_DATO As String = "@DATO"
        Public Const PARAMNAME_INN_TID As String = "@TID"
        Public Const PARAMNAME_INN_BRUKERID As String = "@BRUKER_ID"
        Public Const PARAMNAME_INN_RECNR As String = "@REC_NR"
        Public Const PARAMNAME_INN_HENTETDATO As String = "@HENTET_DATO"
        Public Const PARAMNAME_INN_KLOKKEID As String = "@KLOKKE_ID"

        Public Const PARAMINDEX_INN_TYPE As Int32 = 0
        Public Const PARAMINDEX_INN_NUMMER As Int32 = 1
        Public Const PARAMINDEX_INN_KODE As Int32 = 2
        Public Const PARAMINDEX_INN_DATO As Int32 = 3
        Public Const PARAMINDEX_INN_TID As Int32 = 4
        Public Const PARAMINDEX_INN_BRUKERID As Int32 = 5
        Public Const PARAMINDEX_INN_RECNR As Int32 = 6
        Public Const PARAMINDEX_INN_HENTETDATO As Int32 = 7
        Public Const PARAMINDEX_INN_KLOKKEID As Int32 = 8

    End Class

    ''' <summary>
    ''' Array positions 0 to 8 follow the PARAMINDEX constants, and each parameter has its SQL type
    ''' and size set.
    ''' </summary>
    Private Function CreateParamsInsertClockings() As SqlClient.SqlParameter()
        Dim retVal(8) As SqlClient.SqlParameter
        retVal(0) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_TYPE, SqlDbType.TinyInt, 1)
        retVal(1) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_NUMMER, SqlDbType.Int, 4)
        retVal(2) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_KODE, SqlDbType.Int, 4)
        retVal(3) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_DATO, SqlDbType.SmallDateTime, 4)
        retVal(4) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_TID, SqlDbType.Decimal, 5)
        retVal(5) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_BRUKERID, SqlDbType.SmallInt, 2)
        retVal(6) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_RECNR, SqlDbType.TinyInt, 1)
        retVal(7) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_HENTETDATO, SqlDbType.DateTime, 8)
        retVal(8) = New SqlClient.SqlParameter(DB_Consts.PARAMNAME_INN_KLOKKEID, SqlDbType.Int, 4)
        Return retVal
    End Function

    ''' <summary>
    ''' Reads the clocking row by position: 0 → REC_NR, 1 → NUMMER, 2 → DATO, 3 → TID, 4 → KODE, 5 →
    ''' TYPE. The incoming table's column order must therefore stay the same.
    ''' </summary>
    Private Sub SetParamsInsertClockings(ByVal UserId As Int32, ByVal TerminalID As Int32, ByVal ClockRow As Data.DataRow, ByRef ClockParams() As SqlClient.SqlParameter)
        ClockParams(DB_Consts.PARAMINDEX_INN_TYPE).Value = ClockRow(5)
        ClockParams(DB_Consts.PARAMINDEX_INN_NUMMER).Value = ClockRow(1)
        ClockParams(DB_Consts.PARAMINDEX_INN_KODE).Value = ClockRow(4)
        ' The date text is parsed with the current culture's date format.
        Dim datClock As DateTime = DateTime.Parse(JALLEVIO.Common.Max.Data.DBResultToString(ClockRow(2)))
        ClockParams(DB_Consts.PARAMINDEX_INN_DATO).Value = datClock
        ClockParams(DB_Consts.PARAMINDEX_INN_TID).Value = ClockRow(3)
        ClockParams(DB_Consts.PARAMINDEX_INN_BRUKERID).Value = UserId
        ClockParams(DB_Consts.PARAMINDEX_INN_RECNR).Value = ClockRow(0)
        ClockParams(DB_Consts.PARAMINDEX_INN_HENTETDATO).Value = DateTime.Now
        ClockParams(DB_Consts.PARAMINDEX_INN_KLOKKEID).Value = TerminalID
    End Sub

    ''' <summary>
    ''' Inserts all clockings in one transaction. The same command and parameter objects are reused
    ''' for every row.
    ''' </summary>
    Private Sub InsertClockingsBRARALIX(ByVal UserID As Int32, _
                                   ByVal TerminalID As Int32, _
                                   ByVal dtClockings As Data.DataTable, _
                                   ByVal RemoteHost As iCRegWebDBRemoteObject, _
                                   ByVal LicNum As String, _
                                   ByVal ConnStr As String)

        'old braralix param's
        Dim SQLClockStr As String = My.Resources.SQL.InsertClockings
        Dim Connection As New SqlClient.SqlConnection(ConnStr)
        Connection.Open()
        Dim tran As SqlClient.SqlTransaction = Connection.BeginTransaction
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand(SQLClockStr, Connection, tran)
        Dim ClockParams() As SqlClient.SqlParameter = CreateParamsInsertClockings()

        Dim dr As Data.DataRow
        Dim sKey As String = String.Empty 'Needed if customer counters will be included to collecting engine

        For Each dr In dtClockings.Rows
            ' A SqlParameter can belong to only one collection at a time. Clear detaches the
            ' reused parameters so that AddRange can add them again for the next row.
            Command.Parameters.Clear()
            SetParamsInsertClockings(UserID, TerminalID, dr, ClockParams)
            'InsertCommand
            Command.Parameters.AddRange(ClockParams)
            Command.ExecuteNonQuery()
        Next

        ' The commit comes after every row has executed, so all the rows are committed together.
        tran.Commit()
        Connection.Close()
    End Sub

    'Returns false when failed
    Private Function SetClockingsAsSyncronized(ByVal sTerminalName As String, _
                                               ByVal dtClockings As Data.DataTable, _
                                               ByVal RemoteHost As iCRegWebDBRemoteObject, _
                                               ByVal LicNum As String, _
                                               ByRef iErrorCode As Int32, _
                                               ByRef sErrorMessage As String, _
                                               ByRef sErrorLocation As String) As Boolean
        Dim sClockName As String
        Dim result As Boolean
        Dim sStatusTemplate As String = String.Empty
        Dim bFirst As Boolean = True
        ' The host's Boolean result is returned as it is. Codes 1 and 2 are logged as host
        ' problems, and client exceptions become code 1 with False.
        Me.ExceptionReportReset(iErrorCode, sErrorMessage, sErrorLocation)
        Try
            ' Builds the comma-separated ID list from the Id column of the fetched clockings.
            sClockName = JALLEVIO.Common.Max.Data.GetCommaSeparatedIdString(dtClockings, "Id", bFirst)

            result = RemoteHost.MarkClockingsAsSynchronized(LicNum, sClockName, iErrorCode, sErrorMessage, sErrorLocation)
            Select Case iErrorCode
                Case 2
                    Me.LogHostError(sErrorMessage, sErrorLocation)
                    sStatusTemplate = My.Resources.Grid_reports.txtHostErrorTemplate
                Case 1
                    Me.LogHostException(sErrorMessage, sErrorLocation)
                    sStatusTemplate = My.Resources.Grid_reports.txtHostExceptionTemplate
                Case Else
            End Select
            Return result
        Catch ex As Exception
            Me.ExceptionReportFill(iErrorCode, sErrorMessage, sErrorLocation, ex)
            sStatusTemplate = My.Resources.Grid_reports.txtClientExceptionTemplate
            Me.LogClientException(sErrorMessage, sErrorLocation)
            Return False
        Finally
            ' Runs after each Return, so any path that leaves a nonzero code posts a Failed row
            ' with the template chosen on that path.
            If iErrorCode > 0 Then
                Dim sStatusMessage As String = String.Format(sStatusTemplate, sErrorMessage)
                Me.ChangeWebTerminalClockingsStatus(sTerminalName, _
                                                    ClockRequestResult.Failed, sStatusMessage)
            End If
        End Try

    End Function

    
#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Makes repeated Dispose calls do nothing after the first one.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Channels are unregistered only on the first call, whether disposing is True or False.
        If Not Me.disposedValue Then
            JALLEVIO.Common.Max.Remoting.UnregisterChannels()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#End Region

End Class
