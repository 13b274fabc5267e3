<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateCMS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdateCMS))
        Me.gbxSendReceive = New System.Windows.Forms.GroupBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnSend = New System.Windows.Forms.Button
        Me.gbxTerminals = New System.Windows.Forms.GroupBox
        Me.chkLstTerminals = New System.Windows.Forms.CheckedListBox
        Me.gbxBraralixToTerminal = New System.Windows.Forms.GroupBox
        Me.chkLstTables = New System.Windows.Forms.CheckedListBox
        Me.mniFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mniExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mniOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mniChgLang = New System.Windows.Forms.ToolStripMenuItem
        Me.mniLangDefault = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mniHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mniAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCMSUpdate = New System.Windows.Forms.MenuStrip
        Me.lnkSelectTerminalsAll = New System.Windows.Forms.LinkLabel
        Me.lnkUnselectTerminals = New System.Windows.Forms.LinkLabel
        Me.gbxSendReceive.SuspendLayout()
        Me.gbxTerminals.SuspendLayout()
        Me.gbxBraralixToTerminal.SuspendLayout()
        Me.mnuCMSUpdate.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxSendReceive
        '
        resources.ApplyResources(Me.gbxSendReceive, "gbxSendReceive")
        Me.gbxSendReceive.Controls.Add(Me.btnClose)
        Me.gbxSendReceive.Controls.Add(Me.btnSend)
        Me.gbxSendReceive.Name = "gbxSendReceive"
        Me.gbxSendReceive.TabStop = False
        '
        'btnClose
        '
        resources.ApplyResources(Me.btnClose, "btnClose")
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Name = "btnClose"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        resources.ApplyResources(Me.btnSend, "btnSend")
        Me.btnSend.Name = "btnSend"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'gbxTerminals
        '
        resources.ApplyResources(Me.gbxTerminals, "gbxTerminals")
        Me.gbxTerminals.Controls.Add(Me.chkLstTerminals)
        Me.gbxTerminals.Name = "gbxTerminals"
        Me.gbxTerminals.TabStop = False
        '
        'chkLstTerminals
        '
        Me.chkLstTerminals.CheckOnClick = True
        resources.ApplyResources(Me.chkLstTerminals, "chkLstTerminals")
        Me.chkLstTerminals.FormattingEnabled = True
        Me.chkLstTerminals.Name = "chkLstTerminals"
        '
        'gbxBraralixToTerminal
        '
        resources.ApplyResources(Me.gbxBraralixToTerminal, "gbxBraralixToTerminal")
        Me.gbxBraralixToTerminal.Controls.Add(Me.chkLstTables)
        Me.gbxBraralixToTerminal.Name = "gbxBraralixToTerminal"
        Me.gbxBraralixToTerminal.TabStop = False
        '
        'chkLstTables
        '
        Me.chkLstTables.CheckOnClick = True
        resources.ApplyResources(Me.chkLstTables, "chkLstTables")
        Me.chkLstTables.FormattingEnabled = True
        Me.chkLstTables.Name = "chkLstTables"
        '
        'mniFile
        '
        Me.mniFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniExit})
        Me.mniFile.Name = "mniFile"
        resources.ApplyResources(Me.mniFile, "mniFile")
        '
        'mniExit
        '
        Me.mniExit.Name = "mniExit"
        resources.ApplyResources(Me.mniExit, "mniExit")
        '
        'mniOptions
        '
        Me.mniOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniChgLang})
        Me.mniOptions.Name = "mniOptions"
        resources.ApplyResources(Me.mniOptions, "mniOptions")
        '
        'mniChgLang
        '
        Me.mniChgLang.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniLangDefault, Me.ToolStripSeparator1})
        Me.mniChgLang.Name = "mniChgLang"
        resources.ApplyResources(Me.mniChgLang, "mniChgLang")
        '
        'mniLangDefault
        '
        Me.mniLangDefault.Name = "mniLangDefault"
        resources.ApplyResources(Me.mniLangDefault, "mniLangDefault")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'mniHelp
        '
        Me.mniHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniAbout})
        Me.mniHelp.Name = "mniHelp"
        resources.ApplyResources(Me.mniHelp, "mniHelp")
        '
        'mniAbout
        '
        Me.mniAbout.Name = "mniAbout"
        resources.ApplyResources(Me.mniAbout, "mniAbout")
        '
        'mnuCMSUpdate
        '
        Me.mnuCMSUpdate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniFile, Me.mniOptions, Me.mniHelp})
        resources.ApplyResources(Me.mnuCMSUpdate, "mnuCMSUpdate")
        Me.mnuCMSUpdate.Name = "mnuCMSUpdate"
        '
        'lnkSelectTerminalsAll
        '
        resources.ApplyResources(Me.lnkSelectTerminalsAll, "lnkSelectTerminalsAll")
        Me.lnkSelectTerminalsAll.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkSelectTerminalsAll.Name = "lnkSelectTerminalsAll"
        Me.lnkSelectTerminalsAll.TabStop = True
        '
        'lnkUnselectTerminals
        '
        resources.ApplyResources(Me.lnkUnselectTerminals, "lnkUnselectTerminals")
        Me.lnkUnselectTerminals.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkUnselectTerminals.Name = "lnkUnselectTerminals"
        Me.lnkUnselectTerminals.TabStop = True
        '
        'frmUpdateCMS
        '
        Me.AcceptButton = Me.btnSend
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.Controls.Add(Me.lnkUnselectTerminals)
        Me.Controls.Add(Me.lnkSelectTerminalsAll)
        Me.Controls.Add(Me.gbxSendReceive)
        Me.Controls.Add(Me.mnuCMSUpdate)
        Me.Controls.Add(Me.gbxBraralixToTerminal)
        Me.Controls.Add(Me.gbxTerminals)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MainMenuStrip = Me.mnuCMSUpdate
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdateCMS"
        Me.gbxSendReceive.ResumeLayout(False)
        Me.gbxTerminals.ResumeLayout(False)
        Me.gbxBraralixToTerminal.ResumeLayout(False)
        Me.mnuCMSUpdate.ResumeLayout(False)
        Me.mnuCMSUpdate.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbxSendReceive As System.Windows.Forms.GroupBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents gbxTerminals As System.Windows.Forms.GroupBox
    Friend WithEvents chkLstTerminals As System.Windows.Forms.CheckedListBox
    Friend WithEvents gbxBraralixToTerminal As System.Windows.Forms.GroupBox
    Friend WithEvents chkLstTables As System.Windows.Forms.CheckedListBox
    Friend WithEvents mniFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniChgLang As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniLangDefault As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mniHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCMSUpdate As System.Windows.Forms.MenuStrip
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lnkSelectTerminalsAll As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkUnselectTerminals As System.Windows.Forms.LinkLabel

End Class
