<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.tcDepartments = New System.Windows.Forms.TabControl()
        Me.tpActive = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tsActive = New System.Windows.Forms.ToolStrip()
        Me.tsbtnActiveNew = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnActiveEdit = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnActiveDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnActiveRefresh = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnGroupActive = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnUnGroupActive = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnTest = New System.Windows.Forms.ToolStripButton()
        Me.cbActiveGroups = New System.Windows.Forms.ComboBox()
        Me.cbActiveRoots = New System.Windows.Forms.ComboBox()
        Me.tdbgActive = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.tpDisabled = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tsInactive = New System.Windows.Forms.ToolStrip()
        Me.tsbtnRestoreInactive = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnInactiveEdit = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnRefreshInactive = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnGroupInactive = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnUnGroupInactive = New System.Windows.Forms.ToolStripButton()
        Me.tdbgInactive = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cbInactiveGroups = New System.Windows.Forms.ComboBox()
        Me.cbInactiveRoots = New System.Windows.Forms.ComboBox()
        Me.cMenuActiveTDBGrid = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsiNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsiEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsiDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cMenuInactiveTDBGrid = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsiInactiveRestore = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsiInactiveEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.stsMain = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslblDepCountCaption = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslblDepCountText = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslblVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tstlblVersionString = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MenuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowDepartmentTreeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowAllDepartmentTreeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tcDepartments.SuspendLayout()
        Me.tpActive.SuspendLayout()
        Me.tsActive.SuspendLayout()
        CType(Me.tdbgActive, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpDisabled.SuspendLayout()
        Me.tsInactive.SuspendLayout()
        CType(Me.tdbgInactive, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cMenuActiveTDBGrid.SuspendLayout()
        Me.cMenuInactiveTDBGrid.SuspendLayout()
        Me.stsMain.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcDepartments
        '
        resources.ApplyResources(Me.tcDepartments, "tcDepartments")
        Me.tcDepartments.Controls.Add(Me.tpActive)
        Me.tcDepartments.Controls.Add(Me.tpDisabled)
        Me.tcDepartments.Name = "tcDepartments"
        Me.tcDepartments.SelectedIndex = 0
        '
        'tpActive
        '
        Me.tpActive.Controls.Add(Me.Label2)
        Me.tpActive.Controls.Add(Me.Label1)
        Me.tpActive.Controls.Add(Me.tsActive)
        Me.tpActive.Controls.Add(Me.cbActiveGroups)
        Me.tpActive.Controls.Add(Me.cbActiveRoots)
        Me.tpActive.Controls.Add(Me.tdbgActive)
        resources.ApplyResources(Me.tpActive, "tpActive")
        Me.tpActive.Name = "tpActive"
        Me.tpActive.UseVisualStyleBackColor = True
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'tsActive
        '
        Me.tsActive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnActiveNew, Me.tsbtnActiveEdit, Me.tsbtnActiveDelete, Me.ToolStripSeparator1, Me.tsbtnActiveRefresh, Me.tsbtnGroupActive, Me.tsbtnUnGroupActive, Me.tsbtnTest})
        resources.ApplyResources(Me.tsActive, "tsActive")
        Me.tsActive.Name = "tsActive"
        '
        'tsbtnActiveNew
        '
        resources.ApplyResources(Me.tsbtnActiveNew, "tsbtnActiveNew")
        Me.tsbtnActiveNew.Name = "tsbtnActiveNew"
        '
        'tsbtnActiveEdit
        '
        resources.ApplyResources(Me.tsbtnActiveEdit, "tsbtnActiveEdit")
        Me.tsbtnActiveEdit.Name = "tsbtnActiveEdit"
        '
        'tsbtnActiveDelete
        '
        resources.ApplyResources(Me.tsbtnActiveDelete, "tsbtnActiveDelete")
        Me.tsbtnActiveDelete.Name = "tsbtnActiveDelete"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'tsbtnActiveRefresh
        '
        resources.ApplyResources(Me.tsbtnActiveRefresh, "tsbtnActiveRefresh")
        Me.tsbtnActiveRefresh.Name = "tsbtnActiveRefresh"
        '
        'tsbtnGroupActive
        '
        resources.ApplyResources(Me.tsbtnGroupActive, "tsbtnGroupActive")
        Me.tsbtnGroupActive.Name = "tsbtnGroupActive"
        '
        'tsbtnUnGroupActive
        '
        resources.ApplyResources(Me.tsbtnUnGroupActive, "tsbtnUnGroupActive")
        Me.tsbtnUnGroupActive.Name = "tsbtnUnGroupActive"
        '
        'tsbtnTest
        '
        resources.ApplyResources(Me.tsbtnTest, "tsbtnTest")
        Me.tsbtnTest.Name = "tsbtnTest"
        '
        'cbActiveGroups
        '
        Me.cbActiveGroups.DisplayMember = "NAME"
        Me.cbActiveGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbActiveGroups.FormattingEnabled = True
        resources.ApplyResources(Me.cbActiveGroups, "cbActiveGroups")
        Me.cbActiveGroups.Name = "cbActiveGroups"
        Me.cbActiveGroups.ValueMember = "ID"
        '
        'cbActiveRoots
        '
        Me.cbActiveRoots.DisplayMember = "NAME"
        Me.cbActiveRoots.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbActiveRoots.FormattingEnabled = True
        resources.ApplyResources(Me.cbActiveRoots, "cbActiveRoots")
        Me.cbActiveRoots.Name = "cbActiveRoots"
        Me.cbActiveRoots.ValueMember = "ID"
        '
        'tdbgActive
        '
        resources.ApplyResources(Me.tdbgActive, "tdbgActive")
        Me.tdbgActive.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbgActive.DataView = C1.Win.C1TrueDBGrid.DataViewEnum.GroupBy
        Me.tdbgActive.Images.Add(CType(resources.GetObject("tdbgActive.Images"), System.Drawing.Image))
        Me.tdbgActive.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
        Me.tdbgActive.Name = "tdbgActive"
        Me.tdbgActive.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbgActive.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbgActive.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbgActive.PrintInfo.PageSettings = CType(resources.GetObject("tdbgActive.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbgActive.PropBag = resources.GetString("tdbgActive.PropBag")
        '
        'tpDisabled
        '
        Me.tpDisabled.Controls.Add(Me.Label4)
        Me.tpDisabled.Controls.Add(Me.Label3)
        Me.tpDisabled.Controls.Add(Me.tsInactive)
        Me.tpDisabled.Controls.Add(Me.tdbgInactive)
        Me.tpDisabled.Controls.Add(Me.cbInactiveGroups)
        Me.tpDisabled.Controls.Add(Me.cbInactiveRoots)
        resources.ApplyResources(Me.tpDisabled, "tpDisabled")
        Me.tpDisabled.Name = "tpDisabled"
        Me.tpDisabled.UseVisualStyleBackColor = True
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'tsInactive
        '
        Me.tsInactive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnRestoreInactive, Me.tsbtnInactiveEdit, Me.ToolStripSeparator3, Me.tsbtnRefreshInactive, Me.tsbtnGroupInactive, Me.tsbtnUnGroupInactive})
        resources.ApplyResources(Me.tsInactive, "tsInactive")
        Me.tsInactive.Name = "tsInactive"
        '
        'tsbtnRestoreInactive
        '
        resources.ApplyResources(Me.tsbtnRestoreInactive, "tsbtnRestoreInactive")
        Me.tsbtnRestoreInactive.Name = "tsbtnRestoreInactive"
        '
        'tsbtnInactiveEdit
        '
        resources.ApplyResources(Me.tsbtnInactiveEdit, "tsbtnInactiveEdit")
        Me.tsbtnInactiveEdit.Name = "tsbtnInactiveEdit"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'tsbtnRefreshInactive
        '
        resources.ApplyResources(Me.tsbtnRefreshInactive, "tsbtnRefreshInactive")
        Me.tsbtnRefreshInactive.Name = "tsbtnRefreshInactive"
        '
        'tsbtnGroupInactive
        '
        resources.ApplyResources(Me.tsbtnGroupInactive, "tsbtnGroupInactive")
        Me.tsbtnGroupInactive.Name = "tsbtnGroupInactive"
        '
        'tsbtnUnGroupInactive
        '
        resources.ApplyResources(Me.tsbtnUnGroupInactive, "tsbtnUnGroupInactive")
        Me.tsbtnUnGroupInactive.Name = "tsbtnUnGroupInactive"
        '
        'tdbgInactive
        '
        Me.tdbgInactive.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        resources.ApplyResources(Me.tdbgInactive, "tdbgInactive")
        Me.tdbgInactive.DataView = C1.Win.C1TrueDBGrid.DataViewEnum.GroupBy
        Me.tdbgInactive.Images.Add(CType(resources.GetObject("tdbgInactive.Images"), System.Drawing.Image))
        Me.tdbgInactive.Name = "tdbgInactive"
        Me.tdbgInactive.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbgInactive.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbgInactive.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbgInactive.PrintInfo.PageSettings = CType(resources.GetObject("tdbgInactive.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbgInactive.PropBag = resources.GetString("tdbgInactive.PropBag")
        '
        'cbInactiveGroups
        '
        Me.cbInactiveGroups.DisplayMember = "NAME"
        Me.cbInactiveGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbInactiveGroups.FormattingEnabled = True
        resources.ApplyResources(Me.cbInactiveGroups, "cbInactiveGroups")
        Me.cbInactiveGroups.Name = "cbInactiveGroups"
        Me.cbInactiveGroups.ValueMember = "ID"
        '
        'cbInactiveRoots
        '
        Me.cbInactiveRoots.DisplayMember = "NAME"
        Me.cbInactiveRoots.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbInactiveRoots.FormattingEnabled = True
        resources.ApplyResources(Me.cbInactiveRoots, "cbInactiveRoots")
        Me.cbInactiveRoots.Name = "cbInactiveRoots"
        Me.cbInactiveRoots.ValueMember = "ID"
        '
        'cMenuActiveTDBGrid
        '
        Me.cMenuActiveTDBGrid.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsiNew, Me.tsiEdit, Me.tsiDelete})
        Me.cMenuActiveTDBGrid.Name = "cMenuTDBGrid"
        resources.ApplyResources(Me.cMenuActiveTDBGrid, "cMenuActiveTDBGrid")
        '
        'tsiNew
        '
        Me.tsiNew.Name = "tsiNew"
        resources.ApplyResources(Me.tsiNew, "tsiNew")
        '
        'tsiEdit
        '
        resources.ApplyResources(Me.tsiEdit, "tsiEdit")
        Me.tsiEdit.Name = "tsiEdit"
        '
        'tsiDelete
        '
        resources.ApplyResources(Me.tsiDelete, "tsiDelete")
        Me.tsiDelete.Name = "tsiDelete"
        '
        'ToolStripButton1
        '
        resources.ApplyResources(Me.ToolStripButton1, "ToolStripButton1")
        Me.ToolStripButton1.Name = "ToolStripButton1"
        '
        'ToolStripButton2
        '
        resources.ApplyResources(Me.ToolStripButton2, "ToolStripButton2")
        Me.ToolStripButton2.Name = "ToolStripButton2"
        '
        'ToolStripButton3
        '
        resources.ApplyResources(Me.ToolStripButton3, "ToolStripButton3")
        Me.ToolStripButton3.Name = "ToolStripButton3"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'cMenuInactiveTDBGrid
        '
        Me.cMenuInactiveTDBGrid.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsiInactiveRestore, Me.tsiInactiveEdit})
        Me.cMenuInactiveTDBGrid.Name = "cMenuTDBGrid"
        resources.ApplyResources(Me.cMenuInactiveTDBGrid, "cMenuInactiveTDBGrid")
        '
        'tsiInactiveRestore
        '
        resources.ApplyResources(Me.tsiInactiveRestore, "tsiInactiveRestore")
        Me.tsiInactiveRestore.Name = "tsiInactiveRestore"
        '
        'tsiInactiveEdit
        '
        resources.ApplyResources(Me.tsiInactiveEdit, "tsiInactiveEdit")
        Me.tsiInactiveEdit.Name = "tsiInactiveEdit"
        '
        'stsMain
        '
        Me.stsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.tsslblDepCountCaption, Me.tsslblDepCountText, Me.tsslblVersion, Me.tstlblVersionString})
        resources.ApplyResources(Me.stsMain, "stsMain")
        Me.stsMain.Name = "stsMain"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        resources.ApplyResources(Me.ToolStripStatusLabel1, "ToolStripStatusLabel1")
        Me.ToolStripStatusLabel1.Spring = True
        '
        'tsslblDepCountCaption
        '
        Me.tsslblDepCountCaption.Name = "tsslblDepCountCaption"
        resources.ApplyResources(Me.tsslblDepCountCaption, "tsslblDepCountCaption")
        '
        'tsslblDepCountText
        '
        resources.ApplyResources(Me.tsslblDepCountText, "tsslblDepCountText")
        Me.tsslblDepCountText.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslblDepCountText.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tsslblDepCountText.Name = "tsslblDepCountText"
        '
        'tsslblVersion
        '
        Me.tsslblVersion.Name = "tsslblVersion"
        resources.ApplyResources(Me.tsslblVersion, "tsslblVersion")
        '
        'tstlblVersionString
        '
        resources.ApplyResources(Me.tstlblVersionString, "tstlblVersionString")
        Me.tstlblVersionString.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tstlblVersionString.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tstlblVersionString.Name = "tstlblVersionString"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'MenuToolStripMenuItem
        '
        Me.MenuToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowDepartmentTreeToolStripMenuItem, Me.ShowAllDepartmentTreeToolStripMenuItem})
        Me.MenuToolStripMenuItem.Name = "MenuToolStripMenuItem"
        resources.ApplyResources(Me.MenuToolStripMenuItem, "MenuToolStripMenuItem")
        '
        'ShowDepartmentTreeToolStripMenuItem
        '
        Me.ShowDepartmentTreeToolStripMenuItem.Name = "ShowDepartmentTreeToolStripMenuItem"
        resources.ApplyResources(Me.ShowDepartmentTreeToolStripMenuItem, "ShowDepartmentTreeToolStripMenuItem")
        '
        'ShowAllDepartmentTreeToolStripMenuItem
        '
        Me.ShowAllDepartmentTreeToolStripMenuItem.Name = "ShowAllDepartmentTreeToolStripMenuItem"
        resources.ApplyResources(Me.ShowAllDepartmentTreeToolStripMenuItem, "ShowAllDepartmentTreeToolStripMenuItem")
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label5.ForeColor = System.Drawing.Color.Green
        Me.Label5.Name = "Label5"
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.stsMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.tcDepartments)
        Me.Controls.Add(Me.Label5)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.tcDepartments.ResumeLayout(False)
        Me.tpActive.ResumeLayout(False)
        Me.tpActive.PerformLayout()
        Me.tsActive.ResumeLayout(False)
        Me.tsActive.PerformLayout()
        CType(Me.tdbgActive, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpDisabled.ResumeLayout(False)
        Me.tpDisabled.PerformLayout()
        Me.tsInactive.ResumeLayout(False)
        Me.tsInactive.PerformLayout()
        CType(Me.tdbgInactive, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cMenuActiveTDBGrid.ResumeLayout(False)
        Me.cMenuInactiveTDBGrid.ResumeLayout(False)
        Me.stsMain.ResumeLayout(False)
        Me.stsMain.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tcDepartments As System.Windows.Forms.TabControl
    Friend WithEvents tpActive As System.Windows.Forms.TabPage
    Friend WithEvents tdbgActive As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tpDisabled As System.Windows.Forms.TabPage
    Friend WithEvents cbActiveGroups As System.Windows.Forms.ComboBox
    Friend WithEvents cbActiveRoots As System.Windows.Forms.ComboBox
    Friend WithEvents tdbgInactive As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cbInactiveGroups As System.Windows.Forms.ComboBox
    Friend WithEvents cbInactiveRoots As System.Windows.Forms.ComboBox
    Friend WithEvents cMenuActiveTDBGrid As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsiNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsiEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsiDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsActive As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbtnActiveNew As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnActiveEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnActiveDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsInactive As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbtnInactiveEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbtnRestoreInactive As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tsbtnActiveRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents cMenuInactiveTDBGrid As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsiInactiveRestore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsiInactiveEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stsMain As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslblVersion As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MenuToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowDepartmentTreeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowAllDepartmentTreeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsslblDepCountCaption As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslblDepCountText As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tstlblVersionString As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsbtnGroupActive As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnTest As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnRefreshInactive As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnGroupInactive As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnUnGroupActive As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnUnGroupInactive As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
