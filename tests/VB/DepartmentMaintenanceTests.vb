Imports System.Data.SqlClient
Imports Xunit
Imports C1.Win.C1TrueDBGrid
Imports JALLEVIO.BRARALIX.DepartmentMaintenance.ComObjects

''' <summary>
''' Department maintenance (013 DepMaintCom.StartMM, 011 frmMain, 008) against the database stand-in.
''' Departments 9501 (top, group 1, red), 9502 (under 9501, group 2, one employee) and 9503 (ended);
''' user 9701 is an administrator.
''' </summary>
Public Class DepartmentMaintenanceTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the constructor below resets these rows before
    ''' every test while the database itself is shared.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio", False)
    Private Shared ReadOnly ConnStr As String = Db.ConnStr
    ''' <summary>
    ''' Saved window settings in INNSTILLINGER are keyed by this user id.
    ''' </summary>
    Private Const User As Integer = 9701

    Public Sub New()
        ' The employee points at 9502, so it is removed before the departments.
        Exec("DELETE FROM EMPLOYEES WHERE EMPLOYEE_ID = 9601")
        ' The range also clears 9504, 9505 and the MAX + 1 department that other tests add.
        Exec("DELETE FROM DEPARTMENTS WHERE DEP_ID >= 9501")
        ' Clearing the user's settings stops a window size saved by one test from carrying into
        ' the next.
        Exec("DELETE FROM INNSTILLINGER WHERE BRUKER_ID = @p0", User)
        ' This FARGE value is the one the Edit test expects to preview as Color.Red, and group 1
        ' here is what the group filter test expects to drop.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, PARENT_DEP_ID, FIRMA_NR, AVDELING, AVD_TYPE, AVD_GRUPPE1, FARGE) VALUES (9501, 'T Root', NULL, 1, 9501, 1, 1, 255)")
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, PARENT_DEP_ID, FIRMA_NR, AVDELING, AVD_TYPE, AVD_GRUPPE1) VALUES (9502, 'T Child', 9501, 1, 9502, 1, 2)")
        ' An end date in the past puts 9503 in the inactive list only.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, END_DATE, FIRMA_NR, AVDELING, AVD_TYPE) VALUES (9503, 'T Gone', '2020-01-01', 1, 9503, 1)")
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME) VALUES (9601, 9502, 'Hansen', 'Kari')")
    End Sub

    Private Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Pumps the message loop so the form's deferred start-up and timers run on this thread. It
    ''' gives up after 20 seconds and then fails through the final assert.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(20)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(done())
    End Sub

    ''' <summary>As the COM client starts it; returns once the deferred start-up has enabled the window.</summary>
    Private Shared Function Open() As Form
        ' StartMM returns before the window is enabled, so the form is looked up by name and
        ' waited on.
        Call New DepMaintCom().StartMM(User, "Provider=SQLOLEDB;" & ConnStr, "en")
        Dim form As Form = Application.OpenForms("frmMain")
        WaitFor(Function() form.Enabled)
        Return form
    End Function

    ''' <summary>
    ''' Searches all descendants and takes the first match; with no match the index throws.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return DirectCast(parent.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' PerformClick runs the handler at once, so a dialog it opens blocks here until closed; that
    ''' is why OnModal is set up before each such click.
    ''' </summary>
    Private Shared Sub Click(ByVal form As Form, ByVal strip As String, ByVal item As String)
        Find(Of ToolStrip)(form, strip).Items(item).PerformClick()
    End Sub

    ''' <summary>Runs the handler on the next modal window (a dialog or message box) once it is shown.</summary>
    Private Shared Function OnModal(ByVal handler As Action(Of Form)) As Timer
        ' A forms timer ticks on the UI thread, which keeps pumping inside a modal loop, so the
        ' tick can find the dialog. It stops before calling the handler, so the handler runs once;
        ' the caller may stop it if no modal ever appears.
        Dim poll As New Timer With {.Interval = 100}
        AddHandler poll.Tick, Sub()
                                  For Each f As Form In Application.OpenForms
                                      If f.Modal AndAlso f.Visible Then
                                          poll.Stop()
                                          handler(f)
                                          Exit For
                                      End If
                                  Next
                              End Sub
        poll.Start()
        Return poll
    End Function

    ''' <summary>
    ''' Reads AVD_NR from the grid's DataView, in view order and after any filter.
    ''' </summary>
    Private Shared Function Ids(ByVal grid As C1TrueDBGrid) As List(Of Integer)
        Dim view As DataView = CType(grid.DataSource, DataView)
        Return (From r As DataRowView In view Select CInt(r("AVD_NR"))).ToList()
    End Function

    ''' <summary>
    ''' Walks the displayed rows of the first split, skips group rows and maps each bookmark back to
    ''' the view; returns -1 when the department is not shown.
    ''' </summary>
    Private Shared Function RowOf(ByVal grid As C1TrueDBGrid, ByVal id As Integer) As Integer
        Dim view As DataView = CType(grid.DataSource, DataView)
        For i As Integer = 0 To grid.Splits(0).Rows.Count - 1
            If grid.Splits(0).Rows(i).RowType = RowTypeEnum.DataRow AndAlso CInt(view(grid.RowBookmark(i))("AVD_NR")) = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Clears the selection, then selects the single row and makes it current, so toolbar actions
    ''' act on it.
    ''' </summary>
    Private Shared Sub SelectRow(ByVal grid As C1TrueDBGrid, ByVal id As Integer)
        Dim i As Integer = RowOf(grid, id)
        grid.SelectedRows.Clear()
        grid.SelectedRows.Add(i)
        grid.Row = i
    End Sub

    ''' <summary>
    ''' Returns DBNull.Value while the department has no end date.
    ''' </summary>
    Private Shared Function EndDate(ByVal id As Integer) As Object
        Return Exec("SELECT END_DATE FROM DEPARTMENTS WHERE DEP_ID = @p0", id)
    End Function

    <Fact>
    Public Sub StartMM_ShowsBothLists_AndCloseSavesWindowForNextStart()
        Dim form As Form = Open()
        Assert.Contains(9502, Ids(Find(Of C1TrueDBGrid)(form, "tdbgActive")))
        Assert.DoesNotContain(9503, Ids(Find(Of C1TrueDBGrid)(form, "tdbgActive")))
        Assert.Contains(9503, Ids(Find(Of C1TrueDBGrid)(form, "tdbgInactive")))
        form.Size = New Size(700, 500)
        form.Location = New Point(30, 40)
        form.Close()
        ' Each value is stored times ten: size 700 × 500 and location 30, 40 give
        ' "7000,5000,300,400".
        Assert.Equal("7000,5000,300,400", Exec("SELECT VERDI FROM INNSTILLINGER WHERE INNSTILLING_ID = 101 AND BRUKER_ID = @p0", User))
        ' The reopened window takes its size from the saved setting.
        form = Open()
        Assert.Equal(New Size(700, 500), form.Size)
        form.Close()
    End Sub

    <Fact>
    Public Sub Filters_ByGroupAndByRoot()
        Dim form As Form = Open()
        Dim grid As C1TrueDBGrid = Find(Of C1TrueDBGrid)(form, "tdbgActive")
        ' Group 2 keeps 9502 and drops 9501, which is group 1; the value -1 clears the filter.
        Find(Of ComboBox)(form, "cbActiveGroups").SelectedValue = 2
        Assert.Contains(9502, Ids(grid))
        Assert.DoesNotContain(9501, Ids(grid))
        Find(Of ComboBox)(form, "cbActiveGroups").SelectedValue = -1
        ' The root filter lists only the departments under 9501, not 9501 itself.
        Find(Of ComboBox)(form, "cbActiveRoots").SelectedValue = 9501
        Assert.Equal({9502}, Ids(grid))
        Find(Of ComboBox)(form, "cbActiveRoots").SelectedValue = -1
        Assert.Contains(9501, Ids(grid))
        form.Close()
    End Sub

    <Fact>
    Public Sub GroupByParent_SelectsTheGroup_AndUngroupTheDepartment()
        Dim form As Form = Open()
        Dim grid As C1TrueDBGrid = Find(Of C1TrueDBGrid)(form, "tdbgActive")
        SelectRow(grid, 9502)
        Click(form, "tsActive", "tsbtnGroupActive")
        ' Grouping by parent moves the selection from the data row to its collapsed group row.
        Dim selected As BaseGrid.ViewRow = grid.Splits(0).Rows(grid.SelectedRows(0))
        Assert.Equal(RowTypeEnum.CollapsedGroupRow, selected.RowType)
        ' StartIndex points at the group's first row in the view, whose OVER_AVD is the parent's
        ' name.
        Assert.Equal("T Root", CType(grid.DataSource, DataView)(CType(selected, GroupRow).StartIndex)("OVER_AVD"))
        Click(form, "tsActive", "tsbtnUnGroupActive")
        Assert.True(grid.Splits(0).Rows.Cast(Of BaseGrid.ViewRow).All(Function(r) r.RowType = RowTypeEnum.DataRow))
        form.Close()
    End Sub

    <Fact>
    Public Sub NewDepartment_SuggestsNextNumbers_Inserts_AndShowsOneEndingLaterAmongTheActive()
        Dim form As Form = Open()
        ' The expected suggestion is read before the dialog opens, as the highest existing id plus
        ' one.
        Dim suggested As Integer = CInt(Exec("SELECT MAX(DEP_ID) + 1 FROM DEPARTMENTS"))
        Dim notShown As Timer = Nothing
        OnModal(Sub(dialog)
                    Assert.Equal(suggested.ToString, Find(Of TextBox)(dialog, "txtAvd_nr").Text)
                    Find(Of TextBox)(dialog, "txtNavn").Text = "T New"
                    Find(Of TextBox)(dialog, "txtKlokkeAvd").Text = ""
                    ' Unchecking the null end and setting an end one month ahead gives a
                    ' department that ends later but is still active.
                    Find(Of CheckBox)(dialog, "chkSlutNull").Checked = False
                    Find(Of DateTimePicker)(dialog, "dtpSlutt").Value = Date.Today.AddMonths(1)
                    notShown = OnModal(Sub(box) box.DialogResult = DialogResult.OK)
                    Find(Of Button)(dialog, "btnOK").PerformClick()
                End Sub)
        Click(form, "tsActive", "tsbtnActiveNew")
        notShown.Stop()
        Assert.Equal(0, Find(Of TabControl)(form, "tcDepartments").SelectedIndex)
        Assert.Equal("T New", Exec("SELECT NAME FROM DEPARTMENTS WHERE DEP_ID = @p0", suggested))
        Assert.Contains(suggested, Ids(Find(Of C1TrueDBGrid)(form, "tdbgActive")))
        form.Close()
    End Sub

    <Fact>
    Public Sub Edit_SavesTheDialogsValues_AndPreviewsTheColour()
        Dim form As Form = Open()
        SelectRow(Find(Of C1TrueDBGrid)(form, "tdbgActive"), 9501)
        Dim preview As Color
        OnModal(Sub(dialog)
                    ' The colour is read inside the dialog, before OK closes it.
                    preview = Find(Of Panel)(dialog, "pnlColor").BackColor
                    Find(Of TextBox)(dialog, "txtNavn").Text = "T Root 2"
                    Find(Of Button)(dialog, "btnOK").PerformClick()
                End Sub)
        Click(form, "tsActive", "tsbtnActiveEdit")
        ' ARGB values are compared because Color equality also compares names, so a named Red
        ' would not equal the same colour read from a number.
        Assert.Equal(Color.Red.ToArgb, preview.ToArgb)
        Assert.Equal("T Root 2", Exec("SELECT NAME FROM DEPARTMENTS WHERE DEP_ID = 9501"))
        form.Close()
    End Sub

    <Fact>
    Public Sub Deactivate_OnlyAfterYes_FromToolbarOrContextMenu_AndRestore()
        Dim form As Form = Open()
        Dim active As C1TrueDBGrid = Find(Of C1TrueDBGrid)(form, "tdbgActive")
        SelectRow(active, 9502)
        ' Answering No must leave END_DATE null.
        OnModal(Sub(box) box.DialogResult = DialogResult.No)
        Click(form, "tsActive", "tsbtnActiveDelete")
        Assert.Equal(DBNull.Value, EndDate(9502))
        OnModal(Sub(box) box.DialogResult = DialogResult.Yes)
        ' The context-menu item is read through a non-public instance property and clicked
        ' directly.
        CType(form.GetType().GetProperty("tsiDelete", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form, Nothing), ToolStripItem).PerformClick()
        ' Yes sets the end date to today, which moves 9502 to the inactive list.
        Assert.Equal(Date.Today, EndDate(9502))
        Dim inactive As C1TrueDBGrid = Find(Of C1TrueDBGrid)(form, "tdbgInactive")
        Assert.Contains(9502, Ids(inactive))
        SelectRow(inactive, 9502)
        ' Grouped by parent, the selection moves to the parent's group row, which restores nothing.
        Click(form, "tsInactive", "tsbtnGroupInactive")
        ' Restoring from the group row must leave the end date unchanged.
        Click(form, "tsInactive", "tsbtnRestoreInactive")
        Assert.Equal(Date.Today, EndDate(9502))
        Click(form, "tsInactive", "tsbtnUnGroupInactive")
        SelectRow(inactive, 9502)
        Click(form, "tsInactive", "tsbtnRestoreInactive")
        ' After ungrouping and selecting the data row, restore clears the end date and 9502
        ' returns to the active list.
        Assert.Equal(DBNull.Value, EndDate(9502))
        Assert.Contains(9502, Ids(active))
        form.Close()
    End Sub

    <Fact>
    Public Sub Refresh_ShowsDepartmentsAddedElsewhere_OnEitherTab()
        Dim form As Form = Open()
        ' The row is added behind the form's back, so only the refresh can show it.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, FIRMA_NR, AVDELING) VALUES (9504, 'T Other', 1, 9504)")
        Click(form, "tsActive", "tsbtnActiveRefresh")
        Assert.Contains(9504, Ids(Find(Of C1TrueDBGrid)(form, "tdbgActive")))
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, END_DATE, FIRMA_NR, AVDELING) VALUES (9505, 'T Ended', '2020-01-01', 1, 9505)")
        ' Switches to the inactive tab first; the assert at the end checks that refresh keeps that
        ' tab.
        Find(Of TabControl)(form, "tcDepartments").SelectedIndex = 1
        Click(form, "tsInactive", "tsbtnRefreshInactive")
        Assert.Contains(9505, Ids(Find(Of C1TrueDBGrid)(form, "tdbgInactive")))
        Assert.Equal(1, Find(Of TabControl)(form, "tcDepartments").SelectedIndex)
        form.Close()
    End Sub

    <Fact>
    Public Sub DepartmentTree_NestsChildrenUnderParents()
        Dim form As Form = Open()
        Dim child As String = Nothing
        OnModal(Sub(tree)
                    ' T Root is expected among the children of the tree's first node, with T Child
                    ' as its first child; closing the tree ends its modal loop.
                    Dim root As TreeNode = Find(Of TreeView)(tree, "tvDepartments").Nodes(0)
                    child = root.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "T Root").Nodes(0).Text
                    tree.Close()
                End Sub)
        CType(form.MainMenuStrip.Items("MenuToolStripMenuItem"), ToolStripMenuItem).DropDownItems("ShowAllDepartmentTreeToolStripMenuItem").PerformClick()
        Assert.Equal("T Child", child)
        form.Close()
    End Sub

    <Fact>
    Public Sub ApplyTdbGridSettings_BuildsColumnsFromSettings()
        Dim settings As New JALLEVIO.Common.Max.BraralixGridSettings
        settings.Fill("AVDELING", New SqlConnection(ConnStr))
        Dim grid As New C1TrueDBGrid
        JALLEVIO.C1Extensions.C1Extensions.ApplyTdbGridSettings(grid, settings)
        ' FindIndex gives -1 when no column has that DataField, and indexing with it then throws.
        Dim name As Integer = grid.Columns.Cast(Of C1DataColumn).ToList.FindIndex(Function(c) c.DataField = "TEKST")
        Assert.Equal("Name", grid.Columns(name).Caption)
        ' The width, hidden group-3 column, checkbox presentation, centring and bold heading all
        ' come from the AVDELING settings just filled.
        Assert.Equal(150, grid.Splits(0).DisplayColumns(name).Width)
        Assert.False(grid.Splits(0).DisplayColumns(grid.Columns.Cast(Of C1DataColumn).ToList.FindIndex(Function(c) c.DataField = "AVD_GRUPPE3")).Visible)
        Dim active As Integer = grid.Columns.Cast(Of C1DataColumn).ToList.FindIndex(Function(c) c.DataField = "AKTIV")
        Assert.Equal(PresentationEnum.CheckBox, grid.Columns(active).ValueItems.Presentation)
        Assert.Equal(AlignHorzEnum.Center, grid.Splits(0).DisplayColumns(active).Style.HorizontalAlignment)
        Assert.True(grid.Splits(0).DisplayColumns(name).HeadingStyle.Font.Bold)
    End Sub
End Class
