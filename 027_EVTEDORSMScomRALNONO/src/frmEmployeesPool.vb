' Windows form for choosing employees and sending them SMS messages through a remote sender object
' reached over an HTTP remoting channel. Groups and their departments fill a tree. Selecting a
' node rebuilds the filter on the employee view. Checked employees are copied into the SMS
' receivers table, and checked receivers can be removed again. The send button either asks for
' free text or uses the schedule date range, hands the message and the remote proxy to a sending
' dialog, and reports the returned status through AnalizeAnswer. The private TableContentChanged
' and IntervalChanged events route data changes to single handlers that update buttons, labels and
' counts.
Imports EVTEDOR.SMScom.iSMSsender
Imports EVTEDOR.SMScom.Common
Imports EVTEDOR.SMScom.BRARALIX.DBActions
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http


Public Class frmEmployeesPool

#Region ":: Properties"

    ''' <summary>
    ''' HTTP client channel that CheckRemote registers before creating the proxy. ReleaseChannel
    ''' unregisters it on close, on ReleaseResources and before a URL change.
    ''' </summary>
    Private remoteChnl As HttpClientChannel
    ''' <summary>
    ''' Proxy to the remote SMS sender, which is also handed to frmSendingSMS. Nothing means no
    ''' proxy has been created yet. While it is set, CheckRemote returns True at once, and
    ''' HandleSettingsClick clears it so that a new URL gets checked.
    ''' </summary>
    Private SMSsender As iIISobject

    ''' <summary>
    ''' Length of the default schedule range in weeks. SetInitialSchedule places the end date
    ''' weekCount × 7 − 1 days after the start Monday, so 1 gives Monday to Sunday. The settings
    ''' dialog can change it.
    ''' </summary>
    Private weekCount As Integer = 1
    ''' <summary>
    ''' Chooses whether SetInitialSchedule moves forward to the next Monday or back to the current
    ''' week's Monday.
    ''' </summary>
    Private startWithNextWeek As Boolean = True
    Private RemObjURL As String
    Private managerID As Integer
    ''' <summary>
    ''' Current sending mode, which btnSend_Click and SendForNewObject branch on. SwitchView and
    ''' SetAction both write it, but only SwitchView also changes the visible controls.
    ''' </summary>
    Private formAction As SMSFormMode
    ''' <summary>
    ''' Used only when the form is built from a connection string; in that case FormInit creates its
    ''' own clsDataControl from it.
    ''' </summary>
    Private connectionStr As String = ""
    Private DataControl As clsDataControl
    Private SelectedGroup As Integer
    ''' <summary>
    ''' Filter state (group, department, free-only) that CreateFilterString turns into the row
    ''' filter of the employee view bound to the grid.
    ''' </summary>
    Private MyFilter As ViewOptions
    ''' <summary>
    ''' Backing field of JobInterval. RefreshData reads it directly when it loads the schedule
    ''' table.
    ''' </summary>
    Private prInterval As TimeOfWatch

    ''' <summary>
    ''' Row highlight styles, built by InitStyles from the grid's default style.
    ''' </summary>
    Private GreenRowStyle As DataGridViewCellStyle
    Private RedRowStyle As DataGridViewCellStyle

    ''' <summary>
    ''' Read once when the form is created, so later culture changes on the thread do not alter the
    ''' date text.
    ''' </summary>
    Private ReadOnly LongDatePattern As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern

    Private CashedSession As SessionCash

    Dim DoNotHandleSelection As Boolean = False
    Dim DGVDebugEnabled As Boolean = True

#End Region


    ''' <summary>
    ''' Raised after a table's contents or its filter change. tblContent_Changed uses tblType to
    ''' pick which buttons, labels and counts to update.
    ''' </summary>
    Private Event TableContentChanged(ByVal tblSrc As DataTable, ByVal tblType As TableTypes)
    ''' <summary>
    ''' Raised by the JobInterval setter so that the time and date boxes are redrawn.
    ''' </summary>
    Private Event IntervalChanged()


