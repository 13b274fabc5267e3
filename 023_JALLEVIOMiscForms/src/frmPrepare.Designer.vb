<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrepare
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrepare))
    Me.lstLogBox = New System.Windows.Forms.ListBox
    Me.btnOk = New System.Windows.Forms.Button
    Me.txtErrorBody = New System.Windows.Forms.TextBox
    Me.SuspendLayout()
    '
    'lstLogBox
    '
    Me.lstLogBox.FormattingEnabled = True
    resources.ApplyResources(Me.lstLogBox, "lstLogBox")
    Me.lstLogBox.Name = "lstLogBox"
    '
    'btnOk
    '
    Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
    resources.ApplyResources(Me.btnOk, "btnOk")
    Me.btnOk.Name = "btnOk"
    Me.btnOk.UseVisualStyleBackColor = True
    '
    'txtErrorBody
    '
    resources.ApplyResources(Me.txtErrorBody, "txtErrorBody")
    Me.txtErrorBody.Name = "txtErrorBody"
    Me.txtErrorBody.ReadOnly = True
    '
    'frmPrepare
    '
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.txtErrorBody)
    Me.Controls.Add(Me.btnOk)
    Me.Controls.Add(Me.lstLogBox)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmPrepare"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents lstLogBox As System.Windows.Forms.ListBox
  Friend WithEvents btnOk As System.Windows.Forms.Button
  Friend WithEvents txtErrorBody As System.Windows.Forms.TextBox
End Class
