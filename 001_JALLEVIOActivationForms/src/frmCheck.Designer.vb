<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCheck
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCheck))
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnBack = New System.Windows.Forms.Button
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.pcIntall = New System.Windows.Forms.PictureBox
        Me.lblTitle = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.pbCheck = New System.Windows.Forms.ProgressBar
        Me.pnlLicensecontrols = New System.Windows.Forms.Panel
        Me.txtLicense = New System.Windows.Forms.TextBox
        Me.linkEmail = New System.Windows.Forms.LinkLabel
        Me.lblInformation = New System.Windows.Forms.Label
        Me.lblSupport = New System.Windows.Forms.Label
        Me.linkWeb = New System.Windows.Forms.LinkLabel
        Me.lblTopMessage = New System.Windows.Forms.Label
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.bgwCheck = New System.ComponentModel.BackgroundWorker
        Me.pnlTop.SuspendLayout()
        CType(Me.pcIntall, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.pnlLicensecontrols.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnNext
        '
        resources.ApplyResources(Me.btnNext, "btnNext")
        Me.btnNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnNext.Name = "btnNext"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        resources.ApplyResources(Me.btnBack, "btnBack")
        Me.btnBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnBack.Name = "btnBack"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'pnlTop
        '
        Me.pnlTop.BackgroundImage = My.Resources.Resources.color_sample
        Me.pnlTop.Controls.Add(Me.pcIntall)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        resources.ApplyResources(Me.pnlTop, "pnlTop")
        Me.pnlTop.Name = "pnlTop"
        '
        'pcIntall
        '
        Me.pcIntall.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.pcIntall, "pcIntall")
        Me.pcIntall.Name = "pcIntall"
        Me.pcIntall.TabStop = False
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblTitle, "lblTitle")
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Name = "lblTitle"
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Controls.Add(Me.pbCheck)
        Me.Panel1.Controls.Add(Me.pnlLicensecontrols)
        Me.Panel1.Controls.Add(Me.lblTopMessage)
        Me.Panel1.Name = "Panel1"
        '
        'pbCheck
        '
        resources.ApplyResources(Me.pbCheck, "pbCheck")
        Me.pbCheck.MarqueeAnimationSpeed = 60
        Me.pbCheck.Name = "pbCheck"
        Me.pbCheck.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        '
        'pnlLicensecontrols
        '
        Me.pnlLicensecontrols.BackColor = System.Drawing.Color.Transparent
        Me.pnlLicensecontrols.Controls.Add(Me.txtLicense)
        Me.pnlLicensecontrols.Controls.Add(Me.linkEmail)
        Me.pnlLicensecontrols.Controls.Add(Me.lblInformation)
        Me.pnlLicensecontrols.Controls.Add(Me.lblSupport)
        Me.pnlLicensecontrols.Controls.Add(Me.linkWeb)
        resources.ApplyResources(Me.pnlLicensecontrols, "pnlLicensecontrols")
        Me.pnlLicensecontrols.Name = "pnlLicensecontrols"
        '
        'txtLicense
        '
        resources.ApplyResources(Me.txtLicense, "txtLicense")
        Me.txtLicense.Name = "txtLicense"
        '
        'linkEmail
        '
        Me.linkEmail.ActiveLinkColor = System.Drawing.Color.Silver
        resources.ApplyResources(Me.linkEmail, "linkEmail")
        Me.linkEmail.BackColor = System.Drawing.Color.Transparent
        Me.linkEmail.LinkColor = System.Drawing.Color.White
        Me.linkEmail.Name = "linkEmail"
        Me.linkEmail.TabStop = True
        Me.linkEmail.VisitedLinkColor = System.Drawing.Color.White
        '
        'lblInformation
        '
        Me.lblInformation.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblInformation, "lblInformation")
        Me.lblInformation.ForeColor = System.Drawing.Color.White
        Me.lblInformation.Name = "lblInformation"
        '
        'lblSupport
        '
        Me.lblSupport.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblSupport, "lblSupport")
        Me.lblSupport.ForeColor = System.Drawing.Color.White
        Me.lblSupport.Name = "lblSupport"
        '
        'linkWeb
        '
        Me.linkWeb.ActiveLinkColor = System.Drawing.Color.Silver
        resources.ApplyResources(Me.linkWeb, "linkWeb")
        Me.linkWeb.BackColor = System.Drawing.Color.Transparent
        Me.linkWeb.LinkColor = System.Drawing.Color.White
        Me.linkWeb.Name = "linkWeb"
        Me.linkWeb.TabStop = True
        Me.linkWeb.VisitedLinkColor = System.Drawing.Color.White
        '
        'lblTopMessage
        '
        Me.lblTopMessage.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblTopMessage, "lblTopMessage")
        Me.lblTopMessage.ForeColor = System.Drawing.Color.White
        Me.lblTopMessage.Name = "lblTopMessage"
        '
        'pnlBottom
        '
        Me.pnlBottom.BackgroundImage = My.Resources.Resources.color_sample
        Me.pnlBottom.Controls.Add(Me.btnBack)
        Me.pnlBottom.Controls.Add(Me.btnNext)
        resources.ApplyResources(Me.pnlBottom, "pnlBottom")
        Me.pnlBottom.Name = "pnlBottom"
        '
        'bgwCheck
        '
        Me.bgwCheck.WorkerSupportsCancellation = True
        '
        'frmCheck
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmCheck"
        Me.pnlTop.ResumeLayout(False)
        CType(Me.pcIntall, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.pnlLicensecontrols.ResumeLayout(False)
        Me.pnlLicensecontrols.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents linkEmail As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSupport As System.Windows.Forms.Label
    Friend WithEvents linkWeb As System.Windows.Forms.LinkLabel
    Friend WithEvents lblInformation As System.Windows.Forms.Label
    Friend WithEvents txtLicense As System.Windows.Forms.TextBox
    Friend WithEvents lblTopMessage As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pcIntall As System.Windows.Forms.PictureBox
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlLicensecontrols As System.Windows.Forms.Panel
    Friend WithEvents pbCheck As System.Windows.Forms.ProgressBar
    Friend WithEvents bgwCheck As System.ComponentModel.BackgroundWorker
End Class
