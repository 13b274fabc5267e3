<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.pbProgress = New System.Windows.Forms.ProgressBar
    Me.lblLoading = New System.Windows.Forms.Label
    Me.btnCancel = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'pbProgress
    '
    Me.pbProgress.Location = New System.Drawing.Point(12, 21)
    Me.pbProgress.Name = "pbProgress"
    Me.pbProgress.Size = New System.Drawing.Size(320, 23)
    Me.pbProgress.TabIndex = 0
    '
    'lblLoading
    '
    Me.lblLoading.AutoSize = True
    Me.lblLoading.Location = New System.Drawing.Point(12, 5)
    Me.lblLoading.Name = "lblLoading"
    Me.lblLoading.Size = New System.Drawing.Size(45, 13)
    Me.lblLoading.TabIndex = 1
    Me.lblLoading.Text = "Loading"
    '
    'btnCancel
    '
    Me.btnCancel.Location = New System.Drawing.Point(257, 49)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(75, 23)
    Me.btnCancel.TabIndex = 3
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'frmProgress
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(344, 76)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.lblLoading)
    Me.Controls.Add(Me.pbProgress)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Name = "frmProgress"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
  Friend WithEvents lblLoading As System.Windows.Forms.Label
  Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
