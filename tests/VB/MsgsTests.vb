Imports Xunit
Imports JALLEVIO.CYLEBEX.Msgs

''' <summary>
''' Terminal messages (015 and its form JALLEVIO.CYLEBEX.MCA.frmMain) against the database stand-in.
''' Departments 9101-9103, clocks 91-92 (clock 91 open to department 9101), employees 9201 (9101)
''' and 9202 (9103).
''' </summary>
Public Class MsgsTests
    Private Shared ReadOnly Db As New TestDb("jallevio", False)
    Private Shared ReadOnly ConnStr As String = Db.ConnStr

    Public Sub New()
        ' Dependent rows go first: messages, access, clocks and employees, then the departments
        ' they point to.
        Exec("DELETE FROM Msgs")
        Exec("DELETE FROM TILGANG WHERE DEP_ID BETWEEN 9101 AND 9103")
        Exec("DELETE FROM KLOKKER WHERE KLOKKE_ID IN (91, 92)")
        Exec("DELETE FROM EMPLOYEES WHERE EMPLOYEE_ID IN (9201, 9202)")
        Exec("DELETE FROM DEPARTMENTS WHERE DEP_ID BETWEEN 9101 AND 9103")
        For Each d As Integer In {9101, 9102, 9103}
            ' @p1 is bound twice, so NAME and FULL_NAME both become "Dep 9101" and so on.
            Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, FULL_NAME) VALUES (@p0, @p1, @p1)", d, "Dep " & d)
        Next
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME) VALUES (@p0, @p1, @p2, @p3)", 9201, 9101, "Hansen", "Ole")
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME) VALUES (@p0, @p1, @p2, @p3)", 9202, 9103, "Berg", "Kari")
        Exec("INSERT INTO KLOKKER (KLOKKE_ID, KLOKKE_NAVN) VALUES (@p0, @p1)", 91, "Front door")
        Exec("INSERT INTO KLOKKER (KLOKKE_ID, KLOKKE_NAVN) VALUES (@p0, @p1)", 92, "Store")
        ' Only clock 91 is open to a department, 9101.
        Exec("INSERT INTO TILGANG (DEP_ID, KLOKKE_ID) VALUES (@p0, @p1)", 9101, 91)
    End Sub

    Private Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Db.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Every message gets the same fixed period. The new id is taken as MAX(RecordID), so ids must
    ''' grow and no other insert may run in between.
    ''' </summary>
    Private Shared Function AddMsg(ByVal text As String, ByVal type As Integer, ByVal receiver As Integer) As Integer
        Exec("INSERT INTO Msgs (MsgText, StartDate, EndDate, Type, Receiver) VALUES (@p0, @p1, @p2, @p3, @p4)",
             text, #1/1/2030#, #1/31/2030#, type, receiver)
        Return CInt(Exec("SELECT MAX(RecordID) FROM Msgs"))
    End Function

    Private Shared Function Open(ByVal deps As String) As JALLEVIO.CYLEBEX.MCA.frmMain
        ' As CMS.MCA_Create and MCA_Show start it, but shown without a modal loop.
        Dim form As New JALLEVIO.CYLEBEX.MCA.frmMain("", "")
        ' The departments are passed as one comma-separated list.
        form.Start_BRARALIX(ConnStr, deps)
        form.Show()
        Return form
    End Function

    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return DirectCast(parent.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function Page(ByVal form As Form, ByVal group As MessageType) As Control
        ' The tab is found by the enum member's name and selected, so its controls are the ones in
        ' use.
        Dim tab As TabPage = Find(Of TabPage)(form, group.ToString)
        DirectCast(tab.Parent, TabControl).SelectedTab = tab
        Return tab
    End Function

    Private Shared Function Texts(ByVal page As Control) As String()
        Return Find(Of DataGridView)(page, "grdMessages").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("MsgText").Value)).ToArray()
    End Function

    <Fact>
    Public Sub OpensTheMessagesOfTheGivenDepartments()
        ' Type divided by 100 is the group: 102 is a Welcome message for a clock, 202 Personal for
        ' an employee, 302 Department for a department.
        AddMsg("clock 91", 102, 91) : AddMsg("clock 92", 102, 92)
        AddMsg("dep 9101", 302, 9101) : AddMsg("dep 9103", 302, 9103)
        AddMsg("emp 9201", 202, 9201) : AddMsg("emp 9202", 202, 9202)
        ' With 9101 and 9102: clock 91 is shown through its access to 9101, clock 92 has none,
        ' department 9103 is not listed, and employee 9202 belongs to 9103.
        Using form = Open("9101,9102")
            Assert.Equal({"clock 91"}, Texts(Page(form, MessageType.Welcome)))
            Assert.Equal({"dep 9101"}, Texts(Page(form, MessageType.Department)))
            Assert.Equal({"emp 9201"}, Texts(Page(form, MessageType.Personal)))
            ' The receiver list has one entry for each of the two departments given.
            Assert.Equal(2, Find(Of ComboBox)(Page(form, MessageType.Department), "cboReceiver").Items.Count)
        End Using
    End Sub

    <Theory>
    <InlineData(MessageType.Welcome, 91)>
    <InlineData(MessageType.Department, 9101)>
    <InlineData(MessageType.Personal, 9201)>
    Public Sub AddsEditsAndDeletesAMessage(ByVal group As MessageType, ByVal receiver As Integer)
        Using form = Open("9101")
            Dim p As Control = Page(form, group)
            Find(Of Button)(p, "btnNew").PerformClick()
            Find(Of ComboBox)(p, "cboReceiver").SelectedValue = receiver
            Find(Of TextBox)(p, "txtMsgText").Text = "Hello"
            Find(Of DateTimePicker)(p, "dtpStart").Value = #1/1/2030 8:00:00 AM#
            Find(Of DateTimePicker)(p, "dtpEnd").Value = #1/5/2030 4:00:00 PM#
            Find(Of CheckBox)(p, "chkUseTime").Checked = True
            Find(Of Button)(p, "btnSave").PerformClick()
            Assert.Equal({"Hello"}, Texts(p))
            ' With time in use the stored type is group × 100 + 1; for Personal that is 2 × 100 +
            ' 1 = 201.
            Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM Msgs WHERE MsgText = 'Hello' AND Type = @p0 AND Receiver = @p1 AND StartDate = @p2",
                                      group * 100 + 1, receiver, #1/1/2030 8:00:00 AM#)))

            Dim grid As DataGridView = Find(Of DataGridView)(p, "grdMessages")
            ' Making a cell of row 0 current loads that message back into the editor.
            grid.CurrentCell = grid.Rows(0).Cells(1)
            Find(Of TextBox)(p, "txtMsgText").Text = "Changed"
            Find(Of CheckBox)(p, "chkUseTime").Checked = False
            Find(Of Button)(p, "btnSave").PerformClick()
            Assert.Equal({"Changed"}, Texts(p))
            ' Without time the type becomes group × 100 + 2.
            Assert.Equal(group * 100 + 2, CInt(Exec("SELECT Type FROM Msgs WHERE MsgText = 'Changed'")))

            grid.CurrentCell = grid.Rows(0).Cells(1)
            Find(Of Button)(p, "btnDelete").PerformClick()
            Assert.Empty(Texts(p))
            ' The constructor emptied Msgs, so after the delete nothing is left.
            Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM Msgs")))
        End Using
    End Sub

    <Fact>
    Public Sub SavesTheDefaultTextOfAGroup()
        Using form = Open("9101")
            Dim p As Control = Page(form, MessageType.Personal)
            Find(Of TextBox)(p, "txtDefault").Text = "Welcome back"
            ' The second save replaces the group's default instead of adding one: a single row of
            ' type 200, Personal × 100 + 0.
            Find(Of Button)(p, "btnSaveDefault").PerformClick()
            Find(Of TextBox)(p, "txtDefault").Text = "Good morning"
            Find(Of Button)(p, "btnSaveDefault").PerformClick()
            Assert.Equal("Good morning", CStr(Exec("SELECT MsgText FROM Msgs WHERE Type = 200")))
            Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM Msgs")))
        End Using
    End Sub

    ''' <summary>A message as the form builds it: a row of the message list, RecordID -1 when new.</summary>
    Private Shared Function Msg(ByVal db As clsDBcontrol, ByVal id As Integer, ByVal text As String, ByVal type As Integer,
                                ByVal receiver As Integer, ByVal start As Date, ByVal [end] As Date) As clsMsg
        ' The form's own table for the group is used, so Rows.Find needs RecordID as its key; id
        ' -1 adds a new row, and an existing id is edited in place.
        Dim table As DataTable = db.GetTable(CType(type \ 100, MessageType), TableType.Message)
        Dim row As DataRow = table.Rows.Find(id)
        If row Is Nothing Then
            row = table.NewRow() : row("RecordID") = id : table.Rows.Add(row)
        End If
        row("MsgText") = text : row("StartDate") = start : row("EndDate") = [end] : row("Type") = type : row("Receiver") = receiver
        Return New clsMsg(id, table, False)
    End Function

    <Fact>
    Public Sub SaveChecksTextReceiverPeriodAndRecord()
        Dim db As New clsDBcontrol(ConnStr, "9101,9103", False)
        Dim id As Integer = AddMsg("Timed", 301, 9101)
        ' This update touches every row, here only the one just added, making it a timed message
        ' from 8:00 to 10:00.
        Exec("UPDATE Msgs SET StartDate = @p0, EndDate = @p1", #1/1/2030 8:00:00 AM#, #1/31/2030 10:00:00 AM#)

        ' Empty text gives 1, and a receiver outside the given departments, 9999, gives 3.
        Assert.Equal(1, db.TryToSaveMessage(Msg(db, -1, "", 302, 9101, #2/1/2030#, #2/2/2030#)))
        Assert.Equal(3, db.TryToSaveMessage(Msg(db, -1, "x", 302, 9999, #2/1/2030#, #2/2/2030#)))
        ' Dates overlap: an untimed message clashes, a timed one only where the hours meet.
        Assert.Equal(4, db.TryToSaveMessage(Msg(db, -1, "x", 302, 9101, #1/20/2030#, #2/2/2030#)))
        ' A timed message from 9:00 to 11:00 meets the stored 8:00 to 10:00 and gives 4; one from
        ' 11:00 to 12:00 does not, and gives 0.
        Assert.Equal(4, db.TryToSaveMessage(Msg(db, -1, "x", 301, 9101, #1/20/2030 9:00:00 AM#, #2/2/2030 11:00:00 AM#)))
        Assert.Equal(0, db.TryToSaveMessage(Msg(db, -1, "x", 301, 9101, #1/20/2030 11:00:00 AM#, #2/2/2030 12:00:00 PM#)))
        ' Other receivers and the message itself are no clash.
        Assert.Equal(0, db.TryToSaveMessage(Msg(db, -1, "x", 302, 9103, #1/20/2030#, #2/2/2030#)))
        ' Same id and same period as the stored row: a message is not checked against itself.
        Dim own As clsMsg = Msg(db, id, "Timed 2", 301, 9101, #1/1/2030 8:00:00 AM#, #1/31/2030 10:00:00 AM#)
        Assert.Equal(0, db.TryToSaveMessage(own))

        Exec("DELETE FROM Msgs WHERE RecordID = @p0", id)
        ' Once its row is gone from the database, saving the same message gives 5.
        Assert.Equal(5, db.TryToSaveMessage(own))
    End Sub

    <Fact>
    Public Sub CreatesTheMissingObjects()
        ' Removing the message table and the update procedure makes exactly two of the eleven
        ' flags false, in places 0 and 9.
        Exec("DROP TABLE Msgs")
        Exec("DROP PROCEDURE mca_Update")
        Dim db As New clsDBcontrol(ConnStr, "9101", False)
        Dim states As Boolean() = db.CheckObjects()
        Assert.Equal({False, True, True, True, True, True, True, True, True, False, True}, states)
        Dim created As New List(Of String)
        ' ObjectCreated reports each object by name as it is made, message table before procedure.
        AddHandler db.ObjectCreated, Sub(name) created.Add(name)
        Assert.Equal(0, db.CreateDBObjects(states))
        Assert.Equal({"MessageTable", "Update"}, created)
        ' ObjectsState is true only when every check passes.
        Assert.True(clsDBcontrol.ObjectsState(db.CheckObjects()))

        Dim id As Integer = AddMsg("a", 302, 9101)
        Assert.Equal(0, db.TryToSaveMessage(Msg(db, id, "b", 302, 9101, #1/1/2030#, #1/2/2030#)))
        Assert.Equal("b", CStr(Exec("SELECT MsgText FROM Msgs")))
        ' Asking to create the message table again while it exists returns 1.
        Assert.Equal(1, db.CreateDBObjects(New Boolean() {False, True, True, True, True, True, True, True, True, True, True}))
    End Sub
End Class
