' Runs one data exchange between the desktop and the CMS and shows the result of each terminal in
' grdReport. A tick of tmrStart calls the routine for the mode. That routine builds the request
' DataSets, enlarges the window, fills the grid and hands the request to a Sender. The Sender
' reports back through SendingResult, which turns the progress bar into a countdown and starts
' tmrPrgBar. Every iGetStatusInterval ticks, tmrPrgBar_Tick polls the CMS over TCP with
' GetStatusForSending and passes the reply to AllReportsAreReceived, which rewrites grid rows
' until everything is reported or the countdown runs out. The field sendingProgress is the state
' that steps and close handlers share, and two completion flags decide when
' HandleDisplayFinishedTasks turns Cancel into Close.
Imports System
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Text

Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes
Imports JALLEVIO.CYLEBEX.Connection
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.CYLEBEX.Procedures.CommonProcedures
Imports JALLEVIO.CYLEBEX.Procedures.SysXcommon
Imports System.Diagnostics
Imports System.Windows.Forms
Imports JALLEVIO.CYLEBEX.DataManager
Imports JALLEVIO.Common.Max
Imports JALLEVIO.CRegWeb.Remoting.SyncClient
Imports JALLEVIO.CRegWeb.Remoting.Common

''' <summary>
''' Progress dialog with four modes, fixed by the constructor used: BRARALIX_Desktop sends tables,
''' BRARALIX_GetCl and SysX_GetCl collect clockings, and SysX_Desktop sends tables from SysX. Clock
''' terminals are handled on the UI thread, which keeps the window responsive with
''' Application.DoEvents and short sleeps. Web clocks are handled by SyncClient on m_remoteThread,
''' whose events are marshalled back to the UI thread.
''' </summary>
Public Class frmSendData

    ''' <summary>
    ''' Milliseconds to sleep after each visible progress step, so the bar visibly moves. Every
    ''' AbortSending check is delayed by this amount, so each extra check adds 150 ms to the
    ''' preparation.
    ''' </summary>
    Private Const pauseForPrgBar As Integer = 150
    ''' <summary>
    ''' Sender that carries the main request to the CMS. A new one is made for each run and given
    ''' SendingResult as its completion callback.
    ''' </summary>
    Private m_senderToCMS As Sender
    ''' <summary>
    ''' Counts tmrPrgBar ticks between status polls. When it reaches iGetStatusInterval it goes back
    ''' to 0 and one poll is made, so an interval of 20 polls on every 20th tick.
    ''' </summary>
    Private m_getStatusIndex As Integer = 0
    ''' <summary>
    ''' CMS endpoint that GetStatusForSending pings and connects to. It is set just before the
    ''' Sender starts, so polling always targets the address the request went to.
    ''' </summary>
    Private m_CMSendPoint As IPEndPoint
    ''' <summary>
    ''' Random run number from 1 to 65534 (Random.Next excludes its upper bound). It tags the
    ''' request passed to the Sender and every later 'sendingReportGET|' poll, so both refer to the
    ''' same run.
    ''' </summary>
    Private m_sendingIndex As Integer
    'param for poolling Sysx
    Private sCMSendPoint As String
    ''' <summary>
    ''' Database connection string in the SysX modes, used to load terminals and web clocks and sent
    ''' inside the CMS header table.
    ''' </summary>
    Private sConnectionStr As String
    ''' <summary>
    ''' Tables chosen for sending. Its length is the number of grid rows per terminal and the
    ''' divisor when AllReportsAreReceived estimates how many terminals are done.
    ''' </summary>
    Private selectedTables As CustomDataTypes.TableNames()
    ''' <summary>
    ''' Terminal IDs for the CMS part. TerminalsExist only tests that the array has an element, and
    ''' SendingResult sizes the waiting countdown from it.
    ''' </summary>
    Private selectedTermIDs As Integer()
    ''' <summary>
    ''' Web clock IDs. When this is Nothing or empty, TerminalsWebExist is False and no web worker
    ''' or web rows are created.
    ''' </summary>
    Private selectedWebClockIDs As Integer()
    ''' <summary>
    ''' Start and end of the time bank range. The CMS gets them as yyyy-MM-dd text and the web
    ''' update gets them as dates.
    ''' </summary>
    Private TimebankDateFrom As Date
    Private TimebankDateTo As Date
    ''' <summary>
    ''' Name and address per CMS terminal, read by the grid fills in the same order as
    ''' selectedTermIDs. CreateTerminalsDtForBRARALIX fills it in BRARALIX mode; the SysX modes pass
    ''' it to CreateTerminalsDt.
    ''' </summary>
    Private selectedCregStatuses As TerminalsStatus()
    ''' <summary>
    ''' Web clocks loaded from the database. Their names link grid rows to web results, to session
    ''' failures and to the success summaries.
    ''' </summary>
    Private selectedWebClocks As TerminalWeb()
    ''' <summary>
    ''' Short English reason exposed through GetStatus when a SysX run stops early, such as
    ''' 'Terminal list empty' or 'CMS address incorrect'. It stays Nothing when no early exit
    ''' happened.
    ''' </summary>
    Private sStatus As String = Nothing
    ''' <summary>
    ''' Timeout per terminal. It stays 600 unless a constructor gets a positive value, and it is
    ''' only passed to GetTimeoutValue when the waiting countdown is sized or advanced.
    ''' </summary>
    Private iTimeout As Integer = 600
    ''' <summary>
    ''' Shared run state, read after each DoEvents. Sending makes OldClosing refuse to close;
    ''' Not_Start means the user cancelled; Get_Status means polling is active; Force_Close and
    ''' Stop_GetStatus make a waiting poll give up.
    ''' </summary>
    Private sendingProgress As Procedures.SysXcommon.SendingStatus = Procedures.SysXcommon.SendingStatus.Ready
    ''' <summary>
    ''' Set by the constructor and never changed afterwards. The start dispatch, grid columns,
    ''' report parsing and exit texts all branch on it.
    ''' </summary>
    Private appMode As CustomDataTypes.ClientApplication = 0
    ''' <summary>
    ''' Table data passed in for the BRARALIX send and merged into its request by CollectCMSdataSet.
    ''' </summary>
    Private BRARALIX_tables As DataTable
    ''' <summary>
    ''' Terminal table whose Name column SetCMSAsOffLine matches against grid rows. The SysX
    ''' routines also store their terminal table here, so SendingResult and StartSysXSendingCreg can
    ''' mark those rows failed.
    ''' </summary>
    Private BRARALIX_terminals As DataTable
    Private BRARALIX_WebTerminals As DataTable
    ''' <summary>
    ''' Query list read by GetCMSIpEndPoint and GetSelectedTerminals. The BRARALIX send constructor
    ''' supplies it; CollectClockingsToBRARALIX loads it.
    ''' </summary>
    Private tableQueries As QueryToTable()
    ''' <summary>
    ''' Folder passed to every Sender. In SysX modes CreateFileSavingDir_SysX sets it to a SysX
    ''' folder under the user's application data, ending with a backslash.
    ''' </summary>
    Private m_filePath As String
    ''' <summary>
    ''' File listener for the BRARALIX clocking log, added to Trace by the clocking constructor.
    ''' </summary>
    Private trListener As TextWriterTraceListener
    ''' <summary>
    ''' True while trListener is registered. CloseLogFile clears it, so the listener is removed and
    ''' closed at most once.
    ''' </summary>
    Private m_bListenerIsCreated As Boolean = False
    ''' <summary>
    ''' Terminals found for BRARALIX clock collection. Its length is the count that completes that
    ''' run and the row count of its grid.
    ''' </summary>
    Private m_terminalList As Terminals()
    ''' <summary>
    ''' Terminal results counted so far during clock collection. AllTermMarkedAsReceived ends the
    ''' run when this equals the number of terminals.
    ''' </summary>
    Private iReceivedClockingCount As Integer
    ''' <summary>
    ''' Number of tmrPrgBar ticks between status polls. The SysX constructors turn a value of 0 or
    ''' less into 20, and the BRARALIX clocking constructor does the same with the loaded setting.
    ''' </summary>
    Private iGetStatusInterval As Integer
    ''' <summary>
    ''' Set on the first logging failure, so WriteLine shows its error box only once for the life of
    ''' the form.
    ''' </summary>
    Private m_reportedAboutLostLog As Boolean = False

    ''' <summary>
    ''' Web clock client. Because the field is declared WithEvents, assigning it attaches the Sync*
    ''' handlers below, which can then be raised from m_remoteThread.
    ''' </summary>
    Private WithEvents SyncClient As clsSyncClient
    ''' <summary>
    ''' Number of schedule weeks, passed to the web update as WeekCount.
    ''' </summary>
    Private iScheduleWeekRange As Integer

    ''' <summary>
    ''' Web service address. It goes into both web parameter objects and fills the address column of
    ''' every web clock row.
    ''' </summary>
    Private sRemoteURI As String
    ''' <summary>
    ''' Completion flag of the CMS part. AllTasksAreFinished also needs the web flag, so a part with
    ''' nothing to do is marked finished in advance.
    ''' </summary>
    Private m_TaskCregIsFinished As Boolean
    ''' <summary>
    ''' Completion flag of the web part. The worker thread sets it when its blocking call returns;
    ''' SessionStopped and the routines that find no web clocks set it too.
    ''' </summary>
    Private m_TaskWebRemoteIsFinished As Boolean
    ''' <summary>
    ''' Worker that runs the web update or request. When the form closes, GatherRunningThreads
    ''' checks only this thread.
    ''' </summary>
    Private m_remoteThread As Thread
    ''' <summary>
    ''' Set when a SysX send finds neither CMS terminals nor web clocks, so that
    ''' HandleDisplayFinishedTasks closes the window instead of waiting for the user.
    ''' </summary>
    Private bCloseFormFlag As Boolean = False

    ''' <summary>
    ''' Column names of grdReport. AddGridColumns adds the columns in the same order as the values
    ''' the fill methods pass to Rows.Add, so changing one order without the other puts data into
    ''' the wrong cells.
    ''' </summary>
    Private Const DGVSENDING_COLNAME_TERMINALID As String = "TerminalId"
    Private Const DGVSENDING_COLNAME_TERMINAL As String = "TerminalName"
    Private Const DGVSENDING_COLNAME_ENDPOINT As String = "IP"
    Private Const DGVSENDING_COLNAME_TABLE As String = "Table"
    Private Const DGVSENDING_COLNAME_STATUS As String = "Status"
    Private Const DGVSENDING_COLNAME_COMMENTS As String = "Comments"
    ''' <summary>
    ''' Hidden column with a three-character code per send row: table code, status digit (0 waiting,
    ''' 1 sent, 2 failed, 3 no data, 4 off line, 5 rejected) and comment character (a resend-count
    ''' digit, or n, f or c).
    ''' </summary>
    Private Const DGVSENDING_COLNAME_SYSCOLUMN As String = "SystemColumn"

    ''' <summary>
    ''' Constructor for sending data procedure in BRARALIX mode
    ''' </summary>
    ''' <param name="queriesForGettingTables">query the specify the tables to send</param>
    ''' <param name="selectedTablesNames">tables to be send</param>
    ''' <param name="terminalIDs">DB IDs of terminals, expected to be loaded by these tables</param>
    ''' <param name="tables">loaded tables</param>
    ''' <param name="selectedTerminals">selected terminals</param>
    ''' <param name="timeoutForOneTerminal">maximum timeout for send procedure with one terminal</param>
    ''' <param name="filePath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal queriesForGettingTables As QueryToTable(), _
                   ByVal selectedTablesNames As CustomDataTypes.TableNames(), _
                   ByVal terminalIDs As Integer(), _
                   ByVal tables As DataTable, _
                   ByVal selectedTerminals As DataTable, _
                   ByVal timeoutForOneTerminal As Integer, _
                      ByVal getStatusInterval As Integer, _
                   ByVal filePath As String)
        ' Must run first, because every later step sets properties on the designer's controls.
        Me.InitializeComponent()

        appMode = ClientApplication.BRARALIX
        sendingProgress = Procedures.SysXcommon.SendingStatus.Ready

        Me.tableQueries = queriesForGettingTables
        Me.selectedTables = selectedTablesNames
        Me.selectedTermIDs = terminalIDs

        Me.BRARALIX_tables = tables
        Me.BRARALIX_terminals = selectedTerminals

        Me.m_filePath = filePath

        ' A timeout of 0 or less keeps the default of 600.
        If timeoutForOneTerminal > 0 Then Me.iTimeout = timeoutForOneTerminal
        Me.iGetStatusInterval = getStatusInterval

        ' Builds the small starting layout and draws a new run number before the form is shown.
        Me.InitialSettingsSendData()

        ' Replaces the maximum of 8 that InitialSettingsSendData just set. SendingResult resets
        ' the bar again once the request is out.
        Me.prgUpdateCreg.Maximum = 5

        ' The BRARALIX send path sends no web clocks here, so only the creg part is awaited.
        Me.m_TaskWebRemoteIsFinished = True

    End Sub

    ''' <summary>
    ''' Constructor for receiving of clockings in BRARALIX mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal connectionString As String, _
                   ByVal sTerminalsIDs As String, _
                   ByVal UserID As Integer, _
                      ByVal filePath As String)
        ' Creates the controls before the clocking setup changes them.
        Me.InitializeComponent()

        appMode = ClientApplication.POKcollectCl

        ' Builds the clocking start layout: a 6-step bar and a new run number.
        Me.InitialSettingsCollectClockings()
        ' filePath is joined to 'cmslog' without a separator, so it must end with one. The log
        ' file then sits at cmslog\CollectClockings.log under that folder.
        CMSclientCommon.checkDir(filePath & "cmslog")
        m_bListenerIsCreated = CMSclientCommon.CreateTraceWriter(filePath & "cmslog\CollectClockings.log", trListener)
        ' The file gets Trace output only when the writer was created. AutoFlush writes each line
        ' at once, so the log is complete even if the run is broken off.
        If m_bListenerIsCreated Then
            Trace.Listeners.Add(trListener)
            Trace.AutoFlush = True
        End If

        ' Opening marker and start time. CloseLogFile writes the matching closing lines.
        WriteLine("////////// Get Clocking started //////////////")
        WriteLine("Time: " & Now.ToString)

        ' Loads the settings object shared through frmUpdateCMS, then overrides the connection,
        ' terminal IDs and user with the arguments. CollectClockingsToBRARALIX later reads the
        ' terminal IDs and user from there.
        frmUpdateCMS.m_AppSettings = CommonProcedures.LoadApplicationSettings("XML files\configs.xml")
        frmUpdateCMS.m_AppSettings.ConnectionString = connectionString
        frmUpdateCMS.m_AppSettings.sTerminalsIds = sTerminalsIDs
        frmUpdateCMS.m_AppSettings.iUserID = UserID
        ' A missing or non-positive status interval falls back to 20 ticks.
        If frmUpdateCMS.m_AppSettings.iStatusInterval <= 0 Then frmUpdateCMS.m_AppSettings.iStatusInterval = 20
        Me.iGetStatusInterval = frmUpdateCMS.m_AppSettings.iStatusInterval
        ' Later Sender instances write under this same folder.
        m_filePath = filePath

        'tables are not needed.
        ReDim selectedTermIDs(0)
        ' One element makes TerminalsExist True, so the grid and label are built.
        ' CollectClockingsToBRARALIX replaces the array with the loaded IDs when any are found.
        selectedTermIDs(0) = 1
        ' This mode sends nothing to web clocks, so the run completes on the CMS part alone.
        m_TaskWebRemoteIsFinished = True

    End Sub

    ''' <summary>
    ''' Constructor for sending data from SysX
    ''' </summary>
    ''' <param name="CMSaddress"></param>
    ''' <param name="conStr"></param>
    ''' <param name="terminalIDs"></param>
    ''' <param name="UserID"></param>
    ''' <param name="timeoutForOneTerminal"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal CMSaddress As String, _
                   ByVal conStr As String, _
                   ByVal terminalIDs As Integer(), _
                   ByVal UserID As Integer, _
                   ByVal timeoutForOneTerminal As Integer, _
                      ByVal getStatusInterval As Integer)
        ' Creates the controls before the SysX clocking setup changes them.
        Me.InitializeComponent()

        ' This constructor gets no web clock list, so selectedWebClockIDs stays Nothing.
        ' _CollectClockingsToSysX then finds the web clocks empty and marks the web part finished.
        appMode = ClientApplication.SysXcollectCl

        ' Puts the window in the clocking start state with a new run number.
        Me.InitialSettingsCollectClockings()

        sCMSendPoint = CMSaddress
        sConnectionStr = conStr
        selectedTermIDs = terminalIDs
        ' The user ID is stored in the shared settings because the clocking header table reads it
        ' from there.
        frmUpdateCMS.m_AppSettings.iUserID = UserID

        ' Non-positive arguments keep the 600 default timeout and a polling interval of 20 ticks.
        If timeoutForOneTerminal > 0 Then Me.iTimeout = timeoutForOneTerminal
        If getStatusInterval > 0 Then
            iGetStatusInterval = getStatusInterval
        Else
            iGetStatusInterval = 20
        End If
        ' Points m_filePath at the SysX folder so the Sender has somewhere to write.
        CreateFileSavingDir_SysX()

    End Sub

    ''' <summary>
    ''' Puts the window in its small starting state: grid and web controls hidden, 160 pixels high,
    ''' an 8-step bar for the preparation steps, cancel enabled, and a new random run number.
    ''' </summary>
    Private Sub InitialSettingsSendData()

        Me.grdReport.Visible = False
        Me.SendingWebVisible = False
        Me.btnCancel.Enabled = True

        ' Only the notification labels and the bar fit at this height. ModifyFormForSendData or
        ' ModifyFormForDataExchange enlarges the window later.
        Me.Height = 160

        Me.prgUpdateCreg.Maximum = 8
        Me.prgUpdateCreg.Minimum = 0

        Me.prgUpdateCreg.Value = 0

        Me.prgUpdateCreg.Step = 1

        Me.Text = My.Resources.SysXsendData.formCaption

        Me.lblWaitNotification.Text = My.Resources.SysXsendData.startingFormCapt
        Me.lblProgressCreg.Text = My.Resources.SysXsendData.startingFormTxt

        Dim rnd As New Random()
        ' The run number is drawn again in every new form, so two windows opened one after another
        ' normally poll for different runs.
        Me.m_sendingIndex = rnd.Next(1, 65535)

    End Sub

    ''' <summary>
    ''' The same starting state for clock collection, with a 6-step bar and the clocking caption.
    ''' The web group starts hidden until the mode is known.
    ''' </summary>
    Private Sub InitialSettingsCollectClockings()

        Me.grdReport.Visible = False
        Me.btnCancel.Enabled = True
        Me.Height = 160

        With Me.grdReport
            ' Parks the hidden grid below the bar. AdjustControlLocations moves it again when the
            ' layout for the mode is applied.
            .Location = New Point(9, 130)
        End With

        Me.prgUpdateCreg.Maximum = 6
        Me.prgUpdateCreg.Minimum = 0
        Me.prgUpdateCreg.Value = 0
        Me.prgUpdateCreg.Step = 1

        Me.Text = My.Resources.SysXsendData.formCollectClCaption

        Me.lblWaitNotification.Text = My.Resources.SysXsendData.startingFormCapt
        Me.lblProgressCreg.Text = My.Resources.SysXsendData.startingFormTxt
        Dim rnd As New Random()
        Me.m_sendingIndex = rnd.Next(1, 65535)
        Me.SendingWebVisible = False
    End Sub

    ''' <summary>
    ''' m_filePath keeps its trailing backslash for later use. The check and CreateDirectory get the
    ''' path without it, so '...\SysX\' becomes '...\SysX'.
    ''' </summary>
    Private Sub CreateFileSavingDir_SysX()
        m_filePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\SysX\"
        Dim sPath As String = m_filePath.Substring(0, m_filePath.Length - 1)
        If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
    End Sub

    ''' <summary>
    ''' Get status of some operation
    ''' </summary>
    ''' <value>status of operation</value>
    ''' <returns>description of operation status</returns>
    ''' <remarks>property can be send from sysX applications</remarks>
    Public ReadOnly Property GetStatus() As String
        Get
            ' Nothing unless one of the early exits in the SysX routines stored a reason.
            Return sStatus
        End Get
    End Property


    ''' <summary>
    ''' Turns the selected terminal table into status entries, reading the ID, Name and IPEndPoint
    ''' columns of each row. The row order becomes the order of the grid rows. A missing or empty
    ''' table gives Nothing, and a DBNull in any of these columns makes the CInt or CStr conversion
    ''' throw.
    ''' </summary>
    Private Function CreateTerminalsDtForBRARALIX(ByVal terminalsDt As DataTable) As TerminalsStatus()
        If IsNothing(terminalsDt) OrElse terminalsDt.Rows.Count < 1 Then Return Nothing
        Dim sIDtext As String = "ID"
        Dim sNameText As String = "Name"
        Dim sAddressText As String = "IPEndPoint"
        Dim cregStatuses(0 To terminalsDt.Rows.Count - 1) As TerminalsStatus
        For i As Integer = 0 To terminalsDt.Rows.Count - 1
            cregStatuses(i).TerminalId = CInt(terminalsDt.Rows(i).Item(sIDtext))
            cregStatuses(i).Name = CStr(terminalsDt.Rows(i).Item(sNameText))
            cregStatuses(i).address = CStr(terminalsDt.Rows(i).Item(sAddressText))
        Next
        Return cregStatuses
    End Function

    ''' <summary>
    ''' The work is handed to tmrStart, so it starts from the message loop after Load returns and
    ''' the window can appear before the first long step.
    ''' </summary>
    Private Sub frmSendData_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tmrStart.Enabled = True
    End Sub

    ''' <summary>
    ''' Shows the closing texts and empties the bar. In BRARALIX clocking mode it first writes the
    ''' closing lines and releases the log file.
    ''' </summary>
    Private Sub UpdateCloseText()
        If appMode = ClientApplication.POKcollectCl Then CloseLogFile()
        lblWaitNotification.Text = My.Resources.Messages.txtWait
        lblProgressCreg.Text = My.Resources.Messages.txtClosingApp
        prgUpdateCreg.Value = prgUpdateCreg.Minimum
    End Sub

    ''' <summary>
    ''' Closing is refused while OldClosing reports a send in progress, or while the user declines
    ''' to stop the web worker. Both checks must pass before the form closes.
    ''' </summary>
    Private Sub frmSendData_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim bCanClose As Boolean
        Dim bNoThreadsRunning As Boolean

        bCanClose = OldClosing()

        If Not bCanClose Then
            e.Cancel = True
            Return
        End If

        bNoThreadsRunning = IsNoCommunicationRunning()

        If Not bNoThreadsRunning Then
            e.Cancel = True
            Return
        End If

    End Sub


    ''' <summary>
    ''' Decides from sendingProgress whether closing may go on, and moves the state so that code
    ''' waiting lower on the stack stops. Only Sending refuses; every other state allows the close.
    ''' </summary>
    Private Function OldClosing() As Boolean

        If sendingProgress = Procedures.SysXcommon.SendingStatus.Ready Then
            ' Nothing has been handed to a Sender yet. Not_Start makes the next AbortSending call
            ' return True, so the routine that is still preparing stops.
            sendingProgress = Procedures.SysXcommon.SendingStatus.Not_Start
            If appMode = ClientApplication.POKcollectCl Then CloseLogFile()

        ElseIf sendingProgress = Procedures.SysXcommon.SendingStatus.Sending Then
            Return False

        ElseIf sendingProgress = Procedures.SysXcommon.SendingStatus.Waiting_CMS Then
            ' Reached while SendingResult is pumping messages. Not_Start makes it return before it
            ' starts the poll timer.
            UpdateCloseText()
            sendingProgress = Procedures.SysXcommon.SendingStatus.Not_Start
            Application.DoEvents()

        ElseIf sendingProgress = Procedures.SysXcommon.SendingStatus.Get_Status Then
            UpdateCloseText()
            ' A poll may be waiting inside GetStatusForSending. Either state makes its loop close
            ' the socket and return '[no signal]', and DoEvents between them lets pending messages
            ' run under each value.
            sendingProgress = Procedures.SysXcommon.SendingStatus.Force_Close
            Application.DoEvents()
            sendingProgress = Procedures.SysXcommon.SendingStatus.Stop_GetStatus
            Application.DoEvents()

        End If

        Return True

    End Function

    ''' <summary>
    ''' Only the web worker is tracked. The CMS part is held back through sendingProgress in
    ''' OldClosing instead.
    ''' </summary>
    Private Function GatherRunningThreads() As List(Of Threading.Thread)
        Dim threadsList As New List(Of Threading.Thread)

        If IsThreadRunning(m_remoteThread) Then threadsList.Add(m_remoteThread)

        Return threadsList

    End Function

    ''' <summary>
    ''' Returns True at once when no worker is alive. Otherwise the user decides: No keeps the form
    ''' open, and Yes asks the web client to stop and shows a wait dialog for the threads with a
    ''' limit of 30 before closing goes on.
    ''' </summary>
    Private Function IsNoCommunicationRunning() As Boolean
        Dim threadsList As List(Of Threading.Thread) = GatherRunningThreads()
        If threadsList.Count = 0 Then Return True

        'Otherwise, let us ask the User whether to cancel the communication.
        Dim stopCaption As String = My.Resources.Messages.txtStopWarningCaption
        Dim stopText As String = My.Resources.Messages.txtStopWarningText
        Dim dlgres As System.Windows.Forms.DialogResult = _
                        MessageBox.Show(stopText, stopCaption, _
                                        MessageBoxButtons.YesNo, _
                                        MessageBoxIcon.Exclamation)
        If dlgres = Windows.Forms.DialogResult.No Then Return False

        'Otherwise, let us force closing all communication.
        SyncClient.TerminateThread = 1
        Dim maxTime As Integer = 30
        Dim threadsFinish As New JALLEVIO.Common.Max.FormThreadsFinish.frmFinishThreads(threadsList, maxTime)
        ' Modal, so FormClosing does not return until that dialog is closed.
        threadsFinish.ShowDialog(Me)

        Return True

    End Function


    Private Sub tmrStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStart.Tick
        ' The timer is switched off first, so the tick runs only once and a slow routine is not
        ' started again by another tick.
        tmrStart.Enabled = False
        If appMode = ClientApplication.BRARALIX Then
            _SendDataFromBRARALIX()
        ElseIf appMode = ClientApplication.SystemX Then
            _SendDataFromSysX()
        ElseIf appMode = ClientApplication.POKcollectCl Then
            CollectClockingsToBRARALIX()
        ElseIf appMode = ClientApplication.SysXcollectCl Then
            _CollectClockingsToSysX()
        End If
    End Sub

    ''' <summary>
    ''' Advances the bar, lets pending UI messages run, then pauses. A Cancel click during DoEvents
    ''' runs Close, and OldClosing turns Ready into Not_Start; the caller sees the True result and
    ''' stops. Returns False while the run may go on.
    ''' </summary>
    Private Function AbortSending() As Boolean
        prgUpdateCreg.PerformStep()
        Application.DoEvents()
        System.Threading.Thread.Sleep(pauseForPrgBar)

        If sendingProgress = Procedures.SysXcommon.SendingStatus.Not_Start Then
            Return True
        End If
        Return False
    End Function

    Private Sub SendDataFromBRARALIX() 'this is old function
        lblWaitNotification.Text = My.Resources.Messages.prgNotif0
        lblProgressCreg.Text = My.Resources.Messages.prgText0_0

        If AbortSending() Then Exit Sub

        Dim sHost As IPEndPoint
        Dim cmsRequest As New DataSet

        sHost = CMSclientCommon.GetCMSIpEndPoint(tableQueries)
        If IsNothing(sHost) Then

            WriteLine("@Er@" & Now.ToString & "|" & My.Resources.Messages.txtSendTables3 & "|" & My.Resources.Messages.captSendTable3 & "|16")
            CMessageBox.Show(My.Resources.Messages.txtSendTables3, My.Resources.Messages.captSendTable3, MessageBoxButtons.OK, MessageBoxIcon.Error)

            lblWaitNotification.Text = My.Resources.Messages.txtWait
            lblProgressCreg.Text = My.Resources.Messages.txtClosingApp
            prgUpdateCreg.Value = prgUpdateCreg.Minimum
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        lblProgressCreg.Text = My.Resources.Messages.prgText0_1
        If AbortSending() Then Exit Sub

        selectedCregStatuses = CreateTerminalsDtForBRARALIX(BRARALIX_terminals)
        cmsRequest = CMSclientCommon.CollectCMSdataSet(MessageType.All_Data_Request, _
                                            BRARALIX_tables, BRARALIX_terminals, _
                                            m_sendingIndex)

        lblProgressCreg.Text = My.Resources.Messages.prgText0_2
        If AbortSending() Then Exit Sub
        Try
            btnCancel.Enabled = False

            sendingProgress = Procedures.SysXcommon.SendingStatus.Sending
            Application.DoEvents()

            System.Threading.Thread.Sleep(pauseForPrgBar)

            m_CMSendPoint = sHost

            m_senderToCMS = New Sender(Me, New Sender.SendingResult(AddressOf SendingResult), m_filePath)

            m_senderToCMS.StartSending(m_sendingIndex)
            m_senderToCMS.SetData(cmsRequest, sHost, MessageType.msgPOKclient, m_sendingIndex, CustomDataTypes.FileType.undefined)
        Catch ex As Exception
            m_senderToCMS = Nothing

            btnCancel.Enabled = True
            WriteLine(String.Format(My.Resources.logText.sendingStartFailed, Now.ToString))
            sendingProgress = Procedures.SysXcommon.SendingStatus.Waiting_CMS
            tmrCloseForm.Enabled = True
            Exit Sub
        End Try

        lblProgressCreg.Text = My.Resources.Messages.prgText0_3
        prgUpdateCreg.PerformStep()
    End Sub

    ''' <summary>
    ''' Start to send data or ask to collect data
    ''' </summary>
    ''' <param name="myMessage">data to be send</param>
    ''' <param name="hostEndPoint">address of remote device</param>
    ''' <param name="msgType">action code</param>
    ''' <returns>true is operation is started successfully</returns>
    ''' <remarks></remarks>
    Private Function SendingDataOrGetClIsStarted(ByVal myMessage As Object, _
                                                 ByVal hostEndPoint As IPEndPoint, _
                                                 ByVal msgType As MessageType) As Boolean
        Try
            ' A run cancelled during the earlier steps does not start, and the caller stops too.
            If sendingProgress = Procedures.SysXcommon.SendingStatus.Not_Start Then Return False

            ' With Cancel disabled and the state at Sending, closing is refused until
            ' SendingResult reports back.
            btnCancel.Enabled = False

            sendingProgress = Procedures.SysXcommon.SendingStatus.Sending
            Application.DoEvents()

            System.Threading.Thread.Sleep(pauseForPrgBar)

            m_CMSendPoint = hostEndPoint

            ' A new Sender for each run. StartSending and SetData get the same run number that
            ' later polls ask about.
            m_senderToCMS = New Sender(Me, New Sender.SendingResult(AddressOf SendingResult), m_filePath)

            m_senderToCMS.StartSending(m_sendingIndex)
            m_senderToCMS.SetData(myMessage, hostEndPoint, msgType, m_sendingIndex, CustomDataTypes.FileType.undefined)
        Catch ex As Exception
            ' If the Sender cannot start, the state becomes Waiting_CMS so the form may close, the
            ' CMS part ends through tmrCloseForm, and False tells the caller to stop.
            m_senderToCMS = Nothing

            btnCancel.Enabled = True
            WriteLine(String.Format(My.Resources.logText.sendingStartFailed, Now.ToString))
            sendingProgress = Procedures.SysXcommon.SendingStatus.Waiting_CMS
            tmrCloseForm.Enabled = True
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' BRARALIX clock collection: loads the query list, selects terminals from the configured IDs, finds
    ''' the CMS address, builds the request, then sends it.
    ''' </summary>
    Private Sub CollectClockingsToBRARALIX()
        lblWaitNotification.Text = My.Resources.Messages.prgText_getClock1
        lblProgressCreg.Text = My.Resources.Messages.prgText0_0

        If AbortSending() Then Exit Sub

        ' The query list is used both by GetSelectedTerminals and by GetCMSIpEndPoint below.
        tableQueries = CMSclientCommon.GetQueryList()

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock2
        If AbortSending() Then Exit Sub

        ' Selects terminals with the ID text that the constructor stored in the shared settings.
        m_terminalList = CMSclientCommon.GetSelectedTerminals(tableQueries, frmUpdateCMS.m_AppSettings.sTerminalsIds)

        ' When terminals are found, their IDs replace the one-element placeholder, so the ID count
        ' matches m_terminalList.
        If Not IsNothing(m_terminalList) AndAlso m_terminalList.Length > 0 Then
            ReDim selectedTermIDs(m_terminalList.Length - 1)
            For i As Integer = 0 To m_terminalList.Length - 1
                selectedTermIDs(i) = m_terminalList(i).TerminalId
            Next
        End If

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock3
        If AbortSending() Then Exit Sub

        'analyze the results
        If IsNothing(m_terminalList) Then
            'list is empty
            WriteLine("@Er@" & Now.ToString & "|" & My.Resources.Messages.txtListEmpty & "|" & My.Resources.Messages.captListEmpty & "|48")
            ' Reached only when GetSelectedTerminals returned Nothing. A zero-length array skips
            ' this branch and goes on to the address lookup.
            CMessageBox.Show(My.Resources.Messages.txtListEmpty, My.Resources.Messages.captListEmpty, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            lblProgressCreg.Text = My.Resources.Messages.txtGetClockTermPrg
            lblWaitNotification.Text = My.Resources.Messages.txtGetClockTermNotif
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        ' Without a CMS address the run ends with an error box, and tmrCloseForm finishes the CMS
        ' part.
        Dim sHost As IPEndPoint = CMSclientCommon.GetCMSIpEndPoint(tableQueries)
        If IsNothing(sHost) Then
            WriteLine("@Er@" & Now.ToString & "|" & My.Resources.Messages.txtGetCMSipEr & "|" & My.Resources.Messages.captGetCMSipEr & "|16")
            CMessageBox.Show(My.Resources.Messages.txtGetCMSipEr, My.Resources.Messages.captGetCMSipEr, MessageBoxButtons.OK, MessageBoxIcon.Error)

            lblWaitNotification.Text = My.Resources.Messages.txtWait
            lblProgressCreg.Text = My.Resources.Messages.txtClosingApp
            prgUpdateCreg.Value = prgUpdateCreg.Minimum
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        'Prepare the message
        Dim cmsRequest As New DataSet

        ' The request is the CMS client header table joined with a table of the terminals in
        ' m_terminalList.
        cmsRequest = CollectDataSetForClocking()


        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock4
        If AbortSending() Then Exit Sub

        WriteLine("[" & Now.ToString & "] User ID " & frmUpdateCMS.m_AppSettings.iUserID.ToString & " has asked for clockings.")
        ' The window is enlarged and the grid filled before the request goes out, so every reply
        ' finds its rows.
        ModifyFormForDataExchange()
        ' False means the run was cancelled or the Sender failed to start. The failure path has
        ' already scheduled tmrCloseForm.
        If Not SendingDataOrGetClIsStarted(cmsRequest, sHost, MessageType.msgPOKclient) Then Exit Sub
        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock5
        prgUpdateCreg.PerformStep()
        Exit Sub
    End Sub

    Private Sub CollectClockingsToSysX()

        lblWaitNotification.Text = My.Resources.Messages.prgNotif_getClock
        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock1

        If AbortSending() Then Exit Sub

        Dim dtTerminals As DataTable = Nothing

        Dim dsRequestNetwork As DataSet = Nothing
        Dim dtCMSsystemCreg As DataTable

        Dim dtCMSsystem(0 To 1) As DataTable

        dtTerminals = CreateTerminalsDt(sConnectionStr, selectedTermIDs, selectedCregStatuses)

        If Not IsNothing(dtTerminals) Then dtCMSsystem(1) = dtTerminals

        If IsNothing(dtTerminals) Then
            sStatus = "Terminal list empty"
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock2
        If AbortSending() Then Exit Sub

        Dim CMSendPoint As System.Net.EndPoint = AnalyzeCMSaddress(sCMSendPoint)
        If IsNothing(CMSendPoint) Then
            sStatus = "CMS address incorrect"
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        Dim rnd As New Random()

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock3
        If AbortSending() Then Exit Sub


        dtCMSsystemCreg = CommonProcedures.CreateCMSclientDataTable(MessageType.Data_Request, _
                        m_sendingIndex, _
                        m_sendingIndex, _
                        CMSRequestType.rqSendClocking, _
                        ClientApplication.SystemX, _
                        sConnectionStr, frmUpdateCMS.m_AppSettings.iUserID)

        dtCMSsystem(0) = dtCMSsystemCreg

        dsRequestNetwork = JoinDataTables(dtCMSsystem)

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock4
        If AbortSending() Then Exit Sub

        WriteLine("[" & Now.ToString & "] User ID " & frmUpdateCMS.m_AppSettings.iUserID.ToString & " has asked for clockings.")


        If SendingDataOrGetClIsStarted(dsRequestNetwork, CType(CMSendPoint, IPEndPoint), MessageType.msgPOKclient) Then
            lblProgressCreg.Text = My.Resources.Messages.prgText_getClock5
            prgUpdateCreg.PerformStep()
        End If

    End Sub

    ''' <summary>
    ''' Runs once per enable. It does not close the window itself unless bCloseFormFlag is set. It
    ''' marks the CMS part finished and lets HandleDisplayFinishedTasks update the display.
    ''' </summary>
    Private Sub tmrCloseForm_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCloseForm.Tick
        tmrCloseForm.Enabled = False
        m_TaskCregIsFinished = True
        HandleDisplayFinishedTasks()
    End Sub

    ''' <summary>
    ''' One tick of the waiting phase. The bar is a countdown: each tick adds a step, and reaching
    ''' Maximum means the wait ran out. On every iGetStatusInterval-th tick the CMS is polled, and
    ''' the reply decides whether waiting goes on.
    ''' </summary>
    Private Sub tmrPrgBar_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPrgBar.Tick
        ' The timer is stopped during the tick because a poll can pump messages for up to a
        ' minute. It is enabled again at the end only if waiting continues.
        tmrPrgBar.Enabled = False
        ' The bar was filled elsewhere before this tick, for example by AllReportsAreReceived or
        ' SetCMSAsOffLine, so the run is closed as complete rather than timed out.
        If prgUpdateCreg.Value = prgUpdateCreg.Maximum Then
            PrepareFormForExit(False)
            Exit Sub
        Else
            m_getStatusIndex = m_getStatusIndex + 1
            If m_getStatusIndex = iGetStatusInterval Then
                m_getStatusIndex = 0
                ' The request text is 'sendingReportGET|' plus the run number. With run number
                ' 4321, GetStatusForSending puts 's' in front and sends 'ssendingReportGET|4321'.
                Dim sStatusRaport As String = CStr(GetStatusForSending("sendingReportGET|" & m_sendingIndex.ToString))
                Select Case sStatusRaport
                    Case "", "connection is timed out"
                        ' An empty reply (failed ping or nothing read) and the reply-wait limit
                        ' both end the run with an error box.
                        WriteLine("@Er@" & Now.ToString & "|" & My.Resources.Messages.txtConnectionTimeout & "|" & My.Resources.Messages.captConnectionFailed & "|16")
                        CMessageBox.Show(My.Resources.Messages.txtConnectionTimeout, My.Resources.Messages.captConnectionFailed, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        tmrCloseForm.Enabled = True
                        Exit Sub

                    ' Connection failure, or a stop requested while closing. Any error box was
                    ' already shown inside GetStatusForSending.
                    Case "[no signal]"
                        tmrCloseForm.Enabled = True
                        Exit Sub
                    ' 'empty' means there is no news yet, so the countdown simply goes on.
                    Case "empty"
                    Case Else
                        ' Any other text is parsed as report lines. True means the run completed
                        ' and the exit was already prepared, so this tick must not re-enable the
                        ' timer.
                        If AllReportsAreReceived(sStatusRaport) Then Exit Sub
                End Select
            End If

        End If
        ' The step comes after the poll. With a Maximum of 100 the timeout is declared on the
        ' 100th tick that ends without completion.
        prgUpdateCreg.PerformStep()
        If prgUpdateCreg.Value = prgUpdateCreg.Maximum Then
            PrepareFormForExit(True)
            Exit Sub
        Else
            tmrPrgBar.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Ends the waiting phase. It hides the bars, turns Cancel into Close and sets a summary text
    ''' chosen by mode and by byTimeOut. It then stops any active poll and finishes the CMS part
    ''' through tmrCloseForm.
    ''' </summary>
    Private Sub PrepareFormForExit(ByVal byTimeOut As Boolean)
        tmrPrgBar.Enabled = False

        prgUpdateCreg.Visible = False
        prgUpdateWeb.Visible = False
        lblProgressCreg.Visible = False
        btnCancel.Text = My.Resources.SysXsendData.txtClose

        If byTimeOut Then
            Select Case appMode
                Case CustomDataTypes.ClientApplication.BRARALIX, CustomDataTypes.ClientApplication.SystemX
                    lblWaitNotification.Text = My.Resources.SysXsendData.txtSomeReportsNotReceived
                    '"At least one report from CMS was't received by timeout. See log for more info."
                Case CustomDataTypes.ClientApplication.POKcollectCl, CustomDataTypes.ClientApplication.SysXcollectCl
                    lblWaitNotification.Text = My.Resources.SysXsendData.txtSomeTermNotReceived
                    '"At least one terminal wasn't received. See log for more info."
            End Select

        Else

            Select Case appMode
                Case CustomDataTypes.ClientApplication.BRARALIX, CustomDataTypes.ClientApplication.SystemX
                    lblWaitNotification.Text = My.Resources.SysXsendData.txtAllReportsAreReceived
                    '"Received report about all table from CMS"
                Case CustomDataTypes.ClientApplication.POKcollectCl, CustomDataTypes.ClientApplication.SysXcollectCl
                    lblWaitNotification.Text = My.Resources.SysXsendData.txtAllClAreReceived
                    '"All information were received from CMS"
            End Select
        End If

        ' As in OldClosing, Get_Status moves through Force_Close to Stop_GetStatus, so a poll
        ' waiting lower on the stack gives up.
        If sendingProgress = Procedures.SysXcommon.SendingStatus.Get_Status Then
            sendingProgress = Procedures.SysXcommon.SendingStatus.Force_Close
            Application.DoEvents()
            sendingProgress = Procedures.SysXcommon.SendingStatus.Stop_GetStatus
            Application.DoEvents()
        End If

        tmrCloseForm.Enabled = True

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Disabled first, so a second click cannot start another Close while the closing checks
        ' run.
        Me.btnCancel.Enabled = False
        ' In BRARALIX clocking mode the log is released before Close. The flag in CloseLogFile
        ' makes the later call from OldClosing skip the release.
        If appMode = ClientApplication.POKcollectCl Then CloseLogFile()
        Me.Close()
    End Sub


    Private Function FormCanBeClosed() As Boolean

    End Function
    ''' <summary>
    ''' Write message in the log writer having protection from exceptions
    ''' </summary>
    ''' <param name="sText">message to be logged</param>
    ''' <remarks>Shows error message about lost connection to the user one time</remarks>
    Private Sub Write(ByVal sText As String)
        Try
            Trace.Write(sText)
        Catch ex As Exception
            If Not m_reportedAboutLostLog Then
                m_reportedAboutLostLog = True
                MessageBox.Show(My.Resources.Messages.logConnectionLost, My.Resources.Messages.logCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If
        End Try


    End Sub
    ''' <summary>
    ''' Write message string in the log writer having protection from exceptions
    ''' </summary>
    ''' <param name="sText">message to be logged</param>
    ''' <remarks>Shows error message about lost connection to the user one time</remarks>
    Private Sub WriteLine(ByVal sText As String)
        Try
            ' Trace.WriteLine writes to every registered listener, including the log file when it
            ' was added. Any exception is swallowed after the one-time notice.
            Trace.WriteLine(sText)
        Catch ex As Exception
            If Not m_reportedAboutLostLog Then
                m_reportedAboutLostLog = True
                MessageBox.Show(My.Resources.Messages.logConnectionLost, My.Resources.Messages.logCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the comma-separated list of table numbers for the CMS header, converting each enum
    ''' value to its byte value. For example, tables with values 1 and 4 give '1,4'. A missing or
    ''' empty array gives String.Empty, which _SendDataFromSysX treats as nothing to send.
    ''' </summary>
    Private Function ConvertTableEnumToIndexList(ByVal tables As CustomDataTypes.TableNames()) As String
        If IsNothing(tables) OrElse tables.Length < 1 Then Return String.Empty
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To tables.Length - 1
            If sb.Length > 0 Then
                sb.Append("," & CByte(tables(i)))
            Else
                sb.Append(CStr(CByte(tables(i))))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Callback handed to each Sender. It reports whether the request reached the CMS. On success
    ''' it turns the bar into a countdown sized for the terminals and starts tmrPrgBar; on failure
    ''' it marks the rows failed and ends the CMS part.
    ''' </summary>
    Private Sub SendingResult(ByVal result As Boolean, ByVal SendId As Integer)

        ' Waiting_CMS lets OldClosing accept a close during the DoEvents below. That close sets
        ' Not_Start, which the check after the sleep detects.
        sendingProgress = Procedures.SysXcommon.SendingStatus.Waiting_CMS
        Application.DoEvents()

        WriteLine("Message " & SendId & " is sent: " & result)
        lblProgressCreg.Text = My.Resources.SysXsendData.sendTxt3

        prgUpdateCreg.PerformStep()
        Application.DoEvents()

        System.Threading.Thread.Sleep(pauseForPrgBar)

        If result Then
            ' The user closed the window while messages were pumped, so polling is not started.
            If sendingProgress = Procedures.SysXcommon.SendingStatus.Not_Start Then Exit Sub

            ' The first poll comes a full interval after the countdown starts.
            m_getStatusIndex = 0

            ' From here a close stops polling through Force_Close and Stop_GetStatus instead of
            ' being refused.
            sendingProgress = Procedures.SysXcommon.SendingStatus.Get_Status
            Application.DoEvents()

            lblWaitNotification.Text = My.Resources.SysXsendData.txtWaitCMSreport
            lblProgressCreg.Text = ""
            ' Maximum is derived by GetTimeoutValue from the selected terminal IDs and iTimeout.
            ' It sets how many ticks pass before the wait counts as timed out.
            prgUpdateCreg.Maximum = CMSclientCommon.GetTimeoutValue(selectedTermIDs, iTimeout)
            prgUpdateCreg.Minimum = 0
            prgUpdateCreg.Value = 0
            prgUpdateCreg.Step = 1
            tmrPrgBar.Enabled = True
        Else
            Select Case appMode
                Case CustomDataTypes.ClientApplication.BRARALIX, CustomDataTypes.ClientApplication.SystemX
                    ' Both branches mark the rows of BRARALIX_terminals, which in SysX modes holds
                    ' the SysX terminal table.
                    SetCMSAsOffLine(BRARALIX_terminals, grdReport)
                Case CustomDataTypes.ClientApplication.POKcollectCl, CustomDataTypes.ClientApplication.SysXcollectCl
                    SetCMSAsOffLine(BRARALIX_terminals, grdReport)
            End Select
            ' Nothing will be polled, so the CMS part is finished now and the display is updated.
            m_TaskCregIsFinished = True
            HandleDisplayFinishedTasks()
        End If
    End Sub

    ''' <summary>
    ''' The method that send one string message and rerute the tesult of sending 
    ''' </summary>
    ''' <param name="myMessage">the massage that is to send</param>
    ''' <returns>True - the message is delivared correctly; False - the massage is not delivared</returns>
    ''' <remarks></remarks>
    Private Function GetStatusForSending(ByVal myMessage As String) As Object
        Dim s As String
        ' Read buffer of 1001 bytes (upper bound 1000). Longer replies are read in chunks and
        ' appended.
        Dim Bytes(1000) As Byte
        'check the the network is connected
        If (My.Computer.Network.Ping(m_CMSendPoint.Address.ToString(), 1000) = False) Then Return String.Empty
        ' Each poll opens its own connection and closes it before it returns a result.
        Dim m_SocketToCM As New System.Net.Sockets.TcpClient
        Try
            'userToken |report|index
            m_SocketToCM.Connect(m_CMSendPoint)
        Catch ex As Exception
            WriteLine("@Er@" & Now.ToString & "|" & My.Resources.Messages.txtConnectionFailed & ex.Message & "|" & My.Resources.Messages.captConnectionFailed & "|16")
            CMessageBox.Show(My.Resources.Messages.txtConnectionFailed & ex.Message, My.Resources.Messages.captConnectionFailed, MessageBoxButtons.OK, MessageBoxIcon.Error)
            m_SocketToCM.Close()
            ' '[no signal]' makes tmrPrgBar_Tick end the run without a second error box.
            Return "[no signal]"
        End Try

        Dim c() As Char = myMessage.ToCharArray()
        ' The request gets an 's' prefix and is encoded with Encoding.Default, the system's ANSI
        ' code page. The reply is decoded the same way.
        Dim strSend As String = "s" + New String(c)
        Dim SendMessage As Byte() = System.Text.Encoding.Default.GetBytes(strSend)
        With m_SocketToCM.GetStream()
            .Write(SendMessage, 0, SendMessage.Length)
        End With

        Dim i As Integer = 0

        ' Wait if the services is not to response
        Do While (Not (m_SocketToCM.GetStream().DataAvailable))
            ' Up to 240 checks 250 ms apart, about 60 seconds, before the poll gives up with
            ' 'connection is timed out'.
            If i >= 240 Then
                s = "connection is timed out"
                m_SocketToCM.Close()
                Return s
            End If

            'Added to stop watting cycle.
            If (sendingProgress = Procedures.SysXcommon.SendingStatus.Force_Close Or sendingProgress = Procedures.SysXcommon.SendingStatus.Stop_GetStatus) Then
                m_SocketToCM.Close()
                Return "[no signal]"
            End If

            ' Pumping keeps the window responsive, and it is also what lets the close handlers run
            ' during the wait.
            Application.DoEvents()
            System.Threading.Thread.Sleep(250)
            i = i + 1
        Loop
        s = ""
        ' Reads whatever has arrived so far. The loop stops as soon as no more bytes are buffered.
        While m_SocketToCM.GetStream().DataAvailable
            Dim ii As Integer = m_SocketToCM.GetStream().Read(Bytes, 0, Bytes.Length)
            s = s & System.Text.Encoding.Default.GetString(Bytes, 0, ii)
        End While
        m_SocketToCM.Close()
        Return s
    End Function

    ''' <summary>
    ''' Initial transfer of receiving report messages
    ''' </summary>
    ''' <param name="sReport"></param>
    ''' <remarks>
    ''' controls me.sendingprogress
    ''' </remarks>
    Private Function AllReportsAreReceived(ByVal sReport As String) As Boolean
        ' Nothing or empty text counts as not finished.
        If IsNothing(sReport) OrElse sReport = "" Then Return False

        WriteLine("[" & Now.ToString & "] Report is received")

        Try
            ' A reply may hold several CR LF separated lines. Each line is a pipe-separated record
            ' handled on its own.
            Dim report_lines() As String = sReport.Split(New String() {ControlChars.CrLf}, StringSplitOptions.None)
            For k As Integer = 0 To report_lines.Length - 1
                Dim report() As String = report_lines(CInt(k)).Split("|")

                Select Case appMode
                    Case CustomDataTypes.ClientApplication.BRARALIX, CustomDataTypes.ClientApplication.SystemX

                        ' Send modes need at least address, name and status text in fields 0 to 2.
                        ' A shorter line stops handling of the whole reply.
                        If report.Length < 3 Then
                            WriteLine("Message is corrupted")
                            Return False
                        End If

                        WriteLine("CMS_Msg: " & report_lines(CInt(k)))
                        Dim updateHtml As String() = Nothing
                        ' A line that changes no row is only logged, and the completion check
                        ' still runs.
                        If Not EditReportTable(report) Then
                            WriteLine("[" & Now.ToString & "] ReceiveThreadMessage /Report message received, but Report Table is not changed. Details: ip - " & report(0) & ", name - " & report(1) & ", report: " & report(2))
                        End If


                        'Check if table complete
                        Dim allCompleted As Boolean = True
                        ' The run is complete once no terminal row's system code still has '0'
                        ' (waiting) as its second character. The terminals' rows come first; the web
                        ' rows are the web task's, which AllTasksAreFinished waits for.
                        For r As Integer = 0 To selectedTermIDs.Length * selectedTables.Length - 1
                            Dim iItemSum As Object = grdReport.Rows.Item(r).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value
                            ' Read late-bound, so (1) takes the status character of the code; '0'
                            ' means that row is still waiting.
                            If iItemSum(1) = "0" Then

                                allCompleted = False
                                Exit For
                            End If
                        Next
                        If allCompleted Then
                            PrepareFormForExit(False)

                            tmrPrgBar.Enabled = False
                            Return True
                        Else

                            ' Estimates progress: count rows past waiting, divide by the table
                            ' count to get finished terminals, and convert that through
                            ' GetTimeoutValue into bar units. For example, 3 rows done with 2
                            ' tables is CInt(1.5) = 2, since CInt rounds half to even.
                            Dim iMaxCurrentValue As Integer = 0
                            Dim iCurrentValue As Integer = 0
                            For i As Integer = 0 To grdReport.RowCount - 1
                                Dim iItemSum As Object = grdReport.Rows.Item(i).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value
                                If iItemSum(1) <> "0" Then
                                    iCurrentValue = iCurrentValue + 1
                                End If
                            Next
                            iMaxCurrentValue = CInt(iCurrentValue / selectedTables.Length)
                            iMaxCurrentValue = CMSclientCommon.GetTimeoutValue(iMaxCurrentValue, iTimeout)
                            ' The bar only moves forward, and only when the estimate fits within
                            ' Maximum, so a poll never winds the countdown back.
                            If (prgUpdateCreg.Value < (iMaxCurrentValue - 1)) Then
                                If prgUpdateCreg.Maximum >= iMaxCurrentValue Then
                                    prgUpdateCreg.Value = iMaxCurrentValue
                                End If
                            End If
                        End If

                    Case CustomDataTypes.ClientApplication.POKcollectCl, CustomDataTypes.ClientApplication.SysXcollectCl
                        ' Clocking records need four fields: marker, client address, reply status
                        ' number and clocking count.
                        If report.Length < 4 Then
                            WriteLine("Clockings are corrupted")
                            Exit Function
                        End If
                        ' A 'deleted' record is rewritten into the normal layout. Its first field
                        ' moves to the address field, the marker is set, the status becomes
                        ' corrupted and the count becomes 0.
                        If report(2) = "deleted" Then 'to convert wied deleted string in remoteclient
                            report(1) = report(0)
                            report(0) = Int32.MaxValue.ToString
                            report(2) = CByte(ReplyToBRARALIX.corrupted).ToString
                            report(3) = "0"
                        End If
                        ' Only records whose first field is Int32.MaxValue as text are used; all
                        ' others are skipped.
                        If report(0) = Int32.MaxValue.ToString Then
                            Dim replyStatus As ReplyToBRARALIX = ReplyToBRARALIX.failed
                            Dim clockingCount As Integer = 0
                            ' A status or count that fails to convert leaves failed and 0.
                            Try
                                replyStatus = CType(report(2), CustomDataTypes.ReplyToBRARALIX)
                                clockingCount = Integer.Parse(report(3))
                            Catch ex As Exception

                            End Try

                            Me.WriteLine("Client " & report(1) & ", status: " & replyStatus.ToString & _
                                                                             ", received clockings count: " & _
                                                                             clockingCount.ToString)
                            ' Only these five statuses touch the grid. AllTermMarkedAsReceived
                            ' returns True once every terminal has been counted.
                            Select Case replyStatus
                                Case ReplyToBRARALIX.terminalClockingsReceived, ReplyToBRARALIX.failed, ReplyToBRARALIX.TerminalOffLine, ReplyToBRARALIX.corrupted, ReplyToBRARALIX.RequestIsSent

                                    If AllTermMarkedAsReceived(report(1), replyStatus, clockingCount) Then
                                        PrepareFormForExit(False)

                                        tmrPrgBar.Enabled = False
                                        Return True
                                    End If
                            End Select

                        End If

                End Select

            Next

        Catch ex As Exception
            ' Any parsing error ends handling of the whole reply, which then counts as not
            ' finished.
            WriteLine("[" & Now.ToString & "] ReceiveThreadMessage /Message was corrupted / " & ex.Message)
        End Try


        Return False ' We return true only when all terminals in table are actual
    End Function

    ''' <summary>
    ''' Edit report table
    ''' </summary>
    ''' <param name="report">string to be edit</param>
    ''' <remarks></remarks>
    Private Function EditReportTable(ByVal report As String()) As Boolean
        ' Field 2 holds triples separated by '~': table name, result word and comment. For
        ' example, 'CLOCKINGS~OK~0~HOUR_CODE_DATA~NO~2' is two triples.
        Dim sArrayOfClInfo As String = report(2)
        Dim CMSStat() As String = sArrayOfClInfo.Split("~"c)

        ' 'deleted' is replaced by one triple whose blank table and blank comment match none of
        ' the cases below.
        If report(2) = "deleted" Then
            ReDim CMSStat(2)
            CMSStat(0) = " "
            CMSStat(1) = "deleted"
            CMSStat(2) = " "
        End If

        ' Fewer than three parts cannot form a triple, so nothing is applied.
        If CMSStat.Length < 3 Then Return False
        ' Steps over whole triples; with 6 parts, j takes the values 0 and 3.
        For j As Integer = 0 To CMSStat.Length - 2 Step 3
            Dim dataRowIndex As Integer = -1
            Dim MyQueue As New Queue

            ' Rows are matched on the address column against field 0. For 'deleted', every row is
            ' queued.
            For i As Integer = 0 To grdReport.RowCount - 1
                If (grdReport.Rows.Item(i).Cells(DGVSENDING_COLNAME_ENDPOINT).Value = report(0) Or CMSStat(1) = "deleted") Then
                    MyQueue.Enqueue(i)
                End If
            Next

            ' No matching row means the report is not applied, which the caller only logs.
            If MyQueue.Count = 0 Then Return False

            Dim sColumn As String = Nothing

            ' The first code character is the table column code, the same one
            ' FillGridWithCregTerminalsForSending writes.
            Select Case CType(CMSStat(j + 0), String)
                Case TableNames.CLIENT_REGISTRATION_DATA.ToString, TableNames.Employees.ToString
                    sColumn = "0"

                Case TableNames.HOUR_CODE_DATA.ToString
                    sColumn = "1"

                Case TableNames.SCHEDULE_DATA.ToString, TableNames.Schedules.ToString
                    sColumn = "2"

                Case TableNames.CONTR_ORG_DATA.ToString, TableNames.Departments.ToString
                    sColumn = "3"

                Case TableNames.CLOCKINGS.ToString
                    sColumn = "4"

                Case TableNames.CLIENT_POSITION_DATA.ToString
                    sColumn = "5"

                Case TableNames.Messages.ToString
                    sColumn = "6"

                Case TableNames.TimeBanks.ToString
                    sColumn = "7"
            End Select

            ' The second character is the result digit. For 'deleted', sColumn is still Nothing,
            ' so it becomes ' 5c' and supplies all three characters.
            Select Case CType(CMSStat(j + 1), String)
                Case "OK" : sColumn = sColumn & "1"
                Case "NO" : sColumn = sColumn & "2"
                Case "No data" : sColumn = sColumn & "3"
                Case "OFF" : sColumn = sColumn & "4"
                Case "deleted" : sColumn = sColumn & " 5c"
            End Select

            ' The third character is a resend-count digit, 'n' for missing data or 'f' for a
            ' database failure.
            Select Case CType(CMSStat(j + 2), String)
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    sColumn = sColumn & CMSStat(j + 2)
                Case "No such data in data base"
                    sColumn = sColumn & "n"
                Case "Failed to get data from data base"
                    sColumn = sColumn & "f"
            End Select

            ' An unknown word in any part leaves the code shorter than three characters, and the
            ' triple is rejected. 'CLOCKINGS~OK~0' gives '410'; 'HOUR_CODE_DATA~NO~2' gives '122'.
            If sColumn.Length < 3 Then Return False

            ' Queued rows are tried in grid order. A row takes the new code only when its table
            ' code matches (or the code starts with a blank). The loop stops after the first such
            ' row, except for 'deleted', which updates every row.
            Do While MyQueue.Count > 0
                Try
                    dataRowIndex = CInt(MyQueue.Dequeue())

                    Dim sCurrentStatus As Object = grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value
                    If sCurrentStatus(0) = sColumn(0) Or sColumn(0) = " " Then
                        grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value = sColumn
                        ' The status character minus 48 (the code of '0') selects the text and
                        ' colour, so '1' gives case 1, Sent in green.
                        Select Case Asc(CType(grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value, String)(1)) - 48
                            Case 0 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtWaiting
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Blue
                            Case 1 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtSent
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Green
                            Case 2 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtFailed
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                            Case 3 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtNoData
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                            Case 4 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtOffLine
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                            Case 5 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtRejected
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                        End Select

                        ' The comment character minus 48: digits 1 to 9 show a resend count, and
                        ' the letters give 'n' 110-48=62, 'f' 102-48=54 and 'c' 99-48=51.
                        Select Case Asc(CType(grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value, String)(2)) - 48
                            Case 0
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_COMMENTS).Value = ""
                            Case 1 To 9
                                'resend count
                                grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_COMMENTS).Value = My.Resources.Messages.txtResendCount & " " & grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_SYSCOLUMN).Value(2)
                            Case 62 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_COMMENTS).Value = My.Resources.Messages.txtNoSuchData
                            Case 54 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_COMMENTS).Value = My.Resources.Messages.txtFailedToGetData
                            Case 51 : grdReport.Rows.Item(CInt(dataRowIndex)).Cells(DGVSENDING_COLNAME_COMMENTS).Value = My.Resources.Messages.txtMsgCorrupted
                        End Select
                        If CMSStat(1) <> "deleted" Then Exit Do
                    End If
                Catch
                    ' An error on a row ends the update, but the report still counts as applied.
                    Return True
                End Try
            Loop

        Next

        ' Repaints the grid after its cells changed.
        grdReport.Refresh()
        Return True

    End Function



    ''' <summary>
    ''' Marks the clocking result on rows whose address column equals sIP and counts it. For
    ''' corrupted, every row is marked and counted, because the loop does not return early; for any
    ''' other status the first match ends the call. RequestIsSent changes the text but is not
    ''' counted. Returns True once the count equals this mode's terminal count.
    ''' </summary>
    Private Function AllTermMarkedAsReceived(ByVal sIP As String, ByVal receivedStatus As ReplyToBRARALIX, ByVal clockingsCount As Integer) As Boolean
        Dim result As Boolean = False

        For i As Integer = 0 To grdReport.RowCount - 1
            If grdReport.Rows.Item(i).Cells(DGVSENDING_COLNAME_ENDPOINT).Value = sIP Or _
            receivedStatus = CustomDataTypes.ReplyToBRARALIX.corrupted Then
                With grdReport
                    Select Case receivedStatus
                        Case ReplyToBRARALIX.terminalClockingsReceived
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Value = clockingsCount.ToString _
                                & My.Resources.Messages.txtClockings
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Green
                        Case ReplyToBRARALIX.failed
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtFailed
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                        Case ReplyToBRARALIX.TerminalOffLine
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtOffLine
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                        Case ReplyToBRARALIX.corrupted
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtMsgCorrupted
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red
                        Case ReplyToBRARALIX.RequestIsSent 'message is sent
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtCollecting
                            .Rows.Item(i).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.SeaGreen
                    End Select

                    If receivedStatus <> ReplyToBRARALIX.RequestIsSent Then
                        iReceivedClockingCount = iReceivedClockingCount + 1
                    End If

                    ' The count is turned into bar units with GetTimeoutValue. As in
                    ' AllReportsAreReceived, the bar only moves forward within Maximum.
                    Dim iMaxCurrentValue As Integer = CMSclientCommon.GetTimeoutValue(iReceivedClockingCount, iTimeout)
                    If (prgUpdateCreg.Value < (iMaxCurrentValue - 1)) AndAlso prgUpdateCreg.Maximum >= iMaxCurrentValue Then
                        prgUpdateCreg.Value = iMaxCurrentValue
                    End If


                    Dim iAllTermForClocking As Integer
                    ' SysX clock collection counts its selected IDs; BRARALIX collection counts
                    ' the terminals it found.
                    If appMode = ClientApplication.SysXcollectCl Then
                        iAllTermForClocking = selectedTermIDs.Length
                    Else
                        iAllTermForClocking = m_terminalList.Length
                    End If

                    lblProgressCreg.Text = MsgBoxSourceFile.GetString("txtAllTerm") & iAllTermForClocking.ToString & _
                                                MsgBoxSourceFile.GetString("txtReceivedClock") & iReceivedClockingCount.ToString

                    ' Exact equality: with 4 terminals, the fourth counted result finishes the run
                    ' and the button changes to its exit text.
                    If iReceivedClockingCount = iAllTermForClocking Then
                        result = True
                        btnCancel.Text = My.Resources.Messages.txtExitForm
                        grdReport.Refresh()

                        Application.DoEvents()
                    End If
                    If receivedStatus <> ReplyToBRARALIX.corrupted Then
                        Return result
                    End If
                End With
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' create dataset for collecting clockings to the BRARALIX
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CollectDataSetForClocking() As DataSet
        Dim cmsRequest As DataSet
        Dim dt As DataTable = Nothing

        ' The first table is the request header: data request, run number and clocking request
        ' type.
        dt = CMSclientCommon.CreateCMSclientDataTable(MessageType.Data_Request, m_sendingIndex, CMSRequestType.rqSendClocking)

        Dim arrayDT(1) As DataTable
        arrayDT(0) = dt
        ' The second table lists the terminals of m_terminalList.
        arrayDT(1) = TerminalsToDataTable(m_terminalList)

        cmsRequest = New DataSet()
        ' JoinDataTables builds the request set, replacing the empty DataSet created just above.
        cmsRequest = JoinDataTables(arrayDT)

        Return cmsRequest

    End Function

    ''' <summary>
    ''' Writes the closing lines, then removes and closes the file listener. The flag is cleared in
    ''' Finally, so later calls from OldClosing, UpdateCloseText or btnCancel_Click skip the release
    ''' even when the first attempt failed.
    ''' </summary>
    Public Sub CloseLogFile()
        WriteLine("Get Clocking is closed: " & Now.ToString)
        WriteLine("")
        If m_bListenerIsCreated Then
            Try
                Trace.Listeners.Remove(trListener)
                trListener.Close()
            Catch ex As Exception
                CMessageBox.Show(My.Resources.Messages.logRealeseFailed & ex.Message, My.Resources.Messages.logClosing, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                m_bListenerIsCreated = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the CMS progress group as one unit.
    ''' </summary>
    Private WriteOnly Property SendingCregVisible() As Boolean
        Set(ByVal value As Boolean)
            prgUpdateCreg.Visible = value
            lblWaitNotification.Visible = value
            lblProgressCreg.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the web progress group as one unit.
    ''' </summary>
    Private WriteOnly Property SendingWebVisible() As Boolean
        Set(ByVal value As Boolean)
            prgUpdateWeb.Visible = value
            lblWebUpdateStatus.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' True when selectedTermIDs has any element; the ID values themselves are not checked.
    ''' </summary>
    Private ReadOnly Property TerminalsExist() As Boolean
        Get
            If selectedTermIDs Is Nothing OrElse selectedTermIDs.Length <= 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    Private ReadOnly Property TerminalsWebExist() As Boolean
        Get
            If selectedWebClockIDs Is Nothing OrElse selectedWebClockIDs.Length <= 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True only when both parts are done. HandleDisplayFinishedTasks checks it before it enables
    ''' Close.
    ''' </summary>
    Private ReadOnly Property AllTasksAreFinished() As Boolean
        Get
            If Not m_TaskCregIsFinished OrElse Not m_TaskWebRemoteIsFinished Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Sub New(ByVal CMSaddress As String, _
                   ByVal RemoteURI As String, _
                   ByVal conStr As String, _
                   ByVal tables As CustomDataTypes.TableNames(), _
                   ByVal terminalIDs As Integer(), _
                   ByVal WebClockIDs As Integer(), _
                   ByVal ScheduleWeekRange As Integer, _
                   ByVal timeoutForOneTerminal As Integer, _
                   ByVal getStatusInterval As Integer, _
                   ByVal timeBankFrom As Date, _
                   ByVal timeBankTo As Date)

        ' Creates the controls before the SysX send setup changes them.
        Me.InitializeComponent()
        appMode = ClientApplication.SystemX
        sendingProgress = Procedures.SysXcommon.SendingStatus.Ready

        sCMSendPoint = CMSaddress
        sConnectionStr = conStr
        selectedTables = tables
        selectedTermIDs = terminalIDs
        selectedWebClockIDs = WebClockIDs
        TimebankDateFrom = timeBankFrom
        TimebankDateTo = timeBankTo
        sRemoteURI = RemoteURI
        iScheduleWeekRange = ScheduleWeekRange
        ' A part without IDs is marked finished at once, so the run can complete on the other part
        ' alone.
        m_TaskCregIsFinished = If(selectedTermIDs IsNot Nothing AndAlso selectedTermIDs.Length <> 0, False, True)
        m_TaskWebRemoteIsFinished = If(selectedWebClockIDs IsNot Nothing AndAlso selectedWebClockIDs.Length <> 0, False, True)
        ' Non-positive arguments keep the 600 default timeout and poll every 20 ticks.
        If timeoutForOneTerminal > 0 Then Me.iTimeout = timeoutForOneTerminal
        If getStatusInterval > 0 Then
            iGetStatusInterval = getStatusInterval
        Else
            iGetStatusInterval = 20
        End If

        ' Small starting layout and a new run number, then the SysX folder for the Sender.
        InitialSettingsSendData()
        CreateFileSavingDir_SysX()

    End Sub

    Public Sub New(ByVal CMSaddress As String, _
               ByVal RemoteURI As String, _
               ByVal conStr As String, _
               ByVal terminalIDs As Integer(), _
               ByVal WebClockIDs As Integer(), _
               ByVal ScheduleWeekRange As Integer, _
               ByVal UserID As Integer, _
               ByVal timeoutForOneTerminal As Integer, _
               ByVal getStatusInterval As Integer)

        ' Creates the controls before the SysX clocking setup changes them.
        Me.InitializeComponent()
        appMode = ClientApplication.SysXcollectCl

        Me.InitialSettingsCollectClockings()

        sCMSendPoint = CMSaddress
        sRemoteURI = RemoteURI
        sConnectionStr = conStr
        selectedTermIDs = terminalIDs
        selectedWebClockIDs = WebClockIDs
        iScheduleWeekRange = ScheduleWeekRange
        frmUpdateCMS.m_AppSettings.iUserID = UserID
        ' As in the SysX send constructor, a part without IDs is marked finished in advance.
        m_TaskCregIsFinished = If(selectedTermIDs IsNot Nothing AndAlso selectedTermIDs.Length <> 0, False, True)
        m_TaskWebRemoteIsFinished = If(selectedWebClockIDs IsNot Nothing AndAlso selectedWebClockIDs.Length <> 0, False, True)

        ' Non-positive arguments keep the 600 default timeout and poll every 20 ticks.
        If timeoutForOneTerminal > 0 Then Me.iTimeout = timeoutForOneTerminal
        If getStatusInterval > 0 Then
            iGetStatusInterval = getStatusInterval
        Else
            iGetStatusInterval = 20
        End If

        Me.CreateFileSavingDir_SysX()

    End Sub

    ''' <summary>
    ''' Chooses the layout: CMS only, web only, or Both. Both is also returned when neither list has
    ''' entries.
    ''' </summary>
    Private Function GetSendingMode() As SendingMode
        Dim iRes As Integer = -1
        If TerminalsExist AndAlso Not TerminalsWebExist Then
            Return SendingMode.CregOnly
        ElseIf Not TerminalsExist AndAlso TerminalsWebExist Then
            Return SendingMode.WebOnly
        Else
            Return SendingMode.Both
        End If
    End Function

    Private Function CreateTerminalsWebDtForBRARALIX(ByVal dtWebTerminals As DataTable) As TerminalsStatus()
        If IsNothing(dtWebTerminals) OrElse dtWebTerminals.Rows.Count < 1 Then Return Nothing
        Dim sIDtext As String = "ID"
        Dim sNameText As String = "Name"
        Dim sAddressText As String = "URI"
        Dim webStatuses(0 To dtWebTerminals.Rows.Count - 1) As TerminalsStatus
        For i As Integer = 0 To dtWebTerminals.Rows.Count - 1
            webStatuses(i).TerminalId = CInt(dtWebTerminals.Rows(i).Item(sIDtext))
            webStatuses(i).Name = CStr(dtWebTerminals.Rows(i).Item(sNameText))
            webStatuses(i).address = CStr(dtWebTerminals.Rows(i).Item(sAddressText))
        Next
        Return webStatuses
    End Function

    ''' <summary>
    ''' Sizes the web bar to one tick per table per clock plus one. For example, 3 tables and 2
    ''' clocks give 7; a match on CONTR_ORG_DATA adds one table to the count.
    ''' </summary>
    Private Sub PrepareUIForRemoteSending(ByVal SendingArgs As clsRemoteUpdateParams)
        Dim iTableCount As Integer = Me.selectedTables.Length
        If Array.IndexOf(Me.selectedTables, CByte(CustomDataTypes.TableNames.CONTR_ORG_DATA)) > -1 Then
            iTableCount = iTableCount + 1
        End If
        Dim iClockCount As Integer = SendingArgs.WebClocks.Length
        Dim iMaxValue As Integer = iTableCount * iClockCount + 1
        prgUpdateWeb.Value = 0
        prgUpdateWeb.Maximum = iMaxValue
    End Sub

    ''' <summary>
    ''' Two ticks per clock plus one, so 4 clocks give a Maximum of 9.
    ''' </summary>
    Private Sub PrepareUIForRemoteRequest(ByVal RequestParams As clsRemoteClockingParams)
        Dim iClockCount As Integer = RequestParams.WebClocks.Length
        Dim iMaxValue As Integer = iClockCount * 2 + 1
        prgUpdateWeb.Value = 0
        prgUpdateWeb.Maximum = iMaxValue
    End Sub

    Private Sub InitializeRemoteSyncCLient()
        Dim weekRange As Integer = frmUpdateCMS.m_AppSettings.SchedulesWeekRange
        Dim WebTerminalType As Integer = CInt(frmUpdateCMS.m_AppSettings.WebTerminalType)
        SyncClient = New clsSyncClient(weekRange)
    End Sub

    ''' <summary>
    ''' Reshapes the window for the chosen mode, then adds the columns and fills the rows. CMS
    ''' terminals come first and web clocks after them, which the row index formulas depend on.
    ''' </summary>
    Private Sub ModifyFormForSendData()
        Dim iMode As SendingMode = GetSendingMode()

        SetFormSizeForSending(iMode)
        AdjustVisibility(iMode)
        AdjustControlLocations(iMode)

        AddGridColumns()

        If TerminalsExist Then FillGridWithCregTerminalsForSending()
        If TerminalsWebExist Then FillGridWithWebClocksForSending()


    End Sub

    ''' <summary>
    ''' Widens the form to 665 pixels and moves it up and left by 160 pixels, never below 0. The
    ''' grid is shorter when both progress groups need room above it.
    ''' </summary>
    Private Sub SetFormSizeForSending(ByVal Mode As SendingMode)
        Me.Height = GetHeightForSending(Mode)
        Me.Width = 665

        Dim iShiftX As Integer = Location.X - 160
        Dim iShiftY As Integer = Location.Y - 160
        If iShiftX < 0 Then iShiftX = 0
        If iShiftY < 0 Then iShiftY = 0
        Location = New Point(iShiftX, iShiftY)

        grdReport.Visible = True
        btnCancel.Enabled = True
        btnCancel.Width = 247
        btnCancel.Location = New Point(206, 101)

        Dim iDGVSysWidth As Integer = 636
        prgUpdateCreg.Width = iDGVSysWidth
        prgUpdateWeb.Width = iDGVSysWidth
        lblWebUpdateStatus.Width = iDGVSysWidth

        If Mode = SendingMode.Both Then
            grdReport.Height = 180
        Else
            grdReport.Height = 258
        End If

    End Sub

    Private Sub SetFormSizeForReceivingClockings(ByVal Mode As SendingMode)
        Me.Height = 430
        Me.Width = 340

        Dim iShiftY As Integer = Location.Y - 160
        If iShiftY < 0 Then iShiftY = 0
        Location = New Point(Location.X, iShiftY)

        Dim iDGVSysWidth As Integer = 311
        prgUpdateCreg.Width = iDGVSysWidth
        prgUpdateWeb.Width = iDGVSysWidth
        lblWebUpdateStatus.Width = iDGVSysWidth

        Dim dgvMain As DataGridView
        Select Case appMode
            Case ClientApplication.POKcollectCl, ClientApplication.SysXcollectCl
                dgvMain = grdReport
            Case Else : dgvMain = grdReport
        End Select

        If Mode = SendingMode.Both Then
            dgvMain.Height = 180
        Else
            dgvMain.Height = 258
        End If
    End Sub

    Private Function GetHeightForSending(ByVal Mode As SendingMode) As Integer
        If Mode = SendingMode.Both Then
            Return 430
        Else
            Return 430
        End If
    End Function

    ''' <summary>
    ''' Shows the CMS group, the web group, or both, to match the mode.
    ''' </summary>
    Private Sub AdjustVisibility(ByVal Mode As SendingMode)
        Dim bShow As Boolean = True
        Dim bHide As Boolean = False

        Select Case Mode
            Case SendingMode.Both
                SendingCregVisible = bShow
                SendingWebVisible = bShow
            Case SendingMode.CregOnly
                SendingCregVisible = bShow
                SendingWebVisible = bHide
            Case SendingMode.WebOnly
                SendingCregVisible = bHide
                SendingWebVisible = bShow
        End Select
    End Sub

    ''' <summary>
    ''' Places controls at fixed top values for each mode. In Both, the web group sits below the CMS
    ''' bar and the grid starts at 201 instead of 128.
    ''' </summary>
    Private Sub AdjustControlLocations(ByVal Mode As SendingMode)
        Dim dgvMain As DataGridView
        Select Case appMode
            Case ClientApplication.POKcollectCl, ClientApplication.SysXcollectCl
                dgvMain = grdReport
            Case Else : dgvMain = grdReport
        End Select

        If Mode = SendingMode.Both Then
            AdjustControlTop(dgvMain, 201)
        Else
            AdjustControlTop(dgvMain, 128)
        End If
        Select Case Mode
            Case SendingMode.CregOnly
                AdjustControlTop(lblWaitNotification, 5)
                AdjustControlTop(lblProgressCreg, 38)

                AdjustControlTop(prgUpdateCreg, 67)
                AdjustControlTop(btnCancel, 99)


            Case SendingMode.WebOnly
                AdjustControlTop(lblWebUpdateStatus, 38)
                AdjustControlTop(prgUpdateWeb, 67)
                AdjustControlTop(btnCancel, 99)

            Case SendingMode.Both
                AdjustControlTop(lblWaitNotification, 5)
                AdjustControlTop(lblProgressCreg, 38)
                AdjustControlTop(prgUpdateCreg, 67)

                AdjustControlTop(lblWebUpdateStatus, 124)
                AdjustControlTop(prgUpdateWeb, 143)
                AdjustControlTop(btnCancel, 172)

        End Select
    End Sub

    ''' <summary>
    ''' Moves a control vertically and keeps its left position. The argument must be a Control, or
    ''' the cast throws.
    ''' </summary>
    Private Sub AdjustControlTop(ByRef Ctrl As Object, ByVal Y As Integer)
        With CType(Ctrl, Control)
            Dim iX As Integer = .Location.X
            .Location = New Point(iX, Y)
        End With
    End Sub


    ''' <summary>
    ''' Clocking modes get a hidden ID column first and no table or code column. Send modes get the
    ''' table column and the hidden code column last, matching the six values the send fills pass to
    ''' Rows.Add.
    ''' </summary>
    Private Sub AddGridColumns()
        With grdReport
            Select Case appMode
                Case ClientApplication.POKcollectCl, ClientApplication.SysXcollectCl
                    .Columns.Add(DGVSENDING_COLNAME_TERMINALID, "ID")
                    .Columns(DGVSENDING_COLNAME_TERMINALID).Visible = False
            End Select

            .Columns.Add(DGVSENDING_COLNAME_TERMINAL, My.Resources.Messages.colTermName)
            .Columns.Add(DGVSENDING_COLNAME_ENDPOINT, My.Resources.Messages.colTermIP)
            Select Case appMode
                Case ClientApplication.BRARALIX, _
                    ClientApplication.SystemX
                    .Columns.Add(DGVSENDING_COLNAME_TABLE, My.Resources.Messages.colTableName)
                    .Columns(DGVSENDING_COLNAME_TABLE).Width = 107
            End Select

            .Columns.Add(DGVSENDING_COLNAME_STATUS, My.Resources.Messages.colStatus)
            .Columns.Add(DGVSENDING_COLNAME_COMMENTS, My.Resources.Messages.colComments)

            Select Case appMode
                Case ClientApplication.BRARALIX, ClientApplication.SystemX

                    .Columns.Add(DGVSENDING_COLNAME_SYSCOLUMN, "sysStatus")
                    .Columns(DGVSENDING_COLNAME_SYSCOLUMN).Visible = False
            End Select

            .Columns(DGVSENDING_COLNAME_TERMINAL).Width = 132
            .Columns(DGVSENDING_COLNAME_ENDPOINT).Width = 183
            .Columns(DGVSENDING_COLNAME_STATUS).Width = 94
            .Columns(DGVSENDING_COLNAME_COMMENTS).Width = 228

        End With
    End Sub

    Private Sub AddGridColumnsForCollectingClockings()
        With grdReport
            .Columns.Add(DGVSENDING_COLNAME_TERMINALID, "ID")
            .Columns(DGVSENDING_COLNAME_TERMINALID).Visible = False
            .Columns.Add(DGVSENDING_COLNAME_TERMINAL, My.Resources.Messages.colTermName)
            .Columns.Add(DGVSENDING_COLNAME_ENDPOINT, My.Resources.Messages.colTermIP)

            .Columns.Add(DGVSENDING_COLNAME_STATUS, My.Resources.Messages.colStatus)


            .Columns(DGVSENDING_COLNAME_TERMINAL).Width = 140
            .Columns(DGVSENDING_COLNAME_ENDPOINT).Width = 85
            .Columns(DGVSENDING_COLNAME_STATUS).Width = 95

        End With
    End Sub

    ''' <summary>
    ''' Adds one row per terminal and table, terminal by terminal, so the row index is t times the
    ''' table count plus i. With 3 tables, terminal 1 and table 2 land on row 5. Each row starts as
    ''' waiting, with its table digit followed by '00'.
    ''' </summary>
    Private Sub FillGridWithCregTerminalsForSending()
        Dim iRowIndex As Integer
        Dim sSystemColumnValue As String = Nothing
        Dim sStatusValue As String = My.Resources.Messages.txtWaiting
        Dim sCommentValue As String = String.Empty

        For t As Integer = 0 To selectedTermIDs.Length - 1
            For i As Integer = 0 To selectedTables.Length - 1

                Select Case selectedTables(i)
                    Case CustomDataTypes.TableNames.CLIENT_REGISTRATION_DATA, CustomDataTypes.TableNames.Employees : sSystemColumnValue = "000"
                    Case CustomDataTypes.TableNames.HOUR_CODE_DATA : sSystemColumnValue = "100"
                    Case CustomDataTypes.TableNames.SCHEDULE_DATA, CustomDataTypes.TableNames.Schedules : sSystemColumnValue = "200"
                    Case CustomDataTypes.TableNames.CONTR_ORG_DATA, CustomDataTypes.TableNames.Departments : sSystemColumnValue = "300"
                    Case CustomDataTypes.TableNames.CLOCKINGS : sSystemColumnValue = "400"
                    Case CustomDataTypes.TableNames.CLIENT_POSITION_DATA : sSystemColumnValue = "500"
                    Case CustomDataTypes.TableNames.Messages : sSystemColumnValue = "600"
                    Case CustomDataTypes.TableNames.TimeBanks : sSystemColumnValue = "700"
                End Select

                ' selectedCregStatuses must have at least as many entries as selectedTermIDs, in
                ' the same order.
                Dim sTerminalName As String = selectedCregStatuses(t).Name
                Dim sTerminalIP As String = selectedCregStatuses(t).address
                Dim sTableName As String = My.Resources.msgSendData.GetString("tableName" & selectedTables(i).ToString)
                Dim sStatus As String = sSystemColumnValue

                grdReport.Rows.Add(sTerminalName, sTerminalIP, sTableName, sStatusValue, sCommentValue, sStatus)
                iRowIndex = t * selectedTables.Length + i
                grdReport.Rows(iRowIndex).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Blue
            Next
        Next
    End Sub

    ''' <summary>
    ''' Web rows follow the CMS rows, so their index is offset by the CMS terminal count times the
    ''' table count. With 2 terminals and 3 tables, web clock 0 and table 1 land on row 7.
    ''' </summary>
    Private Sub FillGridWithWebClocksForSending()
        Dim iRowIndex As Integer
        Dim sSystemColumnValue As String = Nothing
        Dim iCregTerminalsCount As Integer
        If TerminalsExist Then
            iCregTerminalsCount = selectedCregStatuses.Length
        Else
            iCregTerminalsCount = 0
        End If
        Dim sStatusValue As String = My.Resources.Messages.txtWaiting
        Dim sCommentValue As String = String.Empty

        For t As Integer = 0 To selectedWebClockIDs.Length - 1
            For i As Integer = 0 To selectedTables.Length - 1

                Select Case selectedTables(i)
                    Case CustomDataTypes.TableNames.CLIENT_REGISTRATION_DATA, CustomDataTypes.TableNames.Employees : sSystemColumnValue = "000"
                    Case CustomDataTypes.TableNames.HOUR_CODE_DATA : sSystemColumnValue = "100"
                    Case CustomDataTypes.TableNames.SCHEDULE_DATA, CustomDataTypes.TableNames.Schedules : sSystemColumnValue = "200"
                    Case CustomDataTypes.TableNames.CONTR_ORG_DATA, CustomDataTypes.TableNames.Departments : sSystemColumnValue = "300"
                    Case CustomDataTypes.TableNames.CLOCKINGS : sSystemColumnValue = "400"
                    Case CustomDataTypes.TableNames.CLIENT_POSITION_DATA : sSystemColumnValue = "500"
                    Case CustomDataTypes.TableNames.Messages : sSystemColumnValue = "600"
                    Case CustomDataTypes.TableNames.TimeBanks : sSystemColumnValue = "700"
                End Select

                Dim sTerminalName As String = selectedWebClocks(t).Name
                ' The address column holds the service URI, which is the same for every web row.
                Dim sTerminalIP As String = sRemoteURI
                Dim sTableName As String = GetLocalizedTableName(i)
                Dim sStatus As String = sSystemColumnValue

                grdReport.Rows.Add(sTerminalName, sTerminalIP, sTableName, sStatusValue, sCommentValue, sStatus)
                iRowIndex = (iCregTerminalsCount + t) * selectedTables.Length + i
                grdReport.Rows(iRowIndex).Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Blue
            Next
        Next

    End Sub

    ''' <summary>
    ''' One row per terminal, taken from selectedCregStatuses in SysX mode and from m_terminalList
    ''' otherwise. The address column keeps only the part before ':', and AllTermMarkedAsReceived
    ''' compares report addresses with that text.
    ''' </summary>
    Private Sub FillGridWithCregTerminalsForReceiving()
        Dim times() As String = Nothing
        Dim count As Integer
        If Me.appMode = ClientApplication.SysXcollectCl Then
            count = Me.selectedCregStatuses.Length
        Else
            count = Me.m_terminalList.Length
        End If

        For t As Integer = 0 To count - 1
            Dim sID As String
            Dim sName As String
            Dim sStatus As String
            Dim sIP As String
            If Me.appMode = ClientApplication.SysXcollectCl Then
                sID = selectedCregStatuses(t).TerminalId.ToString
                sName = selectedCregStatuses(t).Name
                sStatus = My.Resources.Messages.txtWaiting

                sIP = selectedCregStatuses(t).address.Split(":"c)(0)

                grdReport.Rows.Add(sID, selectedCregStatuses(t).Name, sIP, sStatus)
            Else
                sID = m_terminalList(t).TerminalId.ToString
                sName = m_terminalList(t).Name
                sStatus = My.Resources.Messages.txtWaiting
                sIP = m_terminalList(t).TerminalEndPoint.ToString.Split(":"c)(0)
                grdReport.Rows.Add(sID, sName, sIP, sStatus)
            End If

            'make the row blue
            With grdReport.Rows(t)
                .Cells(DGVSENDING_COLNAME_TERMINAL).Style.ForeColor = Color.Blue
                .Cells(DGVSENDING_COLNAME_ENDPOINT).Style.ForeColor = Color.Blue
                .Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Blue
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds web rows after the CMS rows. Only SysX clock collection is handled; any other mode
    ''' throws.
    ''' </summary>
    Private Sub FillGridWithWebClocksForReceiving()
        Dim times() As String = Nothing
        Dim count As Integer
        If Me.appMode = ClientApplication.SysXcollectCl Then
            count = Me.selectedWebClocks.Length
        Else
            Throw New ArgumentException("Currently BRARALIX mode is not supported")
        End If
        Dim iRowIndex As Integer
        Dim iCregStatusesCount As Integer
        If selectedCregStatuses IsNot Nothing Then
            iCregStatusesCount = Me.selectedCregStatuses.Length
        Else
            iCregStatusesCount = 0
        End If
        For t As Integer = 0 To count - 1
            Dim sID As String
            Dim sName As String
            Dim sStatus As String
            Dim sIP As String
            If Me.appMode = ClientApplication.SysXcollectCl Then
                sID = selectedWebClocks(t).TerminalID.ToString
                sName = selectedWebClocks(t).Name
                sStatus = My.Resources.Messages.txtWaiting

                sIP = sRemoteURI

                grdReport.Rows.Add(sID, sName, sIP, sStatus)
            End If

            ' The row index is offset by the CMS rows added just before.
            iRowIndex = t + iCregStatusesCount
            'make the row blue
            With grdReport.Rows(iRowIndex)
                .Cells(DGVSENDING_COLNAME_TERMINAL).Style.ForeColor = Color.Blue
                .Cells(DGVSENDING_COLNAME_ENDPOINT).Style.ForeColor = Color.Blue
                .Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Blue
            End With
        Next
    End Sub


    ''' <summary>
    ''' The same layout steps as ModifyFormForSendData, plus the received-of-total text.
    ''' PopulateGrid then picks the send or receive fill by mode.
    ''' </summary>
    Private Sub ModifyFormForDataExchange()
        Dim iMode As SendingMode = GetSendingMode()

        SetFormSizeForSending(iMode)
        AdjustVisibility(iMode)
        AdjustControlLocations(iMode)

        AddGridColumns()

        InitCregProgressLabel()

        PopulateGrid()

    End Sub

    Private Sub PopulateGrid()
        Select Case Me.appMode
            Case ClientApplication.BRARALIX, ClientApplication.SystemX
                If TerminalsExist Then FillGridWithCregTerminalsForSending()
                If TerminalsWebExist Then FillGridWithWebClocksForSending()
            Case ClientApplication.POKcollectCl, ClientApplication.SysXcollectCl
                If TerminalsExist Then FillGridWithCregTerminalsForReceiving()
                If TerminalsWebExist Then FillGridWithWebClocksForReceiving()
        End Select
    End Sub

    ''' <summary>
    ''' In clocking modes, shows the total terminal count and the received count, which is still 0
    ''' at this point.
    ''' </summary>
    Private Sub InitCregProgressLabel()
        Dim iTermCount As Integer
        Select Case Me.appMode
            Case ClientApplication.POKcollectCl
                iTermCount = If(Me.m_terminalList Is Nothing, 0, Me.m_terminalList.Length)
            Case ClientApplication.SysXcollectCl
                iTermCount = If(Me.selectedTermIDs Is Nothing, 0, Me.selectedTermIDs.Length)
        End Select

        Select Case Me.appMode
            Case ClientApplication.POKcollectCl, ClientApplication.SysXcollectCl
                lblProgressCreg.Text = My.Resources.Messages.txtAllTerm & iTermCount.ToString & My.Resources.Messages.txtReceivedClock & Me.iReceivedClockingCount.ToString
        End Select
    End Sub

    Private Sub RemotingSendBRARALIXThread(ByVal Args As Object)
        Dim argList(1) As Object
        argList = CType(Args, Object())

        Dim dsRemoteParams As DataSet = CType(argList(0), DataSet)
        Dim sRemoteURI As String = CType(argList(1), String)


    End Sub

    ''' <summary>
    ''' Worker body. It blocks in the web update, marks the web part finished, then runs
    ''' HandleDisplayFinishedTasks on the UI thread. If the form is already gone, Invoke throws and
    ''' the error is ignored.
    ''' </summary>
    Private Sub RemotingSendSysXThread(ByVal Args As Object)
        Dim SendingArgs As clsRemoteUpdateParams = CType(Args, clsRemoteUpdateParams)
        SyncClient.RunTerminalUpdateSysX(SendingArgs)
        ' Set on this thread before the UI call reads it.
        m_TaskWebRemoteIsFinished = True

        Dim dg_source As DelegateNoParams = New DelegateNoParams(AddressOf HandleDisplayFinishedTasks)
        Try
            Me.Invoke(dg_source)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Worker body for web clocking requests, with the same finish steps as RemotingSendSysXThread.
    ''' </summary>
    Private Sub RemotingRequestSysXThread(ByVal Args As Object)
        Dim RequestParams As clsRemoteClockingParams = CType(Args, clsRemoteClockingParams)
        SyncClient.RequestClockingsSysX(RequestParams)
        m_TaskWebRemoteIsFinished = True

        Dim dg_source As DelegateNoParams = New DelegateNoParams(AddressOf HandleDisplayFinishedTasks)
        Try
            Me.Invoke(dg_source)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The Sync* handlers may be raised on m_remoteThread. Each checks InvokeRequired and reruns
    ''' its work on the UI thread through a delegate.
    ''' </summary>
    Private Sub SyncProgressChanged() Handles SyncClient.ProgressTick
        If Me.prgUpdateWeb.InvokeRequired Then
            Dim dg_source As DelegateNoParams = New DelegateNoParams(AddressOf AddSyncProgress)
            Me.prgUpdateWeb.Invoke(dg_source)
        Else
            AddSyncProgress()
        End If
    End Sub

    ''' <summary>
    ''' Moves an absolute progress value from the web client onto the UI thread.
    ''' </summary>
    Private Sub SyncProgressSet(ByVal Value As Object) Handles SyncClient.ProgressValueChanged
        If Me.prgUpdateWeb.InvokeRequired Then
            Dim dg_source As DelegateOneParam = New DelegateOneParam(AddressOf SetProgressValue)
            Me.prgUpdateWeb.Invoke(dg_source, New Object() {Value})
        Else
            SetProgressValue(Value)
        End If
    End Sub

    ''' <summary>
    ''' The check uses prgUpdateWeb and the call uses lblWebUpdateStatus; both controls belong to
    ''' the form's UI thread.
    ''' </summary>
    Private Sub SyncStatusChanged(ByVal Action As String) Handles SyncClient.ProgressStatusChanged
        If Me.prgUpdateWeb.InvokeRequired Then
            Dim dg_source As DelegateOneParam = New DelegateOneParam(AddressOf ChangeSyncUpdateStatus)
            Me.lblWebUpdateStatus.Invoke(dg_source, New Object() {Action})
        Else
            ChangeSyncUpdateStatus(Action)
        End If
    End Sub

    ''' <summary>
    ''' Args is wrapped in a one-element array, so Invoke passes it as the single parameter instead
    ''' of spreading it over parameters.
    ''' </summary>
    Private Sub SyncGridUpdateRequested(ByVal Args As Object()) Handles SyncClient.GridSendTerminalStatusChanged
        If Me.grdReport.InvokeRequired Then
            Dim dg_source As DelegateParamArray = New DelegateParamArray(AddressOf SetUpdateReportGridValue)
            Me.grdReport.Invoke(dg_source, New Object() {Args})
        Else
            SetUpdateReportGridValue(Args)
        End If
    End Sub


    Private Sub SyncGridClockRequested(ByVal Args As Object()) Handles SyncClient.GridClockTerminalStatusChanged
        If Me.grdReport.InvokeRequired Then
            Dim dg_source As DelegateParamArray = New DelegateParamArray(AddressOf SetClockReportGridValue)
            Me.grdReport.Invoke(dg_source, New Object() {Args})
        Else
            SetClockReportGridValue(Args)
        End If
    End Sub

    ''' <summary>
    ''' On a worker thread the message is shown through ShowSyncDialogForDel on the UI thread.
    ''' </summary>
    Private Sub ShowSyncDialog(ByVal Msg As Object) Handles SyncClient.RequestDialogShow
        If Me.InvokeRequired Then
            Dim dg_source As DelegateOneParam = New DelegateOneParam(AddressOf ShowSyncDialogForDel)
            Me.prgUpdateWeb.Invoke(dg_source, New Object() {Msg})
        Else
            MessageBox.Show(CStr(Msg))
        End If
    End Sub

    ''' <summary>
    ''' A session failure reported by the web client, moved to the UI thread.
    ''' </summary>
    Private Sub HandleSessionStop(ByVal sReason As String) Handles SyncClient.SessionFailed
        If Me.grdReport.InvokeRequired Then
            Dim dg_source As DelegateOneParam = New DelegateOneParam(AddressOf SessionStopped)
            Me.grdReport.Invoke(dg_source, New Object() {sReason})
        Else
            SessionStopped(sReason)
        End If
    End Sub


    ''' <summary>
    ''' Ends the web part. Every row whose terminal name matches a selected web clock is shown off
    ''' line in red with the reason as comment, then the finished display is refreshed.
    ''' </summary>
    Private Sub SessionStopped(ByVal sReason As String)
        Dim sName As String
        Dim sTerminalName As String

        m_TaskWebRemoteIsFinished = True
        For Each t As TerminalWeb In selectedWebClocks
            For Each CurrentRow As DataGridViewRow In grdReport.Rows
                sName = CStr(CurrentRow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)
                sTerminalName = DBResultToString(sName)

                If sTerminalName = t.Name Then
                    With CurrentRow
                        .Cells(DGVSENDING_COLNAME_STATUS).Value = My.Resources.Messages.txtOffLine
                        .Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = Color.Red

                        .Cells(DGVSENDING_COLNAME_COMMENTS).Value = sReason
                    End With
                End If
            Next
        Next
        HandleDisplayFinishedTasks()
    End Sub

    ''' <summary>
    ''' Adds one tick and never goes past Maximum.
    ''' </summary>
    Private Sub AddSyncProgress()
        If prgUpdateWeb.Value < prgUpdateWeb.Maximum Then
            prgUpdateWeb.Value += 1
        End If
    End Sub

    ''' <summary>
    ''' Ignores values of 0 or less and values above Maximum.
    ''' </summary>
    Private Sub SetProgressValue(ByVal Value As Object)
        Dim iVal As Integer = CInt(Value)
        If iVal > 0 AndAlso iVal <= prgUpdateWeb.Maximum Then
            prgUpdateWeb.Value = iVal
        End If
    End Sub

    Private Sub ChangeSyncUpdateStatus(ByVal StatusStringObject As Object)
        Dim sStatus As String = CStr(StatusStringObject)
        lblWebUpdateStatus.Text = sStatus
    End Sub

    Private Sub ShowSyncDialogForDel(ByVal Msg As String)
        MessageBox.Show(Msg)
    End Sub

    ''' <summary>
    ''' Args are the clock name, the table as a byte, the UpdateResult as an integer and a comment.
    ''' The row is found by name and localized table name, so the table text must match what
    ''' FillGridWithWebClocksForSending wrote. When no row matches, nothing changes.
    ''' </summary>
    Private Sub SetUpdateReportGridValue(ByVal Args As Object())
        Dim Name As String = CStr(Args(0))
        Dim TableName As CustomDataTypes.TableNames = CByte(Args(1))
        Dim ResultStatus As UpdateResult = CInt(Args(2))
        Dim Comments As String = CStr(Args(3))

        Dim DisplayedStatus As String = GetUpdateStatusString(ResultStatus)
        Dim DisplayedColor As Color = GetUpdateStatusColor(ResultStatus)

        Dim LocalizedTable As String = GetLocalizedTableName(TableName)

        Dim iRow As Integer = FindRowIndex(grdReport, Name, LocalizedTable)
        If iRow = -1 Then Exit Sub

        Dim CurrentRow As DataGridViewRow = grdReport.Rows(iRow)
        With CurrentRow
            .Cells(DGVSENDING_COLNAME_STATUS).Value = DisplayedStatus
            .Cells(DGVSENDING_COLNAME_COMMENTS).Value = Comments
            .Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = DisplayedColor
        End With
    End Sub

    ''' <summary>
    ''' Args are the clock name, the ClockRequestResult, then the clocking count for Finished or a
    ''' comment otherwise. Every row with that name is updated; Finished puts the count in front of
    ''' the text, for example 12 followed by txtClockings.
    ''' </summary>
    Private Sub SetClockReportGridValue(ByVal Args As Object())
        If Args.Length <> 3 Then Throw New ArgumentException("Wrong argument count")

        Dim Name As String = CStr(Args(0))
        Dim ResultStatus As ClockRequestResult = CInt(Args(1))
        Dim Comments As String = String.Empty
        Dim DisplayedColor As Color = GetRequestClockingStatusColor(ResultStatus)
        Dim DisplayedStatus As String = GetRequestClockingStatusString(ResultStatus)

        Select Case ResultStatus
            Case ClockRequestResult.Finished
                Dim iClockCount As Integer = CInt(Args(2))
                DisplayedStatus = CStr(iClockCount) & DisplayedStatus
            Case Else
                Comments = CStr(Args(2))
        End Select

        For i As Integer = 0 To grdReport.RowCount - 1
            Dim CurrentRow As DataGridViewRow = Me.grdReport.Rows(i)
            Dim sTerminalName As String = CStr(CurrentRow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)

            Dim LocalizedName As String = DBResultToString(sTerminalName)

            If LocalizedName = Name Then
                With CurrentRow
                    With .Cells(DGVSENDING_COLNAME_STATUS)
                        .Value = DisplayedStatus
                        .Style.ForeColor = DisplayedColor
                    End With

                    .Cells(DGVSENDING_COLNAME_COMMENTS).Value = Comments
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unknown statuses give an empty text.
    ''' </summary>
    Private Function GetRequestClockingStatusString(ByVal Status As ClockRequestResult) As String
        Dim sStatus As String = String.Empty
        Select Case Status
            Case ClockRequestResult.Failed
                sStatus = My.Resources.Messages.txtFailed
            Case ClockRequestResult.Finished
                sStatus = My.Resources.Messages.txtClockings
            Case ClockRequestResult.Offline
                sStatus = My.Resources.Messages.txtOffLine
            Case ClockRequestResult.Started
                sStatus = My.Resources.Messages.txtCollecting
        End Select
        Return sStatus
    End Function

    ''' <summary>
    ''' Green marks Finished only, and FindRequestSuccessRate counts green rows as successes.
    ''' </summary>
    Private Function GetRequestClockingStatusColor(ByVal Status As ClockRequestResult) As Color
        Select Case Status
            Case ClockRequestResult.Finished
                Return Color.Green
            Case ClockRequestResult.Started
                Return Color.SeaGreen
            Case ClockRequestResult.Failed, ClockRequestResult.Offline
                Return Color.Red
            Case Else
                Return Color.Red
        End Select
    End Function

    ''' <summary>
    ''' Returns the first row that has both the name and the table text. Returns -1 when none
    ''' matches or the grid is empty.
    ''' </summary>
    Private Function FindRowIndex(ByVal dgv As DataGridView, ByVal Name As String, ByVal TableName As String) As Integer
        If dgv.RowCount = 0 Then Return -1
        For i As Integer = 0 To dgv.RowCount - 1
            Dim CurrentRow As DataGridViewRow = dgv.Rows(i)
            Dim sName As String = DBResultToString(CurrentRow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)
            Dim sTableName As String = DBResultToString(CurrentRow.Cells(DGVSENDING_COLNAME_TABLE).Value)
            If Name = sName AndAlso TableName = sTableName Then Return i
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Status text for a web update result; unknown values give an empty text.
    ''' </summary>
    Private Function GetUpdateStatusString(ByVal Status As UpdateResult) As String
        Select Case Status
            Case UpdateResult.Failed
                Return My.Resources.Messages.txtFailed
            Case UpdateResult.NoData
                Return My.Resources.Messages.txtNoData
            Case UpdateResult.Offline
                Return My.Resources.Messages.txtOffLine
            Case UpdateResult.Success
                Return My.Resources.Messages.txtSent
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Red for failures, green for success, and the normal text colour otherwise.
    ''' </summary>
    Private Function GetUpdateStatusColor(ByVal Status As UpdateResult) As Color
        Select Case Status
            Case UpdateResult.Failed, UpdateResult.Offline, UpdateResult.NoData
                Return Color.Red
            Case UpdateResult.Success
                Return Color.Green
            Case Else
                Return SystemColors.WindowText
        End Select
    End Function


    ''' <summary>
    ''' Marks every grid row whose terminal name occurs in the Name column of dtTerminals as failed,
    ''' with the CMS connection comment. It then fills the CMS bar, so a running tmrPrgBar finishes
    ''' without a timeout message on its next tick.
    ''' </summary>
    Private Sub SetCMSAsOffLine(ByVal dtTerminals As DataTable, _
                                ByVal grid As DataGridView)
        If dtTerminals Is Nothing Then Exit Sub
        If grid.Rows.Count = 0 Then Exit Sub

        Dim sCMSConnectionFailed As String = My.Resources.Messages.txtCMSConnectionFail
        Dim sOffLineStatus As String = GetUpdateStatusString(UpdateResult.Failed)
        Dim colorOffLine As Color = GetUpdateStatusColor(UpdateResult.Failed)

        Dim colName As String = "Name"

        Dim DTrow As DataRow
        Dim GRDrow As DataGridViewRow
        Dim sTerminalName As String
        Dim sTermName As String

        For Each DTrow In dtTerminals.Rows
            sTerminalName = DBResultToString(DTrow(colName))

            For Each GRDrow In grid.Rows
                sTermName = DBResultToString(GRDrow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)
                If sTerminalName = sTermName Then
                    MarkDGVRow(GRDrow, sOffLineStatus, colorOffLine, sCMSConnectionFailed)
                End If
            Next
        Next

        prgUpdateCreg.Value = prgUpdateCreg.Maximum
        lblWaitNotification.Text = String.Empty
        lblProgressCreg.Text = My.Resources.Messages.txtGetClockToCMS 'Communication between CMS and this machine has failed.
    End Sub


    ''' <summary>
    ''' The comment cell is written only for grdReport rows.
    ''' </summary>
    Private Sub MarkDGVRow(ByVal Row As DataGridViewRow, _
                            ByVal Status As String, _
                            ByVal CellFontColor As Color, _
                            ByVal Comment As String)

        Row.Cells(DGVSENDING_COLNAME_STATUS).Value = Status
        Row.Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = CellFontColor

        If Row.DataGridView Is grdReport Then
            Row.Cells(DGVSENDING_COLNAME_COMMENTS).Value = Comment
        End If

    End Sub

    ''' <summary>
    ''' Looks up the localized name by position in selectedTables. Both overloads read the resource
    ''' named 'tableName' plus the enum name.
    ''' </summary>
    Private Function GetLocalizedTableName(ByVal TableIndex As Integer) As String
        Return My.Resources.msgSendData.GetString("tableName" & Me.selectedTables(TableIndex).ToString)
    End Function

    ''' <summary>
    ''' Same lookup by enum value. SetUpdateReportGridValue uses it because the web client reports
    ''' the table itself.
    ''' </summary>
    Private Function GetLocalizedTableName(ByVal TableName As CustomDataTypes.TableNames) As String
        Dim TName As String = TableName.ToString
        Return My.Resources.msgSendData.GetString("tableName" & TName)
    End Function

    ''' <summary>
    ''' BRARALIX send. It builds the CMS request from the passed tables and terminals, enlarges the
    ''' form, then starts the Sender, or marks the terminals failed when no CMS address is known.
    ''' </summary>
    Private Sub _SendDataFromBRARALIX()
        Dim dsBRARALIXSend_creg As DataSet = Nothing
        Dim dsBRARALIXSend_rem As DataSet = Nothing

        If TerminalsExist Then

            dsBRARALIXSend_creg = CMSclientCommon.CollectCMSdataSet(MessageType.All_Data_Request, BRARALIX_tables, _
                                        BRARALIX_terminals, _
                                        m_sendingIndex)

            ' The CMS request carries an OLE DB connection string. The provider prefix is added
            ' here to the value in BraralixClientConfig, row 0, which must exist.
            Dim sql As String = dsBRARALIXSend_creg.Tables("BraralixClientConfig").Rows(0).Item("connectionStr").ToString
            dsBRARALIXSend_creg.Tables("BraralixClientConfig").Rows(0).Item("connectionStr") = "Provider=SQLOLEDB.1;" + sql
            ' Names and addresses for the grid rows, in terminal table row order.
            selectedCregStatuses = CreateTerminalsDtForBRARALIX(BRARALIX_terminals)
        End If

        If TerminalsWebExist Then

            Dim dtTables As DataTable = Me.BRARALIX_tables.Copy()

            dsBRARALIXSend_rem = CMSclientCommon.CollectCMSdataSet(MessageType.All_Data_Request, _
                                    dtTables, BRARALIX_WebTerminals, m_sendingIndex)

        Else

            ' Without web clock IDs, the web part is done from the start.
            Me.m_TaskWebRemoteIsFinished = True

        End If

        ' May be Nothing. StartCRegSendingBRARALIX then marks the terminals off line instead of
        ' sending.
        Dim sCMSUpdateData As IPEndPoint = CMSclientCommon.GetCMSIpEndPoint(tableQueries)

        'Do it before connections are done forma, so form has enough space to display.
        ModifyFormForSendData()

        'Make connections.
        If TerminalsExist Then
            StartCRegSendingBRARALIX(sCMSUpdateData, dsBRARALIXSend_creg)
        End If

        If TerminalsWebExist Then StartRemoteSendingBRARALIX(dsBRARALIXSend_rem)

    End Sub

    ''' <summary>
    ''' Without an endpoint the rows are marked failed and the bar filled. Otherwise a Sender starts
    ''' with this run number, and SendingResult continues the run.
    ''' </summary>
    Private Sub StartCRegSendingBRARALIX(ByVal CmsEndPoint As IPEndPoint, _
                                    ByVal dsCMSRequest As DataSet)
        If CmsEndPoint Is Nothing Then

            SetCMSAsOffLine(BRARALIX_terminals, grdReport)

        Else

            Me.m_CMSendPoint = CmsEndPoint
            Me.m_senderToCMS = New Sender(Me, _
                                    New Sender.SendingResult(AddressOf SendingResult), _
                                    m_filePath)
            m_senderToCMS.StartSending(m_sendingIndex)
            m_senderToCMS.SetData(dsCMSRequest, CmsEndPoint, MessageType.msgPOKclient, m_sendingIndex, CustomDataTypes.FileType.undefined)

        End If


    End Sub

    Private Sub StartRemoteSendingBRARALIX(ByVal dsRemoteRequest As DataSet)

        If SyncClient Is Nothing Then InitializeRemoteSyncCLient()
        Application.DoEvents()

        Dim dsParams(1) As Object
        dsParams(0) = dsRemoteRequest
        dsParams(1) = "web2"
        Dim thrSend As New Threading.Thread(AddressOf RemotingSendBRARALIXThread)
        thrSend.Start(dsParams)

    End Sub

    ''' <summary>
    ''' SysX send. It builds the table list, loads CMS terminals and web clocks from the database,
    ''' reshapes the form, then starts the CMS send and the web worker side by side. Each part that
    ''' cannot run marks itself finished, so the other part can still complete.
    ''' </summary>
    Private Sub _SendDataFromSysX()

        lblWaitNotification.Text = My.Resources.SysXsendData.prepareInfoCapt
        lblProgressCreg.Text = My.Resources.SysXsendData.prepareInfoTxt2

        If AbortSending() Then Exit Sub

        Dim bCregTerminalsAreEmpty As Boolean
        Dim bWebClocksAreEmpty As Boolean
        Dim dsCreg_send_result As DataSet
        Dim dsWeb_send_result As DataSet
        Dim dtCMSsystemCreg As DataTable = Nothing
        Dim dtCMSsystemWeb As DataTable = Nothing
        Dim CMSTableList As String = ConvertTableEnumToIndexList(selectedTables)

        lblProgressCreg.Text = My.Resources.SysXsendData.prepareInfoTxt3
        If AbortSending() Then Exit Sub

        ' With no tables, both parts are finished and the close timer ends the run.
        If CMSTableList = String.Empty Then
            sStatus = "Table list empty"
            m_TaskCregIsFinished = True
            m_TaskWebRemoteIsFinished = True
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        Dim CMSendPoint As System.Net.EndPoint
        Dim argsForWebRequest As clsRemoteUpdateParams

        If TerminalsExist Then
            ' A loading error is treated as an empty terminal list, not as a reason to stop the
            ' run.
            Try
                dtCMSsystemWeb = CreateTerminalsDt(sConnectionStr, selectedTermIDs, selectedCregStatuses)
            Catch ex As Exception
                dtCMSsystemWeb = Nothing
            End Try
        End If
        If TerminalsWebExist Then
            Try
                selectedWebClocks = CreateWebClockArray(sConnectionStr, selectedWebClockIDs).ToArray
            Catch ex As Exception
                selectedWebClocks = Nothing
            End Try
        End If

        lblProgressCreg.Text = My.Resources.SysXsendData.prepareInfoTxt4
        If AbortSending() Then Exit Sub

        bCregTerminalsAreEmpty = IsTableEmpty(dtCMSsystemWeb)
        ' Web clocks count as empty when the array is Nothing or has no element.
        bWebClocksAreEmpty = If(selectedWebClocks IsNot Nothing AndAlso selectedWebClocks.Length <> 0, False, True)

        If bCregTerminalsAreEmpty Then
            If bWebClocksAreEmpty Then
                sStatus = "Terminal list empty"
                Me.m_TaskCregIsFinished = True
                Me.m_TaskWebRemoteIsFinished = True

                ' There is nothing to do at all, so HandleDisplayFinishedTasks will close the
                ' window.
                bCloseFormFlag = True

                tmrCloseForm.Enabled = True
                Exit Sub
            End If
            ' The creg part has nothing to send and ends through the close timer; the web clocks go on.
            tmrCloseForm.Enabled = True
        End If
        ' BRARALIX_terminals is reused for the SysX terminal table, so SendingResult and
        ' StartSysXSendingCreg can mark those rows off line.
        BRARALIX_terminals = dtCMSsystemWeb

        ' CMS header table with the table list, the connection string and the time bank range as
        ' yyyy-MM-dd text.
        dtCMSsystemCreg = CommonProcedures.CreateCMSclientDataTable(MessageType.All_Data_Request, _
                                 m_sendingIndex, m_sendingIndex, _
                                 CMSRequestType.undefined, _
                                 ClientApplication.SystemX, _
                                 CMSTableList, sConnectionStr, _
                                 TimebankDateFrom.ToString("yyyy-MM-dd"), TimebankDateTo.ToString("yyyy-MM-dd"), 0)

        lblProgressCreg.Text = My.Resources.SysXsendData.prepareInfoTxt5
        If AbortSending() Then Exit Sub

        dsCreg_send_result = Nothing
        ' Header copy plus terminal table, built only when there are CMS terminals.
        If Not bCregTerminalsAreEmpty Then dsCreg_send_result = CreateSysXRequestDataSet(dtCMSsystemCreg, dtCMSsystemWeb)
        dsWeb_send_result = Nothing

        lblWaitNotification.Text = My.Resources.SysXsendData.prepareInfoCapt
        lblProgressCreg.Text = My.Resources.SysXsendData.prepareInfoTxt1

        If AbortSending() Then Exit Sub


        ' An address text that cannot be parsed gives Nothing. The CMS part then marks its rows
        ' failed and finishes, while the web part still starts below.
        CMSendPoint = AnalyzeCMSaddress(sCMSendPoint)
        ' Filling the bar ends the preparation display; SendingResult later resets it for waiting.
        prgUpdateCreg.Value = prgUpdateCreg.Maximum
        ModifyFormForDataExchange()
        ' Cancel stays disabled until HandleDisplayFinishedTasks enables Close.
        btnCancel.Enabled = False
        If Not bCregTerminalsAreEmpty Then
            If IsNothing(CMSendPoint) Then
                SetCMSAsOffLine(dtCMSsystemWeb, grdReport)
                prgUpdateCreg.Value = prgUpdateCreg.Maximum
                lblProgressCreg.Text = My.Resources.Messages.txtCMSConnectionFail
                sStatus = "CMS address incorrect"
                m_TaskCregIsFinished = True
                tmrCloseForm.Enabled = True
            Else
                lblWaitNotification.Text = My.Resources.SysXsendData.sendCapt
                lblProgressCreg.Text = My.Resources.SysXsendData.sendTxt1
                If TerminalsExist Then StartSysXSendingCreg(dsCreg_send_result, CMSendPoint)
            End If

        End If
        If TerminalsWebExist Then
            ' Everything the web worker needs is copied into a parameter object, so the worker
            ' reads no form fields.
            argsForWebRequest = New clsRemoteUpdateParams
            With argsForWebRequest
                .RemoteURI = sRemoteURI
                .Tables = selectedTables
                .ConnectionString = sConnectionStr
                .TimeBankFrom = TimebankDateFrom
                .TimeBankTo = TimebankDateTo
                .WebClocks = selectedWebClocks
                .WeekCount = iScheduleWeekRange
            End With

            StartRemoteSendingSysX(argsForWebRequest)
        End If


    End Sub

    ''' <summary>
    ''' SysX clock collection. It loads CMS terminals and web clocks, marks empty parts finished,
    ''' reshapes the form, then asks the CMS through StartNetWorkRequestSysX and the web service
    ''' through a worker.
    ''' </summary>
    Private Sub _CollectClockingsToSysX()

        lblWaitNotification.Text = My.Resources.Messages.prgNotif_getClock
        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock1

        If AbortSending() Then Exit Sub
        Dim dsCreg_request As DataSet
        Dim dsRequestWeb As clsRemoteClockingParams
        Dim dtCMSsystemCreg As DataTable = Nothing
        Dim dtCregTerminals As DataTable = Nothing

        If TerminalsExist Then
            dtCregTerminals = CreateTerminalsDt(sConnectionStr, selectedTermIDs, selectedCregStatuses)
            ' Stored so that SendingResult and SetCMSAsOffLine can mark these rows.
            BRARALIX_terminals = dtCregTerminals
        End If
        If TerminalsWebExist Then
            selectedWebClocks = CreateWebClockArray(sConnectionStr, selectedWebClockIDs).ToArray
        End If
        Dim bCregTerminalsAreEmpty As Boolean = If(dtCregTerminals IsNot Nothing AndAlso _
                                                   dtCregTerminals.Rows.Count <> 0, _
                                                    False, True)
        Dim bWebClocksAreEmpty As Boolean = If(selectedWebClocks IsNot Nothing AndAlso _
                                               selectedWebClocks.Length <> 0, False, True)
        If bCregTerminalsAreEmpty Then
            m_TaskCregIsFinished = True
            tmrCloseForm.Enabled = True
            sStatus = "Terminal list empty"

        End If

        If bWebClocksAreEmpty Then
            m_TaskWebRemoteIsFinished = True
            ' An empty web part is finished here; the display update still waits for the CMS part.
            HandleDisplayFinishedTasks()
        End If

        Dim rnd As New Random()

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock3
        If AbortSending() Then Exit Sub


        ' Header table for a clocking request, carrying the user ID from the shared settings.
        dtCMSsystemCreg = CommonProcedures.CreateCMSclientDataTable(MessageType.Data_Request, _
                        m_sendingIndex, _
                        m_sendingIndex, _
                        CMSRequestType.rqSendClocking, _
                        ClientApplication.SystemX, _
                        sConnectionStr, _
                        frmUpdateCMS.m_AppSettings.iUserID)

        dsCreg_request = Nothing
        dsRequestWeb = Nothing

        If Not bCregTerminalsAreEmpty Then dsCreg_request = CreateSysXRequestDataSet(dtCMSsystemCreg, dtCregTerminals)
        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock2
        If AbortSending() Then Exit Sub

        Dim CMSendPoint As System.Net.EndPoint = AnalyzeCMSaddress(sCMSendPoint)
        ' Filling the bar ends the preparation display; the clocking grid and counts replace it.
        prgUpdateCreg.Value = prgUpdateCreg.Maximum
        ModifyFormForDataExchange()
        If Not bCregTerminalsAreEmpty Then StartNetWorkRequestSysX(CMSendPoint, dsCreg_request)

        If TerminalsWebExist Then
            dsRequestWeb = New clsRemoteClockingParams
            With dsRequestWeb
                .RemoteURI = sRemoteURI
                .ConnectionString = sConnectionStr
                .WebClocks = selectedWebClocks
            End With
            StartRemoteRequestSysX(dsRequestWeb)
        End If

    End Sub

    ''' <summary>
    ''' Without an endpoint, the terminal table (second in the request) is used to mark rows failed,
    ''' and the CMS part ends. Otherwise the request goes out through SendingDataOrGetClIsStarted.
    ''' </summary>
    Private Sub StartNetWorkRequestSysX(ByVal EndPoint As System.Net.EndPoint, _
                                        ByVal dsCMSRequest As DataSet)
        If IsNothing(EndPoint) Then
            Dim dtTerminals As DataTable = dsCMSRequest.Tables(1)
            SetCMSAsOffLine(dtTerminals, grdReport)
            prgUpdateCreg.Value = prgUpdateCreg.Maximum
            lblProgressCreg.Text = My.Resources.Messages.txtCMSConnectionFail
            sStatus = "CMS address incorrect"
            m_TaskCregIsFinished = True
            tmrCloseForm.Enabled = True
            Exit Sub
        End If

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock4
        If AbortSending() Then Exit Sub

        WriteLine("[" & Now.ToString & "] User ID " & frmUpdateCMS.m_AppSettings.iUserID.ToString & " has asked for clockings.")
        If Not SendingDataOrGetClIsStarted(dsCMSRequest, CType(EndPoint, IPEndPoint), MessageType.msgPOKclient) Then Exit Sub

        lblProgressCreg.Text = My.Resources.Messages.prgText_getClock5
        prgUpdateCreg.PerformStep()

    End Sub

    ''' <summary>
    ''' Works like SendingDataOrGetClIsStarted but without its cancel check. If the Sender cannot
    ''' start, the rows are marked failed and Cancel is enabled again.
    ''' </summary>
    Private Sub StartSysXSendingCreg(ByVal dsCMSRequest As DataSet, _
                                ByVal CMSEndPoint As System.Net.EndPoint)

        Try
            btnCancel.Enabled = False

            sendingProgress = Procedures.SysXcommon.SendingStatus.Sending
            Application.DoEvents()

            System.Threading.Thread.Sleep(pauseForPrgBar)

            m_CMSendPoint = CType(CMSEndPoint, IPEndPoint)

            m_senderToCMS = New Sender(Me, New Sender.SendingResult(AddressOf SendingResult), m_filePath)

            m_senderToCMS.StartSending(m_sendingIndex)
            lblProgressCreg.Text = My.Resources.SysXsendData.sendTxt2
            m_senderToCMS.SetData(dsCMSRequest, CMSEndPoint, MessageType.msgPOKclient, m_sendingIndex, CustomDataTypes.FileType.undefined)
        Catch ex As Exception
            m_senderToCMS = Nothing

            btnCancel.Enabled = True
            SetCMSAsOffLine(BRARALIX_terminals, grdReport)

            WriteLine(String.Format(My.Resources.logText.sendingStartFailed, Now.ToString))
            sendingProgress = Procedures.SysXcommon.SendingStatus.Waiting_CMS
        End Try

    End Sub

    ''' <summary>
    ''' A DataTable can belong to only one DataSet, so the header table is copied. dtRequest is
    ''' added as it is and must not already belong to a set. The order is fixed: header at index 0,
    ''' terminals at index 1, which StartNetWorkRequestSysX reads.
    ''' </summary>
    Private Function CreateSysXRequestDataSet(ByVal dtSystem As DataTable, _
                                           ByVal dtRequest As DataTable) As DataSet
        Dim ds As New DataSet
        ds.Tables.Add(dtSystem.Copy)
        ds.Tables.Add(dtRequest)
        Return ds
    End Function


    ''' <summary>
    ''' Sizes the web bar, creates the client before the worker starts so its events are already
    ''' attached, then runs the update on m_remoteThread.
    ''' </summary>
    Private Sub StartRemoteSendingSysX(ByVal SendingArgs As clsRemoteUpdateParams)
        PrepareUIForRemoteSending(SendingArgs)
        If SyncClient Is Nothing Then SyncClient = New clsSyncClient
        Application.DoEvents()
        m_remoteThread = New Thread(AddressOf Me.RemotingSendSysXThread)
        m_remoteThread.Start(SendingArgs)
    End Sub

    ''' <summary>
    ''' The same start sequence for a clocking request to the web service.
    ''' </summary>
    Private Sub StartRemoteRequestSysX(ByVal RequestArgs As clsRemoteClockingParams)
        PrepareUIForRemoteRequest(RequestArgs)
        If SyncClient Is Nothing Then SyncClient = New clsSyncClient
        Application.DoEvents()
        m_remoteThread = New Thread(AddressOf Me.RemotingRequestSysXThread)
        m_remoteThread.Start(RequestArgs)
    End Sub

    ''' <summary>
    ''' Called whenever a part finishes. It shows the web summary once the web part is done and
    ''' hides the bar of each finished part. When both parts are done it turns the button into an
    ''' enabled Close, and with both kinds of terminals it adds the web summary under the CMS text.
    ''' </summary>
    Private Sub HandleDisplayFinishedTasks()
        If bCloseFormFlag Then Me.Close()
        If TerminalsWebExist AndAlso m_TaskWebRemoteIsFinished Then
            Select Case appMode
                Case ClientApplication.SystemX
                    lblWebUpdateStatus.Text = AnalyzeSendResultGrid()
                Case ClientApplication.SysXcollectCl
                    lblWebUpdateStatus.Text = AnalyzeRequestResultGrid()
                    lblWebUpdateStatus.Height = 60
            End Select
        End If

        prgUpdateCreg.Visible = Not m_TaskCregIsFinished
        prgUpdateWeb.Visible = Not m_TaskWebRemoteIsFinished

        If Not AllTasksAreFinished Then Exit Sub

        If TerminalsWebExist AndAlso TerminalsExist Then
            lblProgressCreg.Text &= vbCrLf & vbCrLf
            lblProgressCreg.Text &= lblWebUpdateStatus.Text
            lblProgressCreg.TextAlign = ContentAlignment.TopCenter
            lblProgressCreg.Height = 200
            lblWebUpdateStatus.Visible = False
        End If

        btnCancel.Text = My.Resources.SysXsendData.txtClose
        btnCancel.Enabled = True

    End Sub


    ''' <summary>
    ''' Counts, over all rows of the selected web clocks, how many show the sent text. All of them
    ''' gives the success text, none gives the failure text, and anything between gives the partial
    ''' text. For example, 4 of 6 rows sent is about 0.67, which is partial; a total of no rows
    ''' counts as failure.
    ''' </summary>
    Private Function AnalyzeSendResultGrid() As String
        Dim TotalRowCount As Integer = 0
        Dim TotalSuccessCount As Integer = 0
        Dim Total As Integer = 0
        Dim SuccessCount As Integer = 0
        If selectedWebClocks Is Nothing OrElse selectedWebClocks.Length = 0 Then Return ""

        For i As Integer = 0 To selectedWebClocks.Length - 1
            Dim Name As String = selectedWebClocks(i).Name
            FindSendSuccessRate(Name, Total, SuccessCount)
            TotalRowCount += Total
            TotalSuccessCount += SuccessCount
        Next

        Dim Rate As Decimal
        If TotalRowCount = 0 Then
            Rate = 0
        Else
            Rate = CDec(TotalSuccessCount / TotalRowCount)
        End If

        Dim Result As String
        If Rate = 1 Then
            Result = My.Resources.Messages.txtSendResultSuccess
        ElseIf Rate = 0 Then
            Result = My.Resources.Messages.txtSendResultFailed
        Else
            Result = My.Resources.Messages.txtSendResultAverage
        End If
        Result = My.Resources.Messages.txtSendResultComplete & Result
        Return Result
    End Function


    ''' <summary>
    ''' Same summary for clocking requests, counting green rows as successes.
    ''' </summary>
    Private Function AnalyzeRequestResultGrid() As String
        If selectedWebClocks Is Nothing OrElse selectedWebClocks.Length = 0 Then Return ""

        Dim Total As Integer
        Dim SuccessCount As Integer
        Dim TotalRowCount As Integer
        Dim TotalSuccessCount As Integer
        For i As Integer = 0 To selectedWebClocks.Length - 1
            Dim Name As String = selectedWebClocks(i).Name
            FindRequestSuccessRate(Name, Total, SuccessCount)
            TotalRowCount += Total
            TotalSuccessCount += SuccessCount
        Next

        Dim Rate As Decimal
        If TotalRowCount = 0 Then
            Rate = 0
        Else
            Rate = CDec(TotalSuccessCount / TotalRowCount)
        End If

        Dim Result As String
        If Rate = 1 Then
            Result = My.Resources.Messages.txtRequestResultSuccess
        ElseIf Rate = 0 Then
            Result = My.Resources.Messages.txtRequestResultFailed
        Else
            Result = My.Resources.Messages.txtRequestResultAverage
        End If
        Result = My.Resources.Messages.txtRequestResultComplete & Result
        Return Result
    End Function

    ''' <summary>
    ''' The ByRef outputs are reset to 0 first, so each call counts only rows with the given name.
    ''' </summary>
    Private Sub FindSendSuccessRate(ByVal TerminalName As String, _
                                    ByRef TotalRows As Integer, _
                                    ByRef SuccessCount As Integer)
        Dim SuccessSend As String = My.Resources.Messages.txtSent
        TotalRows = 0
        SuccessCount = 0
        For i As Integer = 0 To grdReport.RowCount - 1
            Dim CurrentRow As DataGridViewRow = grdReport.Rows(i)
            Dim sTerminalName As String = DBResultToString(CurrentRow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)
            If sTerminalName = TerminalName Then
                Dim ResultStatus As String = DBResultToString(CurrentRow.Cells(DGVSENDING_COLNAME_STATUS).Value)
                If ResultStatus = SuccessSend Then SuccessCount += 1
                TotalRows += 1
            End If
        Next
    End Sub


    ''' <summary>
    ''' Counts rows whose status is shown in green, which SetClockReportGridValue uses only for
    ''' Finished.
    ''' </summary>
    Private Sub FindRequestSuccessRate(ByVal TerminalName As String, _
                                    ByRef TotalRows As Integer, _
                                    ByRef SuccessCount As Integer)
        Dim SuccessColor As Color = Color.Green
        TotalRows = 0
        SuccessCount = 0
        For i As Integer = 0 To grdReport.RowCount - 1
            Dim CurrentRow As DataGridViewRow = grdReport.Rows(i)
            Dim sTerminalName As String = DBResultToString(CurrentRow.Cells(DGVSENDING_COLNAME_TERMINAL).Value)
            If sTerminalName = TerminalName Then

                If CurrentRow.Cells(DGVSENDING_COLNAME_STATUS).Style.ForeColor = SuccessColor Then _
                      SuccessCount += 1
                TotalRows += 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Releases the web client once the window has closed.
    ''' </summary>
    Private Sub frmSendData_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If Not IsNothing(SyncClient) Then
            SyncClient.Dispose()
        End If
    End Sub

#Region " Helper classes "
    ''' <summary>
    ''' Delegates used with Invoke to run handler code on the UI thread. DelegateParamArray takes
    ''' its array as one Object.
    ''' </summary>
    Private Delegate Sub DelegateNoParams()
    Private Delegate Sub DelegateOneParam(ByVal Param As Object)
    Private Delegate Sub DelegateParamArray(ByVal Args As Object)

#End Region



End Class
