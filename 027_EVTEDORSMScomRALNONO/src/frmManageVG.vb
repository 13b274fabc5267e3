Option Explicit On
Imports EVTEDOR.SMScom.BRARALIX.DBActions
Imports EVTEDOR.SMScom.Common

Public Class frmManageVG

#Region "Variables Declaration"
    Private DataControl As clsDataControl
    ''' <summary>
    ''' Gates cbGroups_SelectedIndexChanged and is kept False while the combo is rebound.
    ''' </summary>
    Private HandleCbSelect As Boolean = False
    Private Initiated As Boolean = False
    ''' <summary>
    ''' Set after any database change and exposed through HasChanges.
    ''' </summary>
    Private pHasChages As Boolean
    Private SelectedcbIndex As Integer
#End Region

#Region "Custom Events"
    ''' <summary>
    ''' Raised whenever a bound table is reloaded or refiltered. tblContent_Changed then updates the
    ''' buttons, counters and empty-grid labels.
    ''' </summary>
    Private Delegate Sub TableContentChangedEventHandler(ByVal tblSrc As DataTable, ByVal tblType As TableTypes)
    Private Event TableContentChanged As TableContentChangedEventHandler
#End Region

#Region "Custom Funcions Declaration"

    Public Sub New(ByVal MainDataControl As clsDataControl)
        'Something pass to constructor
        DataControl = MainDataControl
        InitializeComponent()
        ' Must follow InitializeComponent, which creates the root node from resources.
        tvDepartments.Nodes(0).Text = My.Resources.text.Departments
    End Sub

#End Region

#Region "Custom Properties"

    Public Property HandleSelect() As Boolean
        Get
            Return HandleCbSelect
        End Get
        Set(ByVal value As Boolean)
            HandleCbSelect = value
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            Return pHasChages
        End Get
        Set(ByVal value As Boolean)
            pHasChages = value
        End Set
    End Property


#End Region

