Imports JALLEVIO.CYLEBEX.DataManager
Imports JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes
Imports System.Globalization
Imports System.Threading
Imports JALLEVIO.CYLEBEX.Connection
Imports JALLEVIO.CYLEBEX.Procedures
Imports JALLEVIO.Common.Max

Public Class frmUpdateCMS

    Private m_filePath As String
    Friend Shared m_AppSettings As AppSettings
    Private traceStream As System.IO.FileStream
    Private trListener As System.Diagnostics.TextWriterTraceListener
    'List of terminals for the connection
    Private m_terminalList() As Terminals
    'List of tables for updating process (config file)
    Private m_tables() As QueryToTable
    'm_tables index of each table list item
    Private m_listedTables As New List(Of Integer)
    'Language jump table
    Private UICultureTable As New Hashtable
    'Logging is set up OK
    Private m_bListenerIsCreated As Boolean = False
    'Lost log wasn't reported yet
    Private m_reportedAboutLostLog As Boolean = False
    'Web terminal list
    Private m_TerminalsWeb() As TerminalWeb

#Region "Form Events"

    Public Sub New()
        MyBase.New()
        'This is the MAIN call
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        CMSclientCommon.checkDir(System.IO.Directory.GetCurrentDirectory & "\cmslog")

        Dim dt As DateTime
        dt = Now
        'CreateTraceWriter - don't call WriteLine before this line
        m_bListenerIsCreated = CMSclientCommon.CreateTraceWriter(System.IO.Directory.GetCurrentDirectory & "\cmslog\CmsUpdate.log", trListener)
        m_filePath = "" 'If no path specified in the call to New?

    End Sub

    Public Sub New(ByVal filePath As String)
        MyBase.New()
        'This is the general call
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' filePath must end with a separator: "...\app\" + "cmslog" gives "...\app\cmslog".
        ' Without the separator, "cmslog" is joined onto the name of the last folder.
        CMSclientCommon.checkDir(filePath & "cmslog")

        Dim dt As DateTime
        dt = Now
        'CreateTraceWriter - don't call WriteLine before this line

        Dim sLogDir As String = filePath & "cmslog"
        If Not IO.Directory.Exists(sLogDir) Then
            IO.Directory.CreateDirectory(sLogDir)
        End If
        m_bListenerIsCreated = CMSclientCommon.CreateTraceWriter(sLogDir & "\CmsUpdate.log", trListener)
        m_filePath = filePath
    End Sub

    'Send tables to terminal
    Private Sub SendTables(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        Dim IDs() As Integer
        Dim tblSelTables As DataTable
        Dim tblSelTerminals As DataTable
        Dim selectedTablesList() As TableNames

        'Check selections show messagebox if nothing selected
        'If not selected any terminal
        If chkLstTerminals.CheckedIndices.Count = 0 Then
            CMessageBox.Show(My.Resources.Messages.txtSendTables1, My.Resources.Messages.captSendTable1, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
            'If not selected any querytype and pressed "Send tables"
        ElseIf (chkLstTables.CheckedIndices.Count = 0) And (CType(sender, Button).Name = "btnSend") Then
            CMessageBox.Show(My.Resources.Messages.txtSendTables2, My.Resources.Messages.captSendTable1, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        'Collect selected tables

        'Comment next line if adding new query row to dat. Otherwise execution fails
        ReDim selectedTablesList(0)
        'Comment the previous line if adding new query row to dat

        tblSelTables = CollectCheckedTables(selectedTablesList)
        ReDim IDs(0)
        tblSelTerminals = CollectCheckedTerminals(IDs)

        'Sending form jobs is started
        Dim frmDlg As New frmSendData(m_tables, selectedTablesList, IDs, tblSelTables, tblSelTerminals, 600, m_AppSettings.iStatusInterval, m_filePath)

        Try
            frmDlg.ShowDialog()
            'Information log: operation status
            If Not IsNothing(frmDlg.GetStatus) Then
                CMessageBox.Show(My.Resources.Messages.txtError + frmDlg.GetStatus, My.Resources.Messages.captSendDataError, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            CMessageBox.Show(My.Resources.Messages.txtSendDataError, My.Resources.Messages.captSendDataError, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' A form shown with ShowDialog is hidden, not disposed, when it closes, so Dispose is
            ' needed to release it.
            frmDlg.Close()
            frmDlg.Dispose()
            frmDlg = Nothing
        End Try

    End Sub

    Private Sub frmTerminal_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        WriteLine("CMS Update is closed: " + Now.ToString)
        WriteLine("")
        CloseLogFile()
    End Sub

    Private Sub mniExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mniExit.Click
        Me.Close()
    End Sub

    Private Sub mniAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mniAbout.Click
        Using frmdlg As New frmAbout
            frmdlg.ShowDialog()
        End Using

    End Sub

    Private Function ShowCurrentVersion() As String

        Dim sVersion As String = Nothing

        Try
            Dim asmbCurrent As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            If Not asmbCurrent Is Nothing Then
                sVersion = asmbCurrent.FullName
                ' Both indices are Byte, so a position past 255 throws OverflowException. The
                ' empty Catch then leaves sVersion holding the whole FullName.
                Dim uStartIndex, uEndIndex As Byte

                uStartIndex = CType(sVersion.IndexOf("Version", StringComparison.OrdinalIgnoreCase) + 8, Byte)
                uEndIndex = CType(sVersion.IndexOf(",", CType(uStartIndex, Integer)), Byte)
                sVersion = sVersion.Substring(uStartIndex, uEndIndex - uStartIndex)
            End If
        Catch ex As Exception
        End Try
        Return sVersion

    End Function

    Public Function StartLoading() As String
        Try
            'Check for illegal cross-thread calls is disabled because of
            'the TraceWriter (System.Data trace listener) which writes to the form
            'from the other threads. This trace listener is a part of the System.Data
            'class and "works" inside its threads with a handle to the log form.
            Control.CheckForIllegalCrossThreadCalls = False

            'Adds new listener
            If m_bListenerIsCreated Then
                ' The listener is attached only when CreateTraceWriter succeeded. Otherwise Write
                ' and WriteLine reach only the listeners already registered.
                Trace.Listeners.Add(trListener)
                ' Each line is flushed straight through, so the log holds everything written
                ' before an abrupt exit.
                Trace.AutoFlush = True
            End If

            WriteLine("////////// CMS Update started //////////////")
            WriteLine("Time: " + Now.ToString)

            'Filling the Language list
            FillLangMenuItemCollection()

        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    Private Sub FillTablesCaptions()
        'FillList of the tables basing on the list of queries
        For i As Integer = 0 To m_tables.Length - 1
            ' The resource key is "table" plus the enum name, so TableNames.TimeBanks gives "tableT".
            ' m_tables must already be loaded, and SetFormUICulture calls this too.
            m_tables(i).TableCaption = MsgBoxSourceFile.GetString("table" + m_tables(i).TableName.ToString)
        Next
    End Sub
    Public Function LoadTablesList() As String
        Try
            m_tables = CMSclientCommon.GetQueryList()
            ' An empty list is turned into an exception, so the caller gets message text as with
            ' any other failure. These Load methods return "" on success.
            If IsNothing(m_tables) OrElse m_tables.Length = 0 Then
                Throw New Exception(My.Resources.Messages.POKcomNoSQLqueries)
            End If
            FillTablesCaptions()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    Public Function LoadTerminalsList() As String
        Try
            'Fills terminal data with its settings (name / available tables / ips list)
            'from the database (TerminalSettings, TerminalIps tables)
            m_terminalList = CMSclientCommon.GetTerminalList(m_tables)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    Public Function BeforeLoadingForm() As String
        Try
            LoadTerminalAndTablesLists()
        Catch ex As Exception
            Return ex.Message
        Finally

        End Try
        Return String.Empty
    End Function
#End Region
#Region "Private methods"
    Private Sub Write(ByVal sText As String)
        Try
            Trace.Write(sText)
        Catch ex As Exception
            ' The warning box is shown once per form, and later logging failures are dropped
            ' silently.
            If Not m_reportedAboutLostLog Then
                m_reportedAboutLostLog = True
                MessageBox.Show(My.Resources.Messages.logConnectionLost, My.Resources.Messages.logCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    Private Sub WriteLine(ByVal sText As String)
        Try
            Trace.WriteLine(sText)
        Catch ex As Exception
            If Not m_reportedAboutLostLog Then
                m_reportedAboutLostLog = True
                MessageBox.Show(My.Resources.Messages.logConnectionLost, My.Resources.Messages.logCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

    End Sub
    'Returns Datatable with selected terminals
    Public Function CollectCheckedTerminals(ByRef IDs() As Integer) As DataTable
        ' With nothing checked these become empty arrays and nothing is logged. SendTables stops
        ' before reaching that case.
        ReDim IDs(chkLstTerminals.CheckedItems.Count - 1)
        Dim selection(chkLstTerminals.CheckedItems.Count - 1) As Terminals
        Dim i As Integer = 0

        For Each iChecked As Integer In chkLstTerminals.CheckedIndices
            selection(i) = m_terminalList(iChecked)
            'TerminalId loaded for deleting out of update list
            IDs(i) = m_terminalList(iChecked).TerminalId
            'Writing selected terminals to log
            If i = 0 Then
                ' This logs "[time] User ID n has started..." and then "Terminals: endpoint|name,
                ' endpoint|name", ended by a newline after the last item.
                Me.WriteLine("[" & Now.ToString & "]" & " User ID " & m_AppSettings.iUserID.ToString & " has started tables sending to terminals.")
                Me.Write("Terminals: " & selection(i).TerminalEndPoint.ToString & "|" & selection(i).Name)
            Else
                Me.Write(selection(i).TerminalEndPoint.ToString & "|" & selection(i).Name)
            End If
            If i <> chkLstTerminals.CheckedItems.Count - 1 Then
                Me.Write(", ")
            Else
                Me.WriteLine("")
            End If
            i += 1
        Next
        Return CommonProcedures.TerminalsToDataTable(selection)
    End Function

    Private Function CollectCheckedTables(ByRef selectedTables() As TableNames) As DataTable
        ReDim selectedTables(chkLstTables.CheckedItems.Count - 1)
        Dim SelectedList(chkLstTables.CheckedItems.Count - 1) As QueryToTable
        Dim i As Integer = 0
        For Each iChecked As Integer In chkLstTables.CheckedIndices
            SelectedList(i) = m_tables(m_listedTables(iChecked))
            selectedTables(i) = m_tables(m_listedTables(iChecked)).TableName
            'Writing selected tables to log
            If i = 0 Then
                Me.Write("Tables: " & SelectedList(i).TableName.ToString)
            Else
                Me.Write(SelectedList(i).TableName.ToString)
            End If
            If i <> chkLstTables.CheckedItems.Count - 1 Then
                Me.Write(", ")
            Else
                Me.WriteLine("")
            End If
            i += 1
        Next
        Return CommonProcedures.QueryListToDataTable(SelectedList)
    End Function
    'Change caption to list items
    Private Sub ChangeCaptionToTableListItems()
        'FillList of the tables basing on the list of queries
        For i As Integer = 0 To chkLstTables.Items.Count - 1
            chkLstTables.Items(i) = m_tables(m_listedTables(i)).TableCaption
        Next
    End Sub
    Private Sub LoadTerminalAndTablesLists()
        Dim chkListTerminals As CheckedListBox.ObjectCollection
        Dim chkListTables As CheckedListBox.ObjectCollection
        chkListTerminals = New CheckedListBox.ObjectCollection(chkLstTerminals)
        chkListTables = New CheckedListBox.ObjectCollection(chkLstTables)
        'Filling the table list with captions
        LoadTableListItems(chkListTables)
        'Filling the terminal list with display names and checking those are in list
        LoadTerminalListItems(chkListTerminals)
        ' The ID check below must follow this AddRange, since SetItemChecked needs the item at
        ' iTerm to exist.
        chkLstTerminals.Items.Clear()
        chkLstTerminals.Items.AddRange(chkListTerminals)
        'Check values from m_AppSettings.sTerminalsIds even if necessary terminals are not listed
        'This case would have appeared when calling CMSClient from POOKv4
        Dim sTerminalIDs() As String = m_AppSettings.sTerminalsIds.Split(","c)
        Dim iID As Integer
        For iRow As Integer = 0 To sTerminalIDs.Length - 1
            If IsNothing(sTerminalIDs(0)) Then Exit For
            If sTerminalIDs(0) = "" Then Exit For
            Try
                iID = Integer.Parse(sTerminalIDs(iRow))
                For iTerm As Integer = 0 To m_terminalList.Length - 1
                    If m_terminalList(iTerm).TerminalId = iID Then
                        chkLstTerminals.SetItemChecked(iTerm, True)
                    End If
                Next
            Catch ex As Exception
            End Try
        Next

        chkLstTables.Items.Clear()
        chkLstTables.Items.AddRange(chkListTables)
        ToggleSelectAll(True, chkLstTables)
        ' Tables start all checked. Terminals are all checked only when there is exactly one.
        If chkLstTerminals.Items.Count = 1 Then
            ToggleSelectAll(True, chkLstTerminals)
        End If
    End Sub

    Private Sub LoadTerminalListItems(ByVal chkList As CheckedListBox.ObjectCollection)
        'Loads item into the chkLstTerminals object
        Dim terminal As Terminals

        If Not IsNothing(m_terminalList) Then
            ' Items are inserted in array order, so list index i is always m_terminalList(i).
            ' CollectCheckedTerminals and the ID check in LoadTerminalAndTablesLists both index
            ' m_terminalList by list position.
            For i As Integer = 0 To m_terminalList.GetUpperBound(0) 'From bottom to top
                'Retrieving the terminal
                terminal = m_terminalList(i)
                chkList.Insert(i, terminal.DisplayName)
            Next
        End If

    End Sub

    Private Sub LoadTableListItems(ByVal chkList As CheckedListBox.ObjectCollection)
        If IsNothing(m_tables) Then Exit Sub

        Dim bTimeBankUsed As Boolean = BRARALIXConfiguration.IsTimeBankUsed(m_AppSettings.iUserID, m_AppSettings.ConnectionString)
        ' iAdded is the next list position. It is kept apart from i because hidden tables leave no
        ' list item.
        Dim iAdded As Integer = 0
        Dim sTableName As String
        'Filling the chkLstTables object
        For i As Integer = 0 To m_tables.GetUpperBound(0)
            sTableName = CStr(m_tables(i).TableName)
            Select Case sTableName
                Case CStr(CType(66, TableNames))
                    'Not displayed
                Case CStr(TableNames.TerminalsList)
                    'Denied access table is not displayed
                Case CStr(TableNames.TUR)
                    'Time update request table is not displayed
                Case CStr(TableNames.TimeBanks)
                    'Staff state history table is displayed only if time bank is used
                    If bTimeBankUsed Then
                        chkList.Insert(iAdded, m_tables(i).TableCaption) : m_listedTables.Add(i)
                        iAdded += 1
                    End If
                Case Else
                    chkList.Insert(iAdded, m_tables(i).TableCaption) : m_listedTables.Add(i)
                    iAdded += 1
            End Select
        Next
    End Sub
    'Closes log file
    Public Sub CloseLogFile()
        'Removes the listener from the list of Trace listeners
        If Not m_bListenerIsCreated Then Exit Sub
        Try
            Trace.Listeners.Remove(trListener)
            trListener.Close()
        Catch ex As Exception
            Call CMessageBox.Show(My.Resources.Messages.logRealeseFailed + ex.Message, My.Resources.Messages.logClosing, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The flag is cleared in Finally, so a later call such as the one in FormClosing
            ' returns early even after a failed close.
            m_bListenerIsCreated = False
        End Try
    End Sub
    'Localisation changes
    Public Sub SetFormUICulture(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sCulture As String = CType(sender, ToolStripItem).Name
        Dim subStr As String = sCulture.Replace("mniLang", "")
        ' The default item maps to "", the invariant culture. Any other item is mapped from its
        ' menu name back to its culture key in UICultureTable.
        If subStr = "Default" Then
            subStr = ""
        Else
            For Each miPair As DictionaryEntry In Me.UICultureTable
                If (CType(miPair.Value, ToolStripMenuItem).Name = sCulture) Then
                    subStr = miPair.Key.ToString
                    Exit For
                End If
            Next
        End If

        Me.MarkCultureItem(subStr)
        Me.SetFormUICulture(subStr)
        'Saving the culture setting
        CMSclientCommon.userSettings(0) = subStr
        Settings.SaveConf(CMSclientCommon.UserConfigFile, CMSclientCommon.userSettings, CMSclientCommon.userSettingsCaptions)
    End Sub

    Public Sub SetFormUICulture(ByVal sCulture As String)
        Dim rmResMan As New System.Resources.ResourceManager(GetType(frmUpdateCMS))

        Try
            'Setting form culture
            Thread.CurrentThread.CurrentUICulture = New CultureInfo(sCulture)

            'Main: adjust each control's language to new culture
            Me.AdjustControlLanguageToCulture(Me, rmResMan)
            'Set tables's captions
            FillTablesCaptions()
            ChangeCaptionToTableListItems()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub AdjustControlLanguageToCulture(ByVal ctrl As Control, ByVal rmResManager As System.Resources.ResourceManager)
        Try

            'Tool Strip object replacement...
            If TypeOf ctrl Is MenuStrip Then
                Dim mnuStrip As MenuStrip = CType(ctrl, MenuStrip)
                For Each menuIt As ToolStripMenuItem In mnuStrip.Items
                    AdjustControlLanguageToCulture(menuIt, rmResManager)
                Next
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        If ctrl.Name = Me.Name Then
            ctrl.Text = rmResManager.GetString("$this.Text")
            Dim s As System.Drawing.Size = CType(rmResManager.GetObject("$this.ClientSize"), System.Drawing.Size)
            Me.ClientSize = New Size(s.Width, s.Height)
        Else
            ' Keys follow the designer's resource naming: "name.Text", "name.Size" and
            ' "name.Location". A missing entry comes back as Nothing and converts to an empty
            ' text, Size or Point. Every control reached here therefore needs all three entries.
            ctrl.Text = rmResManager.GetString(ctrl.Name & ".Text")
            Dim s As System.Drawing.Size = CType(rmResManager.GetObject(ctrl.Name & ".Size"), System.Drawing.Size)
            ctrl.Size = New Size(s.Width, s.Height)
            Dim p As System.Drawing.Point = CType(rmResManager.GetObject(ctrl.Name & ".Location"), System.Drawing.Point)
            ctrl.Location = New Point(p.X, p.Y)
        End If

        For Each childCtrl As Control In ctrl.Controls
            AdjustControlLanguageToCulture(childCtrl, rmResManager)

        Next
    End Sub

    Private Sub AdjustControlLanguageToCulture(ByVal menuIt As ToolStripMenuItem, ByVal rmResManager As System.Resources.ResourceManager)
        menuIt.Text = rmResManager.GetString(menuIt.Name & ".Text")
        Dim s As System.Drawing.Size = CType(rmResManager.GetObject(menuIt.Name & ".Size"), System.Drawing.Size)
        menuIt.Size = New Size(s.Width, s.Height)
        ' Language items under mniChgLang are built at runtime and have no resource entries, so
        ' their culture display names are kept.
        If menuIt.Name <> "mniChgLang" Then
            For i As Integer = 0 To menuIt.DropDownItems.Count - 1
                ' Separators are skipped because the cast to ToolStripMenuItem would fail on them.
                If Not TypeOf menuIt.DropDownItems.Item(i) Is ToolStripSeparator Then
                    AdjustControlLanguageToCulture(CType(menuIt.DropDownItems.Item(i), ToolStripMenuItem), rmResManager)
                End If
            Next
        End If

    End Sub
#End Region
    Private Sub MarkCultureItem(ByVal sCulture As String)
        WinForms.UncheckMenuItems(mniChgLang)
        ' Both English cultures are shown as the default item, not as separate entries.
        If sCulture = "en-US" Or sCulture = "en-GB" Then
            sCulture = ""
        End If
        mniLangDefault.Checked = sCulture = ""
        Dim bFound As Boolean = False
        For Each miPair As DictionaryEntry In Me.UICultureTable
            If miPair.Key.ToString = sCulture Then
                CType(miPair.Value, ToolStripMenuItem).Checked = (miPair.Key.ToString = sCulture)
                bFound = True
                ' The Sub returns on the first match, so bFound is only read when nothing matched.
                ' In that case the default item is checked instead.
                Exit Sub
            End If
        Next
        If bFound = False Then
            mniLangDefault.Checked = True
        End If
    End Sub
    Private Sub FillLangMenuItemCollection()
        Dim currLangPack As String
        Try
            currLangPack = Thread.CurrentThread.CurrentUICulture.Name

            'Adding fixed language options
            AddHandler mniLangDefault.Click, AddressOf SetFormUICulture

            'Adding dynamic language options
            Dim lCustCult As Hashtable
            lCustCult = scanForLangPacks.GetAdditionalCultures()
            Dim miMenuItem As ToolStripMenuItem
            Dim cCustom As CultureInfo
            If Not IsNothing(lCustCult) Then
                For i As Integer = 0 To lCustCult.Count - 1
                    ' lCustCult is read by Integer key, so the Hashtable from
                    ' GetAdditionalCultures must hold culture names under keys 0 to Count-1. A key
                    ' that is missing yields Nothing.
                    cCustom = CultureInfo.CreateSpecificCulture(CStr(lCustCult(i)))
                    miMenuItem = New ToolStripMenuItem(cCustom.DisplayName)
                    ' Menu names drop the hyphen, so "de-DE" becomes "mniLangdeDE".
                    ' SetFormUICulture maps the name back through UICultureTable, so the item and
                    ' its key are added together.
                    miMenuItem.Name = "mniLang" & cCustom.ToString.Replace("-", "")
                    AddHandler miMenuItem.Click, AddressOf SetFormUICulture
                    Me.mniChgLang.DropDownItems.Add(miMenuItem)
                    ' Hashtable.Add throws when the culture name is already present. The Catch
                    ' then stops adding the remaining languages, marks the current one and tells
                    ' the user.
                    Me.UICultureTable.Add(cCustom.Name, miMenuItem)
                Next
                Me.MarkCultureItem(currLangPack)
            End If
        Catch ex As Exception
            Me.MarkCultureItem(Thread.CurrentThread.CurrentUICulture.Name)
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub
    Private Sub frmUpdateCMS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    Private Sub lnkCheckAll_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSelectTerminalsAll.LinkClicked, lnkUnselectTerminals.LinkClicked
        ' Only the select-all link sets the state to True; the unselect link clears every
        ' terminal.
        Dim bState As Boolean = (sender Is Me.lnkSelectTerminalsAll)
        ToggleSelectAll(bState, chkLstTerminals)
    End Sub
    Private Sub ToggleSelectAll(ByVal Status As Boolean, ByVal ChList As System.Windows.Forms.CheckedListBox)
        For i As Integer = 0 To ChList.Items.Count - 1
            ChList.SetItemChecked(i, Status)
        Next
    End Sub
    Private Sub ToggleTerminalLists(ByVal WebTerminalsExist As Boolean)
    End Sub
End Class
