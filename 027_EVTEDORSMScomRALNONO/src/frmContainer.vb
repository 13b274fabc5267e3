Imports System.IO
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports EVTEDOR.SMScom.Common
Imports EVTEDOR.SMScom.Common.SMS
Imports EVTEDOR.SMScom.Common.SMS.Logging
Imports EVTEDOR.SMScom.BRARALIX.DBActions

Public Class frmContainer

    Public Const SMS_FORM_TAG As String = "SMSForm"
    Public Const GRP_FROM_TAG As String = "GroupForm"

    Private UICultureTable As New Hashtable

    Public Sub New(ByVal dc As clsDataControl)

        ' This call is required by the designer.
        InitializeComponent()

        ' Runs before OrganizeForms so the language menu is built before the child forms exist.
        FillLangMenuItemCollection()

        ' Add any initialization after the InitializeComponent() call.
        menuMain.AllowMerge = False
        OrganizeForms(dc)
    End Sub



    Private Class BackgroundArgs
        Public ConnStr As String
        Public ManagerID As Integer

        Public Sub New(ByVal _ConnStr As String, ByVal _ManagerId As Integer)
            ConnStr = _ConnStr
            ManagerID = _ManagerId
        End Sub
    End Class

    Private Delegate Sub DelAddMDIChild(ByVal DelAdd As DelAddMDIChild, ByVal Child As Form)

    Private Sub AddTSButtonHandlers()
        AddHandler tsbtnSendInfo.Click, AddressOf tsbtnClick
        AddHandler tsbtnSendSched.Click, AddressOf tsbtnClick
        AddHandler tsbtnEditGroups.Click, AddressOf tsbtnClick
    End Sub

    Private Sub frmContainer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RealeaseChildsFormResources()
    End Sub

    Private Sub RealeaseChildsFormResources()
        ' frmEmployees Pool dispose all needed data
        For i As Int32 = 0 To MdiChildren.Length - 1
            ' Children are matched by Name, so renaming frmEmployeesPool skips its
            ' ReleaseResources call.
            If MdiChildren(i).Name = "frmEmployeesPool" Then
                DirectCast(MdiChildren(i), frmEmployeesPool).ReleaseResources()
            End If
        Next
    End Sub

    Private Sub frmContainer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddTSButtonHandlers()
        ActivateMDIForm(SMS_Mode.INFO)
        Me.tsbtnSendInfo.Checked = True
    End Sub

    ''' <summary>
    ''' Assumes MdiChildren(0) is the frmEmployeesPool and MdiChildren(1) the frmManageVG; the
    ''' DirectCast calls throw if either is missing or in the other slot. Any other mode leaves indx
    ''' at 0.
    ''' </summary>
    Private Sub ActivateMDIForm(ByVal View As SMS_Mode)
        Dim indx As Integer
        Select Case View
            Case SMS_Mode.SCHEDULE, SMS_Mode.INFO
                indx = 0
                Dim SendFrm As frmEmployeesPool = DirectCast(MdiChildren(indx), frmEmployeesPool)
                Dim VgFrm As frmManageVG = DirectCast(MdiChildren(1), frmManageVG)
                Dim g_id As Int32
                ' check changes in VG form
                If VgFrm.HasChanges Then
                    g_id = VgFrm.cbGroups.SelectedValue
                    VgFrm.HandleSelect = False
                    SendFrm.RefreshData()
                    VgFrm.HandleSelect = True
                    VgFrm.cbGroups.SelectedValue = g_id
                    VgFrm.HasChanges = False
                End If
                Dim fm As SMSFormMode
                If View = SMS_Mode.INFO Then fm = SMSFormMode.INFO Else fm = SMSFormMode.SCHEDULE
                SendFrm.SwitchView(fm)
            Case SMS_Mode.GROUPS
                indx = 1
        End Select

        With MdiChildren(indx)
            .SuspendLayout()
            If Not .Visible Then .Show()
            .Activate()
            .WindowState = FormWindowState.Maximized
            .ResumeLayout()
        End With
    End Sub

    Private Sub OrganizeForms(ByVal dc As clsDataControl)
        '----------
        'Select List Form
        '----------
        Dim frmSelectList As New frmEmployeesPool(dc)
        frmSelectList.Tag = SMS_FORM_TAG
        frmSelectList.SwitchView(SMSFormMode.INFO)
        ' Without a control box the user cannot close a child, so both slots stay filled for
        ' ActivateMDIForm.
        frmSelectList.ControlBox = False
        frmSelectList.MdiParent = Me
        '----------
        'Manage Groups Form
        '----------
        Dim frmManageVG As New frmManageVG(dc)
        frmManageVG.Tag = GRP_FROM_TAG
        frmManageVG.ControlBox = False
        frmManageVG.MdiParent = Me
    End Sub

    ''' <summary>
    ''' Checks sender and sets every other button to Status; with Status False only the clicked
    ''' button stays checked.
    ''' </summary>
    Private Sub UncheckButtons(ByVal sender As ToolStripButton, ByVal Status As Boolean)
        Dim okToolStripButton As ToolStripButton
        For Each item As Object In tsMain.Items
            If TypeOf item Is ToolStripButton Then
                okToolStripButton = DirectCast(item, ToolStripButton)
                If Not okToolStripButton Is sender Then
                    okToolStripButton.Checked = Status
                Else
                    okToolStripButton.Checked = Not Status
                End If
            End If
        Next
    End Sub
    Private Sub tsbtnClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As ToolStripButton = DirectCast(sender, ToolStripButton)
        If tb Is tsbtnSendInfo Then
            ActivateMDIForm(SMS_Mode.INFO)
        End If
        If tb Is tsbtnSendSched Then
            ActivateMDIForm(SMS_Mode.SCHEDULE)
        End If
        If tb Is tsbtnEditGroups Then
            ActivateMDIForm(SMS_Mode.GROUPS)
        End If
        UncheckButtons(DirectCast(sender, ToolStripButton), False)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Using frmAbout As New frmAbout
            frmAbout.ShowDialog()
        End Using
    End Sub

    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
        DirectCast(MdiChildren(0), frmEmployeesPool).HandleSettingsClick()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Public Sub SetFormUICulture(ByVal sender As Object, ByVal e As EventArgs)
        Dim sCallingItemName As String = DirectCast(sender, ToolStripItem).Name
        ' Item names are "mniLang" plus the culture name without hyphens, so "de-DE" becomes
        ' "mniLangdeDE". The culture name is therefore found by looking the item up in
        ' UICultureTable rather than rebuilt from the name.
        Dim sItemToSel As String = sCallingItemName.Replace("mniLang", "")
        If sItemToSel = "Default" Then
            sItemToSel = ""
        Else
            Dim dd As DictionaryEntry
            For Each dd In UICultureTable
                If DirectCast(dd.Value, ToolStripMenuItem).Name = sCallingItemName Then
                    sItemToSel = dd.Key.ToString
                    Exit For
                End If
            Next
        End If
        MarkCultureItem(sItemToSel)
        ' save it to config file
        userSettings(0) = sItemToSel
        Settings.SaveConf(userConfigFile, userSettings, userSettingsCaptions)
        ' show message telling to restart application
        MessageBox.Show(My.Resources.Messages.changeLanguageMsg, My.Resources.Messages.changeLanguageCapt, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' en-US and en-GB count as the default language. Only the matching item is checked; if none
    ''' matches, the default item is checked.
    ''' </summary>
    Private Sub MarkCultureItem(ByVal sCulture As String)
        If sCulture = "en-US" Or sCulture = "en-GB" Then sCulture = ""
        mniLangDefault.Checked = sCulture = ""
        Dim Found As Boolean = False
        Dim entry As DictionaryEntry
        For Each entry In UICultureTable
            DirectCast(entry.Value, ToolStripMenuItem).Checked = entry.Key.ToString = sCulture
            If entry.Key.ToString = sCulture Then Found = True
        Next
        If Not Found Then mniLangDefault.Checked = True
    End Sub

    Private Sub FillLangMenuItemCollection()
        Try
            Dim sDefaultCulture As String = Thread.CurrentThread.CurrentUICulture.Name
            AddHandler mniLangDefault.Click, AddressOf SetFormUICulture
            Dim lCultures As Hashtable = scanForLangPacks.GetAdditionalCultures
            If Not IsNothing(lCultures) Then
                ' The returned table is read by integer keys 0 to Count - 1, so its keys must be
                ' those indexes.
                For i As Integer = 0 To lCultures.Count - 1
                    Dim ci As CultureInfo = CultureInfo.CreateSpecificCulture(CStr(lCultures(i)))
                    Dim it As New ToolStripMenuItem(ci.DisplayName)
                    it.Name = "mniLang" + ci.ToString.Replace("-", "")
                    AddHandler it.Click, AddressOf SetFormUICulture
                    mniChgLang.DropDownItems.Add(CType(it, ToolStripItem))
                    UICultureTable.Add(ci.Name, it)
                Next
                MarkCultureItem(sDefaultCulture)
            End If
        Catch ex As Exception
            ' some error ?!
            MarkCultureItem(Thread.CurrentThread.CurrentUICulture.Name)
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
