<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSMSsendingSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSMSsendingSettings))
        Me.ctrlSettings = New System.Windows.Forms.TabControl()
        Me.tpgSchSMS = New System.Windows.Forms.TabPage()
        Me.chkShowName = New System.Windows.Forms.CheckBox()
        Me.grBoxStartingWeek = New System.Windows.Forms.GroupBox()
        Me.rBtnNexWeek = New System.Windows.Forms.RadioButton()
        Me.rBtnCurrentWeek = New System.Windows.Forms.RadioButton()
        Me.lblWeekRange = New System.Windows.Forms.Label()
        Me.numWeekRange = New System.Windows.Forms.NumericUpDown()
        Me.tpgRemoting = New System.Windows.Forms.TabPage()
        Me.txtRemotingURL = New System.Windows.Forms.TextBox()
        Me.lblRemotingURL = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ctrlSettings.SuspendLayout()
        Me.tpgSchSMS.SuspendLayout()
        Me.grBoxStartingWeek.SuspendLayout()
        CType(Me.numWeekRange, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpgRemoting.SuspendLayout()
        Me.SuspendLayout()
        '
        'ctrlSettings
        '
        Me.ctrlSettings.AccessibleDescription = Nothing
        Me.ctrlSettings.AccessibleName = Nothing
        resources.ApplyResources(Me.ctrlSettings, "ctrlSettings")
        Me.ctrlSettings.BackgroundImage = Nothing
        Me.ctrlSettings.Controls.Add(Me.tpgSchSMS)
        Me.ctrlSettings.Controls.Add(Me.tpgRemoting)
        Me.ctrlSettings.Font = Nothing
        Me.ctrlSettings.Name = "ctrlSettings"
        Me.ctrlSettings.SelectedIndex = 0
        '
        'tpgSchSMS
        '
        Me.tpgSchSMS.AccessibleDescription = Nothing
        Me.tpgSchSMS.AccessibleName = Nothing
        resources.ApplyResources(Me.tpgSchSMS, "tpgSchSMS")
        Me.tpgSchSMS.BackgroundImage = Nothing
        Me.tpgSchSMS.Controls.Add(Me.chkShowName)
        Me.tpgSchSMS.Controls.Add(Me.grBoxStartingWeek)
        Me.tpgSchSMS.Controls.Add(Me.lblWeekRange)
        Me.tpgSchSMS.Controls.Add(Me.numWeekRange)
        Me.tpgSchSMS.Font = Nothing
        Me.tpgSchSMS.Name = "tpgSchSMS"
        Me.tpgSchSMS.UseVisualStyleBackColor = True
        '
        'chkShowName
        '
        Me.chkShowName.AccessibleDescription = Nothing
        Me.chkShowName.AccessibleName = Nothing
        resources.ApplyResources(Me.chkShowName, "chkShowName")
        Me.chkShowName.BackgroundImage = Nothing
        Me.chkShowName.Font = Nothing
        Me.chkShowName.Name = "chkShowName"
        Me.chkShowName.UseVisualStyleBackColor = True
        '
        'grBoxStartingWeek
        '
        Me.grBoxStartingWeek.AccessibleDescription = Nothing
        Me.grBoxStartingWeek.AccessibleName = Nothing
        resources.ApplyResources(Me.grBoxStartingWeek, "grBoxStartingWeek")
        Me.grBoxStartingWeek.BackgroundImage = Nothing
        Me.grBoxStartingWeek.Controls.Add(Me.rBtnNexWeek)
        Me.grBoxStartingWeek.Controls.Add(Me.rBtnCurrentWeek)
        Me.grBoxStartingWeek.Font = Nothing
        Me.grBoxStartingWeek.Name = "grBoxStartingWeek"
        Me.grBoxStartingWeek.TabStop = False
        '
        'rBtnNexWeek
        '
        Me.rBtnNexWeek.AccessibleDescription = Nothing
        Me.rBtnNexWeek.AccessibleName = Nothing
        resources.ApplyResources(Me.rBtnNexWeek, "rBtnNexWeek")
        Me.rBtnNexWeek.BackgroundImage = Nothing
        Me.rBtnNexWeek.Font = Nothing
        Me.rBtnNexWeek.Name = "rBtnNexWeek"
        Me.rBtnNexWeek.TabStop = True
        Me.rBtnNexWeek.UseVisualStyleBackColor = True
        '
        'rBtnCurrentWeek
        '
        Me.rBtnCurrentWeek.AccessibleDescription = Nothing
        Me.rBtnCurrentWeek.AccessibleName = Nothing
        resources.ApplyResources(Me.rBtnCurrentWeek, "rBtnCurrentWeek")
        Me.rBtnCurrentWeek.BackgroundImage = Nothing
        Me.rBtnCurrentWeek.Font = Nothing
        Me.rBtnCurrentWeek.Name = "rBtnCurrentWeek"
        Me.rBtnCurrentWeek.TabStop = True
        Me.rBtnCurrentWeek.UseVisualStyleBackColor = True
        '
        'lblWeekRange
        '
        Me.lblWeekRange.AccessibleDescription = Nothing
        Me.lblWeekRange.AccessibleName = Nothing
        resources.ApplyResources(Me.lblWeekRange, "lblWeekRange")
        Me.lblWeekRange.Font = Nothing
        Me.lblWeekRange.Name = "lblWeekRange"
        '
        'numWeekRange
        '
        Me.numWeekRange.AccessibleDescription = Nothing
        Me.numWeekRange.AccessibleName = Nothing
        resources.ApplyResources(Me.numWeekRange, "numWeekRange")
        Me.numWeekRange.Font = Nothing
        Me.numWeekRange.Maximum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.numWeekRange.Name = "numWeekRange"
        Me.numWeekRange.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'tpgRemoting
        '
        Me.tpgRemoting.AccessibleDescription = Nothing
        Me.tpgRemoting.AccessibleName = Nothing
        resources.ApplyResources(Me.tpgRemoting, "tpgRemoting")
        Me.tpgRemoting.BackgroundImage = Nothing
        Me.tpgRemoting.Controls.Add(Me.txtRemotingURL)
        Me.tpgRemoting.Controls.Add(Me.lblRemotingURL)
        Me.tpgRemoting.Font = Nothing
        Me.tpgRemoting.Name = "tpgRemoting"
        Me.tpgRemoting.UseVisualStyleBackColor = True
        '
        'txtRemotingURL
        '
        Me.txtRemotingURL.AccessibleDescription = Nothing
        Me.txtRemotingURL.AccessibleName = Nothing
        resources.ApplyResources(Me.txtRemotingURL, "txtRemotingURL")
        Me.txtRemotingURL.BackgroundImage = Nothing
        Me.txtRemotingURL.Font = Nothing
        Me.txtRemotingURL.Name = "txtRemotingURL"
        '
        'lblRemotingURL
        '
        Me.lblRemotingURL.AccessibleDescription = Nothing
        Me.lblRemotingURL.AccessibleName = Nothing
        resources.ApplyResources(Me.lblRemotingURL, "lblRemotingURL")
        Me.lblRemotingURL.Font = Nothing
        Me.lblRemotingURL.Name = "lblRemotingURL"
        '
        'btnSave
        '
        Me.btnSave.AccessibleDescription = Nothing
        Me.btnSave.AccessibleName = Nothing
        resources.ApplyResources(Me.btnSave, "btnSave")
        Me.btnSave.BackgroundImage = Nothing
        Me.btnSave.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSave.Font = Nothing
        Me.btnSave.Name = "btnSave"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleDescription = Nothing
        Me.btnCancel.AccessibleName = Nothing
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.BackgroundImage = Nothing
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = Nothing
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmSMSsendingSettings
        '
        Me.AcceptButton = Me.btnSave
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Nothing
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.ctrlSettings)
        Me.Font = Nothing
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSMSsendingSettings"
        Me.ctrlSettings.ResumeLayout(False)
        Me.tpgSchSMS.ResumeLayout(False)
        Me.tpgSchSMS.PerformLayout()
        Me.grBoxStartingWeek.ResumeLayout(False)
        Me.grBoxStartingWeek.PerformLayout()
        CType(Me.numWeekRange, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpgRemoting.ResumeLayout(False)
        Me.tpgRemoting.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctrlSettings As System.Windows.Forms.TabControl
    Friend WithEvents tpgSchSMS As System.Windows.Forms.TabPage
    Friend WithEvents tpgRemoting As System.Windows.Forms.TabPage
    Friend WithEvents lblWeekRange As System.Windows.Forms.Label
    Friend WithEvents numWeekRange As System.Windows.Forms.NumericUpDown
    Friend WithEvents grBoxStartingWeek As System.Windows.Forms.GroupBox
    Friend WithEvents rBtnNexWeek As System.Windows.Forms.RadioButton
    Friend WithEvents rBtnCurrentWeek As System.Windows.Forms.RadioButton
    Friend WithEvents txtRemotingURL As System.Windows.Forms.TextBox
    Friend WithEvents lblRemotingURL As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkShowName As System.Windows.Forms.CheckBox

End Class
