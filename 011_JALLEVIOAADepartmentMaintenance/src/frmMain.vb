' Drives a Windows Forms window for maintaining departments, shown in two grids: active
' departments and inactive (ended) departments. It builds a data-access object from a user ID and
' connection string, then loads and binds the data about a second after the form is first shown,
' so the window can paint before the load. Grouping, filtering, sorting, editing, deactivating and
' restoring all refresh the data through that object. Afterwards the code finds the affected
' department again by its AVD_NR and OVER_AVD_FOR_SORTING values, because grid row indices change
' with every refresh, sort or grouping change. The grid's own selection changes are cancelled, so
' these handlers set every selection through SelectTDBGRow.
Option Explicit On

Imports JALLEVIO.C1Extensions.C1Extensions
Imports C1.Win.C1TrueDBGrid
Imports JALLEVIO.Common.Max

Public Class frmMain
    ''' <summary>
    ''' Owns the loaded department tables, group lists and root lists that every grid and combobox
    ''' binds to, and performs every database call; it is created in the parameterised constructor.
    ''' </summary>
    Private DataControl As clsDataAccess
    ''' <summary>
    ''' Created once and reused for every edit and every new department, so each use must reset or
    ''' refill its comboboxes and record before ShowDialog.
    ''' </summary>
    Private fEditDepartment As frmDepartment
    ''' <summary>
    ''' True from construction until StartUP has bound the data sources, so the SelectedIndexChanged
    ''' events raised while the comboboxes are bound do not start filtering.
    ''' </summary>
    Private SuspendCBHandling As Boolean = False
    ''' <summary>
    ''' Separate binding contexts for the inactive-tab comboboxes. Those comboboxes bind to the same
    ''' lists as the active-tab ones, and without their own context all controls on the same list
    ''' would share one current position, so picking a group or root on one tab would change it on
    ''' the other.
    ''' </summary>
    Private IOvDBC As BindingContext, IGrBC As BindingContext
    ''' <summary>
    ''' Each flag makes the next MouseUp do nothing: one is set by a double-click or Enter, the
    ''' other by a header click, so those clicks do not also re-select a row.
    ''' </summary>
    Private m_AfterDoubleClick, m_AfterHeaderClick As Boolean
    ''' <summary>
    ''' Department ID and parent ID of the selected row, saved on a header click so AfterSort can
    ''' find the same row again; -1 means nothing saved.
    ''' </summary>
    Private m_SelectedDepID, m_SelectedOvrDepID As Integer
    ''' <summary>
    ''' Row under the pointer at the last MouseDown, or TARGET_ROW_NULL when the press was outside
    ''' any row; double-click handling reads it.
    ''' </summary>
    Private m_TargetRow As Integer
    Private Const TARGET_ROW_NULL As Integer = -1
    '
    Private WithEvents StartTimer As New Windows.Forms.Timer
    ''' <summary>
    ''' Counts StartTimer ticks. The first tick only increments it; the second runs StartUP, so
    ''' loading starts about two 500 ms intervals after Shown.
    ''' </summary>
    Private Ticks As Integer = 0
    '
    Private ConnStr As String
    Private UsrId As Integer
    '
    Private Function IsGroupedByFather(ByVal tdbg As C1TrueDBGrid) As Boolean
        ' True only when the grid has a column bound to OVER_AVD and that column is in
        ' GroupedColumns; a grid with no such column counts as not grouped.
        Dim ColInd As Integer
        Dim c As C1.Win.C1TrueDBGrid.C1DataColumn = GetColumnBySourceName(tdbg, "OVER_AVD")
        If c Is Nothing Then Return False
        ColInd = tdbg.GroupedColumns.IndexOf(c)
        Return ColInd > -1
    End Function
    '
    Private Function GetColumnBySourceName(ByVal tdbg As C1TrueDBGrid, ByVal SourceName As String) _
       As C1.Win.C1TrueDBGrid.C1DataColumn
        '
        For Each c As C1.Win.C1TrueDBGrid.C1DataColumn In tdbg.Columns
            ' The first column whose DataField matches wins; Nothing is returned when no column
            ' matches.
            If c.DataField = SourceName Then
                Return c
            End If
        Next
        Return Nothing
        '
    End Function
    ''' <summary>
    ''' Only builds the designer components; DataControl and fEditDepartment stay Nothing on this
    ''' path.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal UserID As Integer, ByVal ConnStr As String, ByVal UICulture As String)
        ' Set before InitializeComponent and before any binding so that combobox events raised
        ' during setup return at once from FilterByGroup and FilterByRoot.
        SuspendCBHandling = True
        ' The UI culture is set before InitializeComponent so that localized resources are loaded
        ' in that culture.
        SetUICulture(UICulture)
        '
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        '
        'Setting up data control
        DataControl = New clsDataAccess(UserID, ConnStr)
        fEditDepartment = New frmDepartment(DataControl)
        ApplyFormSettings()
        ' The form stays disabled and the tabs stay hidden until StartUP has loaded and bound the
        ' data.
        Me.Enabled = False
        tcDepartments.Visible = False
    End Sub
    ''' <summary>
    ''' Runs once, from the second timer tick. The order matters: the lists are filled before they
    ''' are bound, the binding contexts exist before AssignDataSources uses them, and the suspend
    ''' flag is cleared only after binding, so the comboboxes do not filter while their data sources
    ''' are being set.
    ''' </summary>
    Private Sub StartUP(ByVal ConnStr As String, ByVal UserID As Integer)
        Debug.WriteLine("Filling data")
        DataControl.FullRefreshDepartments()
        DataControl.RefreshRootDeparmentList()
        DataControl.RefreshGroupList()
        Debug.WriteLine("data filled")
        Debug.Flush()
        '
        IOvDBC = New BindingContext
        IGrBC = New BindingContext
        ApplyGridSettings()
        AssignDataSources()
        ShowDepCount()
        SuspendCBHandling = False
        tsActive.Visible = True
        tsInactive.Visible = True
        '
        'Setting the Version String
        tstlblVersionString.Text = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        '
        tsbtnActiveNew.Enabled = (Not DataControl.DepartmentAccess = DepartmentAccess.User)
        tsiNew.Enabled = (Not DataControl.DepartmentAccess = DepartmentAccess.User)
        '
        m_TargetRow = TARGET_ROW_NULL
        '
        If tdbgActive.Splits(0).Rows.Count > 0 Then SelectTDBGRow(0, tdbgActive)
        If tdbgInactive.Splits(0).Rows.Count > 0 Then SelectTDBGRow(0, tdbgInactive)
        Me.Enabled = True
        tcDepartments.Visible = True
    End Sub
    ''' <summary>
    ''' Maps "no", "nn-NO" and "nb-NO" to nb-NO, and "sv" with its regional variants to sv. Every
    ''' other input falls to the Case Else branch.
    ''' </summary>
    Private Sub SetUICulture(ByVal UICulture As String)
        Dim NewUICulture As String = ""
        Select Case UICulture
            Case "no", "nn-NO", "nb-NO"
                NewUICulture = "nb-NO"
            Case "sv", "sv-FI", "sv-NO", "sv-SE"
                NewUICulture = "sv"
            Case Else
                NewUICulture = ""
        End Select
        Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(NewUICulture)
    End Sub
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    ''' <summary>
    ''' Saves the window size and position when the form closes; ApplyFormSettings reads them back
    ''' at the next start.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        SaveFormSettings()
    End Sub
    ''' <summary>
    ''' One handler serves the group comboboxes on both tabs; FilterByGroup decides by sender which
    ''' grid is affected.
    ''' </summary>
    Private Sub cbInactiveGroup_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbInactiveGroups.SelectedIndexChanged, cbActiveGroups.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        FilterByGroup(sender)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub FilterByGroup(ByVal sender As Object)
        If SuspendCBHandling Then Exit Sub
        ' Next line is only safe since the function is called only by the SelectedIndexChanged
        Dim GridType As DepartmentGridType
        ' The sender is always one of these two comboboxes, so one of the two branches always sets
        ' GridType.
        If sender Is cbActiveGroups Then GridType = DepartmentGridType.Active
        If sender Is cbInactiveGroups Then GridType = DepartmentGridType.Inactive
        ' The group combobox's SelectedValue is the group ID that FilterView applies to the chosen
        ' grid type.
        Dim SelectedGroupID As Integer = CType(CType(sender, ComboBox).SelectedValue, Integer)
        DataControl.FilterView(SelectedGroupID, GridType)
        ShowDepCount()
    End Sub
    Private Sub cbActiveRoots_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbActiveRoots.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        FilterByRoot(tdbgActive)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub cbInactiveRoots_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbInactiveRoots.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        FilterByRoot(tdbgInactive)
        Me.Cursor = Cursors.Default
    End Sub
    '
    Private Sub FilterByRoot(ByVal tdbg As C1TrueDBGrid)
        ' The grid's grouping is removed before the filter changes the rows and put back
        ' afterwards. Grouping again also collapses every group.
        If SuspendCBHandling Then Exit Sub
        Dim OvrDepID As Integer
        Dim BindToData As Boolean = IsGroupedByFather(tdbg)
        ' Next lines are only safe since the function is called only by the SelectedIndexChanged
        Dim GridType As DepartmentGridType
        If tdbg Is tdbgActive Then
            GridType = DepartmentGridType.Active
            ' The root combobox's SelectedValue is the parent department ID; -1 stands for the "no
            ' root" entry tested below.
            OvrDepID = CInt(cbActiveRoots.SelectedValue)
        End If
        If tdbg Is tdbgInactive Then
            GridType = DepartmentGridType.Inactive
            OvrDepID = CInt(cbInactiveRoots.SelectedValue)
        End If
        '
        If BindToData Then UngroupByOverAvd(tdbg)
        ' Filtering the rows
        If OvrDepID = -1 Then '[No Root] is chosen in combobox => All values are shown in GrID
            DataControl.RefreshDepartments(GridType)
        Else
            DataControl.FilterByRoot(OvrDepID, GridType)
        End If
        If BindToData Then GroupByOverAvd(tdbg)
        ShowDepCount()
    End Sub
    ''' <summary>
    ''' The Group and UnGroup buttons share one handler; SetGroupBtnCaption shows only the one
    ''' matching the grid's current state.
    ''' </summary>
    Private Sub tsbtnGroupActive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnGroupActive.Click, tsbtnUnGroupActive.Click
        ToggleGrouping(tdbgActive)
    End Sub
    Private Sub tsbtnInactiveEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnInactiveEdit.Click
        EditSelected(tdbgInactive)
    End Sub
    Private Sub tsbtnGroupInactive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnGroupInactive.Click, tsbtnUnGroupInactive.Click
        ToggleGrouping(tdbgInactive)
    End Sub
    ''' <summary>
    ''' Both the toolbar button and the context-menu item deactivate the selected row of the active
    ''' grid.
    ''' </summary>
    Private Sub tsbtnActiveDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnActiveDelete.Click, tsiDelete.Click
        DeactivateSelected()
    End Sub
    Private Sub tsbtnRestoreInactive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnRestoreInactive.Click
        RestoreSelected()
    End Sub
    Private Sub tsbtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnActiveEdit.Click
        EditSelected(tdbgActive)
    End Sub
    Private Sub ShowAllDepartmentTreeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowAllDepartmentTreeToolStripMenuItem.Click
        ShowAllDepTree()
    End Sub
    Private Sub ShowDepartmentTreeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowDepartmentTreeToolStripMenuItem.Click
        ShowDepTree()
    End Sub
    Private Sub tsiEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsiEdit.Click
        EditSelected(tdbgActive)
    End Sub
    Private Sub tsbtnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnActiveNew.Click
        CreateNewDep()
    End Sub
    Private Sub tsiNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsiNew.Click
        CreateNewDep()
    End Sub
    Private Sub tsiInactiveRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsiInactiveRestore.Click
        RestoreSelected()
    End Sub
    Private Sub tsiInactiveEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsiInactiveEdit.Click
        EditSelected(tdbgInactive)
    End Sub
    ''' <summary>
    ''' Moves the selection by hand, because SelChange is cancelled and the grid cannot move it
    ''' itself. Up and Down shift the selection one row within bounds, Enter acts as a double-click,
    ''' and every other key is marked handled so the grid ignores it.
    ''' </summary>
    Private Sub tdbg_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tdbgInactive.KeyDown, tdbgActive.KeyDown
        Dim tdbg As C1TrueDBGrid = CType(sender, C1TrueDBGrid)
        Select Case e.KeyValue
            Case Keys.Up
                If tdbg.Row > 0 Then
                    tdbg.SelectedRows.Clear()
                    tdbg.SelectedRows.Add(tdbg.Row - 1)
                    HandleTDBGSelChange(tdbg)
                End If
            Case Keys.Down
                ' Down stops at the last visible row: with 5 rows, index 4 cannot move further.
                If tdbg.Row < tdbg.Splits(0).Rows.Count - 1 Then
                    tdbg.SelectedRows.Clear()
                    tdbg.SelectedRows.Add(tdbg.Row + 1)
                    HandleTDBGSelChange(tdbg)
                End If
            Case Keys.Enter
                HandleTrueDBGridDoubleClick(tdbg)
            Case Else
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' Runs before the grid sorts. It stores the selected department and its parent so AfterSort
    ''' can find that record at its new row index. For a group row only the parent ID is stored and
    ''' the department ID stays -1.
    ''' </summary>
    Private Sub tdbg_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbgActive.HeadClick, tdbgInactive.HeadClick
        m_SelectedDepID = -1
        m_SelectedOvrDepID = -1
        Dim ind As Integer, IsValid As Boolean
        Dim tdbg As C1TrueDBGrid = CType(sender, C1TrueDBGrid)
        If tdbg.SelectedRows.Count > 0 Then
            ind = tdbg.SelectedRows.Item(0)
            IsValid = Data.InBounds(ind, tdbg.Splits(0).Rows)
            If IsValid Then
                Select Case tdbg.Splits(0).Rows(ind).RowType
                    Case RowTypeEnum.DataRow
                        m_SelectedDepID = (Data.DBResultToInt(GetSelectedRowValue(ind, "AVD_NR", tdbg)))
                        m_SelectedOvrDepID = (Data.DBResultToInt(GetSelectedRowValue(ind, "OVER_AVD_FOR_SORTING", tdbg)))
                    Case RowTypeEnum.CollapsedGroupRow, RowTypeEnum.ExpandedGroupRow
                        m_SelectedOvrDepID = Data.DBResultToInt(GetOverDepIDByDataRowIndex(ind, tdbg))
                End Select
            End If
        End If
        ' The header click also raises MouseUp; this flag makes that MouseUp skip row selection.
        m_AfterHeaderClick = True
    End Sub
    ''' <summary>
    ''' Restores the selection saved by tdbg_HeadClick. A parent ID alone, with department ID -1,
    ''' selects that parent's group row. A department ID above 0 with a parent ID of 0 or more
    ''' selects the data row. Both values are reset so a later sort that did not start from a header
    ''' click restores nothing.
    ''' </summary>
    Private Sub tdbg_AfterSort(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FilterEventArgs) Handles tdbgActive.AfterSort, tdbgInactive.AfterSort
        Dim tdbg As C1TrueDBGrid = CType(sender, C1TrueDBGrid)
        '
        If m_SelectedDepID = -1 AndAlso m_SelectedOvrDepID = -1 Then Exit Sub
        If m_SelectedDepID = -1 AndAlso m_SelectedOvrDepID > 0 Then
            SelectOverDepGroupedRow(m_SelectedOvrDepID, tdbg)
        ElseIf m_SelectedDepID > 0 AndAlso m_SelectedOvrDepID > -1 Then
            SelectDepRecordRow(m_SelectedDepID, m_SelectedOvrDepID, tdbg)
        End If
        m_SelectedDepID = -1
        m_SelectedOvrDepID = -1
        '
    End Sub
    Private Sub tdbg_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) _
       Handles tdbgActive.DoubleClick, tdbgInactive.DoubleClick
        '
        HandleTrueDBGridDoubleClick(CType(sender, C1TrueDBGrid))
        '
    End Sub
    ''' <summary>
    ''' Does the row selection that the cancelled SelChange blocks. A click on a row selects it and
    ''' updates the Edit commands. A right-click also opens the grid's context menu, with Edit
    ''' enabled only over a data row.
    ''' </summary>
    Private Sub tdbg_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
       Handles tdbgActive.MouseUp, tdbgInactive.MouseUp
        '
        'If the previous mouse click is a sequential double-click of mouse event do nothing
        '
        If m_AfterDoubleClick Then
            m_AfterDoubleClick = False
            Exit Sub
        End If
        '
        If m_AfterHeaderClick Then
            m_AfterHeaderClick = False
            Exit Sub
        End If
        ' RowContaining returns -1 when the pointer is not over a row, and then the current
        ' selection is kept.
        Dim i As Integer, tdbg As C1TrueDBGrid = CType(sender, C1TrueDBGrid)
        '
        'Getting the data row
        '
        i = tdbg.RowContaining(e.Y)
        '
        If Not i = -1 Then
            tdbg.SelectedRows.Clear()
            SelectTDBGRow(i, tdbg)
        End If
        HandleTDBGSelChange(tdbg)
        '
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim pnt As New Point(e.X, e.Y)
            Dim EditEnabled As Boolean
            Dim IsDataRow As Boolean
            ' Here i may still be -1 from a click outside the rows; the bounds check keeps the
            ' RowType lookup off invalid indices.
            Dim IsValidRow As Boolean = Data.InBounds(i, tdbg.Splits(0).Rows)
            If IsValidRow Then
                IsDataRow = (tdbg.Splits(0).Rows(i).RowType = RowTypeEnum.DataRow)
            Else
                IsDataRow = False
            End If
            EditEnabled = IsValidRow AndAlso IsDataRow
            If tdbg Is tdbgActive Then
                tsiEdit.Enabled = EditEnabled
                cMenuActiveTDBGrid.Show(CType(sender, C1TrueDBGrid), pnt)
            End If
            If tdbg Is tdbgInactive Then
                tsiInactiveEdit.Enabled = EditEnabled
                cMenuInactiveTDBGrid.Show(CType(sender, C1TrueDBGrid), pnt)
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' Selection changes made by the grid itself are always refused; selection goes only through
    ''' SelectTDBGRow and the key and mouse handlers.
    ''' </summary>
    Private Sub tdbg_SelChange(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.CancelEventArgs) _
            Handles tdbgActive.SelChange, tdbgInactive.SelChange
        e.Cancel = True ' In order to block direct row change in grid
    End Sub
    ''' <summary>
    ''' Enables Edit on the toolbar and in the context menu only when the selected row is a data
    ''' row, and disables it for group rows. A selected index outside the rows moves the selection
    ''' to row 0 and leaves the buttons unchanged.
    ''' </summary>
    Private Sub HandleTDBGSelChange(ByVal tdbg As C1TrueDBGrid)
        If tdbg.SelectedRows.Count = 0 Then Exit Sub
        Dim ind As Integer = tdbg.SelectedRows.Item(0)
        Dim IsValid As Boolean = Data.InBounds(ind, tdbg.Splits(0).Rows)
        If Not IsValid Then
            If tdbg.Splits(0).Rows.Count > 0 Then
                SelectTDBGRow(0, tdbg)
                Exit Sub
            Else
                Exit Sub
            End If
        End If
        Select Case tdbg.Splits(0).Rows(ind).RowType
            Case RowTypeEnum.ExpandedGroupRow, RowTypeEnum.CollapsedGroupRow
                If tdbg Is tdbgActive Then
                    tsbtnActiveEdit.Enabled = False
                    tsiEdit.Enabled = False
                End If
                If tdbg Is tdbgInactive Then
                    tsbtnInactiveEdit.Enabled = False
                    tsiInactiveEdit.Enabled = False
                End If
            Case Else
                If tdbg Is tdbgActive Then
                    tsbtnActiveEdit.Enabled = True
                    tsiEdit.Enabled = True
                End If
                If tdbg Is tdbgInactive Then
                    tsbtnInactiveEdit.Enabled = True
                    tsiInactiveEdit.Enabled = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Double-clicking a group row toggles it between collapsed and expanded; double-clicking a
    ''' data row opens the edit dialog. Enter also comes through here, so the m_TargetRow check
    ''' depends on the row under the last MouseDown, not on the keyboard.
    ''' </summary>
    Private Sub HandleTrueDBGridDoubleClick(ByVal tdbg As C1TrueDBGrid)
        '
        If tdbg.SelectedRows.Count = 0 Then Exit Sub
        m_AfterDoubleClick = True ' To prevent mouse-up event processing after double click
        If m_TargetRow = TARGET_ROW_NULL Then Exit Sub 'if MouseDown event happens outside of rows
        ' SelectedRows holds the selected visual row; SelectTDBGRow keeps exactly one entry in it.
        Dim ind As Integer = tdbg.SelectedRows.Item(0)
        Select Case tdbg.Splits(0).Rows(ind).RowType
            Case RowTypeEnum.CollapsedGroupRow
                tdbg.ExpandGroupRow(ind)
            Case RowTypeEnum.ExpandedGroupRow
                tdbg.CollapseGroupRow(ind)
            Case RowTypeEnum.DataRow
                EditSelected(tdbg)
        End Select
        '
    End Sub
    ''' <summary>
    ''' One settings object, filled for the "AVDELING" table, formats both grids and the edit form's
    ''' fields.
    ''' </summary>
    Private Sub ApplyGridSettings()
        Dim [Set] As New BraralixGridSettings
        [Set].Fill("AVDELING", DataControl.Connection_BRARALIX)
        ApplyTdbGridSettings(tdbgActive, [Set])
        ApplyTdbGridSettings(tdbgInactive, [Set])
        fEditDepartment.InitFields([Set])
    End Sub
    ''' <summary>
    ''' Does nothing when the grid is already grouped. Otherwise it groups by OVER_AVD and collapses
    ''' every resulting group.
    ''' </summary>
    Private Sub GroupByOverAvd(ByVal tdbg As C1TrueDBGrid)
        Dim BindToData As Boolean = IsGroupedByFather(tdbg)
        If BindToData Then Exit Sub
        Dim c As C1DataColumn = GetColumnBySourceName(tdbg, "OVER_AVD")
        tdbg.GroupedColumns.Add(c)
        CollapseGroupedRows(tdbg)
    End Sub
    Private Sub CollapseGroupedRows(ByVal tdbg As C1TrueDBGrid)
        Dim i As Integer = 0
        ' Rows.Count is read again on every pass, because collapsing a group hides its data rows
        ' and shortens the visible row list.
        Do While i < tdbg.Splits(0).Rows.Count
            If Not tdbg.Splits(0).Rows(i).RowType = RowTypeEnum.DataRow Then _
                tdbg.CollapseGroupRow(i)
            i += 1
        Loop
    End Sub
    ''' <summary>
    ''' Removes OVER_AVD from GroupedColumns by its position; does nothing when the grid is not
    ''' grouped by it.
    ''' </summary>
    Private Sub UngroupByOverAvd(ByVal tdbg As C1TrueDBGrid)
        Dim ColInd As Integer, c As C1DataColumn
        Dim BindToData As Boolean = IsGroupedByFather(tdbg)
        If Not BindToData Then Exit Sub
        c = GetColumnBySourceName(tdbg, "OVER_AVD")
        ColInd = tdbg.GroupedColumns.IndexOf(c)
        tdbg.GroupedColumns.RemoveAt(ColInd)
    End Sub
    ''' <summary>
    ''' An empty settings string leaves the designer's size and location unchanged. Otherwise the
    ''' stored size and position are parsed out of that one string.
    ''' </summary>
    Private Sub ApplyFormSettings()
        Dim FormSetting As String, loc As Point, FormSize As Point
        FormSetting = DataControl.GetFormSettingsString()
        If FormSetting.Length = 0 Then Exit Sub
        FormSize = BRARALIX.GetFormSize(FormSetting)
        loc = BRARALIX.GetFormLocation(FormSetting)
        Me.Size = New Size(FormSize) : Me.Location = loc
    End Sub
    ''' <summary>
    ''' The grids are bound to each table's DefaultView, so every helper that casts DataSource to
    ''' DataView relies on this. Filters applied through DataControl show in the grids and in the
    ''' counts.
    ''' </summary>
    Private Sub AssignDataSources()
        tdbgActive.SetDataBinding(DataControl.ActiveDepartmentList.DefaultView, "", True)
        tdbgInactive.SetDataBinding(DataControl.InactiveDepartmentList.DefaultView, "", True)
        cbActiveGroups.DataSource = DataControl.GroupList
        cbActiveRoots.DataSource = DataControl.RootDepartmentList
        ' The inactive comboboxes get their own binding contexts before their DataSource is set,
        ' so they keep a position separate from the active ones.
        cbInactiveGroups.BindingContext = IGrBC
        cbInactiveGroups.DataSource = DataControl.GroupList
        '
        cbInactiveRoots.BindingContext = IOvDBC
        cbInactiveRoots.DataSource = DataControl.RootDepartmentList
    End Sub
    ''' <summary>
    ''' Any error while storing the settings is shown in a message box and does not stop the form
    ''' from closing.
    ''' </summary>
    Private Sub SaveFormSettings()
        Dim loc As Point, FormSize As Point
        Try
            FormSize = New Point(Me.Size.Width, Me.Size.Height)
            loc = Me.Location
            DataControl.StoreFormSettings(FormSize, loc)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Edits the department in the grid's selected data row. It reloads the full record, fills each
    ''' edit combobox with a table centred on the record's current value and shows the dialog. It
    ''' saves only a changed record, refreshes both grids and selects the edited record in the grid
    ''' it now belongs to. Group rows and empty selections do nothing; an out-of-range index shows a
    ''' warning and selects row 0.
    ''' </summary>
    Private Sub EditSelected(ByVal tdbg As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Me.Cursor = Cursors.WaitCursor
        If tdbg.SelectedRows.Count = 0 Then
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        Dim ind As Integer = tdbg.SelectedRows.Item(0)
        Dim IsValid As Boolean
        Dim IsLastRow As Boolean
        IsValid = Data.InBounds(ind, tdbg.Splits(0).Rows)
        If Not IsValid Then
            Dim dlgInvalidSelectedRowCaption, dlgInvalidSelectedRowText As String
            dlgInvalidSelectedRowCaption = My.Resources.Dialogs.dlgInvalidSelectedRowCaption
            dlgInvalidSelectedRowText = My.Resources.Dialogs.dlgInvalidSelectedRowText
            MessageBox.Show(dlgInvalidSelectedRowText, dlgInvalidSelectedRowCaption,
             MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Cursor = Cursors.Default
            If tdbg.Splits(0).Rows.Count > 0 Then
                SelectTDBGRow(0, tdbg)
                Exit Sub
            Else
                Exit Sub
            End If
        End If
        If Not tdbg.Splits(0).Rows(ind).RowType = RowTypeEnum.DataRow Then
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        ' Recorded before the refresh, because after the refresh the row indices no longer
        ' describe the old layout.
        IsLastRow = (ind = tdbg.Splits(0).Rows.Count - 1)
        Try
            Dim fSelectedRecord As clsDepartment, fEditedRecord As clsDepartment, _
                    TargetRowInd As Integer, _
                    laDb, grDb, opDb, exDB, tyDb, fardb, gr1db, gr2db, gr3db, gr4db As DataTable
            fSelectedRecord = GetSelectedDepartment(tdbg)
            If fSelectedRecord Is Nothing Then
                Me.Cursor = Cursors.Default
                MessageBox.Show(My.Resources.Dialogs.dlgNoDepRetrievedText,
                   My.Resources.Dialogs.dlgNoDepRetrievedCaption, MessageBoxButtons.OK)
                Exit Sub
            End If
            tyDb = DataControl.GetComboTable(ComboboxTable.DEP_AVD_TYPE, fSelectedRecord.AVD_TYPE)
            laDb = DataControl.GetComboTable(ComboboxTable.DEP_KOMMUNE, fSelectedRecord.KOMMUNE_NR)
            grDb = DataControl.GetComboTable(ComboboxTable.DEP_FIRMA, fSelectedRecord.FIRMA_NR)
            opDb = DataControl.GetComboTable(ComboboxTable.DEP_OVER_AVD, fSelectedRecord.OVER_AVD)
            gr1db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE1, fSelectedRecord.AVD_GRUPPE1)
            gr2db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE2, fSelectedRecord.AVD_GRUPPE2)
            gr3db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE3, fSelectedRecord.AVD_GRUPPE3)
            gr4db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE4, fSelectedRecord.AVD_GRUPPE4)
            fardb = DataControl.GetComboTable(ComboboxTable.DEP_FARGE, fSelectedRecord.FARGE)
            exDB = DataControl.GetComboTable(ComboboxTable.DEP_EKSPORT_DEP, fSelectedRecord.EKSPORT_AVD)
            '
            fEditDepartment.SetComboboxes(grDb, laDb, opDb, exDB, tyDb, fardb, gr1db, gr2db, gr3db, gr4db)
            ' ForNewRecord is False here and True in CreateNewDep, so the shared dialog knows
            ' which mode it is in.
            fEditDepartment.SetDepartment(fSelectedRecord)
            fEditDepartment.ForNewRecord = False
            Me.Cursor = Cursors.Default
            ' The dialog is shown again when the user gives an end date to an undated department
            ' but then declines the deactivation prompt. Cancel leaves without saving, and an
            ' unchanged record ends with a message.
            Do
                If fEditDepartment.ShowDialog <> DialogResult.OK Then Exit Sub
                Me.Cursor = Cursors.WaitCursor
                fEditedRecord = fEditDepartment.Department
                If fSelectedRecord.Equal(fEditedRecord) Then
                    Me.Cursor = Cursors.Default
                    MessageBox.Show(My.Resources.Dialogs.msgDepNotModified)
                    Exit Sub
                End If
                ' A Ticks value of 0 is Date.MinValue, which the code treats as having no end
                ' date.
                If fSelectedRecord.SLUTT_DATO.Ticks = 0 AndAlso fEditedRecord.SLUTT_DATO.Ticks > 0 _
                               AndAlso Not AskToDeactivate(fSelectedRecord.AVD_NR) Then
                    Me.Cursor = Cursors.Default
                    Continue Do
                End If
                Exit Do
            Loop
            ' The update and the full refresh run before the reselection below, which searches the
            ' refreshed rows.
            DataControl.UpdateDepartment(fEditedRecord)
            FullRefreshDeps()
            ' With no old end date and a new end date earlier than today, the record moves to the
            ' inactive grid. For example, setting yesterday's date selects it in tdbgInactive;
            ' setting tomorrow's date falls through and reselects it in the grid it came from.
            If fSelectedRecord.SLUTT_DATO.Ticks = 0 Then
                If fEditedRecord.SLUTT_DATO.Ticks > 0 Then
                    If fEditedRecord.SLUTT_DATO.Ticks < Date.Today.Ticks Then
                        SelectDepRecordRow(fEditedRecord.AVD_NR, fEditedRecord.OVER_AVD, tdbgInactive)
                        '
                        'Final row is deleted, last row of Active is selected
                        '
                        If IsLastRow Then
                            ' When the edited row was the last row of its grid, the last remaining
                            ' active row is selected, but only if its index is above 0, that is,
                            ' when at least two rows remain.
                            TargetRowInd = tdbgActive.Splits(0).Rows.Count - 1
                            If TargetRowInd > 0 Then SelectTDBGRow(TargetRowInd, tdbgActive)
                        End If
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    End If
                End If
            End If
            ' With a past end date that is now cleared, the record moves back to the active grid
            ' and is selected there.
            If fSelectedRecord.SLUTT_DATO.Ticks > 0 Then
                If fSelectedRecord.SLUTT_DATO.Ticks < Date.Today.Ticks Then
                    If fEditedRecord.SLUTT_DATO.Ticks = 0 Then
                        SelectDepRecordRow(fEditedRecord.AVD_NR, fEditedRecord.OVER_AVD, tdbgActive)
                        '
                        'Final row is deleted, last row of Inactive is selected
                        '
                        If IsLastRow Then
                            TargetRowInd = tdbgInactive.Splits(0).Rows.Count - 1
                            If TargetRowInd > 0 Then SelectTDBGRow(TargetRowInd, tdbgInactive)
                        End If
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    End If
                End If
            End If
            ' Every other change keeps the record in the grid it was edited from, and it is found
            ' again by its IDs.
            SelectDepRecordRow(fEditedRecord.AVD_NR, fEditedRecord.OVER_AVD, tdbg)
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the dialog's comboboxes with no current value (0 or -1), clears the form and pre-fills
    ''' a suggested ID, number and SuggestKlokkeAvd value from DataControl. On OK it adds the
    ''' department, refreshes both grids and selects the new record.
    ''' </summary>
    Private Sub CreateNewDep()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim exDB, tyDb, grDb, laDb, opDb, fardb, gr1db, gr2db, gr3db, gr4db As DataTable, _
                    NewDepAVD_NR, NewNummer, SuggestedKlokkeAvd As Integer
            tyDb = DataControl.GetComboTable(ComboboxTable.DEP_AVD_TYPE, 0)
            laDb = DataControl.GetComboTable(ComboboxTable.DEP_KOMMUNE, -1)
            grDb = DataControl.GetComboTable(ComboboxTable.DEP_FIRMA, 0)
            opDb = DataControl.GetComboTable(ComboboxTable.DEP_OVER_AVD, 0)
            gr1db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE1, 0)
            gr2db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE2, 0)
            gr3db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE3, 0)
            gr4db = DataControl.GetComboTable(ComboboxTable.DEP_AVD_GRUPPE4, 0)
            fardb = DataControl.GetComboTable(ComboboxTable.DEP_FARGE, -1)
            exDB = DataControl.GetComboTable(ComboboxTable.DEP_EKSPORT_DEP, -1)
            fEditDepartment.SetComboboxes(grDb, laDb, opDb, exDB, tyDb, fardb, gr1db, gr2db, gr3db, gr4db)
            fEditDepartment.ResetUI()
            fEditDepartment.ForNewRecord = True
            NewDepAVD_NR = DataControl.SuggestNewAVD_NR()
            ' The suggested number and the SuggestKlokkeAvd value are both derived from the
            ' suggested ID, so the ID must be fetched first.
            NewNummer = DataControl.SuggestNummer(NewDepAVD_NR)
            fEditDepartment.SuggestedID = NewDepAVD_NR
            fEditDepartment.SuggestedNumber = NewNummer
            SuggestedKlokkeAvd = DataControl.SuggestKlokkeAvd(NewDepAVD_NR)
            fEditDepartment.SuggestedKlokkeAvd = SuggestedKlokkeAvd
            Me.Cursor = Cursors.Default
            If fEditDepartment.ShowDialog = DialogResult.OK Then
                Dim fNewDep As clsDepartment
                Me.Cursor = Cursors.WaitCursor
                fNewDep = fEditDepartment.Department
                DataControl.AddDepartment(fNewDep)
                FullRefreshDeps()
                ' No end date (Date.MinValue) or an end date after today puts the new record in
                ' the active grid. An end date of today or earlier selects it in the inactive
                ' grid; for example, today's date is not greater than Date.Today, so it goes to
                ' tdbgInactive.
                If fNewDep.SLUTT_DATO = Date.MinValue OrElse fNewDep.SLUTT_DATO > Date.Today Then
                    SelectDepRecordRow(fNewDep.AVD_NR, fNewDep.OVER_AVD, tdbgActive)
                Else
                    SelectDepRecordRow(fNewDep.AVD_NR, fNewDep.OVER_AVD, tdbgInactive)
                End If
                Me.Cursor = Cursors.Default
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the selected visual row to its DataView position with RowBookmark, reads AVD_NR there
    ''' and loads the full record from DataControl. It returns Nothing for no selection, an
    ''' out-of-range index, a group row or a key below 1.
    ''' </summary>
    Private Function GetSelectedDepartment(ByVal tdbg As C1TrueDBGrid) As clsDepartment
        If tdbg.SelectedRows.Count = 0 Then Return Nothing
        Dim fDepartment As clsDepartment = New clsDepartment
        Dim RowIndex, DepKey As Integer, RowView As DataView, ind As Integer = tdbg.SelectedRows.Item(0)
        Dim IsValid As Boolean = Data.InBounds(ind, tdbg.Splits(0).Rows)
        If Not IsValid Then Return Nothing
        If Not tdbg.Splits(0).Rows(ind).RowType = RowTypeEnum.DataRow Then Return Nothing
        RowIndex = tdbg.RowBookmark(ind)
        RowView = CType(tdbg.DataSource, DataView)
        DepKey = Data.DBResultToInt(RowView(RowIndex)("AVD_NR"))
        If DepKey < 1 Then Return Nothing
        fDepartment = DataControl.GetDepartmentData(DepKey)
        Return fDepartment
    End Function
    Private Function IsFiltered(ByVal tdbg As C1TrueDBGrid) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Reads the row through tdbgActive.Row; SelectTDBGRow sets Row and SelectedRows together, so
    ''' it names the selected row. The parent ID is read before the refresh so the department can be
    ''' found afterwards in the inactive grid.
    ''' </summary>
    Private Sub DeactivateSelected()
        Dim DepAVD_NR, OverDepAVD_NR As Integer
        Dim SelectedRowIndex As Integer
        If tdbgActive.SelectedRows.Count = 0 Then Exit Sub
        SelectedRowIndex = tdbgActive.Row
        If tdbgActive.Splits(0).Rows(SelectedRowIndex).RowType <> RowTypeEnum.DataRow Then Exit Sub
        DepAVD_NR = Data.DBResultToInt((GetSelectedRowValue(tdbgActive.Row, "AVD_NR", tdbgActive)))
        OverDepAVD_NR = Data.DBResultToInt(GetSelectedRowValue(tdbgActive.Row, "OVER_AVD_FOR_SORTING", tdbgActive))
        ' The user must confirm before anything changes; a "No" leaves the data untouched.
        If AskToDeactivate(DepAVD_NR) = False Then Exit Sub
        DataControl.DeactivateDepartment(DepAVD_NR)
        FullRefreshDeps()
        SelectDepRecordRow(DepAVD_NR, OverDepAVD_NR, tdbgInactive)
    End Sub
    ''' <summary>
    ''' Restores without a confirmation prompt and does not reselect a row after the refresh.
    ''' </summary>
    Private Sub RestoreSelected()
        Dim DepAVD_NR As Integer
        Dim SelectedRowIndex As Integer
        If tdbgInactive.SelectedRows.Count = 0 Then Exit Sub
        SelectedRowIndex = tdbgInactive.SelectedRows.Item(0)
        If tdbgInactive.Splits(0).Rows(SelectedRowIndex).RowType <> RowTypeEnum.DataRow Then Exit Sub
        DepAVD_NR = Data.DBResultToInt(GetSelectedRowValue(SelectedRowIndex, "AVD_NR", tdbgInactive))
        DataControl.RestoreDepartment(DepAVD_NR)
        FullRefreshDeps()
    End Sub
    ''' <summary>
    ''' Builds the prompt line by line with vbCrLf. A False result from CheckExistingWorkers adds
    ''' the workers warning, a False result from CheckExistingSubDeps adds the departments warning,
    ''' and the question itself is always last. With both checks False the prompt has three lines.
    ''' The result is True only for Yes.
    ''' </summary>
    Private Function AskToDeactivate(ByVal AVD_NR As Integer) As Boolean
        Dim Message As String = ""
        Dim Title As String
        If Not DataControl.CheckExistingWorkers(AVD_NR) Then
            Message &= My.Resources.Dialogs.dlgInactivateWorkersFoundText
        End If
        If Not DataControl.CheckExistingSubDeps(AVD_NR) Then
            If Message.Length > 0 Then Message &= vbCrLf
            Message &= My.Resources.Dialogs.dlgInactivateDepartmentsFoundText
        End If
        If Message.Length > 0 Then Message &= vbCrLf
        Message &= My.Resources.Dialogs.dlgInactivateText
        Title = My.Resources.Dialogs.dlgInactivateCaption
        Return MessageBox.Show(Message, Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) =
           DialogResult.Yes
    End Function
    ''' <summary>
    ''' Both tree commands build a frmTree the same way; they differ only in which department table
    ''' DataControl returns.
    ''' </summary>
    Private Sub ShowDepTree()
        Dim fTree As New frmTree, DepTable As DataTable
        DepTable = DataControl.GetDepTableForTree
        fTree.BuildTree(DepTable, DataControl.FirmaName)
        fTree.ShowDialog()
    End Sub
    Private Sub ShowAllDepTree()
        Dim fTree As New frmTree, DepTable As DataTable
        DepTable = DataControl.GetAllDepTableForTree
        fTree.BuildTree(DepTable, DataControl.FirmaName)
        fTree.ShowDialog()
    End Sub
    ''' <summary>
    ''' Passes the parent IDs currently chosen in both root comboboxes, so the reload keeps each
    ''' tab's root filter. Errors are shown rather than thrown, so callers continue with whatever
    ''' data is loaded.
    ''' </summary>
    Private Sub FullRefreshDeps()
        Try
            Dim ActiveOvrDepID, InactiveOvrDepID As Integer
            ActiveOvrDepID = CType(cbActiveRoots.SelectedValue, Integer)
            InactiveOvrDepID = CType(cbInactiveRoots.SelectedValue, Integer)
            DataControl.FullRefreshDepartments(ActiveOvrDepID, InactiveOvrDepID)
            ShowDepCount()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK)
        End Try
    End Sub
    '
    Private Sub ShowDepCount()
        '
        Dim ActiveCount As Integer = CType(tdbgActive.DataSource, DataView).Count
        ' The status bar shows the rows visible in each DataView after filtering, active first: 12
        ' active and 3 inactive shows "12/3".
        Dim Count As String
        Dim InactiveCount As Integer = CType(tdbgInactive.DataSource, DataView).Count
        Count = ActiveCount.ToString() & "/" & InactiveCount.ToString()
        '
        tsslblDepCountText.Text = Count
    End Sub
    Private Function GetGroupRowIndexByOvrDepID(ByVal OvrDepID As Integer, ByVal tdbg As C1TrueDBGrid) _
      As Integer
        '
        Dim RowIndex, OvrDepIDByRow As Integer
        Dim Row As C1.Win.C1TrueDBGrid.BaseGrid.ViewRow
        For RowIndex = 0 To tdbg.Splits(0).Rows.Count - 1 Step 1
            Row = tdbg.Splits(0).Rows(RowIndex)
            If Row.RowType = RowTypeEnum.CollapsedGroupRow Then
                OvrDepIDByRow = GetOverDepIDByDataRowIndex(RowIndex, tdbg)
                If OvrDepIDByRow = OvrDepID Then
                    Return OvrDepIDByRow
                End If
            End If
        Next RowIndex
        Return -1
        '
    End Function
    ''' <summary>
    ''' The row at RowIndex must be a group row, since it is cast to GroupRow. StartIndex is the
    ''' DataView position of the group's first data row, and that row's OVER_AVD_FOR_SORTING is the
    ''' group's parent ID. The result is -1 when StartIndex is past the end of the view.
    ''' </summary>
    Private Function GetOverDepIDByDataRowIndex(ByVal RowIndex As Integer, ByVal tdbg As C1TrueDBGrid) _
    As Integer
        '
        Dim Index, OvrDepID As Integer
        Dim RowView As DataView = CType(tdbg.DataSource, DataView)
        Index = (CType(tdbg.Splits(0).Rows(RowIndex), GroupRow)).StartIndex
        '
        If Index >= RowView.Count Then Return -1
        '
        Dim obj As Object = (RowView(Index)("OVER_AVD_FOR_SORTING"))
        '
        OvrDepID = Data.DBResultToInt(obj)
        Return OvrDepID
        '
    End Function
    '
    Private Sub SelectDepRecordRow(ByVal DepID As Integer, ByVal OvrDepID As Integer, ByVal tdbg As C1TrueDBGrid)
        '
        'Chooses tab of Selected Dep
        '
        If tdbg Is tdbgActive Then tcDepartments.SelectedTab = tpActive
        If tdbg Is tdbgInactive Then tcDepartments.SelectedTab = tpDisabled
        '
        Dim RowIndex As Integer
        Dim ErrMessage, ErrTitle As String
        Dim LocOvrDepID As Integer
        Dim IsGrouped As Boolean = IsGroupedByFather(tdbg)
        ' Walks the visible rows once, using the live Rows.Count. Expanding the target parent's
        ' group puts its data rows right after it, so the loop reaches them next; collapsing every
        ' other expanded group removes rows the walk would otherwise pass through. In an ungrouped
        ' grid this is a plain search of the data rows.
        RowIndex = 0
        Do While RowIndex < tdbg.Splits(0).Rows.Count
            Select Case tdbg.Splits(0).Rows(RowIndex).RowType
                Case RowTypeEnum.CollapsedGroupRow
                    LocOvrDepID = GetOverDepIDByDataRowIndex(RowIndex, tdbg)
                    If LocOvrDepID = OvrDepID Then
                        tdbg.ExpandGroupRow(RowIndex)
                    End If
                Case RowTypeEnum.ExpandedGroupRow
                    LocOvrDepID = GetOverDepIDByDataRowIndex(RowIndex, tdbg)
                    If LocOvrDepID <> OvrDepID Then
                        tdbg.CollapseGroupRow(RowIndex)
                    End If
                Case RowTypeEnum.DataRow
                    If TrueDBGridRowDepIDEqualTo(DepID, RowIndex, tdbg) Then
                        SelectTDBGRow(RowIndex, tdbg)
                        Exit Sub
                    End If
            End Select
            RowIndex += 1
        Loop
        ' No visible row had the department ID: a warning naming the ID is shown and row 0 is
        ' selected.
        ErrMessage = String.Format(My.Resources.Dialogs.dlgUnseccessfulRefreshText, DepID.ToString())
        ErrTitle = My.Resources.Dialogs.dlgUnseccessfulRefreshCaption
        MessageBox.Show(ErrMessage, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        If tdbg.Splits(0).Rows.Count > 0 Then SelectTDBGRow(0, tdbg)
        '
    End Sub
    '
    Private Sub SelectOverDepGroupedRow(ByVal OvrDepID As Integer, ByVal tdbg As C1TrueDBGrid)
        ' Selects the first group row, collapsed or expanded, whose parent ID matches. When none
        ' matches, the selection is left as it was.
        Dim i As Integer = 0
        Dim ValOvrDepID As Integer
        Do While i < tdbg.Splits(0).Rows.Count
            Select Case tdbg.Splits(0).Rows(i).RowType
                Case RowTypeEnum.CollapsedGroupRow, RowTypeEnum.ExpandedGroupRow
                    ValOvrDepID = GetOverDepIDByDataRowIndex(i, tdbg)
                    If ValOvrDepID = OvrDepID Then
                        SelectTDBGRow(i, tdbg)
                        Exit Do
                    End If
            End Select
            i += 1
        Loop
    End Sub
    ''' <summary>
    ''' Compares the AVD_NR in the DataView row behind the visual row, found through RowBookmark,
    ''' with DepID.
    ''' </summary>
    Private Function TrueDBGridRowDepIDEqualTo(ByVal DepID As Integer, ByVal RowIndex As Integer, _
      ByVal tdbg As C1TrueDBGrid) As Boolean
        '
        Dim DepIndInDataView As Integer, ValDepID As Integer
        Dim RowView As DataView = CType(tdbg.DataSource, DataView)
        DepIndInDataView = tdbg.RowBookmark(RowIndex)
        ValDepID = CType(RowView(DepIndInDataView)("AVD_NR"), Integer)
        Return ValDepID = DepID
        '
    End Function
    ''' <summary>
    ''' Returns Nothing both for a DBNull value and for a bookmark past the end of the view, so
    ''' callers pass the result to Data.DBResultToInt.
    ''' </summary>
    Private Function GetSelectedRowValue(ByVal RowIndex As Integer, ByVal TableColName As String, _
      ByVal tdbg As C1TrueDBGrid) As Object
        '
        Dim RowIndInView As Integer
        Dim RowView As DataView = CType(tdbg.DataSource, DataView)
        RowIndInView = tdbg.RowBookmark(RowIndex)
        If RowIndInView >= RowView.Count Then Return Nothing
        Dim obj As Object = RowView(RowIndInView)(TableColName)
        If obj Is Nothing OrElse obj Is System.DBNull.Value Then
            Return Nothing
        Else
            Return obj
        End If
    End Function
    '
    Private Sub SelectTDBGRow(ByVal RowIndex As Integer, ByVal tdbg As C1TrueDBGrid)
        ' Setting Row as well as SelectedRows keeps the grid's current row and its selection on
        ' the same index, which DeactivateSelected relies on.
        tdbg.SelectedRows.Clear()
        tdbg.SelectedRows.Add(RowIndex)
        tdbg.Row = RowIndex
    End Sub
    ''' <summary>
    ''' Saves the selected department and its parent before toggling, because grouping changes every
    ''' row index. It toggles OVER_AVD grouping and swaps the button shown. After ungrouping it
    ''' selects the same department again; after grouping it selects its parent's group row. With no
    ''' valid selected row it shows a warning and selects row 0.
    ''' </summary>
    Private Sub ToggleGrouping(ByVal tdbg As C1TrueDBGrid)
        '
        Dim SelRowIndex As Integer = -1
        ' Both stay -1 when the selection is a group row. After ungrouping the department ID test
        ' then fails and row 0 is selected; after grouping no group row matches and the selection
        ' is left as it was.
        Dim OvrDepID As Integer = -1
        Dim IsDataRow As Boolean
        If tdbg.SelectedRows.Count > 0 Then
            Dim RowInd As Integer = tdbg.SelectedRows.Item(0)
            Dim IsValidRow As Boolean = Data.InBounds(RowInd, tdbg.Splits(0).Rows)
            If IsValidRow Then
                If tdbg.Splits(0).Rows(RowInd).RowType = RowTypeEnum.DataRow Then
                    SelRowIndex = Data.DBResultToInt(GetSelectedRowValue(RowInd, "AVD_NR", tdbg))
                    OvrDepID = Data.DBResultToInt(GetSelectedRowValue(RowInd, "OVER_AVD_FOR_SORTING", tdbg))
                End If
                IsDataRow = True
            Else
                IsDataRow = False
            End If
        Else
            IsDataRow = False
        End If
        '
        Dim IsGrouped As Boolean = IsGroupedByFather(tdbg)
        If IsGrouped Then
            UngroupByOverAvd(tdbg)
        Else
            GroupByOverAvd(tdbg)
        End If
        ' The new state is the opposite of the saved IsGrouped value, so the button for the next
        ' action is the one shown.
        SetGroupBtnCaption(Not IsGrouped, tdbg)
        If IsDataRow Then
            If IsGrouped Then
                If SelRowIndex > 0 AndAlso OvrDepID >= 0 Then
                    SelectDepRecordRow(SelRowIndex, OvrDepID, tdbg)
                ElseIf tdbg.Splits(0).Rows.Count > 0 Then
                    SelectTDBGRow(0, tdbg)
                End If
            Else
                If tdbg.Splits(0).Rows.Count > 0 Then SelectOverDepGroupedRow(OvrDepID, tdbg)
            End If
        Else
            Dim dlgInvalidSelectedRowText, dlgInvalidSelectedRowCaption As String
            dlgInvalidSelectedRowCaption = My.Resources.Dialogs.dlgInvalidSelectedRowCaption
            dlgInvalidSelectedRowText = My.Resources.Dialogs.dlgInvalidSelectedRowText
            MessageBox.Show(dlgInvalidSelectedRowText, dlgInvalidSelectedRowCaption,
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If tdbg.Splits(0).Rows.Count > 0 Then SelectTDBGRow(0, tdbg)
        End If
        HandleTDBGSelChange(tdbg)
        '
    End Sub
    ''' <summary>
    ''' IsGrouped True hides the Group button and shows UnGroup, and False does the reverse, for the
    ''' toolbar that belongs to the given grid.
    ''' </summary>
    Private Sub SetGroupBtnCaption(ByVal IsGrouped As Boolean, ByVal tdbg As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Dim ToGroup As ToolStripButton = Nothing
        Dim ToUnGroup As ToolStripButton = Nothing
        If tdbg Is tdbgActive Then
            ToGroup = tsbtnGroupActive
            ToUnGroup = tsbtnUnGroupActive
        End If
        If tdbg Is tdbgInactive Then
            ToGroup = tsbtnGroupInactive
            ToUnGroup = tsbtnUnGroupInactive
        End If
        If IsGrouped Then
            ToGroup.Visible = False
            ToUnGroup.Visible = True
        Else
            ToGroup.Visible = True
            ToUnGroup.Visible = False
        End If
    End Sub
    '
    Private Sub DisplaySelectedRowStatus()
        ' Shows the RowType name of the active grid's selected row, or a no-selection message; the
        ' test button calls it.
        Dim SelInd As Integer
        Dim msgNoRowsAreSeleted As String = My.Resources.Dialogs.msgNoRowsAreSelected
        If tdbgActive.SelectedRows.Count = 0 Then
            MessageBox.Show(msgNoRowsAreSeleted)
            Exit Sub
        End If
        SelInd = tdbgActive.SelectedRows.Item(0)
        Dim msg As String = tdbgActive.Splits(0).Rows(SelInd).RowType.ToString
        MessageBox.Show(msg)
    End Sub
    ''' <summary>
    ''' One handler refreshes both tabs, picking the grid from the sender. The selected IDs are read
    ''' before the refresh and used afterwards to find the same record; with no selection nothing is
    ''' reselected.
    ''' </summary>
    Private Sub tsbtnActiveRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
      Handles tsbtnActiveRefresh.Click, tsbtnRefreshInactive.Click
        Dim SelRow As Integer, DepID As Integer, OvrDepID As Integer
        Dim tdbg As C1TrueDBGrid = If(sender Is tsbtnRefreshInactive, tdbgInactive, tdbgActive)
        If tdbg.SelectedRows.Count > 0 Then
            SelRow = tdbg.SelectedRows.Item(0)
            DepID = Data.DBResultToInt(GetSelectedRowValue(SelRow, "AVD_NR", tdbg))
            OvrDepID = Data.DBResultToInt(GetSelectedRowValue(SelRow, "OVER_AVD_FOR_SORTING", tdbg))
        Else
            SelRow = -1
        End If
        Me.Cursor = Cursors.WaitCursor
        FullRefreshDeps()
        If Not SelRow = -1 Then SelectDepRecordRow(DepID, OvrDepID, tdbg)
        Me.Cursor = Cursors.Default
        '
    End Sub
    Private Sub tsbtnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnTest.Click
        DisplaySelectedRowStatus()
    End Sub
    ''' <summary>
    ''' Stored for HandleTrueDBGridDoubleClick, which ignores a double-click that began outside
    ''' every row.
    ''' </summary>
    Private Sub tdbg_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles tdbgActive.MouseDown, tdbgInactive.MouseDown
        '
        'Getting the data row from sender (grid)
        '
        Dim tdbg As C1TrueDBGrid = CType(sender, C1TrueDBGrid)
        m_TargetRow = tdbg.RowContaining(e.Y)
        '
    End Sub
    ''' <summary>
    ''' Loading is deferred to the timer so the form appears at once, disabled and with a wait
    ''' cursor, before the slow data load starts.
    ''' </summary>
    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Cursor = Cursors.WaitCursor
        StartTimer.Interval = 500
        StartTimer.Start()
    End Sub
    ''' <summary>
    ''' The first tick only counts. The second stops the timer before calling StartUP, so a slow
    ''' StartUP cannot be re-entered by later ticks.
    ''' </summary>
    Private Sub HandleTick(ByVal myObject As Object, ByVal myEventArgs As EventArgs) Handles StartTimer.Tick
        If Ticks > 0 Then
            StartTimer.Stop()
            StartUP(ConnStr, UsrId)
            Me.Cursor = Cursors.Default
        End If
        Ticks = Ticks + 1
    End Sub
End Class
