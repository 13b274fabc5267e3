<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendData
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSendData))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grdReport = New System.Windows.Forms.DataGridView
        Me.tmrCloseForm = New System.Windows.Forms.Timer(Me.components)
        Me.lblProgressCreg = New System.Windows.Forms.Label
        Me.lblWaitNotification = New System.Windows.Forms.Label
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.prgUpdateCreg = New System.Windows.Forms.ProgressBar
        Me.tmrPrgBar = New System.Windows.Forms.Timer(Me.components)
        Me.prgUpdateWeb = New System.Windows.Forms.ProgressBar
        Me.lblWebUpdateStatus = New System.Windows.Forms.Label
        CType(Me.grdReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'grdReport
        '
        Me.grdReport.AllowUserToAddRows = False
        Me.grdReport.AllowUserToDeleteRows = False
        Me.grdReport.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdReport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        resources.ApplyResources(Me.grdReport, "grdReport")
        Me.grdReport.Name = "grdReport"
        Me.grdReport.ReadOnly = True
        Me.grdReport.RowHeadersVisible = False
        '
        'tmrCloseForm
        '
        Me.tmrCloseForm.Interval = 500
        '
        'lblProgressCreg
        '
        resources.ApplyResources(Me.lblProgressCreg, "lblProgressCreg")
        Me.lblProgressCreg.Name = "lblProgressCreg"
        '
        'lblWaitNotification
        '
        resources.ApplyResources(Me.lblWaitNotification, "lblWaitNotification")
        Me.lblWaitNotification.Name = "lblWaitNotification"
        '
        'tmrStart
        '
        Me.tmrStart.Interval = 2000
        '
        'prgUpdateCreg
        '
        resources.ApplyResources(Me.prgUpdateCreg, "prgUpdateCreg")
        Me.prgUpdateCreg.Name = "prgUpdateCreg"
        '
        'tmrPrgBar
        '
        Me.tmrPrgBar.Interval = 1000
        '
        'prgUpdateWeb
        '
        resources.ApplyResources(Me.prgUpdateWeb, "prgUpdateWeb")
        Me.prgUpdateWeb.Name = "prgUpdateWeb"
        '
        'lblWebUpdateStatus
        '
        resources.ApplyResources(Me.lblWebUpdateStatus, "lblWebUpdateStatus")
        Me.lblWebUpdateStatus.Name = "lblWebUpdateStatus"
        '
        'frmSendData
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.lblWebUpdateStatus)
        Me.Controls.Add(Me.prgUpdateWeb)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.grdReport)
        Me.Controls.Add(Me.lblProgressCreg)
        Me.Controls.Add(Me.lblWaitNotification)
        Me.Controls.Add(Me.prgUpdateCreg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSendData"
        CType(Me.grdReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grdReport As System.Windows.Forms.DataGridView
    Friend WithEvents tmrCloseForm As System.Windows.Forms.Timer
    Friend WithEvents lblProgressCreg As System.Windows.Forms.Label
    Friend WithEvents lblWaitNotification As System.Windows.Forms.Label
    Friend WithEvents tmrStart As System.Windows.Forms.Timer
    Friend WithEvents prgUpdateCreg As System.Windows.Forms.ProgressBar
    Friend WithEvents tmrPrgBar As System.Windows.Forms.Timer
    Friend WithEvents prgUpdateWeb As System.Windows.Forms.ProgressBar
    Friend WithEvents lblWebUpdateStatus As System.Windows.Forms.Label
End Class
