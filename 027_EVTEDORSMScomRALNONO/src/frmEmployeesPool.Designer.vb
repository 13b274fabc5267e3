<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmployeesPool
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms.
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEmployeesPool))
        Dim DataGridViewCellStyle28 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle30 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle31 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle32 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle33 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle34 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle35 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle36 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.splitVertical = New System.Windows.Forms.SplitContainer
        Me.tvGroups = New System.Windows.Forms.TreeView
        Me.imgListGroupTree = New System.Windows.Forms.ImageList(Me.components)
        Me.splitHorisontal = New System.Windows.Forms.SplitContainer
        Me.lblEmptyEmployee = New System.Windows.Forms.Label
        Me.lblEmptyHeader = New System.Windows.Forms.Label
        Me.txtTime = New System.Windows.Forms.TextBox
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.txtGroup = New System.Windows.Forms.TextBox
        Me.lblTime = New System.Windows.Forms.Label
        Me.lblDate = New System.Windows.Forms.Label
        Me.lblCurrentGroup = New System.Windows.Forms.Label
        Me.tsEmployees = New System.Windows.Forms.ToolStrip
        Me.btnGrpSelectAll = New System.Windows.Forms.ToolStripButton
        Me.btnGrpUnselectAll = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.btnAddToList = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.tsdbtnDisplayMode = New System.Windows.Forms.ToolStripDropDownButton
        Me.btnDisplayAllEmployees = New System.Windows.Forms.ToolStripMenuItem
        Me.btnDisplayOnlyEmployessWithNoWorkSchedule = New System.Windows.Forms.ToolStripMenuItem
        Me.dgvEmployeeList = New System.Windows.Forms.DataGridView
        Me.clmCheck = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.clmEmployee = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmStore = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmPhoneNum = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmWorkTitle = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmEmployeesSCH_DEP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmSkills = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Hidden3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmTimeFrom = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmTimeTo = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lblEmpltySMS = New System.Windows.Forms.Label
        Me.lblEmpltySMSHeader = New System.Windows.Forms.Label
        Me.tsSmsReceivers = New System.Windows.Forms.ToolStrip
        Me.btnSmsSelectAll = New System.Windows.Forms.ToolStripButton
        Me.btnSmsUnselectAll = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.btnDelete = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.dgvSMSReceivers = New System.Windows.Forms.DataGridView
        Me.clmSMS_Check = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clmHidden4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.pnlSendControls = New System.Windows.Forms.Panel
        Me.btnSend = New System.Windows.Forms.Button
        Me.lblScheduleTo = New System.Windows.Forms.Label
        Me.lblScheduleFrom = New System.Windows.Forms.Label
        Me.dtPckTo = New System.Windows.Forms.DateTimePicker
        Me.dtPckFrom = New System.Windows.Forms.DateTimePicker
        Me.tbcMain = New System.Windows.Forms.TabControl
        Me.tpEmployees = New System.Windows.Forms.TabPage
        Me.lblReceivers = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblFreeEmployeesCount = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblReceiversCount = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblFreeEmployees = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ssMain = New System.Windows.Forms.StatusStrip
        Me.lblTotalEmployees = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTotalEmployeesCount = New System.Windows.Forms.ToolStripStatusLabel
        Me.DataGridViewTextBoxColumn21 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label2 = New System.Windows.Forms.Label
        Me.DataGridViewTextBoxColumn20 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridView6 = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn22 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn23 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn24 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn25 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn26 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn27 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn28 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn29 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridView5 = New System.Windows.Forms.DataGridView
        Me.ToolStrip3 = New System.Windows.Forms.ToolStrip
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.DataGridViewTextBoxColumn8 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label6 = New System.Windows.Forms.Label
        Me.DataGridView2 = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn11 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn12 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn13 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn14 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn15 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn18 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridView4 = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn19 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label5 = New System.Windows.Forms.Label
        Me.errSchedPeriod = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.lblRemoteObj = New System.Windows.Forms.ToolStripStatusLabel
        Me.splitVertical.Panel1.SuspendLayout()
        Me.splitVertical.Panel2.SuspendLayout()
        Me.splitVertical.SuspendLayout()
        Me.splitHorisontal.Panel1.SuspendLayout()
        Me.splitHorisontal.Panel2.SuspendLayout()
        Me.splitHorisontal.SuspendLayout()
        Me.tsEmployees.SuspendLayout()
        CType(Me.dgvEmployeeList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsSmsReceivers.SuspendLayout()
        CType(Me.dgvSMSReceivers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSendControls.SuspendLayout()
        Me.tbcMain.SuspendLayout()
        Me.tpEmployees.SuspendLayout()
        Me.ssMain.SuspendLayout()
        CType(Me.DataGridView6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip3.SuspendLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.errSchedPeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'splitVertical
        '
        resources.ApplyResources(Me.splitVertical, "splitVertical")
        Me.splitVertical.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.splitVertical.Name = "splitVertical"
        '
        'splitVertical.Panel1
        '
        Me.splitVertical.Panel1.Controls.Add(Me.tvGroups)
        '
        'splitVertical.Panel2
        '
        Me.splitVertical.Panel2.Controls.Add(Me.splitHorisontal)
        Me.splitVertical.Panel2.Controls.Add(Me.pnlSendControls)
        '
        'tvGroups
        '
        Me.tvGroups.AllowDrop = True
        resources.ApplyResources(Me.tvGroups, "tvGroups")
        Me.tvGroups.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tvGroups.ImageList = Me.imgListGroupTree
        Me.tvGroups.Name = "tvGroups"
        Me.tvGroups.Nodes.AddRange(New System.Windows.Forms.TreeNode() {CType(resources.GetObject("tvGroups.Nodes"), System.Windows.Forms.TreeNode)})
        '
        'imgListGroupTree
        '
        Me.imgListGroupTree.ImageStream = CType(resources.GetObject("imgListGroupTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListGroupTree.TransparentColor = System.Drawing.Color.Transparent
        Me.imgListGroupTree.Images.SetKeyName(0, "folderopen.ico")
        Me.imgListGroupTree.Images.SetKeyName(1, "users.ico")
        '
        'splitHorisontal
        '
        resources.ApplyResources(Me.splitHorisontal, "splitHorisontal")
        Me.splitHorisontal.MinimumSize = New System.Drawing.Size(500, 0)
        Me.splitHorisontal.Name = "splitHorisontal"
        '
        'splitHorisontal.Panel1
        '
        Me.splitHorisontal.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblEmptyEmployee)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblEmptyHeader)
        Me.splitHorisontal.Panel1.Controls.Add(Me.txtTime)
        Me.splitHorisontal.Panel1.Controls.Add(Me.txtDate)
        Me.splitHorisontal.Panel1.Controls.Add(Me.txtGroup)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblTime)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblDate)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblCurrentGroup)
        Me.splitHorisontal.Panel1.Controls.Add(Me.tsEmployees)
        Me.splitHorisontal.Panel1.Controls.Add(Me.dgvEmployeeList)
        '
        'splitHorisontal.Panel2
        '
        Me.splitHorisontal.Panel2.Controls.Add(Me.lblEmpltySMS)
        Me.splitHorisontal.Panel2.Controls.Add(Me.lblEmpltySMSHeader)
        Me.splitHorisontal.Panel2.Controls.Add(Me.tsSmsReceivers)
        Me.splitHorisontal.Panel2.Controls.Add(Me.dgvSMSReceivers)
        '
        'lblEmptyEmployee
        '
        resources.ApplyResources(Me.lblEmptyEmployee, "lblEmptyEmployee")
        Me.lblEmptyEmployee.BackColor = System.Drawing.SystemColors.Window
        Me.lblEmptyEmployee.Name = "lblEmptyEmployee"
        '
        'lblEmptyHeader
        '
        resources.ApplyResources(Me.lblEmptyHeader, "lblEmptyHeader")
        Me.lblEmptyHeader.BackColor = System.Drawing.SystemColors.Window
        Me.lblEmptyHeader.Name = "lblEmptyHeader"
        '
        'txtTime
        '
        resources.ApplyResources(Me.txtTime, "txtTime")
        Me.txtTime.Name = "txtTime"
        Me.txtTime.ReadOnly = True
        '
        'txtDate
        '
        resources.ApplyResources(Me.txtDate, "txtDate")
        Me.txtDate.Name = "txtDate"
        Me.txtDate.ReadOnly = True
        '
        'txtGroup
        '
        resources.ApplyResources(Me.txtGroup, "txtGroup")
        Me.txtGroup.Name = "txtGroup"
        Me.txtGroup.ReadOnly = True
        '
        'lblTime
        '
        resources.ApplyResources(Me.lblTime, "lblTime")
        Me.lblTime.Name = "lblTime"
        '
        'lblDate
        '
        resources.ApplyResources(Me.lblDate, "lblDate")
        Me.lblDate.Name = "lblDate"
        '
        'lblCurrentGroup
        '
        resources.ApplyResources(Me.lblCurrentGroup, "lblCurrentGroup")
        Me.lblCurrentGroup.Name = "lblCurrentGroup"
        '
        'tsEmployees
        '
        resources.ApplyResources(Me.tsEmployees, "tsEmployees")
        Me.tsEmployees.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnGrpSelectAll, Me.btnGrpUnselectAll, Me.ToolStripSeparator1, Me.btnAddToList, Me.ToolStripSeparator5, Me.tsdbtnDisplayMode})
        Me.tsEmployees.Name = "tsEmployees"
        '
        'btnGrpSelectAll
        '
        resources.ApplyResources(Me.btnGrpSelectAll, "btnGrpSelectAll")
        Me.btnGrpSelectAll.Name = "btnGrpSelectAll"
        '
        'btnGrpUnselectAll
        '
        resources.ApplyResources(Me.btnGrpUnselectAll, "btnGrpUnselectAll")
        Me.btnGrpUnselectAll.Name = "btnGrpUnselectAll"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'btnAddToList
        '
        Me.btnAddToList.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.btnAddToList, "btnAddToList")
        Me.btnAddToList.ForeColor = System.Drawing.Color.Black
        Me.btnAddToList.Name = "btnAddToList"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        resources.ApplyResources(Me.ToolStripSeparator5, "ToolStripSeparator5")
        '
        'tsdbtnDisplayMode
        '
        resources.ApplyResources(Me.tsdbtnDisplayMode, "tsdbtnDisplayMode")
        Me.tsdbtnDisplayMode.BackColor = System.Drawing.Color.Transparent
        Me.tsdbtnDisplayMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsdbtnDisplayMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnDisplayAllEmployees, Me.btnDisplayOnlyEmployessWithNoWorkSchedule})
        Me.tsdbtnDisplayMode.Name = "tsdbtnDisplayMode"
        '
        'btnDisplayAllEmployees
        '
        Me.btnDisplayAllEmployees.Name = "btnDisplayAllEmployees"
        resources.ApplyResources(Me.btnDisplayAllEmployees, "btnDisplayAllEmployees")
        '
        'btnDisplayOnlyEmployessWithNoWorkSchedule
        '
        Me.btnDisplayOnlyEmployessWithNoWorkSchedule.Name = "btnDisplayOnlyEmployessWithNoWorkSchedule"
        resources.ApplyResources(Me.btnDisplayOnlyEmployessWithNoWorkSchedule, "btnDisplayOnlyEmployessWithNoWorkSchedule")
        '
        'dgvEmployeeList
        '
        Me.dgvEmployeeList.AllowDrop = True
        Me.dgvEmployeeList.AllowUserToAddRows = False
        Me.dgvEmployeeList.AllowUserToDeleteRows = False
        Me.dgvEmployeeList.AllowUserToResizeRows = False
        DataGridViewCellStyle28.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle28.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle28.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle28.SelectionForeColor = System.Drawing.SystemColors.ControlText
        Me.dgvEmployeeList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle28
        resources.ApplyResources(Me.dgvEmployeeList, "dgvEmployeeList")
        Me.dgvEmployeeList.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle30.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle30.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle30.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle30.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle30.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle30.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle30.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvEmployeeList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle30
        Me.dgvEmployeeList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvEmployeeList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmCheck, Me.clmEmployee, Me.clmStore, Me.clmPhoneNum, Me.clmWorkTitle, Me.clmEmployeesSCH_DEP, Me.clmSkills, Me.clmHidden6, Me.clmHidden2, Me.clmHidden1, Me.clmHidden5, Me.Hidden3, Me.clmHidden7, Me.clmTimeFrom, Me.clmTimeTo})
        DataGridViewCellStyle31.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle31.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle31.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle31.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle31.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle31.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle31.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvEmployeeList.DefaultCellStyle = DataGridViewCellStyle31
        Me.dgvEmployeeList.MultiSelect = False
        Me.dgvEmployeeList.Name = "dgvEmployeeList"
        DataGridViewCellStyle32.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle32.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle32.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle32.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle32.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle32.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle32.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvEmployeeList.RowHeadersDefaultCellStyle = DataGridViewCellStyle32
        Me.dgvEmployeeList.RowHeadersVisible = False
        Me.dgvEmployeeList.RowTemplate.Height = 18
        '
        'clmCheck
        '
        Me.clmCheck.DataPropertyName = "Checked"
        resources.ApplyResources(Me.clmCheck, "clmCheck")
        Me.clmCheck.Name = "clmCheck"
        Me.clmCheck.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'clmEmployee
        '
        Me.clmEmployee.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.clmEmployee.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.clmEmployee, "clmEmployee")
        Me.clmEmployee.Name = "clmEmployee"
        Me.clmEmployee.ReadOnly = True
        Me.clmEmployee.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'clmStore
        '
        Me.clmStore.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.clmStore, "clmStore")
        Me.clmStore.Name = "clmStore"
        Me.clmStore.ReadOnly = True
        '
        'clmPhoneNum
        '
        Me.clmPhoneNum.DataPropertyName = "PHONE_NUM"
        resources.ApplyResources(Me.clmPhoneNum, "clmPhoneNum")
        Me.clmPhoneNum.Name = "clmPhoneNum"
        Me.clmPhoneNum.ReadOnly = True
        '
        'clmWorkTitle
        '
        Me.clmWorkTitle.DataPropertyName = "Work_title"
        resources.ApplyResources(Me.clmWorkTitle, "clmWorkTitle")
        Me.clmWorkTitle.Name = "clmWorkTitle"
        Me.clmWorkTitle.ReadOnly = True
        '
        'clmEmployeesSCH_DEP
        '
        Me.clmEmployeesSCH_DEP.DataPropertyName = "SCH_DEP_NAME"
        resources.ApplyResources(Me.clmEmployeesSCH_DEP, "clmEmployeesSCH_DEP")
        Me.clmEmployeesSCH_DEP.Name = "clmEmployeesSCH_DEP"
        Me.clmEmployeesSCH_DEP.ReadOnly = True
        '
        'clmSkills
        '
        Me.clmSkills.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.clmSkills.DataPropertyName = "Skills"
        resources.ApplyResources(Me.clmSkills, "clmSkills")
        Me.clmSkills.Name = "clmSkills"
        Me.clmSkills.ReadOnly = True
        '
        'clmHidden6
        '
        Me.clmHidden6.DataPropertyName = "GRP_ID"
        resources.ApplyResources(Me.clmHidden6, "clmHidden6")
        Me.clmHidden6.Name = "clmHidden6"
        Me.clmHidden6.ReadOnly = True
        '
        'clmHidden2
        '
        Me.clmHidden2.DataPropertyName = "DEP_ID"
        resources.ApplyResources(Me.clmHidden2, "clmHidden2")
        Me.clmHidden2.Name = "clmHidden2"
        '
        'clmHidden1
        '
        Me.clmHidden1.DataPropertyName = "EMPLOYEE_ID"
        resources.ApplyResources(Me.clmHidden1, "clmHidden1")
        Me.clmHidden1.Name = "clmHidden1"
        '
        'clmHidden5
        '
        Me.clmHidden5.DataPropertyName = "UT"
        resources.ApplyResources(Me.clmHidden5, "clmHidden5")
        Me.clmHidden5.Name = "clmHidden5"
        Me.clmHidden5.ReadOnly = True
        '
        'Hidden3
        '
        Me.Hidden3.DataPropertyName = "INN"
        resources.ApplyResources(Me.Hidden3, "Hidden3")
        Me.Hidden3.Name = "Hidden3"
        Me.Hidden3.ReadOnly = True
        '
        'clmHidden7
        '
        Me.clmHidden7.DataPropertyName = "Free"
        resources.ApplyResources(Me.clmHidden7, "clmHidden7")
        Me.clmHidden7.Name = "clmHidden7"
        Me.clmHidden7.ReadOnly = True
        '
        'clmTimeFrom
        '
        Me.clmTimeFrom.DataPropertyName = "Time from"
        resources.ApplyResources(Me.clmTimeFrom, "clmTimeFrom")
        Me.clmTimeFrom.Name = "clmTimeFrom"
        Me.clmTimeFrom.ReadOnly = True
        '
        'clmTimeTo
        '
        Me.clmTimeTo.DataPropertyName = "Time to"
        resources.ApplyResources(Me.clmTimeTo, "clmTimeTo")
        Me.clmTimeTo.Name = "clmTimeTo"
        Me.clmTimeTo.ReadOnly = True
        '
        'lblEmpltySMS
        '
        resources.ApplyResources(Me.lblEmpltySMS, "lblEmpltySMS")
        Me.lblEmpltySMS.BackColor = System.Drawing.SystemColors.Window
        Me.lblEmpltySMS.Name = "lblEmpltySMS"
        '
        'lblEmpltySMSHeader
        '
        resources.ApplyResources(Me.lblEmpltySMSHeader, "lblEmpltySMSHeader")
        Me.lblEmpltySMSHeader.BackColor = System.Drawing.SystemColors.Window
        Me.lblEmpltySMSHeader.Name = "lblEmpltySMSHeader"
        '
        'tsSmsReceivers
        '
        resources.ApplyResources(Me.tsSmsReceivers, "tsSmsReceivers")
        Me.tsSmsReceivers.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSmsSelectAll, Me.btnSmsUnselectAll, Me.ToolStripSeparator3, Me.btnDelete, Me.ToolStripSeparator4})
        Me.tsSmsReceivers.Name = "tsSmsReceivers"
        '
        'btnSmsSelectAll
        '
        resources.ApplyResources(Me.btnSmsSelectAll, "btnSmsSelectAll")
        Me.btnSmsSelectAll.Name = "btnSmsSelectAll"
        '
        'btnSmsUnselectAll
        '
        resources.ApplyResources(Me.btnSmsUnselectAll, "btnSmsUnselectAll")
        Me.btnSmsUnselectAll.Name = "btnSmsUnselectAll"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'btnDelete
        '
        resources.ApplyResources(Me.btnDelete, "btnDelete")
        Me.btnDelete.Name = "btnDelete"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'dgvSMSReceivers
        '
        Me.dgvSMSReceivers.AllowUserToAddRows = False
        Me.dgvSMSReceivers.AllowUserToDeleteRows = False
        Me.dgvSMSReceivers.AllowUserToResizeRows = False
        DataGridViewCellStyle33.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle33.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle33.SelectionForeColor = System.Drawing.SystemColors.ControlText
        Me.dgvSMSReceivers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle33
        resources.ApplyResources(Me.dgvSMSReceivers, "dgvSMSReceivers")
        Me.dgvSMSReceivers.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle34.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle34.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle34.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle34.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle34.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle34.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle34.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvSMSReceivers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle34
        Me.dgvSMSReceivers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSMSReceivers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmSMS_Check, Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5, Me.clmHidden3, Me.clmHidden4})
        DataGridViewCellStyle35.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle35.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle35.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle35.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle35.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle35.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle35.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvSMSReceivers.DefaultCellStyle = DataGridViewCellStyle35
        Me.dgvSMSReceivers.MultiSelect = False
        Me.dgvSMSReceivers.Name = "dgvSMSReceivers"
        DataGridViewCellStyle36.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle36.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle36.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle36.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle36.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle36.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle36.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvSMSReceivers.RowHeadersDefaultCellStyle = DataGridViewCellStyle36
        Me.dgvSMSReceivers.RowHeadersVisible = False
        Me.dgvSMSReceivers.RowTemplate.Height = 18
        '
        'clmSMS_Check
        '
        Me.clmSMS_Check.DataPropertyName = "Checked"
        resources.ApplyResources(Me.clmSMS_Check, "clmSMS_Check")
        Me.clmSMS_Check.Name = "clmSMS_Check"
        Me.clmSMS_Check.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn1, "DataGridViewTextBoxColumn1")
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn2, "DataGridViewTextBoxColumn2")
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.DataPropertyName = "Work_title"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn3, "DataGridViewTextBoxColumn3")
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.DataPropertyName = "PHONE_NUM"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn4, "DataGridViewTextBoxColumn4")
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn5.DataPropertyName = "Skills"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn5, "DataGridViewTextBoxColumn5")
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        '
        'clmHidden3
        '
        Me.clmHidden3.DataPropertyName = "EMPLOYEE_ID"
        resources.ApplyResources(Me.clmHidden3, "clmHidden3")
        Me.clmHidden3.Name = "clmHidden3"
        Me.clmHidden3.ReadOnly = True
        '
        'clmHidden4
        '
        Me.clmHidden4.DataPropertyName = "DEP_ID"
        resources.ApplyResources(Me.clmHidden4, "clmHidden4")
        Me.clmHidden4.Name = "clmHidden4"
        Me.clmHidden4.ReadOnly = True
        '
        'pnlSendControls
        '
        resources.ApplyResources(Me.pnlSendControls, "pnlSendControls")
        Me.pnlSendControls.BackColor = System.Drawing.SystemColors.Control
        Me.pnlSendControls.Controls.Add(Me.btnSend)
        Me.pnlSendControls.Controls.Add(Me.lblScheduleTo)
        Me.pnlSendControls.Controls.Add(Me.lblScheduleFrom)
        Me.pnlSendControls.Controls.Add(Me.dtPckTo)
        Me.pnlSendControls.Controls.Add(Me.dtPckFrom)
        Me.pnlSendControls.Name = "pnlSendControls"
        '
        'btnSend
        '
        resources.ApplyResources(Me.btnSend, "btnSend")
        Me.btnSend.Image = Global.EVTEDOR.SMScom.RALNONO.My.Resources.Resources.GoLtr
        Me.btnSend.Name = "btnSend"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'lblScheduleTo
        '
        resources.ApplyResources(Me.lblScheduleTo, "lblScheduleTo")
        Me.lblScheduleTo.Name = "lblScheduleTo"
        '
        'lblScheduleFrom
        '
        resources.ApplyResources(Me.lblScheduleFrom, "lblScheduleFrom")
        Me.lblScheduleFrom.Name = "lblScheduleFrom"
        '
        'dtPckTo
        '
        resources.ApplyResources(Me.dtPckTo, "dtPckTo")
        Me.dtPckTo.Name = "dtPckTo"
        '
        'dtPckFrom
        '
        resources.ApplyResources(Me.dtPckFrom, "dtPckFrom")
        Me.dtPckFrom.Name = "dtPckFrom"
        '
        'tbcMain
        '
        Me.tbcMain.Controls.Add(Me.tpEmployees)
        resources.ApplyResources(Me.tbcMain, "tbcMain")
        Me.tbcMain.Name = "tbcMain"
        Me.tbcMain.SelectedIndex = 0
        '
        'tpEmployees
        '
        Me.tpEmployees.Controls.Add(Me.splitVertical)
        resources.ApplyResources(Me.tpEmployees, "tpEmployees")
        Me.tpEmployees.Name = "tpEmployees"
        Me.tpEmployees.UseVisualStyleBackColor = True
        '
        'lblReceivers
        '
        Me.lblReceivers.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.lblReceivers.Name = "lblReceivers"
        resources.ApplyResources(Me.lblReceivers, "lblReceivers")
        '
        'lblFreeEmployeesCount
        '
        resources.ApplyResources(Me.lblFreeEmployeesCount, "lblFreeEmployeesCount")
        Me.lblFreeEmployeesCount.Name = "lblFreeEmployeesCount"
        '
        'lblReceiversCount
        '
        resources.ApplyResources(Me.lblReceiversCount, "lblReceiversCount")
        Me.lblReceiversCount.Name = "lblReceiversCount"
        '
        'lblFreeEmployees
        '
        Me.lblFreeEmployees.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.lblFreeEmployees.Name = "lblFreeEmployees"
        resources.ApplyResources(Me.lblFreeEmployees, "lblFreeEmployees")
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        resources.ApplyResources(Me.ToolStripStatusLabel1, "ToolStripStatusLabel1")
        Me.ToolStripStatusLabel1.Spring = True
        '
        'ssMain
        '
        Me.ssMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblRemoteObj, Me.ToolStripStatusLabel1, Me.lblFreeEmployees, Me.lblFreeEmployeesCount, Me.lblReceivers, Me.lblReceiversCount, Me.lblTotalEmployees, Me.lblTotalEmployeesCount})
        resources.ApplyResources(Me.ssMain, "ssMain")
        Me.ssMain.Name = "ssMain"
        Me.ssMain.SizingGrip = False
        '
        'lblTotalEmployees
        '
        Me.lblTotalEmployees.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.lblTotalEmployees.Name = "lblTotalEmployees"
        resources.ApplyResources(Me.lblTotalEmployees, "lblTotalEmployees")
        '
        'lblTotalEmployeesCount
        '
        resources.ApplyResources(Me.lblTotalEmployeesCount, "lblTotalEmployeesCount")
        Me.lblTotalEmployeesCount.Name = "lblTotalEmployeesCount"
        '
        'DataGridViewTextBoxColumn21
        '
        Me.DataGridViewTextBoxColumn21.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn21, "DataGridViewTextBoxColumn21")
        Me.DataGridViewTextBoxColumn21.Name = "DataGridViewTextBoxColumn21"
        Me.DataGridViewTextBoxColumn21.ReadOnly = True
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'DataGridViewTextBoxColumn20
        '
        Me.DataGridViewTextBoxColumn20.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn20, "DataGridViewTextBoxColumn20")
        Me.DataGridViewTextBoxColumn20.Name = "DataGridViewTextBoxColumn20"
        Me.DataGridViewTextBoxColumn20.ReadOnly = True
        '
        'DataGridView6
        '
        Me.DataGridView6.AllowUserToAddRows = False
        Me.DataGridView6.AllowUserToResizeRows = False
        resources.ApplyResources(Me.DataGridView6, "DataGridView6")
        Me.DataGridView6.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView6.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridView6.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView6.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn22, Me.DataGridViewTextBoxColumn23, Me.DataGridViewTextBoxColumn24, Me.DataGridViewTextBoxColumn25, Me.DataGridViewTextBoxColumn26, Me.DataGridViewTextBoxColumn27, Me.DataGridViewTextBoxColumn28, Me.DataGridViewTextBoxColumn29})
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView6.DefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridView6.MultiSelect = False
        Me.DataGridView6.Name = "DataGridView6"
        Me.DataGridView6.ReadOnly = True
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView6.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.DataGridView6.RowHeadersVisible = False
        Me.DataGridView6.RowTemplate.Height = 18
        Me.DataGridView6.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'DataGridViewTextBoxColumn22
        '
        Me.DataGridViewTextBoxColumn22.DataPropertyName = "ID"
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.DataGridViewTextBoxColumn22.DefaultCellStyle = DataGridViewCellStyle1
        resources.ApplyResources(Me.DataGridViewTextBoxColumn22, "DataGridViewTextBoxColumn22")
        Me.DataGridViewTextBoxColumn22.Name = "DataGridViewTextBoxColumn22"
        Me.DataGridViewTextBoxColumn22.ReadOnly = True
        '
        'DataGridViewTextBoxColumn23
        '
        Me.DataGridViewTextBoxColumn23.DataPropertyName = "Schedule begins"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn23, "DataGridViewTextBoxColumn23")
        Me.DataGridViewTextBoxColumn23.Name = "DataGridViewTextBoxColumn23"
        Me.DataGridViewTextBoxColumn23.ReadOnly = True
        '
        'DataGridViewTextBoxColumn24
        '
        Me.DataGridViewTextBoxColumn24.DataPropertyName = "Schedule ends"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn24, "DataGridViewTextBoxColumn24")
        Me.DataGridViewTextBoxColumn24.Name = "DataGridViewTextBoxColumn24"
        Me.DataGridViewTextBoxColumn24.ReadOnly = True
        '
        'DataGridViewTextBoxColumn25
        '
        Me.DataGridViewTextBoxColumn25.DataPropertyName = "Type"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn25, "DataGridViewTextBoxColumn25")
        Me.DataGridViewTextBoxColumn25.Name = "DataGridViewTextBoxColumn25"
        Me.DataGridViewTextBoxColumn25.ReadOnly = True
        '
        'DataGridViewTextBoxColumn26
        '
        Me.DataGridViewTextBoxColumn26.DataPropertyName = "Answers"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn26, "DataGridViewTextBoxColumn26")
        Me.DataGridViewTextBoxColumn26.Name = "DataGridViewTextBoxColumn26"
        Me.DataGridViewTextBoxColumn26.ReadOnly = True
        '
        'DataGridViewTextBoxColumn27
        '
        Me.DataGridViewTextBoxColumn27.DataPropertyName = "Sent"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn27, "DataGridViewTextBoxColumn27")
        Me.DataGridViewTextBoxColumn27.Name = "DataGridViewTextBoxColumn27"
        Me.DataGridViewTextBoxColumn27.ReadOnly = True
        '
        'DataGridViewTextBoxColumn28
        '
        Me.DataGridViewTextBoxColumn28.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn28.DataPropertyName = "Closes"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn28, "DataGridViewTextBoxColumn28")
        Me.DataGridViewTextBoxColumn28.Name = "DataGridViewTextBoxColumn28"
        Me.DataGridViewTextBoxColumn28.ReadOnly = True
        '
        'DataGridViewTextBoxColumn29
        '
        Me.DataGridViewTextBoxColumn29.DataPropertyName = "EmpIDs"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn29, "DataGridViewTextBoxColumn29")
        Me.DataGridViewTextBoxColumn29.Name = "DataGridViewTextBoxColumn29"
        Me.DataGridViewTextBoxColumn29.ReadOnly = True
        '
        'DataGridView5
        '
        Me.DataGridView5.AllowUserToAddRows = False
        Me.DataGridView5.AllowUserToResizeColumns = False
        Me.DataGridView5.AllowUserToResizeRows = False
        resources.ApplyResources(Me.DataGridView5, "DataGridView5")
        Me.DataGridView5.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView5.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridView5.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView5.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn20, Me.DataGridViewTextBoxColumn21})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView5.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridView5.Name = "DataGridView5"
        Me.DataGridView5.ReadOnly = True
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView5.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridView5.RowHeadersVisible = False
        '
        'ToolStrip3
        '
        resources.ApplyResources(Me.ToolStrip3, "ToolStrip3")
        Me.ToolStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton3, Me.ToolStripButton4})
        Me.ToolStrip3.Name = "ToolStrip3"
        '
        'ToolStripButton3
        '
        resources.ApplyResources(Me.ToolStripButton3, "ToolStripButton3")
        Me.ToolStripButton3.Name = "ToolStripButton3"
        '
        'ToolStripButton4
        '
        resources.ApplyResources(Me.ToolStripButton4, "ToolStripButton4")
        Me.ToolStripButton4.Name = "ToolStripButton4"
        '
        'TextBox3
        '
        resources.ApplyResources(Me.TextBox3, "TextBox3")
        Me.TextBox3.Name = "TextBox3"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'DataGridViewTextBoxColumn8
        '
        Me.DataGridViewTextBoxColumn8.DataPropertyName = "ID"
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.DataGridViewTextBoxColumn8.DefaultCellStyle = DataGridViewCellStyle5
        resources.ApplyResources(Me.DataGridViewTextBoxColumn8, "DataGridViewTextBoxColumn8")
        Me.DataGridViewTextBoxColumn8.Name = "DataGridViewTextBoxColumn8"
        Me.DataGridViewTextBoxColumn8.ReadOnly = True
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToResizeRows = False
        resources.ApplyResources(Me.DataGridView2, "DataGridView2")
        Me.DataGridView2.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn8, Me.DataGridViewTextBoxColumn9, Me.DataGridViewTextBoxColumn10, Me.DataGridViewTextBoxColumn11, Me.DataGridViewTextBoxColumn12, Me.DataGridViewTextBoxColumn13, Me.DataGridViewTextBoxColumn14, Me.DataGridViewTextBoxColumn15})
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.DefaultCellStyle = DataGridViewCellStyle10
        Me.DataGridView2.MultiSelect = False
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.ReadOnly = True
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.RowHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowTemplate.Height = 18
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'DataGridViewTextBoxColumn9
        '
        Me.DataGridViewTextBoxColumn9.DataPropertyName = "Schedule begins"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn9, "DataGridViewTextBoxColumn9")
        Me.DataGridViewTextBoxColumn9.Name = "DataGridViewTextBoxColumn9"
        Me.DataGridViewTextBoxColumn9.ReadOnly = True
        '
        'DataGridViewTextBoxColumn10
        '
        Me.DataGridViewTextBoxColumn10.DataPropertyName = "Schedule ends"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn10, "DataGridViewTextBoxColumn10")
        Me.DataGridViewTextBoxColumn10.Name = "DataGridViewTextBoxColumn10"
        Me.DataGridViewTextBoxColumn10.ReadOnly = True
        '
        'DataGridViewTextBoxColumn11
        '
        Me.DataGridViewTextBoxColumn11.DataPropertyName = "Type"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn11, "DataGridViewTextBoxColumn11")
        Me.DataGridViewTextBoxColumn11.Name = "DataGridViewTextBoxColumn11"
        Me.DataGridViewTextBoxColumn11.ReadOnly = True
        '
        'DataGridViewTextBoxColumn12
        '
        Me.DataGridViewTextBoxColumn12.DataPropertyName = "Answers"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn12, "DataGridViewTextBoxColumn12")
        Me.DataGridViewTextBoxColumn12.Name = "DataGridViewTextBoxColumn12"
        Me.DataGridViewTextBoxColumn12.ReadOnly = True
        '
        'DataGridViewTextBoxColumn13
        '
        Me.DataGridViewTextBoxColumn13.DataPropertyName = "Sent"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn13, "DataGridViewTextBoxColumn13")
        Me.DataGridViewTextBoxColumn13.Name = "DataGridViewTextBoxColumn13"
        Me.DataGridViewTextBoxColumn13.ReadOnly = True
        '
        'DataGridViewTextBoxColumn14
        '
        Me.DataGridViewTextBoxColumn14.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn14.DataPropertyName = "Closes"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn14, "DataGridViewTextBoxColumn14")
        Me.DataGridViewTextBoxColumn14.Name = "DataGridViewTextBoxColumn14"
        Me.DataGridViewTextBoxColumn14.ReadOnly = True
        '
        'DataGridViewTextBoxColumn15
        '
        Me.DataGridViewTextBoxColumn15.DataPropertyName = "EmpIDs"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn15, "DataGridViewTextBoxColumn15")
        Me.DataGridViewTextBoxColumn15.Name = "DataGridViewTextBoxColumn15"
        Me.DataGridViewTextBoxColumn15.ReadOnly = True
        '
        'DataGridViewTextBoxColumn7
        '
        Me.DataGridViewTextBoxColumn7.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn7, "DataGridViewTextBoxColumn7")
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        Me.DataGridViewTextBoxColumn7.ReadOnly = True
        '
        'TextBox2
        '
        resources.ApplyResources(Me.TextBox2, "TextBox2")
        Me.TextBox2.Name = "TextBox2"
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn6, "DataGridViewTextBoxColumn6")
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToResizeColumns = False
        Me.DataGridView1.AllowUserToResizeRows = False
        resources.ApplyResources(Me.DataGridView1, "DataGridView1")
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn6, Me.DataGridViewTextBoxColumn7})
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle13
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle14
        Me.DataGridView1.RowHeadersVisible = False
        '
        'DataGridViewTextBoxColumn18
        '
        Me.DataGridViewTextBoxColumn18.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn18, "DataGridViewTextBoxColumn18")
        Me.DataGridViewTextBoxColumn18.Name = "DataGridViewTextBoxColumn18"
        Me.DataGridViewTextBoxColumn18.ReadOnly = True
        '
        'DataGridView4
        '
        Me.DataGridView4.AllowUserToAddRows = False
        Me.DataGridView4.AllowUserToResizeColumns = False
        Me.DataGridView4.AllowUserToResizeRows = False
        resources.ApplyResources(Me.DataGridView4, "DataGridView4")
        Me.DataGridView4.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView4.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle15
        Me.DataGridView4.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView4.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn18, Me.DataGridViewTextBoxColumn19})
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView4.DefaultCellStyle = DataGridViewCellStyle16
        Me.DataGridView4.Name = "DataGridView4"
        Me.DataGridView4.ReadOnly = True
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView4.RowHeadersDefaultCellStyle = DataGridViewCellStyle17
        Me.DataGridView4.RowHeadersVisible = False
        '
        'DataGridViewTextBoxColumn19
        '
        Me.DataGridViewTextBoxColumn19.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn19, "DataGridViewTextBoxColumn19")
        Me.DataGridViewTextBoxColumn19.Name = "DataGridViewTextBoxColumn19"
        Me.DataGridViewTextBoxColumn19.ReadOnly = True
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'errSchedPeriod
        '
        Me.errSchedPeriod.ContainerControl = Me
        '
        'lblRemoteObj
        '
        Me.lblRemoteObj.Name = "lblRemoteObj"
        resources.ApplyResources(Me.lblRemoteObj, "lblRemoteObj")
        '
        'frmEmployeesPool
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tbcMain)
        Me.Controls.Add(Me.ssMain)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.DataGridView6)
        Me.Controls.Add(Me.DataGridView5)
        Me.Controls.Add(Me.ToolStrip3)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.DataGridView2)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.DataGridView4)
        Me.Controls.Add(Me.Label5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEmployeesPool"
        Me.splitVertical.Panel1.ResumeLayout(False)
        Me.splitVertical.Panel2.ResumeLayout(False)
        Me.splitVertical.ResumeLayout(False)
        Me.splitHorisontal.Panel1.ResumeLayout(False)
        Me.splitHorisontal.Panel1.PerformLayout()
        Me.splitHorisontal.Panel2.ResumeLayout(False)
        Me.splitHorisontal.Panel2.PerformLayout()
        Me.splitHorisontal.ResumeLayout(False)
        Me.tsEmployees.ResumeLayout(False)
        Me.tsEmployees.PerformLayout()
        CType(Me.dgvEmployeeList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsSmsReceivers.ResumeLayout(False)
        Me.tsSmsReceivers.PerformLayout()
        CType(Me.dgvSMSReceivers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSendControls.ResumeLayout(False)
        Me.pnlSendControls.PerformLayout()
        Me.tbcMain.ResumeLayout(False)
        Me.tpEmployees.ResumeLayout(False)
        Me.ssMain.ResumeLayout(False)
        Me.ssMain.PerformLayout()
        CType(Me.DataGridView6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.errSchedPeriod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbcMain As System.Windows.Forms.TabControl
    Friend WithEvents tpEmployees As System.Windows.Forms.TabPage
    Friend WithEvents splitVertical As System.Windows.Forms.SplitContainer
    Friend WithEvents tvGroups As System.Windows.Forms.TreeView
    Friend WithEvents imgListGroupTree As System.Windows.Forms.ImageList
    Friend WithEvents splitHorisontal As System.Windows.Forms.SplitContainer
    Friend WithEvents lblEmptyEmployee As System.Windows.Forms.Label
    Friend WithEvents lblEmptyHeader As System.Windows.Forms.Label
    Friend WithEvents txtTime As System.Windows.Forms.TextBox
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup As System.Windows.Forms.TextBox
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblCurrentGroup As System.Windows.Forms.Label
    Friend WithEvents tsEmployees As System.Windows.Forms.ToolStrip
    Friend WithEvents btnGrpSelectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnGrpUnselectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnAddToList As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsdbtnDisplayMode As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnDisplayAllEmployees As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnDisplayOnlyEmployessWithNoWorkSchedule As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dgvEmployeeList As System.Windows.Forms.DataGridView
    Friend WithEvents clmCheck As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clmEmployee As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmStore As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmPhoneNum As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmWorkTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmEmployeesSCH_DEP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmSkills As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Hidden3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmTimeFrom As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmTimeTo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblEmpltySMS As System.Windows.Forms.Label
    Friend WithEvents lblEmpltySMSHeader As System.Windows.Forms.Label
    Friend WithEvents tsSmsReceivers As System.Windows.Forms.ToolStrip
    Friend WithEvents btnSmsSelectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSmsUnselectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents dgvSMSReceivers As System.Windows.Forms.DataGridView
    Friend WithEvents clmSMS_Check As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmHidden4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlSendControls As System.Windows.Forms.Panel
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents lblScheduleTo As System.Windows.Forms.Label
    Friend WithEvents lblScheduleFrom As System.Windows.Forms.Label
    Friend WithEvents dtPckTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtPckFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblReceivers As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblFreeEmployeesCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblReceiversCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblFreeEmployees As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ssMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblTotalEmployees As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTotalEmployeesCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents DataGridViewTextBoxColumn21 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DataGridViewTextBoxColumn20 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridView6 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn22 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn23 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn24 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn25 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn26 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn27 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn28 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn29 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridView5 As System.Windows.Forms.DataGridView
    Friend WithEvents ToolStrip3 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripButton
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents DataGridViewTextBoxColumn8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents DataGridView2 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn14 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn15 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn18 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridView4 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn19 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents errSchedPeriod As System.Windows.Forms.ErrorProvider
    Friend WithEvents lblRemoteObj As System.Windows.Forms.ToolStripStatusLabel

End Class
