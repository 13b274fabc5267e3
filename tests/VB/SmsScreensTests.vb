Imports System.Reflection
Imports System.Resources
Imports Xunit
Imports EVTEDOR.SMScom.Common
Imports EVTEDOR.SMScom.BRARALIX.DBActions
Imports EVTEDOR.SMScom.RALNONO
Imports JALLEVIO.ActivationForms
Imports JALLEVIO.MiscForms

''' <summary>
''' Starts the SMS sender stand-in (stubs/SMSsender) on a free port of 127.0.0.1 for the screen tests
''' and loads their own database from db/.
''' </summary>
Public Class SmsSenderFixture
    Implements IDisposable
    ''' <summary>
    ''' This database belongs to these screen tests alone and is shared by every test in
    ''' SmsScreensTests, so rows one test writes remain for the next.
    ''' </summary>
    Private Shared ReadOnly Db As New TestDb("jallevio_smsscreens")
    Public Shared ReadOnly ConnStr As String = Db.ConnStr
    ''' <summary>
    ''' Set once in the constructor; the tests hand it to clsDataControl as the sender address.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' The sender process writes one tab-separated line per message to this file, and the tests
    ''' read it to see what was sent.
    ''' </summary>
    Public ReadOnly SentFile As String = IO.Path.GetTempFileName()
    Private ReadOnly Sender As Process

    Public Sub New()
        ' Employees 2001 and 2002 are in department 11, and 2003 is in department 21.
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME) VALUES (2001, 11, 'Berg', 'Ola', 'Ola Berg'), (2002, 11, 'Dahl', 'Eva', 'Eva Dahl'), (2003, 21, 'Lie', 'Per', 'Per Lie')")
        ' Only employees present at this point get a phone contact ("+47" followed by the id), so
        ' an employee added later has none.
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, TYPE_ID, VALUE) SELECT EMPLOYEE_ID, 1, CONCAT('+47', EMPLOYEE_ID) FROM EMPLOYEES WHERE EMPLOYEE_ID > 2000")
        ' Manager 7 is the one every clsDataControl in the tests acts as, and its id and phone
        ' appear in each sent line.
        Exec("INSERT INTO SMS_MANAGERS (MANAGER_ID, FIRST_NAME, SECOND_NAME, PHONE_NUM, USER_NAME) VALUES (7, 'Anne', 'Moe', '+4790000007', 'anne')")
        ' Employee 2001 works 8 to 16 on 5 January 2015 and 2002 works 12 to 20 on 6 January;
        ' these rows drive the schedule texts.
        Exec("INSERT INTO WORK_SCHEDULES (EMPLOYEE_ID, WORK_DAY, START_TIME, END_TIME, BREAKS, SCH_DEP_ID) VALUES (2001, '2015-01-05', 8, 16, 0.5, 11), (2002, '2015-01-06', 12, 20, 0, 11)")
        ' Binding port 0 and then stopping finds a free port for the sender process to use.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Url = String.Format("tcp://127.0.0.1:{0}/SMSsender.rem", CType(l.LocalEndpoint, Net.IPEndPoint).Port)
        l.Stop()
        ' The sender runs under mono from TestDb.Bin and is given the URL and the log file.
        ' UseShellExecute False starts the executable directly.
        Sender = Process.Start(New ProcessStartInfo("mono", String.Format("SMSsenderStandIn.exe {0} {1}", Url, SentFile)) With {.WorkingDirectory = TestDb.Bin, .UseShellExecute = False})
        ' There is no readiness signal, so the constructor waits 1.5 seconds for the process
        ' before any test runs.
        Threading.Thread.Sleep(1500)
    End Sub

    Public Shared Function Exec(ByVal sql As String) As Object
        Return Db.Exec(sql)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the class fixture after the last test of the class, which ends the sender
        ' process.
        Sender.Kill()
    End Sub
End Class

