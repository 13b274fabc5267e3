<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManageVG
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmManageVG))
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.splitVertical = New System.Windows.Forms.SplitContainer()
        Me.tvDepartments = New System.Windows.Forms.TreeView()
        Me.imgListTree = New System.Windows.Forms.ImageList(Me.components)
        Me.splitHorisontal = New System.Windows.Forms.SplitContainer()
        Me.lblEmptyEmployee = New System.Windows.Forms.Label()
        Me.lblEmptyHeader = New System.Windows.Forms.Label()
        Me.tsDepEmployees = New System.Windows.Forms.ToolStrip()
        Me.btnDepSelectAll = New System.Windows.Forms.ToolStripButton()
        Me.btnDepUnselectAll = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAddToGrp = New System.Windows.Forms.ToolStripButton()
        Me.txtDepartment = New System.Windows.Forms.TextBox()
        Me.lblDepartment = New System.Windows.Forms.Label()
        Me.dgvDepEmployees = New System.Windows.Forms.DataGridView()
        Me.clmCheck = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.clmName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmStore = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmWorkTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmPhoneNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmSkills = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmEMP_ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmDEP_ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblGrpEmpty = New System.Windows.Forms.Label()
        Me.lblGrpEmptyHeader = New System.Windows.Forms.Label()
        Me.tsGroupEmployees = New System.Windows.Forms.ToolStrip()
        Me.btnGrpSelectAll = New System.Windows.Forms.ToolStripButton()
        Me.btnGrpUnselectAll = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRemoveFromGrp = New System.Windows.Forms.ToolStripButton()
        Me.txtGrpName = New System.Windows.Forms.TextBox()
        Me.dgvGRPEmployees = New System.Windows.Forms.DataGridView()
        Me.clmGRP_Check = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.clm_GRP_Employee = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_Store = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_WorkTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_PhoneNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_Skills = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_Hidden1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clm_GRP_DEP_ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblGrpName = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.stslblSpring = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tslblDepartment = New System.Windows.Forms.ToolStripStatusLabel()
        Me.stsDeEmpCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsGrpEmp = New System.Windows.Forms.ToolStripStatusLabel()
        Me.stslblGrpEmpCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsEmployees = New System.Windows.Forms.ToolStrip()
        Me.tsbtnNewGroup = New System.Windows.Forms.ToolStripButton()
        Me.btnRenameGrp = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnDeleteGroup = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnRefresh = New System.Windows.Forms.ToolStripButton()
        Me.lblSelect = New System.Windows.Forms.Label()
        Me.cbGroups = New System.Windows.Forms.ComboBox()
        Me.splitVertical.Panel1.SuspendLayout()
        Me.splitVertical.Panel2.SuspendLayout()
        Me.splitVertical.SuspendLayout()
        Me.splitHorisontal.Panel1.SuspendLayout()
        Me.splitHorisontal.Panel2.SuspendLayout()
        Me.splitHorisontal.SuspendLayout()
        Me.tsDepEmployees.SuspendLayout()
        CType(Me.dgvDepEmployees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsGroupEmployees.SuspendLayout()
        CType(Me.dgvGRPEmployees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.tsEmployees.SuspendLayout()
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
        Me.splitVertical.Panel1.Controls.Add(Me.tvDepartments)
        '
        'splitVertical.Panel2
        '
        Me.splitVertical.Panel2.Controls.Add(Me.splitHorisontal)
        '
        'tvDepartments
        '
        resources.ApplyResources(Me.tvDepartments, "tvDepartments")
        Me.tvDepartments.ImageList = Me.imgListTree
        Me.tvDepartments.Name = "tvDepartments"
        Me.tvDepartments.Nodes.AddRange(New System.Windows.Forms.TreeNode() {CType(resources.GetObject("tvDepartments.Nodes"), System.Windows.Forms.TreeNode)})
        '
        'imgListTree
        '
        Me.imgListTree.ImageStream = CType(resources.GetObject("imgListTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListTree.TransparentColor = System.Drawing.Color.Transparent
        Me.imgListTree.Images.SetKeyName(0, "users.ico")
        '
        'splitHorisontal
        '
        resources.ApplyResources(Me.splitHorisontal, "splitHorisontal")
        Me.splitHorisontal.Name = "splitHorisontal"
        '
        'splitHorisontal.Panel1
        '
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblEmptyEmployee)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblEmptyHeader)
        Me.splitHorisontal.Panel1.Controls.Add(Me.tsDepEmployees)
        Me.splitHorisontal.Panel1.Controls.Add(Me.txtDepartment)
        Me.splitHorisontal.Panel1.Controls.Add(Me.lblDepartment)
        Me.splitHorisontal.Panel1.Controls.Add(Me.dgvDepEmployees)
        '
        'splitHorisontal.Panel2
        '
        Me.splitHorisontal.Panel2.Controls.Add(Me.lblGrpEmpty)
        Me.splitHorisontal.Panel2.Controls.Add(Me.lblGrpEmptyHeader)
        Me.splitHorisontal.Panel2.Controls.Add(Me.tsGroupEmployees)
        Me.splitHorisontal.Panel2.Controls.Add(Me.txtGrpName)
        Me.splitHorisontal.Panel2.Controls.Add(Me.dgvGRPEmployees)
        Me.splitHorisontal.Panel2.Controls.Add(Me.lblGrpName)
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
        'tsDepEmployees
        '
        resources.ApplyResources(Me.tsDepEmployees, "tsDepEmployees")
        Me.tsDepEmployees.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnDepSelectAll, Me.btnDepUnselectAll, Me.ToolStripSeparator4, Me.btnAddToGrp})
        Me.tsDepEmployees.Name = "tsDepEmployees"
        '
        'btnDepSelectAll
        '
        resources.ApplyResources(Me.btnDepSelectAll, "btnDepSelectAll")
        Me.btnDepSelectAll.Name = "btnDepSelectAll"
        '
        'btnDepUnselectAll
        '
        resources.ApplyResources(Me.btnDepUnselectAll, "btnDepUnselectAll")
        Me.btnDepUnselectAll.Name = "btnDepUnselectAll"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'btnAddToGrp
        '
        resources.ApplyResources(Me.btnAddToGrp, "btnAddToGrp")
        Me.btnAddToGrp.Name = "btnAddToGrp"
        '
        'txtDepartment
        '
        resources.ApplyResources(Me.txtDepartment, "txtDepartment")
        Me.txtDepartment.Name = "txtDepartment"
        Me.txtDepartment.ReadOnly = True
        Me.txtDepartment.TabStop = False
        '
        'lblDepartment
        '
        resources.ApplyResources(Me.lblDepartment, "lblDepartment")
        Me.lblDepartment.Name = "lblDepartment"
        '
        'dgvDepEmployees
        '
        Me.dgvDepEmployees.AllowUserToAddRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.ControlText
        Me.dgvDepEmployees.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        resources.ApplyResources(Me.dgvDepEmployees, "dgvDepEmployees")
        Me.dgvDepEmployees.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvDepEmployees.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgvDepEmployees.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDepEmployees.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmCheck, Me.clmName, Me.clmStore, Me.clmWorkTitle, Me.clmPhoneNumber, Me.clmSkills, Me.clmEMP_ID, Me.clmDEP_ID})
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvDepEmployees.DefaultCellStyle = DataGridViewCellStyle7
        Me.dgvDepEmployees.Name = "dgvDepEmployees"
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvDepEmployees.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.dgvDepEmployees.RowHeadersVisible = False
        Me.dgvDepEmployees.RowTemplate.Height = 20
        Me.dgvDepEmployees.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'clmCheck
        '
        Me.clmCheck.DataPropertyName = "CHECKED"
        resources.ApplyResources(Me.clmCheck, "clmCheck")
        Me.clmCheck.Name = "clmCheck"
        '
        'clmName
        '
        Me.clmName.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.clmName, "clmName")
        Me.clmName.Name = "clmName"
        Me.clmName.ReadOnly = True
        '
        'clmStore
        '
        Me.clmStore.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.clmStore, "clmStore")
        Me.clmStore.Name = "clmStore"
        Me.clmStore.ReadOnly = True
        '
        'clmWorkTitle
        '
        Me.clmWorkTitle.DataPropertyName = "Work_title"
        resources.ApplyResources(Me.clmWorkTitle, "clmWorkTitle")
        Me.clmWorkTitle.Name = "clmWorkTitle"
        Me.clmWorkTitle.ReadOnly = True
        '
        'clmPhoneNumber
        '
        Me.clmPhoneNumber.DataPropertyName = "PHONE_NUM"
        resources.ApplyResources(Me.clmPhoneNumber, "clmPhoneNumber")
        Me.clmPhoneNumber.Name = "clmPhoneNumber"
        Me.clmPhoneNumber.ReadOnly = True
        '
        'clmSkills
        '
        Me.clmSkills.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        resources.ApplyResources(Me.clmSkills, "clmSkills")
        Me.clmSkills.Name = "clmSkills"
        Me.clmSkills.ReadOnly = True
        '
        'clmEMP_ID
        '
        Me.clmEMP_ID.DataPropertyName = "EMPLOYEE_ID"
        resources.ApplyResources(Me.clmEMP_ID, "clmEMP_ID")
        Me.clmEMP_ID.Name = "clmEMP_ID"
        Me.clmEMP_ID.ReadOnly = True
        '
        'clmDEP_ID
        '
        Me.clmDEP_ID.DataPropertyName = "DEP_ID"
        resources.ApplyResources(Me.clmDEP_ID, "clmDEP_ID")
        Me.clmDEP_ID.Name = "clmDEP_ID"
        Me.clmDEP_ID.ReadOnly = True
        '
        'lblGrpEmpty
        '
        resources.ApplyResources(Me.lblGrpEmpty, "lblGrpEmpty")
        Me.lblGrpEmpty.BackColor = System.Drawing.SystemColors.Window
        Me.lblGrpEmpty.Name = "lblGrpEmpty"
        '
        'lblGrpEmptyHeader
        '
        resources.ApplyResources(Me.lblGrpEmptyHeader, "lblGrpEmptyHeader")
        Me.lblGrpEmptyHeader.BackColor = System.Drawing.SystemColors.Window
        Me.lblGrpEmptyHeader.Name = "lblGrpEmptyHeader"
        '
        'tsGroupEmployees
        '
        resources.ApplyResources(Me.tsGroupEmployees, "tsGroupEmployees")
        Me.tsGroupEmployees.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnGrpSelectAll, Me.btnGrpUnselectAll, Me.ToolStripSeparator3, Me.btnRemoveFromGrp})
        Me.tsGroupEmployees.Name = "tsGroupEmployees"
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
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'btnRemoveFromGrp
        '
        resources.ApplyResources(Me.btnRemoveFromGrp, "btnRemoveFromGrp")
        Me.btnRemoveFromGrp.Name = "btnRemoveFromGrp"
        '
        'txtGrpName
        '
        resources.ApplyResources(Me.txtGrpName, "txtGrpName")
        Me.txtGrpName.Name = "txtGrpName"
        Me.txtGrpName.ReadOnly = True
        Me.txtGrpName.TabStop = False
        '
        'dgvGRPEmployees
        '
        Me.dgvGRPEmployees.AllowUserToAddRows = False
        Me.dgvGRPEmployees.AllowUserToDeleteRows = False
        Me.dgvGRPEmployees.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        Me.dgvGRPEmployees.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        resources.ApplyResources(Me.dgvGRPEmployees, "dgvGRPEmployees")
        Me.dgvGRPEmployees.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvGRPEmployees.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvGRPEmployees.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvGRPEmployees.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmGRP_Check, Me.clm_GRP_Employee, Me.clm_GRP_Store, Me.clm_GRP_WorkTitle, Me.clm_GRP_PhoneNumber, Me.clm_GRP_Skills, Me.clm_GRP_Hidden1, Me.clm_GRP_DEP_ID})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGRPEmployees.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvGRPEmployees.Name = "dgvGRPEmployees"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvGRPEmployees.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvGRPEmployees.RowHeadersVisible = False
        Me.dgvGRPEmployees.RowTemplate.Height = 20
        '
        'clmGRP_Check
        '
        Me.clmGRP_Check.DataPropertyName = "CHECKED"
        resources.ApplyResources(Me.clmGRP_Check, "clmGRP_Check")
        Me.clmGRP_Check.Name = "clmGRP_Check"
        '
        'clm_GRP_Employee
        '
        Me.clm_GRP_Employee.DataPropertyName = "EMP_NAME"
        resources.ApplyResources(Me.clm_GRP_Employee, "clm_GRP_Employee")
        Me.clm_GRP_Employee.Name = "clm_GRP_Employee"
        Me.clm_GRP_Employee.ReadOnly = True
        '
        'clm_GRP_Store
        '
        Me.clm_GRP_Store.DataPropertyName = "DEP_NAME"
        resources.ApplyResources(Me.clm_GRP_Store, "clm_GRP_Store")
        Me.clm_GRP_Store.Name = "clm_GRP_Store"
        Me.clm_GRP_Store.ReadOnly = True
        '
        'clm_GRP_WorkTitle
        '
        Me.clm_GRP_WorkTitle.DataPropertyName = "Work_title"
        resources.ApplyResources(Me.clm_GRP_WorkTitle, "clm_GRP_WorkTitle")
        Me.clm_GRP_WorkTitle.Name = "clm_GRP_WorkTitle"
        Me.clm_GRP_WorkTitle.ReadOnly = True
        '
        'clm_GRP_PhoneNumber
        '
        Me.clm_GRP_PhoneNumber.DataPropertyName = "PHONE_NUM"
        resources.ApplyResources(Me.clm_GRP_PhoneNumber, "clm_GRP_PhoneNumber")
        Me.clm_GRP_PhoneNumber.Name = "clm_GRP_PhoneNumber"
        Me.clm_GRP_PhoneNumber.ReadOnly = True
        '
        'clm_GRP_Skills
        '
        Me.clm_GRP_Skills.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        resources.ApplyResources(Me.clm_GRP_Skills, "clm_GRP_Skills")
        Me.clm_GRP_Skills.Name = "clm_GRP_Skills"
        Me.clm_GRP_Skills.ReadOnly = True
        '
        'clm_GRP_Hidden1
        '
        Me.clm_GRP_Hidden1.DataPropertyName = "EMPLOYEE_ID"
        resources.ApplyResources(Me.clm_GRP_Hidden1, "clm_GRP_Hidden1")
        Me.clm_GRP_Hidden1.Name = "clm_GRP_Hidden1"
        Me.clm_GRP_Hidden1.ReadOnly = True
        '
        'clm_GRP_DEP_ID
        '
        Me.clm_GRP_DEP_ID.DataPropertyName = "DEP_ID"
        resources.ApplyResources(Me.clm_GRP_DEP_ID, "clm_GRP_DEP_ID")
        Me.clm_GRP_DEP_ID.Name = "clm_GRP_DEP_ID"
        Me.clm_GRP_DEP_ID.ReadOnly = True
        '
        'lblGrpName
        '
        resources.ApplyResources(Me.lblGrpName, "lblGrpName")
        Me.lblGrpName.Name = "lblGrpName"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.AllowItemReorder = True
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stslblSpring, Me.tslblDepartment, Me.stsDeEmpCount, Me.tsGrpEmp, Me.stslblGrpEmpCount})
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.SizingGrip = False
        '
        'stslblSpring
        '
        Me.stslblSpring.Name = "stslblSpring"
        resources.ApplyResources(Me.stslblSpring, "stslblSpring")
        Me.stslblSpring.Spring = True
        '
        'tslblDepartment
        '
        Me.tslblDepartment.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.tslblDepartment.Name = "tslblDepartment"
        resources.ApplyResources(Me.tslblDepartment, "tslblDepartment")
        '
        'stsDeEmpCount
        '
        resources.ApplyResources(Me.stsDeEmpCount, "stsDeEmpCount")
        Me.stsDeEmpCount.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.stsDeEmpCount.Name = "stsDeEmpCount"
        '
        'tsGrpEmp
        '
        Me.tsGrpEmp.Name = "tsGrpEmp"
        resources.ApplyResources(Me.tsGrpEmp, "tsGrpEmp")
        '
        'stslblGrpEmpCount
        '
        resources.ApplyResources(Me.stslblGrpEmpCount, "stslblGrpEmpCount")
        Me.stslblGrpEmpCount.Name = "stslblGrpEmpCount"
        '
        'tsEmployees
        '
        resources.ApplyResources(Me.tsEmployees, "tsEmployees")
        Me.tsEmployees.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnNewGroup, Me.btnRenameGrp, Me.tsbtnDeleteGroup, Me.tsbtnRefresh})
        Me.tsEmployees.Name = "tsEmployees"
        Me.tsEmployees.TabStop = True
        '
        'tsbtnNewGroup
        '
        resources.ApplyResources(Me.tsbtnNewGroup, "tsbtnNewGroup")
        Me.tsbtnNewGroup.Name = "tsbtnNewGroup"
        '
        'btnRenameGrp
        '
        resources.ApplyResources(Me.btnRenameGrp, "btnRenameGrp")
        Me.btnRenameGrp.Name = "btnRenameGrp"
        '
        'tsbtnDeleteGroup
        '
        resources.ApplyResources(Me.tsbtnDeleteGroup, "tsbtnDeleteGroup")
        Me.tsbtnDeleteGroup.Name = "tsbtnDeleteGroup"
        '
        'tsbtnRefresh
        '
        resources.ApplyResources(Me.tsbtnRefresh, "tsbtnRefresh")
        Me.tsbtnRefresh.Name = "tsbtnRefresh"
        '
        'lblSelect
        '
        resources.ApplyResources(Me.lblSelect, "lblSelect")
        Me.lblSelect.Name = "lblSelect"
        '
        'cbGroups
        '
        Me.cbGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGroups.FormattingEnabled = True
        resources.ApplyResources(Me.cbGroups, "cbGroups")
        Me.cbGroups.Name = "cbGroups"
        '
        'frmManageVG
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.splitVertical)
        Me.Controls.Add(Me.tsEmployees)
        Me.Controls.Add(Me.lblSelect)
        Me.Controls.Add(Me.cbGroups)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmManageVG"
        Me.splitVertical.Panel1.ResumeLayout(False)
        Me.splitVertical.Panel2.ResumeLayout(False)
        Me.splitVertical.ResumeLayout(False)
        Me.splitHorisontal.Panel1.ResumeLayout(False)
        Me.splitHorisontal.Panel1.PerformLayout()
        Me.splitHorisontal.Panel2.ResumeLayout(False)
        Me.splitHorisontal.Panel2.PerformLayout()
        Me.splitHorisontal.ResumeLayout(False)
        Me.tsDepEmployees.ResumeLayout(False)
        Me.tsDepEmployees.PerformLayout()
        CType(Me.dgvDepEmployees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsGroupEmployees.ResumeLayout(False)
        Me.tsGroupEmployees.PerformLayout()
        CType(Me.dgvGRPEmployees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.tsEmployees.ResumeLayout(False)
        Me.tsEmployees.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents stslblSpring As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tslblDepartment As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents stsDeEmpCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsGrpEmp As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents stslblGrpEmpCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents splitVertical As System.Windows.Forms.SplitContainer
    Friend WithEvents tvDepartments As System.Windows.Forms.TreeView
    Friend WithEvents splitHorisontal As System.Windows.Forms.SplitContainer
    Friend WithEvents lblEmptyEmployee As System.Windows.Forms.Label
    Friend WithEvents lblEmptyHeader As System.Windows.Forms.Label
    Friend WithEvents tsDepEmployees As System.Windows.Forms.ToolStrip
    Friend WithEvents btnDepSelectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDepUnselectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnAddToGrp As System.Windows.Forms.ToolStripButton
    Friend WithEvents txtDepartment As System.Windows.Forms.TextBox
    Friend WithEvents lblDepartment As System.Windows.Forms.Label
    Friend WithEvents dgvDepEmployees As System.Windows.Forms.DataGridView
    Friend WithEvents clmCheck As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clmName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmStore As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmWorkTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmPhoneNumber As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmSkills As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmEMP_ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmDEP_ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblGrpEmpty As System.Windows.Forms.Label
    Friend WithEvents lblGrpEmptyHeader As System.Windows.Forms.Label
    Friend WithEvents txtGrpName As System.Windows.Forms.TextBox
    Friend WithEvents dgvGRPEmployees As System.Windows.Forms.DataGridView
    Friend WithEvents clmGRP_Check As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clm_GRP_Employee As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_Store As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_WorkTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_PhoneNumber As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_Skills As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_Hidden1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clm_GRP_DEP_ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblGrpName As System.Windows.Forms.Label
    Friend WithEvents tsEmployees As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbtnNewGroup As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRenameGrp As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnDeleteGroup As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblSelect As System.Windows.Forms.Label
    Friend WithEvents cbGroups As System.Windows.Forms.ComboBox
    Friend WithEvents imgListTree As System.Windows.Forms.ImageList
    Friend WithEvents tsGroupEmployees As System.Windows.Forms.ToolStrip
    Friend WithEvents btnGrpSelectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnGrpUnselectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnRemoveFromGrp As System.Windows.Forms.ToolStripButton
End Class