#Region "Custom Methods Declaration"

    ''' <summary>
    ''' Fill combo with groups
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FillCbGroups()
        FillCbGroups(0)
    End Sub
    ''' <summary>
    ''' Fill combobox with groups
    ''' </summary>
    ''' <param name="SelectedIndex">Indicates which item be sellectes after refill combo</param>
    ''' <remarks></remarks>
    Private Sub FillCbGroups(ByVal SelectedIndex As Integer)
        'Refresh content in datacontroll
        RefreshGroups()
        'if there are groups in the list
        If cbGroups.Items.Count > 0 Then
            ' The flag is on after RefreshGroups, so this assignment loads the chosen group's
            ' members through cbGroups_SelectedIndexChanged.
            cbGroups.SelectedIndex = SelectedIndex
        Else
            'there are no groups, so we must delete employaer in group
            RaiseEvent TableContentChanged(DataControl.EmployeesByGroups, TableTypes.Groups_and_Employers)
        End If
    End Sub
    ''' <summary>
    ''' Fill employees for currect group
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub FillGroupEmployees()
        ' Detached while the rows reload so each loaded value does not rerun LockButton; the
        ' RaiseEvent below updates the button once. Removing a handler that is not attached does
        ' nothing, so this pair keeps exactly one subscription.
        RemoveHandler dgvGRPEmployees.CellValueChanged, AddressOf dgvEmployees_CellValueChanged
        Dim grp As Integer = CInt(cbGroups.SelectedValue)
        DataControl.RefreshTable(TableTypes.Groups_and_Employers, grp)
        AddHandler dgvGRPEmployees.CellValueChanged, AddressOf dgvEmployees_CellValueChanged
        RaiseEvent TableContentChanged(DataControl.EmployeesByGroups, TableTypes.Groups_and_Employers)
    End Sub
    ''' <summary>
    ''' Select siuation group with sertain index
    ''' </summary>
    ''' <param name="ID">Group id for sellection</param>
    ''' <param name="HandleSelect">Parm that turn ON anf OFF select eventhandler</param>
    ''' <remarks></remarks>
    Private Sub SelectGroup(ByVal ID As Integer, ByVal HandleSelect As Boolean)
        ' Saves the select flag so it can be put back. On a match the method returns before the
        ' restore at the end, so the flag then keeps the value passed in.
        Dim handle As Boolean = HandleCbSelect
        HandleCbSelect = HandleSelect
        ' The loop index doubles as the combo index, which holds only while cbGroups stays bound
        ' to DataControl.Groups in row order.
        For i As Integer = 0 To DataControl.Groups.Rows.Count - 1
            If DataControl.Groups.Rows(i)("GROUP_ID") = ID Then
                cbGroups.SelectedIndex = i
                Exit Sub
            ElseIf DataControl.Groups.Rows.Count > 0 Then
                cbGroups.SelectedIndex = 0
            End If
        Next
        HandleCbSelect = handle
    End Sub
    ''' <summary>
    ''' Add nodes in treeview
    ''' </summary>
    ''' <param name="TargetNode">Defined node in wich childrens will be added</param>
    ''' <param name="AddSubNodes">Add first level child nodes in treeview</param>
    ''' <remarks></remarks>
    Private Sub AddNodes(ByVal TargetNode As TreeNode, ByVal AddSubNodes As Boolean)
        Dim tagdata As NodeData = CType(TargetNode.Tag, NodeData)
        Dim NodeID As Integer
        NodeID = tagdata.ID
        Dim data As DataTable = DataControl.RefreshTable(TableTypes.Departments, NodeID)
        Dim max As Object = data.Rows.Count - 1
        If data.Rows.Count > 0 Then
            Dim i As Integer
            Dim node As TreeNode
            Dim nodeData As NodeData
            For i = 0 To CInt(max)
                nodeData = New NodeData(CInt(data.Rows(i).Item(0)), CStr(data.Rows(i).Item(1)), False, NodeType.Stores)
                node = TargetNode.Nodes.Add(nodeData.Name)
                node.Tag = nodeData
                ' A child is marked filled only when its own children are loaded in this pass.
                ' AfterSelect loads the rest on demand.
                nodeData.Filled = AddSubNodes
            Next i
            ' Loads one more level so the new children show expand markers. The nested call passes
            ' False, so recursion stops after two levels.
            If AddSubNodes Then
                Dim j As Integer
                For j = 0 To TargetNode.Nodes.Count - 1 'add employees
                    AddNodes(TargetNode.Nodes(j), False)
                Next j
            End If
        Else
            ' A department with no children is marked filled so selecting it does not query again.
            tagdata.Filled = True
        End If
    End Sub
    ''' <summary>
    ''' Refill combobox wits groups
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshGroups()
        ' Turned off while Groups reloads so the rebinding combo does not load members for passing
        ' selections.
        HandleCbSelect = False
        DataControl.RefreshTable(TableTypes.Groups)
        ' Clears the selection to index -1, so the next assignment of any index always changes it
        ' and raises SelectedIndexChanged.
        cbGroups.SelectedItem = Nothing
        ' From here on, a selection change loads that group's members.
        HandleCbSelect = True
        RaiseEvent TableContentChanged(DataControl.Groups, TableTypes.Groups)
    End Sub

    ''' <summary>
    ''' Allows you to check or uncheck all lines in defined datagridview
    ''' </summary>
    ''' <param name="State">Indicates chack or uncheck is all rows</param>
    ''' <param name="srcDGV">Datagridview on which operation be performerd</param>
    ''' <remarks></remarks>
    Private Sub SelectAll(ByVal State As Boolean, ByVal srcDGV As DataGridView)
        'declare column index
        Dim clm As String = String.Empty
        'take column name on which check state is changed
        If srcDGV Is dgvDepEmployees Then clm = "clmCheck"
        If srcDGV Is dgvGRPEmployees Then clm = "clmGRP_Check"
        'change values of cells in defined row
        For i As Integer = 0 To srcDGV.RowCount - 1
            ' Each assignment raises CellValueChanged, so the button state follows the new ticks.
            srcDGV.Rows(i).Cells(clm).Value = State
        Next
    End Sub
    ''' <summary>
    ''' Determines is any rows in datagridviews was checked
    ''' </summary>
    ''' <param name="srcDGV">Datagridview for which the determination is carried out</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function AtLeastOneChecked(ByVal srcDGV As DataGridView) As Boolean
        Dim clm As String = String.Empty
        'define column index for cuurent datagridview
        If srcDGV Is dgvDepEmployees Then clm = "clmCheck"
        If srcDGV Is dgvGRPEmployees Then clm = "clmGRP_Check"
        'If rows was checked them reutrn TRUE
        For i As Integer = 0 To srcDGV.RowCount - 1
            If CBool(srcDGV.Rows(i).Cells(clm).Value) Then Return True
        Next
        'if all rows was unchecked them reutrn FALSE
        Return False
    End Function
    ''' <summary>
    ''' Move selected employees in department tableview to trageted group in the list 
    ''' </summary>
    ''' <remarks>This method move all employees that was selected</remarks>
    Private Sub MoveSelected()

        Dim i As Integer
        Dim dv As DataView
        Dim emp As Integer
        Dim g As Integer = CInt(cbGroups.SelectedValue)
        Dim tbl As DataTable = DataControl.MakeTableForInsert
        Dim newrw As DataRow
        dv = DataControl.EmployeesByDeps.DefaultView
        For i = 0 To dv.Count - 1 'add employees from departments that was checked
            ' Only rows that pass the current department filter are visited, so ticks left on
            ' employees of other departments are not added.
            If CBool(dv(i)("Checked")) = True Then
                emp = CInt(dv(i)("EMPLOYEE_ID"))
                'check by ID value is this employee already in the group
                If clsDataControl.ContainsValue(DataControl.EmployeesByGroups, "EMPLOYEE_ID", emp) = 0 Then
                    'insert employee into table 
                    newrw = tbl.NewRow
                    newrw.Item("EMP_ID") = emp
                    newrw.Item("GRP_ID") = g
                    tbl.Rows.Add(newrw)
                End If
            End If
        Next
        'make changing in DB
        DataControl.AddEmployeesToGroup(g, tbl)
        ' Reloads the members from the database so the grid shows what was stored.
        DataControl.RefreshTable(TableTypes.Groups_and_Employers, g)
        pHasChages = True
        RaiseEvent TableContentChanged(DataControl.EmployeesByGroups, TableTypes.Groups_and_Employers)

    End Sub
    ''' <summary>
    ''' Remove employee list from group
    ''' </summary>
    ''' <remarks>Remove employees from groups that was selected</remarks>
    Private Sub RemoveSelected()
        Dim g As Integer = CInt(cbGroups.SelectedValue)
        DataControl.DeleteSelectedFromGroup(g, DataControl.EmployeesByGroups)
        pHasChages = True
    End Sub
    ''' <summary>
    ''' Create new group in listbox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateGroup()
        Dim name As String = GetName()
        If name.Length > 0 Then
            If DataControl.GroupExists(name) Then
                Dim Message, Title As String
                Message = My.Resources.Messages.msg_NameExists
                Title = My.Resources.Messages.msg_NameExists_Caption
                MessageBox.Show(Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                DataControl.CreateGroup(name)
                RefreshGroups()
                ' Assumes the new group is the last row of the reloaded Groups table.
                cbGroups.SelectedIndex = (cbGroups.Items.Count - 1)
                pHasChages = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Check is there any group with same name in Groups combobox
    ''' </summary>
    ''' <param name="GroupName">Gruop name</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function HasGroup(ByVal GroupName As Object) As Boolean
        For i As Integer = 0 To cbGroups.Items.Count - 1

        Next

    End Function

    ''' <summary>
    ''' Calls group name input form and returns input result.
    ''' </summary>
    ''' <returns>name of the group (string)</returns>
    ''' <remarks></remarks>
    Private Function GetName() As String
        ' An empty string means the dialog was cancelled or nothing was typed. Callers treat
        ' length 0 as no action.
        Using fNew As New frmAddName
            fNew.ShowDialog(Me)
            If fNew.DialogResult = DialogResult.OK Then
                Return fNew.txtName.Text
            Else
                Return String.Empty
            End If
        End Using
    End Function
    ''' <summary>
    ''' RenameGroup selected group in ListBox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RenameGroup()
        Dim name As String = GetName()
        Dim g As Integer = CInt(cbGroups.SelectedValue)
        If name.Length > 0 Then
            DataControl.RenameGroup(g, name)
            RefreshGroups()
            ' RefreshGroups cleared the selection, so the renamed group is found again by its ID.
            SelectGroup(g, True)
            pHasChages = True
        End If
    End Sub
    ''' <summary>
    ''' Delete current group
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteGroup()
        Dim Message, Title As String
        Message = My.Resources.Messages.msg_Dialog_DeleteGroup_Text
        Title = My.Resources.Messages.msg_Dialog_DeleteGroup_Caption
        Dim result As DialogResult = MessageBox.Show(Message, Title, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If result = Windows.Forms.DialogResult.Yes Then
            Dim g As Integer = CInt(cbGroups.SelectedValue)
            DataControl.DeleteGroup(g)
            RefreshGroups()
            If cbGroups.Items.Count > 0 Then
                cbGroups.SelectedIndex = 0
            Else
                ' Once no group remains, no selection event will reload the member table, so it is
                ' emptied here.
                DataControl.EmployeesByGroups.Rows.Clear()
                RaiseEvent TableContentChanged(DataControl.EmployeesByGroups, TableTypes.Groups_and_Employers)
            End If
            pHasChages = True
        End If
    End Sub
#End Region

#Region "Form Events Handlers"
    'Form Load events
    Private Sub frmMakeGroups_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Makes sure the bindings and the tree are set up only once per form instance.
        If Not Initiated = True Then
            ' Display and value members are set before DataSource so the combo binds with them
            ' from the start.
            cbGroups.DisplayMember = "GROUP_NAME"
            cbGroups.ValueMember = "GROUP_ID"
            cbGroups.DataSource = DataControl.Groups
            dgvGRPEmployees.DataSource = DataControl.EmployeesByGroups


            FillCbGroups()

            ' The root uses ID 0 and is already marked filled; its children are loaded just below.
            tvDepartments.Nodes(0).Tag = New NodeData(0, "Root node", True, NodeType.Stores)
            AddNodes(tvDepartments.Nodes(0), True)
            tvDepartments.Nodes(0).Expand()

            'prepare department_employro data source
            DataControl.RefreshTable(TableTypes.Employees)
            ' The filter matches the root ID 0, so the grid starts as if the root node were
            ' selected.
            DataControl.EmployeesByDeps.DefaultView.RowFilter = "DEP_ID = 0"
            dgvDepEmployees.DataSource = DataControl.EmployeesByDeps.DefaultView

            'raise event
            RaiseEvent TableContentChanged(DataControl.EmployeesByDeps, TableTypes.Employees)
        End If
        Initiated = True
    End Sub
    'Selection group from group dropdown list
    Private Sub cbGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbGroups.SelectedIndexChanged
        If HandleCbSelect Then
            If cbGroups.SelectedItem Is Nothing Then Exit Sub
            FillGroupEmployees()
            ' Column 1 of the Groups row is taken as the group name.
            txtGrpName.Text = CType(cbGroups.SelectedItem, System.Data.DataRowView)(1).ToString
            RaiseEvent TableContentChanged(DataControl.EmployeesByGroups, TableTypes.Groups_and_Employers)
        End If
    End Sub
    'department selection
    Private Sub tvDepartments_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDepartments.AfterSelect
        Dim ID As Integer
        Dim node As TreeNode
        Dim tagData As NodeData
        node = e.Node
        tagData = CType(node.Tag, NodeData)
        ID = tagData.ID
        'comtroll need to be refill it need to be done at once, later qwery will slow 

        If tagData.Filled = False Then
            AddNodes(node, True)
        End If
        'in order to  app some speed and decreas number of qweryes we made only one DataTable who will return all employees from all department
        'in this state whith selection in treeview lik work only filter mecanism object do not make viziable departmentЪ
        RemoveHandler dgvDepEmployees.CellValueChanged, AddressOf dgvEmployees_CellValueChanged
        ' All employees sit in one table, and choosing a department only changes this filter.
        ' Example: node ID 12 gives "DEP_ID = 12".
        DataControl.EmployeesByDeps.DefaultView.RowFilter = "DEP_ID = " & ID.ToString
        txtDepartment.Text = tagData.Name
        AddHandler dgvDepEmployees.CellValueChanged, AddressOf dgvEmployees_CellValueChanged
        RaiseEvent TableContentChanged(DataControl.EmployeesByDeps, TableTypes.Employees)
    End Sub

    'Table content changet event
    Private Sub tblContent_Changed(ByVal tblSrc As System.Data.DataTable, ByVal tblType As TableTypes) Handles Me.TableContentChanged
        Dim cnt As Boolean
        ' Counts rows in DefaultView, so for employees only the rows of the filtered department
        ' count.
        If IsNothing(tblSrc) OrElse tblSrc.DefaultView.Count <= 0 Then
            cnt = False
        Else : cnt = True
        End If
        Dim CntG As Boolean = (DataControl.Groups.Rows.Count > 0) 'table may be have content but we can choose groups beacase
        'gropus still doesn't request from DB and they are empty
        'in the moment
        Select Case tblType
            Case TableTypes.Departments
            Case TableTypes.Employees
                'When we get content we can make tools avaliable.
                tsDepEmployees.Enabled = cnt
                LockButton(dgvDepEmployees)
                stsDeEmpCount.Text = tblSrc.DefaultView.Count.ToString
                dgvDepEmployees.ColumnHeadersVisible = cnt
                lblEmptyHeader.Visible = Not cnt
                lblEmptyEmployee.Visible = Not cnt
            Case TableTypes.Groups_and_Employers
                tsGroupEmployees.Enabled = cnt
                LockButton(dgvGRPEmployees)
                If Not IsNothing(tblSrc) Then
                    stslblGrpEmpCount.Text = tblSrc.DefaultView.Count.ToString
                Else : stslblGrpEmpCount.Text = "0"
                End If
                dgvGRPEmployees.ColumnHeadersVisible = cnt
                lblGrpEmptyHeader.Visible = Not cnt
                lblGrpEmpty.Visible = Not cnt

            Case TableTypes.Groups
                tsbtnDeleteGroup.Enabled = cnt
                btnRenameGrp.Enabled = cnt
                btnAddToGrp.Enabled = cnt
                ' The same label holds the member count in the Groups_and_Employers case.
                ' Whichever event comes last decides what it shows.
                stslblGrpEmpCount.Text = tblSrc.DefaultView.Count.ToString
                btnAddToGrp.Enabled = cnt
                If Not cnt Then
                    txtGrpName.Text = ""
                End If
        End Select
    End Sub

    'Delete group event
    Private Sub tsbtnDeleteGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnDeleteGroup.Click
        DeleteGroup()
    End Sub
    'Create new groupevent
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnNewGroup.Click
        CreateGroup()
    End Sub

    ''' <summary>
    ''' This event allows you check or unchech all lines in datagridview
    ''' </summary>
    ''' <param name="sender">button wich calls this event</param>
    ''' <param name="e">event arguments</param>
    ''' <remarks>This function have one bug whan top toolstrip button for Groups_Employees list same as top toolstrip button for Deparments_Emlpoyes list wah no clicked and then you select different departments False == False is true and while button will be appear enabled</remarks>
    Private Sub btnDepSelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDepSelectAll.Click, btnGrpSelectAll.Click
        ' One handler serves both grids, and the sender picks the grid.
        If sender Is btnDepSelectAll Then SelectAll(True, dgvDepEmployees)
        If sender Is btnGrpSelectAll Then SelectAll(True, dgvGRPEmployees)
    End Sub
    Private Sub btnDepUnselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDepUnselectAll.Click, btnGrpUnselectAll.Click
        If sender Is btnDepUnselectAll Then SelectAll(False, dgvDepEmployees)
        If sender Is btnGrpUnselectAll Then SelectAll(False, dgvGRPEmployees)
    End Sub
    ''' <summary>
    '''Add selected employees to group
    ''' </summary>
    ''' <param name="sender">Button which caus athis event</param>
    ''' <param name="e">Event arguments</param>
    ''' <remarks></remarks>
    Private Sub btnAddToGrp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddToGrp.Click
        MoveSelected()
    End Sub
    ''' <summary>
    ''' Remove selected employees to group
    ''' </summary>
    ''' <param name="sender">Button which caus athis event</param>
    ''' <param name="e">Event arguments</param>
    ''' <remarks></remarks>
    Private Sub btnRemoveFromGrp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFromGrp.Click
        RemoveSelected()
        ' Reloads the member list after the deletion.
        FillGroupEmployees()
    End Sub
    ''' <summary>
    ''' Refresh all data in lists
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tsbtnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnRefresh.Click
        ' Read before RefreshGroups clears the selection. Afterwards SelectedValue is Nothing and
        ' CInt gives 0.
        Dim GrpId As Integer = CInt(cbGroups.SelectedValue)
        RefreshGroups()
        SelectGroup(GrpId, True)
    End Sub
    ''' <summary>
    ''' Rename group in combo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnRenameGrp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRenameGrp.Click
        RenameGroup()
    End Sub
    ''' <summary>
    ''' Переключение состояния доступности кнопки добавления в группу согласно проверяет процедура, определяющая наличие хотябы одной выбранной записи
    ''' </summary>
    ''' <param name="sender">Объект, вызвавший событие</param>
    ''' <param name="e">Аргументы события</param>
    ''' <remarks>Все правильно, но не красиво</remarks>
    Private Sub dgvEmployees_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        LockButton(sender)
    End Sub
    ''' <summary>
    ''' Блокировка/разблокировка кнопки добавления в зависимости от ключаемых элементов
    ''' </summary>
    ''' <param name="sender">Объект вызвавший событие</param>
    ''' <remarks>В 1 главном методе</remarks>
    Private Sub LockButton(ByVal sender As Object)
        Dim btn As ToolStripButton = Nothing
        If sender Is dgvDepEmployees Then
            btn = btnAddToGrp
            ' With no groups the add button stays off whatever is ticked.
            If DataControl.Groups.Rows.Count = 0 Then
                btn.Enabled = False
                Exit Sub
            End If
        End If
        If sender Is dgvGRPEmployees Then
            btn = btnRemoveFromGrp
        End If

        ' The sender must be one of the two grids; for any other object btn stays Nothing.
        Dim HasChecked As Boolean = AtLeastOneChecked(CType(sender, DataGridView))
        btn.Enabled = HasChecked
    End Sub
    Private Sub dgvEmployees_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvGRPEmployees.MouseUp, dgvDepEmployees.MouseUp
        Dim Grid As DataGridView = CType(sender, DataGridView)
        ' Check box edits stay pending until the cell leaves edit mode. Committing on mouse up
        ' makes CellValueChanged fire at once, so the add and remove buttons follow each click.
        Grid.EndEdit()

    End Sub
#End Region
End Class
