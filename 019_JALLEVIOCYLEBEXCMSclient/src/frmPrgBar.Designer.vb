<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrgBar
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrgBar))
        Me.lblWaitNotification = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.prgUpdate = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'lblWaitNotification
        '
        resources.ApplyResources(Me.lblWaitNotification, "lblWaitNotification")
        Me.lblWaitNotification.Name = "lblWaitNotification"
        '
        'lblProgress
        '
        resources.ApplyResources(Me.lblProgress, "lblProgress")
        Me.lblProgress.Name = "lblProgress"
        '
        'prgUpdate
        '
        resources.ApplyResources(Me.prgUpdate, "prgUpdate")
        Me.prgUpdate.Name = "prgUpdate"
        '
        'frmPrgBar
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.prgUpdate)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.lblWaitNotification)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmPrgBar"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblWaitNotification As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents prgUpdate As System.Windows.Forms.ProgressBar
End Class