#Region ":: Form control"

    ''' <summary>
    ''' Builds the form from a connection string. DataControl is still Nothing here, so FormInit
    ''' creates one. The second tab page is removed, and the remote sender is not checked on this
    ''' path, so SMSsender stays Nothing until the settings change the URL.
    ''' </summary>
    Public Sub New(ByVal connectionToPOKDB As String)
        InitializeComponent()
        connectionStr = connectionToPOKDB
        InitStyles()
        FormInit()
        If tbcMain.TabPages.Count > 1 Then tbcMain.TabPages.Remove(tbcMain.TabPages(1))
    End Sub

    ''' <summary>
    ''' Builds the form around an existing data controller and checks the remote sender at once.
    ''' That check may show a warning dialog while the form is still being constructed.
    ''' </summary>
    Public Sub New(ByVal DBControl As clsDataControl)
        InitializeComponent()
        tvGroups.Nodes(0).Text = My.Resources.text.MyGroups
        DataControl = DBControl
        InitStyles()
        FormInit()
        CheckRemote()
    End Sub

    ''' <summary>
    ''' Passes the manager to DataControl and reloads the tree, the schedule table and the counts
    ''' through RefreshData.
    ''' </summary>
    Public WriteOnly Property SetManagerID() As Integer
        Set(ByVal value As Integer)
            managerID = value
            ' The form has loaded its data already, so it is loaded again for this manager.
            DataControl.ManagerID = managerID
            RefreshData()
        End Set
    End Property

    ''' <summary>
    ''' Only stores the mode; the captions and date pickers change only through SwitchView.
    ''' </summary>
    Public WriteOnly Property SetAction() As SMSFormMode
        Set(ByVal value As SMSFormMode)
            formAction = value
        End Set
    End Property

    ''' <summary>
    ''' The setter raises IntervalChanged, so assigning this property, and not prInterval, is what
    ''' keeps txtTime and txtDate current.
    ''' </summary>
    Private Property JobInterval() As TimeOfWatch
        Get
            Return prInterval
        End Get
        Set(ByVal value As TimeOfWatch)
            prInterval = value
            RaiseEvent IntervalChanged()
        End Set
    End Property

    Private Sub InitStyles()

        ' Copies of the default cell style. The selection colour equals the back colour, so a
        ' highlighted row keeps its colour when selected. Alignment NotSet lets each column's own
        ' alignment apply.
        GreenRowStyle = New DataGridViewCellStyle(dgvEmployeeList.DefaultCellStyle)
        GreenRowStyle.BackColor = Color.PaleGreen
        GreenRowStyle.SelectionBackColor = Color.PaleGreen
        GreenRowStyle.Alignment = DataGridViewContentAlignment.NotSet

        RedRowStyle = New DataGridViewCellStyle(dgvEmployeeList.DefaultCellStyle)
        RedRowStyle.BackColor = Color.LightPink
        RedRowStyle.SelectionBackColor = Color.LightPink
        RedRowStyle.Alignment = DataGridViewContentAlignment.NotSet

    End Sub


    Private Sub frmEmployees_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ReleaseChannel()

    End Sub

    Public Sub ReleaseResources()
        ReleaseChannel()
    End Sub


    Private Sub ReleaseChannel()
        ' Unregistering a channel that was never registered throws, and such failures are ignored
        ' here. The count check covers all registered channels, not only remoteChnl.
        If ChannelServices.RegisteredChannels.Length > 0 Then
            Try
                ChannelServices.UnregisterChannel(remoteChnl)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub btnAddToList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddToList.Click
        MoveSelected()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        RemoveSelected()
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        ' In schedule mode the date range must pass validation before anything is sent; info mode
        ' skips the check.
        If (formAction = SMSFormMode.SCHEDULE) AndAlso Not SchedulePeriodIsValid() Then Exit Sub

        SendForNewObject()
    End Sub

    Private Function SchedulePeriodIsValid() As Boolean

        Dim Message As String = ""
        Dim Title As String = ""

        ' The full DateTime values from the pickers are compared, including their time of day.
        If dtPckTo.Value < dtPckFrom.Value Then

            Message = My.Resources.Messages.ScheduleValidationErWrongFormat
            Title = My.Resources.Messages.msg_WrongDateCaption

        ElseIf dtPckFrom.Value.AddMonths(1).AddDays(-1) < dtPckTo.Value Then

            ' The range may cover at most one calendar month minus a day. From 1 March the last
            ' allowed end is 31 March. From 31 January in a non-leap year, AddMonths(1) gives 28
            ' February, so any end after 27 February fails. The 1 passed to the message is that
            ' month count.
            Message = String.Format(My.Resources.Messages.ScheduleValidationErLongPreriod, 1.ToString)
            Title = My.Resources.Messages.msg_Warning60Caption

        End If

        ' Both checks leave Message empty on success. Only a failure shows the warning and blocks
        ' sending.
        If Message <> "" Then
            Dim MofalWindow As New JALLEVIO.MiscForms.frmMessage
            MofalWindow.ShowDetails = False
            MofalWindow.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
            MofalWindow.SetText(Title, Message, "")
            MofalWindow.ShowDialog()
            Return False
        End If

        Return True

    End Function

#End Region


