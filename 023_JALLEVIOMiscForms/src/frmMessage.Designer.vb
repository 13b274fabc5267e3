<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessage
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
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMessage))
    Me.txtErrorText = New System.Windows.Forms.TextBox
    Me.btnClose = New System.Windows.Forms.Button
    Me.pbError = New System.Windows.Forms.PictureBox
    Me.imgIconList = New System.Windows.Forms.ImageList(Me.components)
    Me.lnkShow = New System.Windows.Forms.LinkLabel
    Me.btnYes = New System.Windows.Forms.Button
    Me.btnNo = New System.Windows.Forms.Button
    Me.txtError = New System.Windows.Forms.RichTextBox
    CType(Me.pbError, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'txtErrorText
    '
    Me.txtErrorText.AccessibleDescription = Nothing
    Me.txtErrorText.AccessibleName = Nothing
    resources.ApplyResources(Me.txtErrorText, "txtErrorText")
    Me.txtErrorText.BackgroundImage = Nothing
    Me.txtErrorText.Font = Nothing
    Me.txtErrorText.Name = "txtErrorText"
    Me.txtErrorText.ReadOnly = True
    '
    'btnClose
    '
    Me.btnClose.AccessibleDescription = Nothing
    Me.btnClose.AccessibleName = Nothing
    resources.ApplyResources(Me.btnClose, "btnClose")
    Me.btnClose.BackgroundImage = Nothing
    Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnClose.Font = Nothing
    Me.btnClose.Name = "btnClose"
    Me.btnClose.UseVisualStyleBackColor = True
    '
    'pbError
    '
    Me.pbError.AccessibleDescription = Nothing
    Me.pbError.AccessibleName = Nothing
    resources.ApplyResources(Me.pbError, "pbError")
    Me.pbError.BackgroundImage = Nothing
    Me.pbError.Font = Nothing
    Me.pbError.ImageLocation = Nothing
    Me.pbError.Name = "pbError"
    Me.pbError.TabStop = False
    '
    'imgIconList
    '
    Me.imgIconList.ImageStream = CType(resources.GetObject("imgIconList.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.imgIconList.TransparentColor = System.Drawing.Color.Transparent
    Me.imgIconList.Images.SetKeyName(0, "Symbol-Error.png")
    Me.imgIconList.Images.SetKeyName(1, "Symbol-Check.png")
    Me.imgIconList.Images.SetKeyName(2, "Symbol-Exclamation.png")
    '
    'lnkShow
    '
    Me.lnkShow.AccessibleDescription = Nothing
    Me.lnkShow.AccessibleName = Nothing
    resources.ApplyResources(Me.lnkShow, "lnkShow")
    Me.lnkShow.Font = Nothing
    Me.lnkShow.Name = "lnkShow"
    Me.lnkShow.TabStop = True
    '
    'btnYes
    '
    Me.btnYes.AccessibleDescription = Nothing
    Me.btnYes.AccessibleName = Nothing
    resources.ApplyResources(Me.btnYes, "btnYes")
    Me.btnYes.BackgroundImage = Nothing
    Me.btnYes.DialogResult = System.Windows.Forms.DialogResult.Yes
    Me.btnYes.Font = Nothing
    Me.btnYes.Name = "btnYes"
    Me.btnYes.UseVisualStyleBackColor = True
    '
    'btnNo
    '
    Me.btnNo.AccessibleDescription = Nothing
    Me.btnNo.AccessibleName = Nothing
    resources.ApplyResources(Me.btnNo, "btnNo")
    Me.btnNo.BackgroundImage = Nothing
    Me.btnNo.DialogResult = System.Windows.Forms.DialogResult.No
    Me.btnNo.Font = Nothing
    Me.btnNo.Name = "btnNo"
    Me.btnNo.UseVisualStyleBackColor = True
    '
    'txtError
    '
    Me.txtError.AccessibleDescription = Nothing
    Me.txtError.AccessibleName = Nothing
    resources.ApplyResources(Me.txtError, "txtError")
    Me.txtError.BackColor = System.Drawing.SystemColors.Control
    Me.txtError.BackgroundImage = Nothing
    Me.txtError.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.txtError.Font = Nothing
    Me.txtError.Name = "txtError"
    '
    'frmMessage
    '
    Me.AccessibleDescription = Nothing
    Me.AccessibleName = Nothing
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImage = Nothing
    Me.Controls.Add(Me.txtError)
    Me.Controls.Add(Me.btnNo)
    Me.Controls.Add(Me.btnYes)
    Me.Controls.Add(Me.lnkShow)
    Me.Controls.Add(Me.pbError)
    Me.Controls.Add(Me.btnClose)
    Me.Controls.Add(Me.txtErrorText)
    Me.Font = Nothing
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmMessage"
    Me.ShowInTaskbar = False
    CType(Me.pbError, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents txtErrorText As System.Windows.Forms.TextBox
  Friend WithEvents btnClose As System.Windows.Forms.Button
  Friend WithEvents pbError As System.Windows.Forms.PictureBox
  Friend WithEvents imgIconList As System.Windows.Forms.ImageList
  Friend WithEvents lnkShow As System.Windows.Forms.LinkLabel
  Friend WithEvents btnYes As System.Windows.Forms.Button
  Friend WithEvents btnNo As System.Windows.Forms.Button
  Friend WithEvents txtError As System.Windows.Forms.RichTextBox
End Class
