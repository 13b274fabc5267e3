<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFinishThreads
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
        Me.components = New System.ComponentModel.Container
        Me.lblMessage = New System.Windows.Forms.Label
        Me.tmrCheckThreads = New System.Windows.Forms.Timer(Me.components)
        Me.btnAbortThread = New System.Windows.Forms.Button
        Me.prgTimer = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(80, 20)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(299, 51)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "Some jobs are still active. Trying to finish them gently."
        '
        'tmrCheckThreads
        '
        Me.tmrCheckThreads.Interval = 1000
        '
        'btnAbortThread
        '
        Me.btnAbortThread.Enabled = False
        Me.btnAbortThread.Location = New System.Drawing.Point(90, 107)
        Me.btnAbortThread.Name = "btnAbortThread"
        Me.btnAbortThread.Size = New System.Drawing.Size(222, 23)
        Me.btnAbortThread.TabIndex = 1
        Me.btnAbortThread.Text = "Abort background jobs"
        Me.btnAbortThread.UseVisualStyleBackColor = True
        '
        'prgTimer
        '
        Me.prgTimer.Location = New System.Drawing.Point(12, 78)
        Me.prgTimer.Name = "prgTimer"
        Me.prgTimer.Size = New System.Drawing.Size(367, 23)
        Me.prgTimer.TabIndex = 2
        Me.prgTimer.Visible = False
        '
        'frmFinishThreads
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(391, 136)
        Me.Controls.Add(Me.prgTimer)
        Me.Controls.Add(Me.btnAbortThread)
        Me.Controls.Add(Me.lblMessage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFinishThreads"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Finishing jobs"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents tmrCheckThreads As System.Windows.Forms.Timer
    Friend WithEvents btnAbortThread As System.Windows.Forms.Button
    Friend WithEvents prgTimer As System.Windows.Forms.ProgressBar
End Class