''' <summary>
''' The SMS screens of 027 and the activation dialog of 001, opened as SMS.ShowForm opens them: with a
''' clsDataControl on the database (behind the licence check), driven through their own controls.
''' </summary>
Public Class SmsScreensTests
    Implements IClassFixture(Of SmsSenderFixture)
    Private ReadOnly Fx As SmsSenderFixture
    ''' <summary>
    ''' Expected captions come from the same resources the forms use, so the asserts follow the
    ''' current UI language.
    ''' </summary>
    Private Shared ReadOnly Msgs As New ResourceManager("EVTEDOR.SMScom.RALNONO.Messages", GetType(frmContainer).Assembly)

    ''' <summary>
    ''' xUnit passes the single shared fixture to every test instance.
    ''' </summary>
    Public Sub New(ByVal fixture As SmsSenderFixture)
        Fx = fixture
    End Sub

    ''' <summary>
    ''' Every test acts as manager 7 from the fixture data; only the sender URL varies between
    ''' tests.
    ''' </summary>
    Private Function Manager(ByVal url As String) As clsDataControl
        Dim dc As New clsDataControl(SmsSenderFixture.ConnStr)
        dc.ManagerID = 7
        dc.SelectedLanguage = Threading.Thread.CurrentThread.CurrentUICulture.Name
        dc.StoreRemObjURL(url)
        Return dc
    End Function

    ''' <summary>A control or tool strip item of a form, by its field name.</summary>
    Private Shared Function Ctl(Of T)(ByVal f As Object, ByVal name As String) As T
        ' Looks up an instance property of that name, public or not. If there is no such property,
        ' GetProperty gives Nothing and the GetValue call throws.
        Return CType(f.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(f, Nothing), T)
    End Function

    ''' <summary>Runs act once on the first form of type T shown after this call, while the code under test waits in its dialogs.</summary>
    Private Shared Sub WhenShown(Of T As Form)(ByVal act As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread only while a message loop runs, so it still
        ' fires while the code under test waits in a modal dialog.
        Dim tm As New Timer With {.Interval = 100}
        ' Forms already open are excluded, so only a form that appears after arming is taken. Arm
        ' it before the action that shows the form.
        Dim before As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        AddHandler tm.Tick, Sub()
                                Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible AndAlso Not before.Contains(x))
                                If f IsNot Nothing Then
                                    ' The timer stops before act runs, because act may open
                                    ' another modal dialog during which further ticks would run
                                    ' act a second time.
                                    tm.Stop()
                                    act(f)
                                End If
                            End Sub
        tm.Start()
    End Sub

    Private Function SentLines() As String()
        ' The file is shared by all tests, so each test counts its lines first and skips them
        ' afterwards.
        Return IO.File.ReadAllLines(Fx.SentFile)
    End Function

    Private Function GroupWith(ByVal dc As clsDataControl, ByVal name As String, ByVal ParamArray ids() As Integer) As Integer
        dc.CreateGroup(name)
        ' The new group's id is found by its name in the refreshed Groups table, taking the first
        ' row with that name.
        Dim grp As Integer = CInt(dc.RefreshTable(TableTypes.Groups).Select("GROUP_NAME = '" & name & "'")(0)("GROUP_ID"))
        dc.AddEmployeesToGroup(grp, ids)
        Return grp
    End Function

    ''' <summary>Picks the whole group in the tree, ticks its employees and adds them to the receivers.</summary>
    Private Shared Sub PickGroup(ByVal f As frmEmployeesPool, ByVal dc As clsDataControl, ByVal name As String)
        ' First throws if no node under the first root has this text, so the group must be in the
        ' database before the form opens.
        Dim tree As TreeView = Ctl(Of TreeView)(f, "tvGroups")
        tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = name)
        ' Every row then in the default view of dc.EmployeesBySchedule is ticked before
        ' btnAddToList is clicked.
        For Each row As DataRowView In dc.EmployeesBySchedule.DefaultView
            row("Checked") = True
        Next
        Ctl(Of ToolStripButton)(f, "btnAddToList").PerformClick()
    End Sub

    ''' <summary>
    ''' Returns the caption of the first message form shown after btnSend is clicked, or Nothing if
    ''' none appeared.
    ''' </summary>
    Private Function Send(ByVal mode As SMSFormMode, ByVal dc As clsDataControl, ByVal group As String, ByVal prepare As Action(Of frmEmployeesPool)) As String
        Dim result As String = Nothing
        Using f As New frmEmployeesPool(dc)
            f.SwitchView(mode)
            ' All driving happens in Shown, because ShowDialog blocks this thread until the form
            ' closes. prepare runs after the group is picked and before the send.
            AddHandler f.Shown, Sub()
                                    PickGroup(f, dc, group)
                                    prepare(f)
                                    ' Armed before the click, because the send shows its outcome
                                    ' as a modal frmMessage. Closing that message lets the click
                                    ' return, so f.Close can end ShowDialog.
                                    WhenShown(Of frmMessage)(Sub(m)
                                                                 result = m.Text
                                                                 m.Close()
                                                             End Sub)
                                    Ctl(Of Button)(f, "btnSend").PerformClick()
                                    f.Close()
                                End Sub
            f.ShowDialog()
        End Using
        Return result
    End Function

    <Fact>
    Public Sub SendsAnInfoSMSToTheEmployeesPickedByGroup()
        Dim dc As clsDataControl = Manager(Fx.Url)
        ' Employee 2003 is in a different department from 2001, so the group spans departments.
        GroupWith(dc, "Info team", 2001, 2003)
        Dim before As Integer = SentLines().Length
        ' frmInfoSMS is armed in prepare, before btnSend opens it to ask for the message text.
        Dim result As String = Send(SMSFormMode.INFO, dc, "Info team", Sub(f) WhenShown(Of frmInfoSMS)(Sub(d)
                                                                                                         Ctl(Of TextBox)(d, "txtText").Text = "Meeting at 10"
                                                                                                         Ctl(Of Button)(d, "btnOK").PerformClick()
                                                                                                     End Sub))
        Assert.Equal(Msgs.GetString("msg_SuccessCaption"), result)
        ' Only the lines this send added are split into their tab-separated columns.
        Dim sent = SentLines().Skip(before).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        Assert.Equal({"2001", "2003"}, sent.Select(Function(c) c(3)).OrderBy(Function(s) s).ToArray())
        ' Columns 1 and 2 hold the manager id and phone, column 3 the employee and column 8 the
        ' text; columns 6 and 7 are both "1" for this message.
        Assert.All(sent, Sub(c) Assert.Equal({"7", "+4790000007", "1", "1", "Meeting at 10"}, {c(1), c(2), c(6), c(7), c(8)}))
        ' One SMSlog row is written per receiver.
        Assert.Equal(2, CInt(SmsSenderFixture.Exec("SELECT COUNT(*) FROM SMSlog WHERE SMS_TEXT = 'Meeting at 10'")))
    End Sub

    <Fact>
    Public Sub SendsEachEmployeeTheScheduleOfThePeriod()
        Dim dc As clsDataControl = Manager(Fx.Url)
        GroupWith(dc, "Shift team", 2001, 2002)
        Dim before As Integer = SentLines().Length
        Dim result As String = Send(SMSFormMode.SCHEDULE, dc, "Shift team", Sub(f)
                                                                                 ' The period covers both scheduled days.
                                                                                 Ctl(Of DateTimePicker)(f, "dtPckFrom").Value = New Date(2015, 1, 5)
                                                                                 Ctl(Of DateTimePicker)(f, "dtPckTo").Value = New Date(2015, 1, 6)
                                                                             End Sub)
        Assert.Equal(Msgs.GetString("msg_SuccessCaption"), result)
        ' The dictionary is keyed by employee id, so two lines for the same employee would throw
        ' here.
        Dim texts = SentLines().Skip(before).Select(Function(l) l.Split(ControlChars.Tab)).ToDictionary(Function(c) c(3), Function(c) c(8))
        ' A schedule row from 8 to 16 is printed as "dd.MM.yy-0800:1600", and a day with no row
        ' for that employee is printed as "free".
        Assert.Contains("05.01.15-0800:1600", texts("2001"))
        Assert.Contains("06.01.15-free", texts("2001"))
        Assert.Contains("06.01.15-1200:2000", texts("2002"))

        ' An employee with no phone fails in the first message; the batch is not reported as sent.
        SmsSenderFixture.Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME) VALUES (2000, 11, 'Aas', 'Kari', 'Kari Aas')")
        ' Employee 2000 was added after the fixture wrote the contacts, so it has no phone.
        GroupWith(dc, "Gap team", 2000, 2001)
        result = Send(SMSFormMode.SCHEDULE, dc, "Gap team", Sub(f)
                                                              Ctl(Of DateTimePicker)(f, "dtPckFrom").Value = New Date(2015, 1, 5)
                                                              Ctl(Of DateTimePicker)(f, "dtPckTo").Value = New Date(2015, 1, 6)
                                                          End Sub)
        Assert.Equal(Msgs.GetString("msg_ErrorCaption"), result)
    End Sub

    <Fact>
    Public Sub OpenedOnTheDatabaseShowsTheGroupsOfTheManagerSetAfterwards()
        ' The group is created through another clsDataControl, so the tree can only show it by
        ' reading the database.
        GroupWith(Manager(Fx.Url), "Own team", 2001)
        ' This constructor takes the connection string itself. Setting SetManagerID afterwards is
        ' enough to fill the group tree, without the form being shown.
        Using f As New frmEmployeesPool(SmsSenderFixture.ConnStr)
            f.SetManagerID = 7
            Assert.Contains("Own team", Ctl(Of TreeView)(f, "tvGroups").Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        End Using
    End Sub

    ''' <summary>The picker opens on an unreachable sender; the address changed in Settings is checked and used.</summary>
    <Fact>
    Public Sub SendsToTheSenderAddressChangedInSettings()
        ' Nothing listens on port 1, so the check of the sender address fails.
        Dim dc As clsDataControl = Manager("tcp://127.0.0.1:1/SMSsender.rem")
        GroupWith(dc, "Address team", 2001)
        Dim before As Integer = SentLines().Length, warned As String = Nothing
        ' Armed before the form opens, this takes the first frmMessage, which is the warning about
        ' the unreachable sender. The later success message goes to the handler armed inside Send.
        WhenShown(Of frmMessage)(Sub(m)
                                     warned = m.Text
                                     m.Close()
                                 End Sub)
        Dim result As String = Send(SMSFormMode.INFO, dc, "Address team", Sub(f)
                                                                              WhenShown(Of frmSMSsendingSettings)(Sub(s)
                                                                                                                      Ctl(Of TextBox)(s, "txtRemotingURL").Text = Fx.Url
                                                                                                                      Ctl(Of Button)(s, "btnSave").PerformClick()
                                                                                                                  End Sub)
                                                                              ' HandleSettingsClick opens frmSMSsendingSettings
                                                                              ' modally, and the armed handler enters the fixture
                                                                              ' URL and saves before the call returns.
                                                                              f.HandleSettingsClick()
                                                                              ' Armed only after the settings dialog has closed,
                                                                              ' so it takes the text dialog of the send.
                                                                              WhenShown(Of frmInfoSMS)(Sub(d)
                                                                                                           Ctl(Of TextBox)(d, "txtText").Text = "New address"
                                                                                                           Ctl(Of Button)(d, "btnOK").PerformClick()
                                                                                                       End Sub)
                                                                          End Sub)
        Assert.Equal(Msgs.GetString("msg_RemoteCheckFailCaption"), warned)
        Assert.Equal(Msgs.GetString("msg_SuccessCaption"), result)
        ' Exactly one line was added, for employee 2001 with the new text, so the message went
        ' through the changed address; Single throws otherwise.
        Assert.Equal({"2001", "New address"}, SentLines().Skip(before).Select(Function(l) l.Split(ControlChars.Tab)).Select(Function(c) c(3) & "|" & c(8)).Single().Split("|"c))
    End Sub

    <Fact>
    Public Sub RefusesAPeriodThatEndsBeforeItStarts()
        Dim dc As clsDataControl = Manager(Fx.Url)
        GroupWith(dc, "Period team", 2001)
        Dim before As Integer = SentLines().Length
        Dim result As String = Send(SMSFormMode.SCHEDULE, dc, "Period team", Sub(f)
                                                                                  ' From is set after To.
                                                                                  Ctl(Of DateTimePicker)(f, "dtPckFrom").Value = New Date(2015, 1, 6)
                                                                                  Ctl(Of DateTimePicker)(f, "dtPckTo").Value = New Date(2015, 1, 5)
                                                                              End Sub)
        Assert.Equal(Msgs.GetString("msg_WrongDateCaption"), result)
        ' No line was added, so nothing was sent for the refused period.
        Assert.Equal(before, SentLines().Length)
    End Sub

    <Fact>
    Public Sub ManagesGroupsAndTheirMembers()
        Dim dc As clsDataControl = Manager(Fx.Url)
        Dim refused As String = Nothing
        Using f As New frmManageVG(dc)
            ' Arms frmAddName, then clicks the button that opens it. Inside the dialog the first
            ' TextBox gets the name and answered runs before AcceptButton is clicked, so answered
            ' can arm a handler for whatever the accept shows.
            Dim Named = Sub(name As String, button As String, answered As Action)
                            WhenShown(Of frmAddName)(Sub(d)
                                                         d.Controls.OfType(Of TextBox)().First().Text = name
                                                         answered()
                                                         d.AcceptButton.PerformClick()
                                                     End Sub)
                            Ctl(Of ToolStripButton)(f, button).PerformClick()
                        End Sub
            AddHandler f.Shown, Sub()
                                    Named("Evening", "tsbtnNewGroup", Sub() Return)
                                    ' WhenShown(Of Form) matches any new form, so it is armed
                                    ' inside answered, when frmAddName is already open and
                                    ' therefore excluded. Armed any earlier, it would take
                                    ' frmAddName itself.
                                    Named("Evening", "tsbtnNewGroup", Sub() WhenShown(Of Form)(Sub(m)
                                                                                                   refused = m.Text
                                                                                                   m.Close()
                                                                                               End Sub))
                                    ' The rename acts on the group just created, as the asserts
                                    ' below show: "Evening" is gone and "Late" holds the members.
                                    Named("Late", "btnRenameGrp", Sub() Return)
                                    Dim tree As TreeView = Ctl(Of TreeView)(f, "tvDepartments")
                                    ' Assembly is found under the Production node of the
                                    ' department tree.
                                    tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Production").Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Assembly")
                                    For Each row As DataRowView In dc.EmployeesByDeps.DefaultView
                                        row("Checked") = True
                                    Next
                                    ' All ticked department employees are added to the current
                                    ' group.
                                    Ctl(Of ToolStripButton)(f, "btnAddToGrp").PerformClick()
                                    f.Close()
                                End Sub
            f.ShowDialog()
        End Using
        Assert.Equal(Msgs.GetString("msg_NameExists_Caption"), refused)
        ' One row for the two names means the duplicate was refused and the rename replaced the
        ' first name.
        Assert.Equal(1, CInt(SmsSenderFixture.Exec("SELECT COUNT(*) FROM SMS_POOL_GROUPS WHERE GROUP_NAME IN ('Evening', 'Late')")))
        ' A fresh clsDataControl reads the groups again from the database.
        dc = Manager(Fx.Url)
        Assert.False(dc.GroupExists("Evening"))
        Dim grp As Integer = CInt(dc.RefreshTable(TableTypes.Groups).Select("GROUP_NAME = 'Late'")(0)("GROUP_ID"))
        ' The members of "Late" must equal every employee of department 11, sorted and joined with
        ' commas in the same way GROUP_CONCAT returns them.
        Assert.Equal(CStr(SmsSenderFixture.Exec("SELECT GROUP_CONCAT(EMPLOYEE_ID ORDER BY EMPLOYEE_ID) FROM EMPLOYEES WHERE DEP_ID = 11")),
                     String.Join(",", dc.RefreshTable(TableTypes.EmployeesByGroups, grp).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("EMPLOYEE_ID"))).OrderBy(Function(i) i)))
    End Sub

    <Fact>
    Public Sub DeletesAGroupOnlyWhenConfirmed()
        Dim dc As clsDataControl = Manager(Fx.Url)
        GroupWith(dc, "Doomed", 2001)
        Using f As New frmManageVG(dc)
            AddHandler f.Shown, Sub()
                                    ' Typing the name into cbGroups selects the group that the
                                    ' delete acts on.
                                    Ctl(Of ComboBox)(f, "cbGroups").Text = "Doomed"
                                    For Each answer As DialogResult In {DialogResult.No, DialogResult.Yes}
                                        Dim a As DialogResult = answer
                                        ' Setting DialogResult on a modal form closes it with that
                                        ' answer, so the confirmation is answered No first and Yes
                                        ' second.
                                        WhenShown(Of Form)(Sub(m) m.DialogResult = a)
                                        Ctl(Of ToolStripButton)(f, "tsbtnDeleteGroup").PerformClick()
                                        ' After No the group must still exist; after Yes it must
                                        ' be gone.
                                        Assert.Equal(a = DialogResult.No, dc.GroupExists("Doomed"))
                                    Next
                                    f.Close()
                                End Sub
            f.ShowDialog()
        End Using
        Assert.False(dc.GroupExists("Doomed"))
    End Sub

    <Fact>
    Public Sub ContainerSwitchesLanguageStoresTheSenderUrlAndShowsAbout()
        Dim dc As clsDataControl = Manager(Fx.Url)
        Dim cfg As String = IO.Path.GetTempFileName()
        ' The container reads and writes the user settings through these two values; "nb-NO" is
        ' stored as the language before the switch.
        SMS.SettingsValues.userConfigFile = cfg
        SMS.SettingsValues.userSettings = New Object() {"nb-NO"}
        Dim about As String = Nothing, groupsShown As Boolean
        Using f As New frmContainer(dc)
            AddHandler f.Shown, Sub()
                                    ' Whatever form the language switch opens is closed.
                                    WhenShown(Of Form)(Sub(m) m.Close())
                                    Ctl(Of ToolStripMenuItem)(f, "mniLangDefault").PerformClick()
                                    WhenShown(Of frmSMSsendingSettings)(Sub(s)
                                                                            ' Appending "?2" makes the URL differ from the
                                                                            ' stored one, so saving counts as a change.
                                                                            Ctl(Of TextBox)(s, "txtRemotingURL").Text = Fx.Url & "?2"
                                                                            Ctl(Of Button)(s, "btnSave").PerformClick()
                                                                        End Sub)
                                    WhenShown(Of frmMessage)(Sub(m) m.Close()) ' the changed address is checked and warned of
                                    Ctl(Of ToolStripMenuItem)(f, "SettingsToolStripMenuItem").PerformClick()
                                    WhenShown(Of frmAbout)(Sub(a)
                                                               about = Ctl(Of Label)(a, "LabelVersion").Text
                                                               a.Close()
                                                           End Sub)
                                    Ctl(Of ToolStripMenuItem)(f, "AboutToolStripMenuItem").PerformClick()
                                    ' Edit groups opens frmManageVG as an MDI child of the
                                    ' container.
                                    Ctl(Of ToolStripButton)(f, "tsbtnEditGroups").PerformClick()
                                    groupsShown = TypeOf f.ActiveMdiChild Is frmManageVG
                                    f.Close()
                                End Sub
            f.ShowDialog()
        End Using
        Dim stored As Object() = Settings.LoadConfigs(cfg, SMS.SettingsValues.userSettingsCaptions)
        ' Choosing the default language stores an empty string in place of "nb-NO".
        Assert.Equal("", stored(0))
        ' The saved address is kept in the same clsDataControl.
        Assert.Equal(Fx.Url & "?2", dc.GetRemObjURL())
        Assert.Equal("Version " & Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString(), about)
        Assert.True(groupsShown)
    End Sub

    ''' <summary>The key typed into frmCheck goes to the sender's licence check; the stand-in refuses it.</summary>
    <Fact>
    Public Sub ActivationEndsRefusedAndStoresNoLicence()
        Dim dc As clsDataControl = Manager(Fx.Url)
        Assert.Null(dc.SMSLicense)
        Dim emptyKeyEnabled As Boolean = True, failText As String = Nothing
        Using f As New frmCheck(dc)
            AddHandler f.Shown, Sub()
                                    Dim nextBtn As Button = Ctl(Of Button)(f, "btnNext")
                                    ' Read before any key is typed, to show that Next starts
                                    ' disabled.
                                    emptyKeyEnabled = nextBtn.Enabled
                                    Ctl(Of TextBox)(f, "txtLicense").Text = "ABCD-1234"
                                    nextBtn.PerformClick()
                                    Dim until As Date = Date.Now.AddSeconds(20)
                                    ' Not binds more loosely than =, so this reads Not (Visible =
                                    ' False). It waits while the progress bar shows, for at most
                                    ' 20 seconds, with DoEvents letting the check finish.
                                    While Not Ctl(Of ProgressBar)(f, "pbCheck").Visible = False AndAlso Date.Now < until
                                        Application.DoEvents()
                                    End While
                                    failText = Ctl(Of Label)(f, "lblTopMessage").Text
                                    ' The second click on Next ends the refused activation, and
                                    ' ShowDialog then returns Cancel.
                                    nextBtn.PerformClick()
                                End Sub
            Assert.Equal(DialogResult.Cancel, f.ShowDialog())
        End Using
        Assert.False(emptyKeyEnabled)
        Assert.Equal(New ResourceManager("JALLEVIO.ActivationForms.Text", GetType(frmCheck).Assembly).GetString("fail_header"), failText)
        ' The refused key is not stored.
        Assert.Null(dc.SMSLicense)
    End Sub

    <Fact>
    Public Sub ActivationShowsTheErrorWhenTheSenderCanNotBeReached()
        ' Nothing listens on port 1, so the call to the sender fails and the form shows its
        ' exception message.
        Dim dc As clsDataControl = Manager("http://127.0.0.1:1/SMSsender.rem")
        Dim shown As String = Nothing
        Using f As New frmCheck(dc)
            AddHandler f.Shown, Sub()
                                    WhenShown(Of frmMessage)(Sub(m)
                                                                 shown = m.Text
                                                                 m.Close()
                                                             End Sub)
                                    Ctl(Of TextBox)(f, "txtLicense").Text = "ABCD-1234"
                                    Ctl(Of Button)(f, "btnNext").PerformClick()
                                    Dim until As Date = Date.Now.AddSeconds(20)
                                    ' Waits while the progress bar is visible, for at most 20
                                    ' seconds, pumping messages so the failing call can finish.
                                    While Ctl(Of ProgressBar)(f, "pbCheck").Visible AndAlso Date.Now < until
                                        Application.DoEvents()
                                    End While
                                    f.Close()
                                End Sub
            f.ShowDialog()
        End Using
        Assert.Equal(New ResourceManager("JALLEVIO.ActivationForms.Text", GetType(frmCheck).Assembly).GetString("msg_rem_exception_caption"), shown)
        Assert.Null(dc.SMSLicense)
    End Sub

    <Fact>
    Public Sub InfoTextIsValidWhenNotEmptyAndAtMostTenSMS()
        Dim valid As Boolean
        ' Empty text is not valid.
        clsSMStext.UpdateStatus("", valid)
        Assert.False(valid)
        ' 1530 characters is the longest text accepted; one more character is refused, and the
        ' status then names the length.
        clsSMStext.UpdateStatus(New String("a"c, 1530), valid)
        Assert.True(valid)
        Dim status As String = clsSMStext.UpdateStatus(New String("a"c, 1531), valid)
        Assert.False(valid)
        Assert.Contains("1531", status)
    End Sub
End Class
