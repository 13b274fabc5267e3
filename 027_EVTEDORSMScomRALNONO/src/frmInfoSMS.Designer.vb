<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInfoSMS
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInfoSMS))
        Me.txtText = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.errSMS = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.errSMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtText
        '
        Me.txtText.AccessibleDescription = Nothing
        Me.txtText.AccessibleName = Nothing
        resources.ApplyResources(Me.txtText, "txtText")
        Me.txtText.BackgroundImage = Nothing
        Me.errSMS.SetError(Me.txtText, resources.GetString("txtText.Error"))
        Me.txtText.Font = Nothing
        Me.errSMS.SetIconAlignment(Me.txtText, CType(resources.GetObject("txtText.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
        Me.errSMS.SetIconPadding(Me.txtText, CType(resources.GetObject("txtText.IconPadding"), Integer))
        Me.txtText.Name = "txtText"
        '
        'btnOK
        '
        Me.btnOK.AccessibleDescription = Nothing
        Me.btnOK.AccessibleName = Nothing
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.BackgroundImage = Nothing
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.errSMS.SetError(Me.btnOK, resources.GetString("btnOK.Error"))
        Me.btnOK.Font = Nothing
        Me.errSMS.SetIconAlignment(Me.btnOK, CType(resources.GetObject("btnOK.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
        Me.errSMS.SetIconPadding(Me.btnOK, CType(resources.GetObject("btnOK.IconPadding"), Integer))
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleDescription = Nothing
        Me.btnCancel.AccessibleName = Nothing
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.BackgroundImage = Nothing
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.errSMS.SetError(Me.btnCancel, resources.GetString("btnCancel.Error"))
        Me.btnCancel.Font = Nothing
        Me.errSMS.SetIconAlignment(Me.btnCancel, CType(resources.GetObject("btnCancel.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
        Me.errSMS.SetIconPadding(Me.btnCancel, CType(resources.GetObject("btnCancel.IconPadding"), Integer))
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AccessibleDescription = Nothing
        Me.lblStatus.AccessibleName = Nothing
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.errSMS.SetError(Me.lblStatus, resources.GetString("lblStatus.Error"))
        Me.lblStatus.Font = Nothing
        Me.errSMS.SetIconAlignment(Me.lblStatus, CType(resources.GetObject("lblStatus.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
        Me.errSMS.SetIconPadding(Me.lblStatus, CType(resources.GetObject("lblStatus.IconPadding"), Integer))
        Me.lblStatus.Name = "lblStatus"
        '
        'errSMS
        '
        Me.errSMS.ContainerControl = Me
        resources.ApplyResources(Me.errSMS, "errSMS")
        '
        'frmInfoSMS
        '
        Me.AcceptButton = Me.btnOK
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Nothing
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtText)
        Me.Font = Nothing
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmInfoSMS"
        CType(Me.errSMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtText As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents errSMS As System.Windows.Forms.ErrorProvider

End Class
