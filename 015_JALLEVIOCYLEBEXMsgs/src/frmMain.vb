Namespace Global.JALLEVIO.CYLEBEX.MCA

    ''' <summary>
    ''' The terminal-message editor that 022's CMS.MCA_Create, MCA_Show and MCA_Close open and close:
    ''' one page per group (welcome, department, personal) with the messages of the given
    ''' departments, add, edit and delete, and the group's default text, all through clsDBcontrol.
    ''' The caller has already set the thread's UI culture from the language it passes.
    ''' </summary>
    Public Class frmMain
        Inherits Form

        ''' <summary>
        ''' Start_BRARALIX clears and refills this control with one MsgPage per group, so calling it
        ''' again replaces all pages.
        ''' </summary>
        Private ReadOnly Pages As New TabControl With {.Dock = DockStyle.Fill}

        ''' <summary>
        ''' ConfigPath and Language are not used here. The form shows no pages until Start_BRARALIX
        ''' runs.
        ''' </summary>
        Public Sub New(ByVal ConfigPath As String, ByVal Language As String)
            Text = "Terminal messages"
            Size = New Size(860, 560)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(Pages)
        End Sub

        ''' <summary>
        ''' Connects to a BRARALIX database, creates the missing Msgs objects and fills the pages.
        ''' DepString is a department id list such as "1,2".
        ''' </summary>
        Public Sub Start_BRARALIX(ByVal ConnectionString As String, ByVal DepString As String)
            ' All three pages share this one clsDBcontrol.
            Dim DB As New JALLEVIO.CYLEBEX.Msgs.clsDBcontrol(ConnectionString, DepString, False)
            ' The handler is attached before CreateDBObjects, so any failure while creating
            ' objects is shown in a message box titled with the form's caption.
            AddHandler DB.FailedToCreate, Sub(ObjectName, ErrorString) MsgBox(ObjectName & ": " & ErrorString, MsgBoxStyle.Critical, Text)

            ' CheckObjects returns the object states. When ObjectsState judges them False, those
            ' same states are handed to CreateDBObjects.
            Dim States As Boolean() = DB.CheckObjects()
            If Not JALLEVIO.CYLEBEX.Msgs.clsDBcontrol.ObjectsState(States) Then
                DB.CreateDBObjects(States)
            End If

            Pages.TabPages.Clear()
            ' Pages are added in the order Welcome, Department, Personal, so that is the tab
            ' order.
            For Each Group As JALLEVIO.CYLEBEX.Msgs.MessageType In {JALLEVIO.CYLEBEX.Msgs.MessageType.Welcome,
                    JALLEVIO.CYLEBEX.Msgs.MessageType.Department, JALLEVIO.CYLEBEX.Msgs.MessageType.Personal}
                Pages.TabPages.Add(New MsgPage(DB, Group))
            Next
        End Sub

        ''' <summary>
        ''' The messages of one group. EditID is the RecordID in the editor, -1 for a new message.
        ''' </summary>
        Private Class MsgPage
            Inherits TabPage

            Private ReadOnly DB As JALLEVIO.CYLEBEX.Msgs.clsDBcontrol
            Private ReadOnly Group As JALLEVIO.CYLEBEX.Msgs.MessageType
            ''' <summary>
            ''' LoadMessages replaces this table and rebinds the grid to it. ShowSelected,
            ''' SaveMessage and DeleteMessage all read messages from it.
            ''' </summary>
            Private Messages As DataTable
            Private DefaultMsg As JALLEVIO.CYLEBEX.Msgs.clsMsg
            ''' <summary>
            ''' -1 means the editor holds a new, unsaved message. Any other value is the RecordID of
            ''' the row shown.
            ''' </summary>
            Private EditID As Integer = -1

            ''' <summary>
            ''' The grid is read-only, allows a single selection and selects full rows, so
            ''' CurrentRow is the only message the editor can show.
            ''' </summary>
            Private ReadOnly Grid As New DataGridView With {.Name = "grdMessages", .Dock = DockStyle.Fill, .ReadOnly = True,
                .AllowUserToAddRows = False, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
            Private ReadOnly Receivers As New ComboBox With {.Name = "cboReceiver", .DropDownStyle = ComboBoxStyle.DropDownList}
            Private ReadOnly MsgText As New TextBox With {.Name = "txtMsgText"}
            ''' <summary>
            ''' Only minutes are shown; seconds stay hidden.
            ''' </summary>
            Private ReadOnly StartDate As New DateTimePicker With {.Name = "dtpStart", .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm"}
            Private ReadOnly EndDate As New DateTimePicker With {.Name = "dtpEnd", .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm"}
            Private ReadOnly UseTime As New CheckBox With {.Name = "chkUseTime", .Text = "Use time of day"}
            Private ReadOnly DefaultText As New TextBox With {.Name = "txtDefault"}

            Public Sub New(ByVal DB As JALLEVIO.CYLEBEX.Msgs.clsDBcontrol, ByVal Group As JALLEVIO.CYLEBEX.Msgs.MessageType)
                Me.DB = DB
                Me.Group = Group
                Name = Group.ToString
                Text = Group.ToString

                ' The panel is docked to the bottom at 140 pixels high, and the grid fills the
                ' rest of the page.
                Dim Editor As New Panel With {.Dock = DockStyle.Bottom, .Height = 140}
                Place(Editor, New Label With {.Text = "Receiver"}, 8, 10, 70)
                Place(Editor, Receivers, 80, 8, 220)
                Place(Editor, New Label With {.Text = "From"}, 310, 10, 40)
                Place(Editor, StartDate, 350, 8, 140)
                Place(Editor, New Label With {.Text = "To"}, 500, 10, 25)
                Place(Editor, EndDate, 530, 8, 140)
                Place(Editor, UseTime, 680, 8, 150)
                Place(Editor, New Label With {.Text = "Text"}, 8, 42, 70)
                Place(Editor, MsgText, 80, 40, 590)
                Place(Editor, NewButton("btnNew", "New", AddressOf NewMessage), 80, 72, 80)
                Place(Editor, NewButton("btnSave", "Save", AddressOf SaveMessage), 170, 72, 80)
                Place(Editor, NewButton("btnDelete", "Delete", AddressOf DeleteMessage), 260, 72, 80)
                Place(Editor, New Label With {.Text = "Default"}, 8, 108, 70)
                Place(Editor, DefaultText, 80, 106, 590)
                Place(Editor, NewButton("btnSaveDefault", "Save default", AddressOf SaveDefault), 680, 104, 110)
                ' Add order matters. Docking is laid out from the last-added control back, so the
                ' Editor takes the bottom strip first and the Fill grid gets what remains. In the
                ' reverse order the grid would cover the whole page.
                Controls.Add(Grid)
                Controls.Add(Editor)

                ' The receiver list is the group's Receiver table as trimmed by TrimReceiverTable.
                ' Column 0 is the value saved with a message and column 1 is the text shown.
                Dim ReceiverTable As DataTable = JALLEVIO.CYLEBEX.Msgs.clsDBcontrol.TrimReceiverTable(
                    DB.GetTable(Group, JALLEVIO.CYLEBEX.Msgs.TableType.Receiver), Group)
                Receivers.ValueMember = ReceiverTable.Columns(0).ColumnName
                Receivers.DisplayMember = ReceiverTable.Columns(1).ColumnName
                Receivers.DataSource = ReceiverTable
                ' The handler is attached before LoadMessages binds the grid. Selection changes
                ' during binding go through ShowSelected's guard.
                AddHandler Grid.SelectionChanged, AddressOf ShowSelected
                LoadMessages()
            End Sub

            ''' <summary>
            ''' Sets position and width only; the control keeps its own default height.
            ''' </summary>
            Private Shared Sub Place(ByVal Parent As Control, ByVal Item As Control, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer)
                Item.SetBounds(X, Y, Width, Item.Height)
                Parent.Controls.Add(Item)
            End Sub

            Private Shared Function NewButton(ByVal Name As String, ByVal Caption As String, ByVal Handler As EventHandler) As Button
                Dim Item As New Button With {.Name = Name, .Text = Caption}
                AddHandler Item.Click, Handler
                Return Item
            End Function

            ''' <summary>
            ''' Reloads the list and the default message from the database. This overwrites the
            ''' default text box, so unsaved default text is lost.
            ''' </summary>
            Private Sub LoadMessages()
                Messages = DB.GetTable(Group, JALLEVIO.CYLEBEX.Msgs.TableType.Message)
                Grid.DataSource = Messages
                DefaultMsg = New JALLEVIO.CYLEBEX.Msgs.clsMsg(DB.GetTable(Group, JALLEVIO.CYLEBEX.Msgs.TableType.DefaultMessage))
                DefaultText.Text = DefaultMsg.MsgText
            End Sub

            ''' <summary>
            ''' Runs only when a current row is also selected, which happens after ClearSelection or
            ''' during binding. Each picker gets the date part plus the time of day of the matching
            ''' time field. For example, a StartDate at midnight and a StartTime at 08:30 show 08:30
            ''' on that date.
            ''' </summary>
            Private Sub ShowSelected(ByVal sender As Object, ByVal e As EventArgs)
                If Grid.CurrentRow Is Nothing OrElse Not Grid.CurrentRow.Selected Then Return
                Dim Msg As New JALLEVIO.CYLEBEX.Msgs.clsMsg(CInt(Grid.CurrentRow.Cells("RecordID").Value), Messages, False)
                EditID = Msg.RecordID
                Receivers.SelectedValue = Msg.Receiver
                MsgText.Text = Msg.MsgText
                StartDate.Value = Msg.StartDate.Add(Msg.StartTime.TimeOfDay)
                EndDate.Value = Msg.EndDate.Add(Msg.EndTime.TimeOfDay)
                UseTime.Checked = Msg.UseTime
            End Sub

            ''' <summary>
            ''' Only the id and the text are reset. Receiver, dates and the time checkbox keep their
            ''' last values, so a new message starts from them.
            ''' </summary>
            Private Sub NewMessage(ByVal sender As Object, ByVal e As EventArgs)
                Grid.ClearSelection()
                EditID = -1
                MsgText.Text = String.Empty
            End Sub

            ''' <summary>
            ''' clsMsg takes its dates only from a table row, so the editor's values go into a row of
            ''' a copy of the list (RecordID -1 for a new message) and the message is read from there.
            ''' </summary>
            Private Sub SaveMessage(ByVal sender As Object, ByVal e As EventArgs)
                ' Works on a copy so the bound Messages table stays unchanged when the save fails.
                ' Rows.Find requires a primary key on the table. With EditID -1, no row is found
                ' unless one already has RecordID -1, so a new row is added.
                Dim Table As DataTable = Messages.Copy()
                Dim Row As DataRow = Table.Rows.Find(EditID)
                If Row Is Nothing Then
                    Row = Table.NewRow()
                    Row("RecordID") = -1
                    Table.Rows.Add(Row)
                End If
                Row("MsgText") = MsgText.Text
                Row("StartDate") = StartDate.Value
                Row("EndDate") = EndDate.Value
                ' Type combines group and time mode: Group * 100 plus 1 when the time of day is
                ' used, or plus 2 when it is not. For example, a group whose value is 2 with
                ' UseTime unchecked gives 202.
                Row("Type") = Group * 100 + If(UseTime.Checked, 1, 2)
                ' When no receiver is selected, SelectedValue is Nothing and -1 is stored.
                Row("Receiver") = If(Receivers.SelectedValue, -1)

                ' The message is read back from the row with EditID, which is -1 for a new
                ' message.
                Dim Msg As New JALLEVIO.CYLEBEX.Msgs.clsMsg(EditID, Table, False)
                ' 0 means saved, and the list reloads. Any other code goes to DisplayErrorMessage,
                ' and the editor keeps its values so the user can correct them.
                Dim Result As Integer = DB.TryToSaveMessage(Msg)
                If Result <> 0 Then
                    Msg.DisplayErrorMessage(Result)
                Else
                    LoadMessages()
                End If
            End Sub

            ''' <summary>
            ''' Does nothing when the editor holds no stored message. The list reloads only when the
            ''' delete succeeds.
            ''' </summary>
            Private Sub DeleteMessage(ByVal sender As Object, ByVal e As EventArgs)
                If EditID = -1 Then Return
                If DB.TryToDeleteMessage(New JALLEVIO.CYLEBEX.Msgs.clsMsg(EditID, Messages, False)) Then
                    LoadMessages()
                End If
            End Sub

            Private Sub SaveDefault(ByVal sender As Object, ByVal e As EventArgs)
                ' The default message's Type is Group * 100, with no time-mode part.
                DefaultMsg.Type = CType(Group * 100, JALLEVIO.CYLEBEX.Msgs.MessageType)
                DefaultMsg.MsgText = DefaultText.Text
                Dim Result As Integer = DB.TryToSaveMessage(DefaultMsg)
                If Result <> 0 Then
                    DefaultMsg.DisplayErrorMessage(Result)
                End If
                ' Reloads even after a failed save, so the text box shows the stored default
                ' again.
                LoadMessages()
            End Sub
        End Class
    End Class

End Namespace