#Region ":: Event handlers"

    Private Sub tblContent_Changed(ByVal tblSrc As DataTable, ByVal tblType As TableTypes) Handles Me.TableContentChanged

        ' dataIsNotEmpty counts the rows visible through the filtered DefaultView, while
        ' tableHasRows counts every row in the table. The two differ when a filter hides all rows.
        Dim dataIsNotEmpty As Boolean = Not IsNothing(tblSrc) AndAlso tblSrc.DefaultView.Count > 0
        Dim tableHasRows As Boolean = Not (tblSrc.Rows.Count = 0)
        Dim GroupNotEmpty As Boolean = (DataControl.Groups.Rows.Count > 0)

        Select Case tblType
            Case TableTypes.DEPARTMENTS

            Case TableTypes.SCHEDULE

            Case TableTypes.EMPLOYEES_BY_SCHEDULE_FULL_INFO

                btnGrpSelectAll.Enabled = dataIsNotEmpty
                btnAddToList.Enabled = dataIsNotEmpty AndAlso AtLeastOneChecked(dgvEmployeeList)
                btnGrpUnselectAll.Enabled = dataIsNotEmpty
                ' The display-mode menu depends on the unfiltered row count. This lets the user
                ' switch back to all employees when the free-only filter hides every row.
                tsdbtnDisplayMode.Enabled = tableHasRows
                dgvEmployeeList.ColumnHeadersVisible = dataIsNotEmpty

                lblEmptyHeader.Visible = Not dataIsNotEmpty
                lblEmptyEmployee.Visible = Not dataIsNotEmpty

                ' The total is the filtered view count, and the free count comes from CalcFree
                ' over the same view.
                lblTotalEmployeesCount.Text = DataControl.EmployeesBySchedule.DefaultView.Count
                lblFreeEmployeesCount.Text = CalcFree.ToString

            Case TableTypes.SMS_RECEIVERS
                dgvSMSReceivers.ColumnHeadersVisible = tableHasRows
                lblEmpltySMS.Visible = Not tableHasRows
                lblEmpltySMSHeader.Visible = Not tableHasRows
                tsSmsReceivers.Enabled = dataIsNotEmpty
                btnSend.Enabled = dataIsNotEmpty
                ' The receivers count is taken over all rows of the table.
                lblReceiversCount.Text = DataControl.SMSReceivers.Rows.Count

        End Select


    End Sub

    Private Sub Interval_Changed() Handles Me.IntervalChanged

        ' Перерисовываем таймер
        txtTime.Text = IntervalToString(JobInterval)
        txtDate.Text = JobInterval.DateFrom.ToString(LongDatePattern)

    End Sub

    Private Sub DisplayAllEmployeesTool_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisplayAllEmployees.Click, btnDisplayOnlyEmployessWithNoWorkSchedule.Click

        ' Both menu items share this handler. The sender picks the filter mode, and the drop-down
        ' shows the chosen item's text.
        If sender Is btnDisplayAllEmployees Then
            MyFilter.ShowFreeOnly = False
            tsdbtnDisplayMode.Text = btnDisplayAllEmployees.Text
        End If

        If sender Is btnDisplayOnlyEmployessWithNoWorkSchedule Then
            MyFilter.ShowFreeOnly = True
            tsdbtnDisplayMode.Text = btnDisplayOnlyEmployessWithNoWorkSchedule.Text
        End If

        ' The filter is rebuilt on the view bound to the grid. The event then refreshes buttons
        ' and counts for the new visible set.
        MyFilter.CreateFilterString(DataControl.EmployeesBySchedule.DefaultView)
        MarkRows()
        RaiseEvent TableContentChanged(DataControl.EmployeesBySchedule, TableTypes.EMPLOYEES_BY_SCHEDULE_FULL_INFO)
    End Sub

    Private Sub SetSearchIntervalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GetInterval()
    End Sub

    ''' <summary>
    ''' Sorting reorders the grid rows, so row marking is applied again.
    ''' </summary>
    Private Sub dgvEmployeeList_Sorted(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvEmployeeList.Sorted
        MarkRows()
    End Sub

#End Region

#Region ":: Private methods"

    ''' <summary>
    ''' Validates a date range by its date parts only. An end before the start shows a warning, and
    ''' returns False only when that dialog closes with OK; any other result goes on to the span
    ''' checks. A span over 60 days shows a second warning with the same OK rule. A span over 30
    ''' days asks Yes/No, and No returns False. Example: a 45-day span gets only the question, while
    ''' a 70-day span gets the 60-day warning first and, if not stopped there, the 30-day question
    ''' too.
    ''' </summary>
    Private Function CheckDate(ByVal SchStart As Date, ByVal SchEnd As Date) As Boolean

        Dim mfDate As JALLEVIO.MiscForms.frmMessage

        If SchEnd.Date < SchStart.Date Then
            mfDate = New JALLEVIO.MiscForms.frmMessage
            mfDate.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
            mfDate.SetText(My.Resources.Messages.msg_WrongDateCaption, My.Resources.Messages.msg_WrongDate, "")

            If mfDate.ShowDialog = DialogResult.OK Then
                Return False
            End If
        End If

        Dim date_span As TimeSpan = SchEnd.Date.Subtract(SchStart.Date)

        Dim m60Days As JALLEVIO.MiscForms.frmMessage
        Dim m30Days As JALLEVIO.MiscForms.frmMessage

        If date_span.Days > 60 Then

            m60Days = New JALLEVIO.MiscForms.frmMessage
            m60Days.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
            m60Days.SetText(My.Resources.Messages.msg_Warning60Caption, My.Resources.Messages.msg_Warning60, "")
            If m60Days.ShowDialog = DialogResult.OK Then
                Return False
            End If

        End If

        If date_span.Days > 30 Then


            m30Days = New JALLEVIO.MiscForms.frmMessage
            m30Days.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
            m30Days.SetText(My.Resources.Messages.msg_Warning30Caption, My.Resources.Messages.msg_Warning30, "")
            m30Days.ShowButtons = JALLEVIO.MiscForms.Buttons.YesNoButtons
            If m30Days.ShowDialog = DialogResult.No Then
                Return False
            End If

        End If

        Return True

    End Function

    Private Function IntervalToString(ByVal Interval As TimeOfWatch)
        ' Joins the start and end time strings with a dash for txtTime.
        Dim s As String = TimeOfWatch.GetTimeString(Interval.sTimeFrom) & " — " & TimeOfWatch.GetTimeString(Interval.sTimeTo)
        Return s
    End Function

    Private Sub FormInit()

        Dim parser As New Configuration.AppSettingsReader

        ' Only the connection-string constructor reaches this branch; with the other constructor
        ' DataControl is already set.
        If DataControl Is Nothing Then
            ' На константу для доступа к БД работы с сотрудниками, которая передается в форму при создании
            DataControl = New clsDataControl(connectionStr)

            ' Задаем managerID для отображения сотрудников только из тех отделов, к которым у менеджера есть доступ.
            DataControl.ManagerID = managerID
        End If



        CashedSession = New SessionCash

        ' The grids are bound before GetInterval, whose RefreshData fills the tables they show.
        AssignDataSources()

        ' GetInterval sets the interval to run from now until five minutes later and loads all
        ' data.
        If Not GetInterval() Then
            Me.Close()
        End If

        ' Attached by hand rather than with Handles so that tvGroups_AfterSelect can detach it
        ' while the filter changes. It is attached after the first load has finished.
        AddHandler dgvEmployeeList.CellValueChanged, AddressOf dgvEmployeeList_CellValueChanged

        ' Runs once here, using the initial weekCount of 1 and startWithNextWeek of True.
        SetInitialSchedule()

        ' No caller can have set formAction yet, because this runs inside the constructor, so its
        ' default value decides the initial view.
        Select Case formAction
            Case SMSFormMode.SCHEDULE
                SwitchView(SMSFormMode.INFO)
            Case 2
                SwitchView(SMSFormMode.SCHEDULE)
                Me.Text = String.Format(My.Resources.text.sendSchFormCaption, dtPckFrom.Value.ToShortDateString, dtPckTo.Value.ToShortDateString)
            Case Else
                btnSend.Text = ""
        End Select

    End Sub

    Public Sub RefreshData()


        ' Обновить все таблицы

        tvGroups.Nodes(0).Nodes.Clear()

        ' Groups are added first, then departments under each group node; FillDepartmentNodes
        ' walks the group nodes added just before.
        FillGroupNodes(tvGroups.Nodes(0), NodeType.GROUP_NODE)
        FillDepartmentNodes()

        tvGroups.Nodes(0).Expand()

        ' получим таблицу расписаний
        DataControl.GetSheduleTable(prInterval)

        ' Выдеялем строки, соответствующие выбранному интервалу
        MarkRows()

        ' Selecting the node raises tvGroups_AfterSelect, which sets the group filter before the
        ' count events below are raised.
        If tvGroups.Nodes(0).Nodes.Count > 0 Then    ' Выбираем первый отдел, дальше обработчик выберет первую группу
            tvGroups.SelectedNode = tvGroups.Nodes(0).Nodes(0)
        End If

        DataControl.GetAllDepartments()
        FillDepComboBox()

        ' Both events refresh the buttons, labels and counts for the reloaded tables.
        RaiseEvent TableContentChanged(DataControl.EmployeesBySchedule, TableTypes.EMPLOYEES_BY_SCHEDULE_FULL_INFO)
        RaiseEvent TableContentChanged(DataControl.SMSReceivers, TableTypes.SMS_RECEIVERS)

    End Sub


    ''' <summary>
    ''' Counts the rows in the filtered employee view whose Free column equals 0. An empty view
    ''' gives 0.
    ''' </summary>
    Private Function CalcFree() As Integer

        Dim fCount As Integer = 0
        For i As Integer = 0 To DataControl.EmployeesBySchedule.DefaultView.Count - 1
            If DataControl.EmployeesBySchedule.DefaultView(i)("Free") = 0 Then
                fCount += 1
            End If
        Next

        Return fCount
    End Function

    ''' <summary>
    ''' Turns a status code returned by the sending dialog into one message dialog; a null or empty
    ''' code shows nothing. Success codes get the information icon. The Exception, length-limit and
    ''' client-side codes show the exception text as details. Any unknown code is itself shown as
    ''' the details of a generic error.
    ''' </summary>
    Public Sub AnalizeAnswer(ByVal ErrorString As String, ByVal ExceptionString As String)

        If String.IsNullOrEmpty(ErrorString) Then Exit Sub

        Dim ErrorTitle As String
        Dim MessageText As String = String.Empty
        Dim Details As String = String.Empty

        Dim icon As JALLEVIO.MiscForms.IconType = JALLEVIO.MiscForms.IconType.Error

        Dim MesageForm As New JALLEVIO.MiscForms.frmMessage


        Select Case ErrorString
            Case "empty"
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.msg_ErrorEmpEmptyText
            Case "created"
                icon = JALLEVIO.MiscForms.IconType.Information
                ErrorTitle = My.Resources.Messages.msg_SuccessCaption
                MessageText = My.Resources.Messages.msg_SuccessText
            Case "exists"
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.msg_ErrorIDExistText
            Case "notCreated"
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.msg_ErrorSessionFailedText
            Case "NoCredit"
                icon = JALLEVIO.MiscForms.IconType.Warning
                ErrorTitle = My.Resources.Messages.NoCredit_Caption
                MessageText = My.Resources.Messages.NoCredit_Text
            Case "Exception"

                ' The two known server codes are replaced by localized text before being shown as
                ' details; any other exception text passes through unchanged.
                If ExceptionString = "serverSQLerror" Then
                    ExceptionString = My.Resources.Messages.RemObj_AbortedBySQLerror
                End If

                If ExceptionString = "serverSENDerror" Then
                    ExceptionString = My.Resources.Messages.RemObj_AbortedBySendEr
                End If

                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.RemoteError
                Details = ExceptionString
                MesageForm.ShowDetails = True

            Case "serverSMSlegthLimit"
                Dim TextLen = "0"
                Dim SMSlimit = ""
                Try
                    ' ExceptionString is expected as "length|limit", so "172|160" gives TextLen
                    ' 172 and SMSlimit 160. If it has no second part, or is Nothing, the catch
                    ' sets the limit to 10. TextLen then keeps its first part or "0".
                    Dim strs() As String = ExceptionString.Split("|"c)
                    TextLen = strs(0)
                    SMSlimit = strs(1)

                Catch ex As Exception
                    SMSlimit = 10.ToString
                End Try

                ExceptionString = String.Format(My.Resources.Messages.schSMSlimitError, TextLen, SMSlimit)

                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.RemoteError
                Details = ExceptionString
                MesageForm.ShowDetails = True
            Case "ErrorOnClientSide"
                icon = JALLEVIO.MiscForms.IconType.Error
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.SMSsendSaveError
                Details = ExceptionString
                MesageForm.ShowDetails = True
            Case "SMStextToLong"
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                ' Here ExceptionString is the text length, and 10 is inserted as the limit.
                MessageText = String.Format(My.Resources.Messages.schSMSlimitError, ExceptionString, 10.ToString)
                Details = ExceptionString
                MesageForm.ShowDetails = False
            Case "SMSsent"
                icon = JALLEVIO.MiscForms.IconType.Information
                ErrorTitle = My.Resources.Messages.msg_SuccessCaption
                ' ExceptionString is inserted into the success text.
                MessageText = String.Format(My.Resources.Messages.msg_SMSsent, ExceptionString)
                MesageForm.ShowDetails = False
            Case "RemObjURLnotSet"
                icon = JALLEVIO.MiscForms.IconType.Error
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.SMSserverNotSet
                MesageForm.ShowDetails = False
            Case Else
                ErrorTitle = My.Resources.Messages.msg_ErrorCaption
                MessageText = My.Resources.Messages.msg_ErrorException
                Details = ErrorString
                MesageForm.ShowDetails = True
        End Select


        MesageForm.SetIcon(icon)
        MesageForm.SetText(ErrorTitle, MessageText, Details)
        MesageForm.ShowDialog()

    End Sub


    Private Sub AssignDataSources()
        ' The employee grid is bound to the DefaultView, so the row filter built by MyFilter
        ' decides what the grid shows. The receivers grid is bound to the table.
        dgvEmployeeList.DataSource = DataControl.EmployeesBySchedule.DefaultView

        dgvSMSReceivers.DataSource = DataControl.SMSReceivers

    End Sub

    Private Sub tvGroups_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvGroups.AfterSelect

        ' The root node only holds the groups and has no NodeData to read.
        If e.Node Is tvGroups.Nodes(0) Then Exit Sub

        Dim selectedNode As TreeNode = e.Node
        Dim nData As NodeData = selectedNode.Tag
        Dim GroupID As Integer
        Dim GroupName As String = String.Empty

        ' Detached while the filter changes and reattached below. LockButton is then called once
        ' for the new visible rows.
        RemoveHandler dgvEmployeeList.CellValueChanged, AddressOf dgvEmployeeList_CellValueChanged

        If GroupID <> SelectedGroup Then
            DataControl.RefreshTable(TableTypes.EMPLOYEES_BY_GROUP, GroupID)
        End If

        Select Case nData.Type
            ' A department node takes its group from the parent group node and filters by both
            ' IDs.
            Case NodeType.DEP_NODE
                GroupID = CType(selectedNode.Parent.Tag, NodeData).ID
                GroupName = CType(selectedNode.Parent.Tag, NodeData).Name

                MyFilter.CurrentGroup = GroupID
                MyFilter.CurrentDepartment = nData.ID
                MyFilter.CreateFilterString(DataControl.EmployeesBySchedule.DefaultView)

            Case NodeType.GROUP_NODE
                GroupID = nData.ID
                GroupName = nData.Name

                MyFilter.CurrentGroup = GroupID
                ' A department of -1 makes the filter cover the whole group.
                MyFilter.CurrentDepartment = -1
                MyFilter.CreateFilterString(DataControl.EmployeesBySchedule.DefaultView)
        End Select

        AddHandler dgvEmployeeList.CellValueChanged, AddressOf dgvEmployeeList_CellValueChanged

        ' Re-evaluates the add button for the newly visible rows, since checks on rows that are
        ' now hidden no longer count.
        LockButton(dgvEmployeeList)
        txtGroup.Text = GroupName
        MarkRows()

        RaiseEvent TableContentChanged(DataControl.EmployeesBySchedule, TableTypes.EMPLOYEES_BY_SCHEDULE_FULL_INFO)

    End Sub


    Private Sub tsbtnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSmsSelectAll.Click, _
      btnSmsUnselectAll.Click, _
      btnGrpUnselectAll.Click, _
      btnGrpSelectAll.Click

        ' One handler serves four buttons; the sender decides which grid is changed and to which
        ' state.
        If sender Is btnGrpSelectAll Then SelectAll(True, dgvEmployeeList)
        If sender Is btnSmsSelectAll Then SelectAll(True, dgvSMSReceivers)

        If sender Is btnGrpUnselectAll Then SelectAll(False, dgvEmployeeList)
        If sender Is btnSmsUnselectAll Then SelectAll(False, dgvSMSReceivers)

    End Sub

    ''' <summary>
    ''' Opens the SMS settings dialog prefilled with the stored URL and show-name flag. Changes are
    ''' applied only when the dialog returns OK.
    ''' </summary>
    Public Overloads Sub HandleSettingsClick()

        Dim SetupQuaryData As New frmSMSsendingSettings
        ' Вводим URL в форму
        SetupQuaryData.RemObjURL = DataControl.GetRemObjURL
        SetupQuaryData.ScheduleSMS_ShowName = DataControl.ScheduleSMS_ShowName

        If (SetupQuaryData.ShowDialog() = DialogResult.OK) Then

            ' Both values are read by SetInitialSchedule.
            weekCount = SetupQuaryData.GetWeekRange
            startWithNextWeek = SetupQuaryData.GetIsStartingNextWeek

            ' The old channel and proxy are released before the new URL is stored and checked, so
            ' CheckRemote registers a fresh channel and tests the new address.
            If DataControl.GetRemObjURL <> SetupQuaryData.RemObjURL Then
                ' Получаем URL в форме и добавляем его в таблицу USER_SETTINGS
                ReleaseChannel()
                SMSsender = Nothing
                RemObjURL = SetupQuaryData.RemObjURL
                DataControl.StoreRemObjURL(RemObjURL)
                CheckRemote()
            End If

            ' The show-name flag is stored only when the dialog reports that it changed.
            If CBool(SetupQuaryData.IsChanged_ScheduleSMS_ShowName) Then
                DataControl.Store_ScheduleSMS_ShowName(SetupQuaryData.ScheduleSMS_ShowName)
            End If

        End If
    End Sub

    Private Sub MarkRows()

    End Sub

    Private Sub dgvEmployeeList_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Shared by both grids; the sender tells LockButton which button to update.
        LockButton(sender)
    End Sub

    Private Sub dgvEmployees_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvEmployeeList.MouseUp, dgvSMSReceivers.MouseUp
        ' Ending the edit on mouse-up commits a checkbox click at once, so CellValueChanged and
        ' LockButton respond without waiting for the cell to lose focus.
        CType(sender, DataGridView).EndEdit()
    End Sub

    ''' <summary>
    ''' Sets one column to Value on the rows of a DataView or DataTable. The type check is exact, so
    ''' a derived class matches neither branch and nothing changes. DataObject must not be Nothing,
    ''' since GetType is called on it.
    ''' </summary>
    Private Sub SetAll(ByVal DataObject As Object, ByVal ColumnName As String, ByVal Value As Object)

        ' Если выбрали все в таблице сотрудников
        If DataObject.GetType Is GetType(DataView) Then
            ' Only rows visible through the view's filter are changed; hidden rows keep their
            ' values.
            With CType(DataObject, DataView)
                For I As Integer = 0 To .Count - 1
                    .Item(I)(ColumnName) = Value
                Next
            End With
        End If

        If DataObject.GetType Is GetType(DataTable) Then
            With CType(DataObject, DataTable)
                For Each cRow As DataRow In .Rows
                    cRow(ColumnName) = Value
                Next
                ' Commits the changes so that the check marks do not leave the rows in the
                ' Modified state.
                .AcceptChanges()
            End With
        End If
    End Sub

    Private Sub SelectAll(ByVal State As Boolean, ByVal srcDGV As DataGridView)

        Dim tmpObject As Object = Nothing

        ' The employee grid uses its filtered view, so select-all affects only visible employees;
        ' the receivers grid uses the whole table.
        If srcDGV Is dgvEmployeeList Then tmpObject = DataControl.EmployeesBySchedule.DefaultView
        If srcDGV Is dgvSMSReceivers Then tmpObject = DataControl.SMSReceivers

        SetAll(tmpObject, "CHECKED", State)
        ' Repaints the grid so the new check states appear.
        srcDGV.Invalidate()
        LockButton(srcDGV)
    End Sub

    ''' <summary>
    ''' Sets the watch interval to today, from now until five minutes later, reloads everything and
    ''' returns True.
    ''' </summary>
    Private Function GetInterval() As Boolean

        Dim dat As New TimeOfWatch

        dat.DateFrom = Now.Date
        dat.TimeFrom = Now()
        dat.TimeTo = Now.AddMinutes(5)

        ' Assigning through JobInterval raises IntervalChanged. It must happen before RefreshData,
        ' which reads prInterval for the schedule table.
        JobInterval = dat

        RefreshData()

        Return True

    End Function

    Private Sub FillDepComboBox()

    End Sub

    Private Sub MoveSelected()

        ' Only rows visible in the filtered view are scanned, so a checked employee hidden by the
        ' current filter is not copied.
        Dim sc As DataView = DataControl.EmployeesBySchedule.DefaultView
        ' The remove/add pair around the loop leaves exactly one handler on the receivers grid,
        ' however often this runs.
        RemoveHandler dgvSMSReceivers.CellValueChanged, AddressOf dgvEmployeeList_CellValueChanged
        For I As Integer = 0 To sc.Count - 1
            If CBool(sc.Item(I)("Checked")) Then
                Dim eId As Integer = CInt(sc.Item(I)("EMPLOYEE_ID"))

                ' A result of 0 is taken as not yet present, so an employee already in the list is
                ' not added twice.
                If clsDataControl.ContainsValue(DataControl.SMSReceivers, "EMPLOYEE_ID", eId) = 0 Then
                    Dim newSms As DataRow = DataControl.SMSReceivers.NewRow
                    ' New receivers start unchecked, so the delete button stays off until the user
                    ' checks them.
                    newSms.Item("CHECKED") = False
                    newSms.Item("EMPLOYEE_ID") = eId
                    newSms.Item("DEP_ID") = sc.Item(I)("DEP_ID")
                    newSms.Item("EMP_NAME") = sc.Item(I)("EMP_NAME")
                    newSms.Item("DEP_NAME") = sc.Item(I)("DEP_NAME")
                    newSms.Item("PHONE_NUM") = sc.Item(I)("PHONE_NUM")
                    newSms.Item("Work_title") = sc.Item(I)("Work_title")
                    DataControl.SMSReceivers.Rows.Add(newSms)
                End If
            End If
        Next
        ' Commits the added rows.
        DataControl.SMSReceivers.AcceptChanges()
        AddHandler dgvSMSReceivers.CellValueChanged, AddressOf dgvEmployeeList_CellValueChanged

        RaiseEvent TableContentChanged(DataControl.SMSReceivers, TableTypes.SMS_RECEIVERS)
    End Sub

    Private Sub RemoveSelected()

        ' Rows are collected first and removed afterwards, because removing from Rows while a For
        ' Each walks it throws.
        Dim selected As ArrayList = FindSelected(DataControl.SMSReceivers, "CHECKED", True)

        For Each DR As DataRow In selected
            DataControl.SMSReceivers.Rows.Remove(DR)
        Next

        DataControl.SMSReceivers.AcceptChanges()
        ' No checked rows remain after the removal, so this turns the delete button off.
        LockButton(dgvSMSReceivers)

        RaiseEvent TableContentChanged(DataControl.SMSReceivers, TableTypes.SMS_RECEIVERS)
    End Sub

    ''' <summary>
    ''' Returns every row whose column equals Value, in table order. An empty table gives an empty
    ''' list.
    ''' </summary>
    Private Function FindSelected(ByVal tblSource As DataTable, ByVal ColumnName As String, ByVal Value As Object) As ArrayList
        Dim res As New ArrayList


        For Each DR As DataRow In tblSource.Rows
            If DR.Item(ColumnName) = Value Then
                res.Add(DR)
            End If
        Next

        Return res
    End Function

    Private Sub FillGroupNodes(ByVal ParentNode As TreeNode, ByVal Type As NodeType)

        Dim ID As Integer
        Dim Name As String
        Dim Data As NodeData

        ' Reloads the groups table before building the nodes, so the tree reflects current data.
        DataControl.RefreshTable(TableTypes.GROUPS)

        For Each DR As DataRow In DataControl.Groups.Rows
            ID = DR("GROUP_ID")
            Name = DR("GROUP_NAME")

            Data = New NodeData(ID, Name, True, Type)

            ' The node text is the group name, and the tag carries its ID, name and type for
            ' tvGroups_AfterSelect.
            ParentNode.Nodes.Add(Name).Tag = Data
        Next
    End Sub

    Private Sub FillDepartmentNodes()

        Dim GroupID As Integer
        Dim grpNode As TreeNode
        Dim TMPdepNode As TreeNode
        Dim nodeData As NodeData

        Dim dataStore As DataTable

        Dim i As Integer
        Dim j As Integer

        Dim DepID As Integer
        Dim DepName As String

        ' One table holds the departments of all groups; each group node filters it by GRP_ID.
        dataStore = DataControl.RefreshTable(TableTypes.SCH_DEPARTMENTS)

        ' Only direct children of the root that carry a group NodeData get departments.
        For i = 0 To tvGroups.Nodes(0).Nodes.Count - 1

            grpNode = tvGroups.Nodes(0).Nodes(i)
            If Not IsNothing(grpNode.Tag) Then

                nodeData = grpNode.Tag
                If nodeData.Type = NodeType.GROUP_NODE Then
                    GroupID = nodeData.ID

                    ' Отбираем из таблицы с отделами строки, относящиеся к данной группе
                    dataStore.DefaultView.RowFilter = "GRP_ID = " & GroupID.ToString

                    ' The view keeps the last group's filter after the loop, since it is not reset
                    ' here.
                    For j = 0 To dataStore.DefaultView.Count - 1

                        ' Создаем новый объект NodeData для нового отдела
                        DepName = dataStore.DefaultView(j)("DEP_NAME")
                        DepID = dataStore.DefaultView(j)("DEP_ID")
                        Dim newData As New NodeData(DepID, DepName, True, NodeType.DEP_NODE)

                        ' Создаем новый TreeNode для нового отдела
                        TMPdepNode = New TreeNode(newData.Name)
                        TMPdepNode.Tag = newData

                        ' Добавляем новый TreeNode в качестве дочернего

                        grpNode.Nodes.Add(TMPdepNode)

                        ' Image index 1 marks department nodes.
                        TMPdepNode.ImageIndex = 1
                        TMPdepNode.SelectedImageIndex = 1

                    Next
                End If
            End If

        Next

    End Sub

    ' Проверка заполнения таблицы
    Private Function AtLeastOneChecked(ByVal srcDGV As DataGridView) As Boolean

        ' Maps each grid to the name of its checkbox column; only these two grids are handled.
        Dim srcColumn As String = String.Empty
        If srcDGV Is dgvEmployeeList Then srcColumn = "clmCheck"
        If srcDGV Is dgvSMSReceivers Then srcColumn = "clmSMS_Check"

        ' Scans the rows shown in the grid, which for the employee grid means only rows passing
        ' the filter, and returns on the first checked one.
        For I As Integer = 0 To srcDGV.RowCount - 1
            If srcDGV.Rows.Item(I).Cells(srcColumn).Value = True Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Enables the add button for the employee grid, or the delete button for the receivers grid,
    ''' when at least one row is checked. The sender must be one of these two grids.
    ''' </summary>
    Private Sub LockButton(ByVal sender As Object)

        Dim enableObj As Boolean
        Dim UseButton As ToolStripButton = Nothing

        If sender Is dgvEmployeeList Then
            UseButton = btnAddToList
            ' With no groups, the add button stays off whatever the check marks are.
            If DataControl.Groups.Rows.Count = 0 Then
                UseButton.Enabled = False
                Exit Sub
            End If
        End If

        If sender Is dgvSMSReceivers Then
            UseButton = btnDelete
        End If

        enableObj = AtLeastOneChecked(CType(sender, DataGridView))

        UseButton.Enabled = enableObj

    End Sub

    ''' <summary>
    ''' Sends one ICMP echo with a 32-byte ASCII payload, no fragmenting and a 120 ms timeout. Any
    ''' status other than Success returns False silently. An exception, such as an unresolvable
    ''' host, shows a warning with its message and also returns False.
    ''' </summary>
    Private Function HostPing(ByVal host As String) As Boolean


        Try
            Dim pingSender As New System.Net.NetworkInformation.Ping
            Dim options As New System.Net.NetworkInformation.PingOptions
            options.DontFragment = True
            Dim data As String = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa"
            Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
            Dim timeout As Integer = 120
            Dim reply As System.Net.NetworkInformation.PingReply = pingSender.Send(host, timeout, buffer, options)
            If (reply.Status = Net.NetworkInformation.IPStatus.Success) Then
                Return True
            End If
        Catch ex As Exception
            Dim mf As New JALLEVIO.MiscForms.frmMessage
            Dim mt, md As String

            mt = My.Resources.Messages.msg_RemoteCheckFailCaption
            md = My.Resources.Messages.msg_RemoteCheckFailText

            mf.SetText(mt, md, ex.Message)
            mf.ShowDetails = True
            mf.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
            mf.ShowDialog()
        End Try
        Return False
    End Function

    Private Function CheckRemote() As Boolean

        ' An existing proxy is reused without a new check.
        If Not IsNothing(SMSsender) Then Return True

        lblRemoteObj.Text = ""

        Dim mfr As JALLEVIO.MiscForms.frmMessage
        Dim mfrTitle As String
        Dim mfrText As String
        Dim DetText As String = ""
        Dim RemObjUri As String = DataControl.GetRemObjURL

        ' With no stored URL, a warning is shown and the method stops before any parsing.
        If String.IsNullOrEmpty(RemObjUri) Then

            mfr = New JALLEVIO.MiscForms.frmMessage
            mfrTitle = My.Resources.Messages.msg_RemoteCheckFailCaption
            mfrText = My.Resources.Messages.msg_RemoteCheckFailText
            DetText = My.Resources.Messages.SMSserverNotSet

            mfr.SetText(mfrTitle, mfrText, DetText)
            mfr.ShowDetails = True
            mfr.SetIcon(JALLEVIO.MiscForms.IconType.Warning)

            mfr.ShowDialog()

            Return False
        End If

        Dim HostIP As String = DataControl.GetRemObjURL
        ' An address starting with "www" gets a scheme, so that the "://" split below finds the
        ' host.
        If HostIP.Length > 3 Then
            If HostIP.Substring(0, 3).ToLower = "www" Then
                HostIP = "http://" + HostIP
            End If
        End If

        HostIP = HostIP.Substring(HostIP.IndexOf("://") + 3, HostIP.Length - HostIP.IndexOf("://") - 3)
        HostIP = HostIP.Substring(0, HostIP.IndexOf("/"))
        If HostIP.Contains(":") Then
            HostIP = HostIP.Substring(0, HostIP.IndexOf(":"))
        End If

        ' This is the detail text for every failure below, unless the test call answers with
        ' something other than "OK".
        DetText = My.Resources.Messages.HostNotFound

        If HostPing(HostIP) Then
            Try
                remoteChnl = New HttpClientChannel
                ' The channel is registered with ensureSecurity False. Activator.GetObject only
                ' creates a proxy, so TestObject is the first call that reaches the server, and
                ' its exceptions fall into the empty catch.
                ChannelServices.RegisterChannel(remoteChnl, False)
                SMSsender = CType(Activator.GetObject(GetType(iIISobject), DataControl.GetRemObjURL), iIISobject)
                Dim tStr As String = SMSsender.TestObject
                ' Only the reply "OK" counts as a working sender; the label then shows the remote
                ' version.
                If tStr = "OK" Then
                    lblRemoteObj.Text = My.Resources.Messages.remObjVersion & SMSsender.GetSMSsenderVersion
                    Return True
                Else
                    DetText = My.Resources.Messages.RemObjIsNotAlive
                End If
            Catch ex As Exception
            End Try
        End If

        ' Reached after a failed ping, a failed test or an exception. One warning is shown and the
        ' method returns False.
        mfr = New JALLEVIO.MiscForms.frmMessage
        mfrTitle = My.Resources.Messages.msg_RemoteCheckFailCaption
        mfrText = My.Resources.Messages.msg_RemoteCheckFailText

        mfr.SetText(mfrTitle, mfrText, DetText)
        mfr.ShowDetails = True
        mfr.SetIcon(JALLEVIO.MiscForms.IconType.Warning)
        mfr.ShowDialog()

        Return False

    End Function

    ''' <summary>
    ''' Shows the date pickers only in schedule mode, sets the button and window captions, and
    ''' records the mode for sending.
    ''' </summary>
    Public Sub SwitchView(ByVal View As SMSFormMode)

        Select Case View
            Case SMSFormMode.INFO
                btnSend.Text = My.Resources.text.sendInfoSMS
                dtPckFrom.Visible = False
                dtPckTo.Visible = False
                lblScheduleFrom.Visible = False
                lblScheduleTo.Visible = False
                Me.Text = My.Resources.text.sendInfoSMS

            Case SMSFormMode.SCHEDULE
                btnSend.Text = My.Resources.text.sendSchSMS
                dtPckFrom.Visible = True
                dtPckTo.Visible = True
                lblScheduleFrom.Visible = True
                lblScheduleTo.Visible = True

                Me.Text = My.Resources.text.sendSchSMS
        End Select

        formAction = View
    End Sub

    ''' <summary>
    ''' Picks the Monday on which the default range starts. With startWithNextWeek the loop walks
    ''' forward, so a Wednesday becomes the following Monday. A Monday first jumps six days to
    ''' Sunday, so the next step lands on next week's Monday rather than today. Without the flag,
    ''' the loop walks back to this week's Monday, which is today on a Monday.
    ''' </summary>
    Private Sub SetInitialSchedule()

        ' Расчитываем начальное значение расписания
        ' Устанавливаем начальное значение расписания (7 дней от начала следующей недели)
        Dim tpCurrentDate As Date = Now.Date

        If tpCurrentDate.DayOfWeek = DayOfWeek.Monday And startWithNextWeek Then
            tpCurrentDate = tpCurrentDate.AddDays(6)
        End If

        Do While tpCurrentDate.DayOfWeek <> DayOfWeek.Monday
            If startWithNextWeek Then
                tpCurrentDate = tpCurrentDate.AddDays(1)
            Else
                tpCurrentDate = tpCurrentDate.AddDays(-1)
            End If
        Loop

        dtPckFrom.Value = tpCurrentDate
        ' With weekCount 2 the end is the start Monday plus 13 days, the Sunday of the second
        ' week.
        dtPckTo.Value = tpCurrentDate.AddDays((weekCount * 7) - 1)

    End Sub

    ''' <summary>
    ''' Builds the message for the current mode and runs it through frmSendingSMS with the remote
    ''' proxy, the connection string and the language.
    ''' </summary>
    Private Sub SendForNewObject()

        Dim smsObject As SMS_ForSending = Nothing
        Dim SendForm As New frmSendingSMS(SMSsender, DataControl.ConnectionString, DataControl.SelectedLanguage)

        Select Case formAction
            Case SMSFormMode.INFO

                Dim dialog As New frmInfoSMS
                ' Cancelling the text dialog stops here, and nothing is sent.
                If Not dialog.ShowDialog = Windows.Forms.DialogResult.OK Then Exit Sub
                Dim smsText As String = dialog.SMSText
                smsObject = DataControl.CreateInfoMessage(smsText)

            Case SMSFormMode.SCHEDULE

                ' Only the date parts of the pickers are passed.
                smsObject = DataControl.CreateSchMessage(dtPckFrom.Value.Date, dtPckTo.Value.Date)

        End Select

        SendForm.Init(smsObject)
        ' Sending starts before the dialog is shown modally. After it closes, any error it reports
        ' goes to AnalizeAnswer.
        SendForm.StartSendings()
        SendForm.ShowDialog()

        If SendForm.ProceedError Then
            AnalizeAnswer(SendForm.ErrorString, SendForm.ExceptionString)
        End If

    End Sub

#End Region

End Class
