<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDepartment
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDepartment))
        Me.txtAvd_nr = New System.Windows.Forms.TextBox
        Me.txtNummer = New System.Windows.Forms.TextBox
        Me.txtNavn = New System.Windows.Forms.TextBox
        Me.lblAVD_NR = New System.Windows.Forms.Label
        Me.lblNUMMER = New System.Windows.Forms.Label
        Me.lblFarge = New System.Windows.Forms.Label
        Me.chkAktiv = New System.Windows.Forms.CheckBox
        Me.lblTEKST = New System.Windows.Forms.Label
        Me.lblFirma = New System.Windows.Forms.Label
        Me.lblKommune = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.dtpSlutt = New System.Windows.Forms.DateTimePicker
        Me.grpSluttDato = New System.Windows.Forms.GroupBox
        Me.chkSlutNull = New System.Windows.Forms.CheckBox
        Me.lblOverAvd = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.lblGruppe3 = New System.Windows.Forms.Label
        Me.lblGruppe2 = New System.Windows.Forms.Label
        Me.lblGruppe4 = New System.Windows.Forms.Label
        Me.lblGruppe1 = New System.Windows.Forms.Label
        Me.cbGrp2 = New System.Windows.Forms.ComboBox
        Me.cbGrp4 = New System.Windows.Forms.ComboBox
        Me.cbGrp3 = New System.Windows.Forms.ComboBox
        Me.cbGrp1 = New System.Windows.Forms.ComboBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.cbEksportAvd = New System.Windows.Forms.ComboBox
        Me.lblActiveDescription = New System.Windows.Forms.Label
        Me.cbColor = New System.Windows.Forms.ComboBox
        Me.cbType = New System.Windows.Forms.ComboBox
        Me.cbOverAvd = New System.Windows.Forms.ComboBox
        Me.cbKommune = New System.Windows.Forms.ComboBox
        Me.cbFirma = New System.Windows.Forms.ComboBox
        Me.pnlColor = New System.Windows.Forms.Panel
        Me.lblAktiv = New System.Windows.Forms.Label
        Me.lblEksportAvd = New System.Windows.Forms.Label
        Me.lblKlokkeAVD = New System.Windows.Forms.Label
        Me.lblKORT = New System.Windows.Forms.Label
        Me.txtKlokkeAvd = New System.Windows.Forms.TextBox
        Me.txtKortBes = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblNecessary = New System.Windows.Forms.Label
        Me.grpSluttDato.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtAvd_nr
        '
        Me.txtAvd_nr.AccessibleDescription = Nothing
        Me.txtAvd_nr.AccessibleName = Nothing
        resources.ApplyResources(Me.txtAvd_nr, "txtAvd_nr")
        Me.txtAvd_nr.BackgroundImage = Nothing
        Me.txtAvd_nr.Font = Nothing
        Me.txtAvd_nr.Name = "txtAvd_nr"
        '
        'txtNummer
        '
        Me.txtNummer.AccessibleDescription = Nothing
        Me.txtNummer.AccessibleName = Nothing
        resources.ApplyResources(Me.txtNummer, "txtNummer")
        Me.txtNummer.BackgroundImage = Nothing
        Me.txtNummer.Font = Nothing
        Me.txtNummer.Name = "txtNummer"
        '
        'txtNavn
        '
        Me.txtNavn.AccessibleDescription = Nothing
        Me.txtNavn.AccessibleName = Nothing
        resources.ApplyResources(Me.txtNavn, "txtNavn")
        Me.txtNavn.BackgroundImage = Nothing
        Me.txtNavn.Font = Nothing
        Me.txtNavn.Name = "txtNavn"
        '
        'lblAVD_NR
        '
        Me.lblAVD_NR.AccessibleDescription = Nothing
        Me.lblAVD_NR.AccessibleName = Nothing
        resources.ApplyResources(Me.lblAVD_NR, "lblAVD_NR")
        Me.lblAVD_NR.Name = "lblAVD_NR"
        '
        'lblNUMMER
        '
        Me.lblNUMMER.AccessibleDescription = Nothing
        Me.lblNUMMER.AccessibleName = Nothing
        resources.ApplyResources(Me.lblNUMMER, "lblNUMMER")
        Me.lblNUMMER.Name = "lblNUMMER"
        '
        'lblFarge
        '
        Me.lblFarge.AccessibleDescription = Nothing
        Me.lblFarge.AccessibleName = Nothing
        resources.ApplyResources(Me.lblFarge, "lblFarge")
        Me.lblFarge.Font = Nothing
        Me.lblFarge.Name = "lblFarge"
        '
        'chkAktiv
        '
        Me.chkAktiv.AccessibleDescription = Nothing
        Me.chkAktiv.AccessibleName = Nothing
        resources.ApplyResources(Me.chkAktiv, "chkAktiv")
        Me.chkAktiv.BackgroundImage = Nothing
        Me.chkAktiv.Font = Nothing
        Me.chkAktiv.Name = "chkAktiv"
        Me.chkAktiv.UseVisualStyleBackColor = True
        '
        'lblTEKST
        '
        Me.lblTEKST.AccessibleDescription = Nothing
        Me.lblTEKST.AccessibleName = Nothing
        resources.ApplyResources(Me.lblTEKST, "lblTEKST")
        Me.lblTEKST.Name = "lblTEKST"
        '
        'lblFirma
        '
        Me.lblFirma.AccessibleDescription = Nothing
        Me.lblFirma.AccessibleName = Nothing
        resources.ApplyResources(Me.lblFirma, "lblFirma")
        Me.lblFirma.Name = "lblFirma"
        '
        'lblKommune
        '
        Me.lblKommune.AccessibleDescription = Nothing
        Me.lblKommune.AccessibleName = Nothing
        resources.ApplyResources(Me.lblKommune, "lblKommune")
        Me.lblKommune.Font = Nothing
        Me.lblKommune.Name = "lblKommune"
        '
        'lblType
        '
        Me.lblType.AccessibleDescription = Nothing
        Me.lblType.AccessibleName = Nothing
        resources.ApplyResources(Me.lblType, "lblType")
        Me.lblType.Name = "lblType"
        '
        'dtpSlutt
        '
        Me.dtpSlutt.AccessibleDescription = Nothing
        Me.dtpSlutt.AccessibleName = Nothing
        resources.ApplyResources(Me.dtpSlutt, "dtpSlutt")
        Me.dtpSlutt.BackgroundImage = Nothing
        Me.dtpSlutt.CalendarFont = Nothing
        Me.dtpSlutt.CustomFormat = Nothing
        Me.dtpSlutt.Font = Nothing
        Me.dtpSlutt.Name = "dtpSlutt"
        '
        'grpSluttDato
        '
        Me.grpSluttDato.AccessibleDescription = Nothing
        Me.grpSluttDato.AccessibleName = Nothing
        resources.ApplyResources(Me.grpSluttDato, "grpSluttDato")
        Me.grpSluttDato.BackgroundImage = Nothing
        Me.grpSluttDato.Controls.Add(Me.chkSlutNull)
        Me.grpSluttDato.Controls.Add(Me.dtpSlutt)
        Me.grpSluttDato.Font = Nothing
        Me.grpSluttDato.Name = "grpSluttDato"
        Me.grpSluttDato.TabStop = False
        '
        'chkSlutNull
        '
        Me.chkSlutNull.AccessibleDescription = Nothing
        Me.chkSlutNull.AccessibleName = Nothing
        resources.ApplyResources(Me.chkSlutNull, "chkSlutNull")
        Me.chkSlutNull.BackgroundImage = Nothing
        Me.chkSlutNull.Font = Nothing
        Me.chkSlutNull.Name = "chkSlutNull"
        Me.chkSlutNull.UseVisualStyleBackColor = True
        '
        'lblOverAvd
        '
        Me.lblOverAvd.AccessibleDescription = Nothing
        Me.lblOverAvd.AccessibleName = Nothing
        resources.ApplyResources(Me.lblOverAvd, "lblOverAvd")
        Me.lblOverAvd.Font = Nothing
        Me.lblOverAvd.Name = "lblOverAvd"
        '
        'GroupBox2
        '
        Me.GroupBox2.AccessibleDescription = Nothing
        Me.GroupBox2.AccessibleName = Nothing
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.BackgroundImage = Nothing
        Me.GroupBox2.Controls.Add(Me.lblGruppe3)
        Me.GroupBox2.Controls.Add(Me.lblGruppe2)
        Me.GroupBox2.Controls.Add(Me.lblGruppe4)
        Me.GroupBox2.Controls.Add(Me.lblGruppe1)
        Me.GroupBox2.Controls.Add(Me.cbGrp2)
        Me.GroupBox2.Controls.Add(Me.cbGrp4)
        Me.GroupBox2.Controls.Add(Me.cbGrp3)
        Me.GroupBox2.Controls.Add(Me.cbGrp1)
        Me.GroupBox2.Font = Nothing
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'lblGruppe3
        '
        Me.lblGruppe3.AccessibleDescription = Nothing
        Me.lblGruppe3.AccessibleName = Nothing
        resources.ApplyResources(Me.lblGruppe3, "lblGruppe3")
        Me.lblGruppe3.Name = "lblGruppe3"
        '
        'lblGruppe2
        '
        Me.lblGruppe2.AccessibleDescription = Nothing
        Me.lblGruppe2.AccessibleName = Nothing
        resources.ApplyResources(Me.lblGruppe2, "lblGruppe2")
        Me.lblGruppe2.Name = "lblGruppe2"
        '
        'lblGruppe4
        '
        Me.lblGruppe4.AccessibleDescription = Nothing
        Me.lblGruppe4.AccessibleName = Nothing
        resources.ApplyResources(Me.lblGruppe4, "lblGruppe4")
        Me.lblGruppe4.Name = "lblGruppe4"
        '
        'lblGruppe1
        '
        Me.lblGruppe1.AccessibleDescription = Nothing
        Me.lblGruppe1.AccessibleName = Nothing
        resources.ApplyResources(Me.lblGruppe1, "lblGruppe1")
        Me.lblGruppe1.Name = "lblGruppe1"
        '
        'cbGrp2
        '
        Me.cbGrp2.AccessibleDescription = Nothing
        Me.cbGrp2.AccessibleName = Nothing
        resources.ApplyResources(Me.cbGrp2, "cbGrp2")
        Me.cbGrp2.BackgroundImage = Nothing
        Me.cbGrp2.DisplayMember = "NAME"
        Me.cbGrp2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGrp2.Font = Nothing
        Me.cbGrp2.FormattingEnabled = True
        Me.cbGrp2.Name = "cbGrp2"
        Me.cbGrp2.ValueMember = "ID"
        '
        'cbGrp4
        '
        Me.cbGrp4.AccessibleDescription = Nothing
        Me.cbGrp4.AccessibleName = Nothing
        resources.ApplyResources(Me.cbGrp4, "cbGrp4")
        Me.cbGrp4.BackgroundImage = Nothing
        Me.cbGrp4.DisplayMember = "NAME"
        Me.cbGrp4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGrp4.Font = Nothing
        Me.cbGrp4.FormattingEnabled = True
        Me.cbGrp4.Name = "cbGrp4"
        Me.cbGrp4.ValueMember = "ID"
        '
        'cbGrp3
        '
        Me.cbGrp3.AccessibleDescription = Nothing
        Me.cbGrp3.AccessibleName = Nothing
        resources.ApplyResources(Me.cbGrp3, "cbGrp3")
        Me.cbGrp3.BackgroundImage = Nothing
        Me.cbGrp3.DisplayMember = "NAME"
        Me.cbGrp3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGrp3.Font = Nothing
        Me.cbGrp3.FormattingEnabled = True
        Me.cbGrp3.Name = "cbGrp3"
        Me.cbGrp3.ValueMember = "ID"
        '
        'cbGrp1
        '
        Me.cbGrp1.AccessibleDescription = Nothing
        Me.cbGrp1.AccessibleName = Nothing
        resources.ApplyResources(Me.cbGrp1, "cbGrp1")
        Me.cbGrp1.BackgroundImage = Nothing
        Me.cbGrp1.DisplayMember = "NAME"
        Me.cbGrp1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGrp1.Font = Nothing
        Me.cbGrp1.FormattingEnabled = True
        Me.cbGrp1.Name = "cbGrp1"
        Me.cbGrp1.ValueMember = "ID"
        '
        'GroupBox3
        '
        Me.GroupBox3.AccessibleDescription = Nothing
        Me.GroupBox3.AccessibleName = Nothing
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.BackgroundImage = Nothing
        Me.GroupBox3.Controls.Add(Me.cbEksportAvd)
        Me.GroupBox3.Controls.Add(Me.lblActiveDescription)
        Me.GroupBox3.Controls.Add(Me.cbColor)
        Me.GroupBox3.Controls.Add(Me.cbType)
        Me.GroupBox3.Controls.Add(Me.cbOverAvd)
        Me.GroupBox3.Controls.Add(Me.cbKommune)
        Me.GroupBox3.Controls.Add(Me.cbFirma)
        Me.GroupBox3.Controls.Add(Me.pnlColor)
        Me.GroupBox3.Controls.Add(Me.lblAktiv)
        Me.GroupBox3.Controls.Add(Me.lblEksportAvd)
        Me.GroupBox3.Controls.Add(Me.lblKlokkeAVD)
        Me.GroupBox3.Controls.Add(Me.lblKORT)
        Me.GroupBox3.Controls.Add(Me.txtKlokkeAvd)
        Me.GroupBox3.Controls.Add(Me.txtKortBes)
        Me.GroupBox3.Controls.Add(Me.lblAVD_NR)
        Me.GroupBox3.Controls.Add(Me.lblOverAvd)
        Me.GroupBox3.Controls.Add(Me.txtAvd_nr)
        Me.GroupBox3.Controls.Add(Me.txtNummer)
        Me.GroupBox3.Controls.Add(Me.txtNavn)
        Me.GroupBox3.Controls.Add(Me.lblNUMMER)
        Me.GroupBox3.Controls.Add(Me.lblType)
        Me.GroupBox3.Controls.Add(Me.lblFarge)
        Me.GroupBox3.Controls.Add(Me.chkAktiv)
        Me.GroupBox3.Controls.Add(Me.lblTEKST)
        Me.GroupBox3.Controls.Add(Me.lblFirma)
        Me.GroupBox3.Controls.Add(Me.lblKommune)
        Me.GroupBox3.Font = Nothing
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'cbEksportAvd
        '
        Me.cbEksportAvd.AccessibleDescription = Nothing
        Me.cbEksportAvd.AccessibleName = Nothing
        resources.ApplyResources(Me.cbEksportAvd, "cbEksportAvd")
        Me.cbEksportAvd.BackgroundImage = Nothing
        Me.cbEksportAvd.DisplayMember = "NAME"
        Me.cbEksportAvd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEksportAvd.Font = Nothing
        Me.cbEksportAvd.FormattingEnabled = True
        Me.cbEksportAvd.Name = "cbEksportAvd"
        Me.cbEksportAvd.ValueMember = "ID"
        '
        'lblActiveDescription
        '
        Me.lblActiveDescription.AccessibleDescription = Nothing
        Me.lblActiveDescription.AccessibleName = Nothing
        resources.ApplyResources(Me.lblActiveDescription, "lblActiveDescription")
        Me.lblActiveDescription.Font = Nothing
        Me.lblActiveDescription.Name = "lblActiveDescription"
        '
        'cbColor
        '
        Me.cbColor.AccessibleDescription = Nothing
        Me.cbColor.AccessibleName = Nothing
        resources.ApplyResources(Me.cbColor, "cbColor")
        Me.cbColor.BackgroundImage = Nothing
        Me.cbColor.DisplayMember = "NAME"
        Me.cbColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbColor.Font = Nothing
        Me.cbColor.FormattingEnabled = True
        Me.cbColor.Name = "cbColor"
        Me.cbColor.ValueMember = "ID"
        '
        'cbType
        '
        Me.cbType.AccessibleDescription = Nothing
        Me.cbType.AccessibleName = Nothing
        resources.ApplyResources(Me.cbType, "cbType")
        Me.cbType.BackgroundImage = Nothing
        Me.cbType.DisplayMember = "NAME"
        Me.cbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbType.Font = Nothing
        Me.cbType.FormattingEnabled = True
        Me.cbType.Name = "cbType"
        Me.cbType.ValueMember = "ID"
        '
        'cbOverAvd
        '
        Me.cbOverAvd.AccessibleDescription = Nothing
        Me.cbOverAvd.AccessibleName = Nothing
        resources.ApplyResources(Me.cbOverAvd, "cbOverAvd")
        Me.cbOverAvd.BackgroundImage = Nothing
        Me.cbOverAvd.DisplayMember = "NAME"
        Me.cbOverAvd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbOverAvd.Font = Nothing
        Me.cbOverAvd.FormattingEnabled = True
        Me.cbOverAvd.Name = "cbOverAvd"
        Me.cbOverAvd.ValueMember = "ID"
        '
        'cbKommune
        '
        Me.cbKommune.AccessibleDescription = Nothing
        Me.cbKommune.AccessibleName = Nothing
        resources.ApplyResources(Me.cbKommune, "cbKommune")
        Me.cbKommune.BackgroundImage = Nothing
        Me.cbKommune.DisplayMember = "NAME"
        Me.cbKommune.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbKommune.Font = Nothing
        Me.cbKommune.FormattingEnabled = True
        Me.cbKommune.Name = "cbKommune"
        Me.cbKommune.ValueMember = "ID"
        '
        'cbFirma
        '
        Me.cbFirma.AccessibleDescription = Nothing
        Me.cbFirma.AccessibleName = Nothing
        resources.ApplyResources(Me.cbFirma, "cbFirma")
        Me.cbFirma.BackgroundImage = Nothing
        Me.cbFirma.DisplayMember = "NAME"
        Me.cbFirma.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbFirma.Font = Nothing
        Me.cbFirma.FormattingEnabled = True
        Me.cbFirma.Name = "cbFirma"
        Me.cbFirma.ValueMember = "ID"
        '
        'pnlColor
        '
        Me.pnlColor.AccessibleDescription = Nothing
        Me.pnlColor.AccessibleName = Nothing
        resources.ApplyResources(Me.pnlColor, "pnlColor")
        Me.pnlColor.BackgroundImage = Nothing
        Me.pnlColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlColor.Font = Nothing
        Me.pnlColor.Name = "pnlColor"
        '
        'lblAktiv
        '
        Me.lblAktiv.AccessibleDescription = Nothing
        Me.lblAktiv.AccessibleName = Nothing
        resources.ApplyResources(Me.lblAktiv, "lblAktiv")
        Me.lblAktiv.Name = "lblAktiv"
        '
        'lblEksportAvd
        '
        Me.lblEksportAvd.AccessibleDescription = Nothing
        Me.lblEksportAvd.AccessibleName = Nothing
        resources.ApplyResources(Me.lblEksportAvd, "lblEksportAvd")
        Me.lblEksportAvd.Font = Nothing
        Me.lblEksportAvd.Name = "lblEksportAvd"
        '
        'lblKlokkeAVD
        '
        Me.lblKlokkeAVD.AccessibleDescription = Nothing
        Me.lblKlokkeAVD.AccessibleName = Nothing
        resources.ApplyResources(Me.lblKlokkeAVD, "lblKlokkeAVD")
        Me.lblKlokkeAVD.Font = Nothing
        Me.lblKlokkeAVD.Name = "lblKlokkeAVD"
        '
        'lblKORT
        '
        Me.lblKORT.AccessibleDescription = Nothing
        Me.lblKORT.AccessibleName = Nothing
        resources.ApplyResources(Me.lblKORT, "lblKORT")
        Me.lblKORT.Font = Nothing
        Me.lblKORT.Name = "lblKORT"
        '
        'txtKlokkeAvd
        '
        Me.txtKlokkeAvd.AccessibleDescription = Nothing
        Me.txtKlokkeAvd.AccessibleName = Nothing
        resources.ApplyResources(Me.txtKlokkeAvd, "txtKlokkeAvd")
        Me.txtKlokkeAvd.BackgroundImage = Nothing
        Me.txtKlokkeAvd.Font = Nothing
        Me.txtKlokkeAvd.Name = "txtKlokkeAvd"
        '
        'txtKortBes
        '
        Me.txtKortBes.AccessibleDescription = Nothing
        Me.txtKortBes.AccessibleName = Nothing
        resources.ApplyResources(Me.txtKortBes, "txtKortBes")
        Me.txtKortBes.BackgroundImage = Nothing
        Me.txtKortBes.Font = Nothing
        Me.txtKortBes.Name = "txtKortBes"
        '
        'btnOK
        '
        Me.btnOK.AccessibleDescription = Nothing
        Me.btnOK.AccessibleName = Nothing
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.BackgroundImage = Nothing
        Me.btnOK.Font = Nothing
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
        Me.btnCancel.Font = Nothing
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblNecessary
        '
        Me.lblNecessary.AccessibleDescription = Nothing
        Me.lblNecessary.AccessibleName = Nothing
        resources.ApplyResources(Me.lblNecessary, "lblNecessary")
        Me.lblNecessary.Name = "lblNecessary"
        '
        'frmDepartment
        '
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Nothing
        Me.Controls.Add(Me.lblNecessary)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpSluttDato)
        Me.Font = Nothing
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = Nothing
        Me.MaximizeBox = False
        Me.Name = "frmDepartment"
        Me.grpSluttDato.ResumeLayout(False)
        Me.grpSluttDato.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtAvd_nr As System.Windows.Forms.TextBox
    Friend WithEvents txtNummer As System.Windows.Forms.TextBox
    Friend WithEvents txtNavn As System.Windows.Forms.TextBox
    Friend WithEvents lblAVD_NR As System.Windows.Forms.Label
    Friend WithEvents lblNUMMER As System.Windows.Forms.Label
    Friend WithEvents lblFarge As System.Windows.Forms.Label
    Friend WithEvents chkAktiv As System.Windows.Forms.CheckBox
    Friend WithEvents lblTEKST As System.Windows.Forms.Label
    Friend WithEvents lblFirma As System.Windows.Forms.Label
    Friend WithEvents lblKommune As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents dtpSlutt As System.Windows.Forms.DateTimePicker
    Friend WithEvents grpSluttDato As System.Windows.Forms.GroupBox
    Friend WithEvents chkSlutNull As System.Windows.Forms.CheckBox
    Friend WithEvents lblOverAvd As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblEksportAvd As System.Windows.Forms.Label
    Friend WithEvents lblKlokkeAVD As System.Windows.Forms.Label
    Friend WithEvents lblKORT As System.Windows.Forms.Label
    Friend WithEvents txtKlokkeAvd As System.Windows.Forms.TextBox
    Friend WithEvents txtKortBes As System.Windows.Forms.TextBox
    Friend WithEvents lblAktiv As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlColor As System.Windows.Forms.Panel
    Friend WithEvents lblNecessary As System.Windows.Forms.Label
    Friend WithEvents cbGrp1 As System.Windows.Forms.ComboBox
    Friend WithEvents cbGrp2 As System.Windows.Forms.ComboBox
    Friend WithEvents cbGrp4 As System.Windows.Forms.ComboBox
    Friend WithEvents cbGrp3 As System.Windows.Forms.ComboBox
    Friend WithEvents lblGruppe3 As System.Windows.Forms.Label
    Friend WithEvents lblGruppe2 As System.Windows.Forms.Label
    Friend WithEvents lblGruppe4 As System.Windows.Forms.Label
    Friend WithEvents lblGruppe1 As System.Windows.Forms.Label
    Friend WithEvents cbFirma As System.Windows.Forms.ComboBox
    Friend WithEvents cbKommune As System.Windows.Forms.ComboBox
    Friend WithEvents cbOverAvd As System.Windows.Forms.ComboBox
    Friend WithEvents cbType As System.Windows.Forms.ComboBox
    Friend WithEvents cbColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblActiveDescription As System.Windows.Forms.Label
    Friend WithEvents cbEksportAvd As System.Windows.Forms.ComboBox
End Class
