' Provides a dialog for creating or editing one department record. The caller fills the lists with
' SetComboboxes and renames labels with InitFields. It then either loads a record with
' SetDepartment, or sets ForNewRecord and the suggested numbers. After the dialog closes with OK,
' the caller reads the result through Department. Numeric boxes are filtered per keystroke,
' checked for uniqueness through the data-access object when they lose focus, and checked again
' together in CheckInput. NewRecord decides whether the ID box is editable and whether uniqueness
' checks pass -1 or the record's own ID.
Imports JALLEVIO.Common.Max.Data
Imports JALLEVIO.Common.Max

Public Class frmDepartment
    Private SupressColorCheckedEvent As Boolean = False
    Private GR1BC As BindingContext
    Private GR2BC As BindingContext
    Private GR3BC As BindingContext
    Private GR4BC As BindingContext
    Private DataAccess As clsDataAccess
    ''' <summary>
    ''' Set only through ForNewRecord. It is False after construction, so the form acts as an edit
    ''' dialog unless told otherwise.
    ''' </summary>
    Private NewRecord As Boolean

    ''' <summary>
    ''' The data-access object kept here serves every uniqueness check and the active caption text.
    ''' </summary>
    Public Sub New(ByVal DA As clsDataAccess)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        GR1BC = New BindingContext
        GR2BC = New BindingContext
        GR3BC = New BindingContext
        GR4BC = New BindingContext
        Me.DataAccess = DA
        NewRecord = False
    End Sub


    ''' <summary>
    ''' Walks the settings rows, each with a DATAFIELD name and an optional CAPTION. A null or empty
    ''' caption leaves the designer text in place, so only rows with text rename a label. For
    ''' example, DATAFIELD "TEKST" with CAPTION "Name" sets lblTEKST to "Name".
    ''' </summary>
    Public Sub InitFields(ByVal dtFieldNames As JALLEVIO.Common.Max.BraralixGridSettings)
        Dim FldName As String
        Dim FldCaption As String
        For Each Row As DataRow In dtFieldNames.Rows
            FldName = CStr(Row("DATAFIELD"))
            If (Row("CAPTION") Is DBNull.Value) Then FldCaption = "" Else FldCaption = CStr(Row("CAPTION"))
            If (FldCaption.Length > 0) Then SetLabel(FldName, FldCaption)
        Next
    End Sub

    ''' <summary>
    ''' Maps a field name to its label. Unknown names and SLUTT_DATO leave Lb as Nothing, so no
    ''' label text changes.
    ''' </summary>
    Private Sub SetLabel(ByVal DataField As String, ByVal Value As String)
        Dim Lb As Label = Nothing
        Select Case DataField
            Case "AVD_NR" : Lb = Me.lblAVD_NR
            Case "FIRMA_NR" : Lb = Me.lblFirma
            Case "AVDELING" : Lb = Me.lblNUMMER
            Case "TEKST" : Lb = Me.lblTEKST
            Case "KLOKKE_AVD" : Lb = Me.lblKlokkeAVD
            Case "OVER_AVD" : Lb = Me.lblOverAvd
            Case "AKTIV" : Lb = Me.lblAktiv
            Case "FARGE" : Lb = Me.lblFarge
            Case "EKSPORT_AVD" : Lb = Me.lblEksportAvd
            Case "AVD_TYPE" : Lb = Me.lblType
            Case "KORT_BESKRIVELSE" : Lb = Me.lblKORT
            Case "AVD_GRUPPE1" : Lb = Me.lblGruppe1
            Case "AVD_GRUPPE2" : Lb = Me.lblGruppe2
            Case "AVD_GRUPPE3" : Lb = Me.lblGruppe3
            Case "KOMMUNE_NR" : Lb = Me.lblKommune
            Case "AVD_GRUPPE4" : Lb = Me.lblGruppe4
            Case "SLUTT_DATO"
        End Select
        If Lb IsNot Nothing Then Lb.Text = Value
        ' Runs on every call, so lblActiveDescription is only refreshed when InitFields finds at
        ' least one non-empty caption.
        Me.lblActiveDescription.Text = Me.DataAccess.ActiveCaption

    End Sub

   
    ''' <summary>
    ''' Builds a new clsDepartment from the controls on every read. It does no validation, so read
    ''' it after the dialog returns OK, when CheckInput has passed.
    ''' </summary>
    Public ReadOnly Property Department() As clsDepartment
        Get
            Return ReadUIData()
        End Get
    End Property

    ''' <summary>
    ''' True unlocks the ID box and makes the checks pass -1. False locks it, because the shown ID
    ''' is then passed to the uniqueness checks as the current record.
    ''' </summary>
    Public WriteOnly Property ForNewRecord() As Boolean
        Set(ByVal Value As Boolean)
            txtAvd_nr.ReadOnly = Not Value
            NewRecord = Value
        End Set
    End Property

    ''' <summary>
    ''' Only fills the text and raises no Validating, so the suggestion is checked when the box
    ''' loses focus or in CheckInput.
    ''' </summary>
    Public WriteOnly Property SuggestedID() As Integer
        Set(ByVal Value As Integer)
            txtAvd_nr.Text = Value.ToString
        End Set
    End Property

    Public WriteOnly Property SuggestedNumber() As Integer
        Set(ByVal Value As Integer)
            txtNummer.Text = Value.ToString
        End Set
    End Property

    Public WriteOnly Property SuggestedKlokkeAvd() As Integer
        Set(ByVal Value As Integer)
            txtKlokkeAvd.Text = Value.ToString
        End Set
    End Property


    ''' <summary>
    ''' Checked means no end date. ReadUIData then stores Nothing instead of the picker value.
    ''' </summary>
    Private Sub chkSlutNull_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSlutNull.CheckedChanged
        dtpSlutt.Enabled = Not chkSlutNull.Checked
    End Sub

    ''' <summary>
    ''' DialogResult stays unset when a check fails, so the dialog remains open with focus on the
    ''' offending box.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If CheckInput() Then Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    ''' <summary>
    ''' Lets through digits, backspace and the culture's decimal, group and minus signs, and
    ''' swallows every other key by setting Handled. The separators pass here, but Integer.TryParse
    ''' rejects them later; for example, "1,5" fails validation.
    ''' </summary>
    Private Sub txtInt_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAvd_nr.KeyPress, txtNummer.KeyPress, txtKlokkeAvd.KeyPress
        Dim DecSep As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim GroupSep As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
        Dim Minus As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NegativeSign
        Dim sEvent As String = e.KeyChar.ToString
        If Char.IsDigit(e.KeyChar) Then
            Return 'nun ist eigentlich alles i.O.
        End If
        If sEvent.Equals(DecSep) Then Return
        If sEvent.Equals(GroupSep) Then Return
        If sEvent.Equals(Minus) Then Return
        If e.KeyChar = vbBack Then Return
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Runs whenever the selection changes, including when SetComboboxes binds the list or
    ''' SetDepartment selects a value.
    ''' </summary>
    Private Sub cbColor_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbColor.SelectedIndexChanged
        Dim Color As Integer
        Color = CInt(cbColor.SelectedValue)
        PreviewBRARALIXColor(Color)
    End Sub

    ''' <summary>
    ''' None of the Validating handlers sets e.Cancel, so focus can move on after a rejected value.
    ''' The message and refocusing are the only feedback.
    ''' </summary>
    Private Sub txtAvd_nr_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtAvd_nr.Validating
        Me.ValidateDepID()
    End Sub

    Private Sub txtNummer_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtNummer.Validating
        Me.ValidateDepNumber()
    End Sub

    Private Sub txtKlokkeAvd_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtKlokkeAvd.Validating
        Me.ValidateClockID()
    End Sub


    ''' <summary>
    ''' For a new record, this confirms the typed ID is free. It then copies the ID into the number
    ''' and clock boxes if they are empty and the value is free in those columns too. For example,
    ''' typing 42 into a fresh form fills both with 42 when AVDELING 42 and clock 42 are unused.
    ''' When editing, the box is read-only and only the numeric check applies.
    ''' </summary>
    Private Sub ValidateDepID()
        If txtAvd_nr.Text.Length = 0 Then Exit Sub
        Dim Val As Integer
        Dim Cur As Integer
        Dim iVal As Integer
        If Not Integer.TryParse(txtAvd_nr.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtAvd_nr.SelectAll()
            txtAvd_nr.Focus()
            Exit Sub
        End If
        Val = Data.StrToInt(txtAvd_nr.Text)
        If NewRecord Then
            Cur = -1
            ' A taken ID is cleared silently, with focus kept on the box for another entry.
            If Not DataAccess.FieldIsUnique("AVD_NR", Val, Cur) Then
                txtAvd_nr.Text = ""
                txtAvd_nr.Focus()
                Exit Sub
            End If
            If txtNummer.Text.Length = 0 Then
                If DataAccess.FieldIsUnique("AVDELING", Val, Cur) Then
                    txtNummer.Text = txtAvd_nr.Text
                End If
            End If
            If txtKlokkeAvd.Text.Length = 0 Then
                If DataAccess.CheckKlokke(Val, Cur) Then
                    txtKlokkeAvd.Text = txtAvd_nr.Text
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes -1 for a new record and the record's own ID when editing, the same convention
    ''' CheckInput uses.
    ''' </summary>
    Private Sub ValidateDepNumber()
        Dim CurChk As Integer
        Dim Val As Integer
        Dim iVal As Integer
        If txtNummer.Text.Length = 0 Then Exit Sub
        If Not Integer.TryParse(txtNummer.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtNummer.SelectAll()
            If txtNummer.Focused = False Then txtNummer.Focus()
            Exit Sub
        End If
        If NewRecord Then
            CurChk = -1
        Else
            CurChk = StrToInt(txtAvd_nr.Text)
        End If
        Val = StrToInt(txtNummer.Text)
        ' Empty text has already exited above, so this check always holds here.
        If txtNummer.Text.Length > 0 Then
            If Not DataAccess.FieldIsUnique("AVDELING", Val, CurChk) Then
                txtNummer.Text = ""
                If txtNummer.Focused = False Then txtNummer.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When editing, the record's ID must parse because it becomes the current-record argument to
    ''' CheckKlokke.
    ''' </summary>
    Private Sub ValidateClockID()
        Dim Cur As Integer
        Dim iVal As Integer
        If txtKlokkeAvd.Text.Length = 0 Then Exit Sub
        If Not NewRecord AndAlso Not Integer.TryParse(txtAvd_nr.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtAvd_nr.Focus()
            Exit Sub
        End If
        If Not Integer.TryParse(txtKlokkeAvd.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtKlokkeAvd.Focus()
            Exit Sub
        End If

        If NewRecord Then Cur = -1 Else Cur = StrToInt(txtAvd_nr.Text)
        If txtKlokkeAvd.Text <> "" Then
            ' Here CheckKlokke does the check, while CheckInput tests KLOKKE_AVD with
            ' FieldIsUnique.
            If Not DataAccess.CheckKlokke(CInt(txtKlokkeAvd.Text), Cur) Then
                txtKlokkeAvd.Text = ""
                If txtKlokkeAvd.Focused = False Then txtKlokkeAvd.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A code of -1 shows the default control background. Any other code goes through
    ''' BRARALIXColorToNetColor to an ARGB integer for the panel.
    ''' </summary>
    Private Sub PreviewBRARALIXColor(ByVal BRARALIXColorCode As Integer)

        Dim c As Integer


        c = BRARALIX.BRARALIXColorToNetColor(BRARALIXColorCode)
        If BRARALIXColorCode = -1 Then
            pnlColor.BackColor = System.Drawing.SystemColors.Control
        Else
            pnlColor.BackColor = System.Drawing.Color.FromArgb(c)
        End If

    End Sub
    ''' <summary>
    ''' Stops at the first failure, showing a message and focusing the box. The ID is checked first
    ''' because its value becomes AvDnew, which the number and clock checks use. AvDnew is -1 for a
    ''' new record, whose ID must itself be unique. The name and number are required. The clock
    ''' number is optional but, if filled, must be numeric and unique.
    ''' </summary>
    Private Function CheckInput() As Boolean

        Dim AvDnew As Integer
        Dim iVal As Integer
        If txtAvd_nr.Text.Length = 0 Then
            MessageBox.Show(My.Resources.Dialogs.msgEmptyNotAllowed)
            txtAvd_nr.Focus()
            Return False
        End If

        If Not Integer.TryParse(txtAvd_nr.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtAvd_nr.Focus()
            Return False
        End If
        If NewRecord Then
            If Not DataAccess.FieldIsUnique("AVD_NR", CInt(txtAvd_nr.Text), -1) Then
                MessageBox.Show(My.Resources.Dialogs.msgDuplicateDetected)
                txtAvd_nr.Focus()
                Return False
            End If
            AvDnew = -1
        Else : AvDnew = CInt(txtAvd_nr.Text)
        End If

        If txtNavn.Text.Length = 0 Then
            MessageBox.Show(My.Resources.Dialogs.msgEmptyNotAllowed)
            txtNavn.Focus()
            Return False
        End If

        If txtNummer.Text.Length = 0 Then
            MessageBox.Show(My.Resources.Dialogs.msgEmptyNotAllowed)
            txtNummer.Focus()
            Return False
        End If

        If Not Integer.TryParse(txtNummer.Text, iVal) Then
            MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
            txtNummer.Focus()
            Return False
        End If

        If Not DataAccess.FieldIsUnique("AVDELING", CInt(txtNummer.Text), AvDnew) Then
            MessageBox.Show(My.Resources.Dialogs.msgDuplicateDetected)
            txtNummer.Focus()
            Return False
        End If

        If txtKlokkeAvd.Text.Length > 0 Then
            If Not Integer.TryParse(txtKlokkeAvd.Text, iVal) Then
                MessageBox.Show(My.Resources.Dialogs.msgShouldHaveNumeric)
                txtKlokkeAvd.Focus()
                Return False
            End If
            If Not DataAccess.FieldIsUnique("KLOKKE_AVD", CInt(txtKlokkeAvd.Text), AvDnew) Then
                MessageBox.Show(My.Resources.Dialogs.msgDuplicateDetected)
                txtKlokkeAvd.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' An empty clock box becomes -1, which SetDepartment shows again as empty. The combo values go
    ''' through CInt, so each list's value column must hold integers.
    ''' </summary>
    Private Function ReadUIData() As clsDepartment
        Dim Res As New clsDepartment
        With Res
            .AVD_NR = StrToInt(txtAvd_nr.Text)
            .FIRMA_NR = CInt(cbFirma.SelectedValue)
            .TEKST = txtNavn.Text
            .AVDELING = Data.StrToInt(txtNummer.Text)
            .OVER_AVD = CInt(cbOverAvd.SelectedValue)
            If txtKlokkeAvd.Text.Length = 0 Then .KLOKKE_AVD = -1 _
            Else .KLOKKE_AVD = StrToInt(txtKlokkeAvd.Text)
            .KORT_BESKRIVELSE = txtKortBes.Text
            .KOMMUNE_NR = CInt(cbKommune.SelectedValue)
            .AVD_TYPE = CInt(cbType.SelectedValue)
            .AKTIV = chkAktiv.Checked
            .EKSPORT_AVD = CInt(cbEksportAvd.SelectedValue)
            .AVD_GRUPPE1 = CInt(cbGrp1.SelectedValue)
            .AVD_GRUPPE2 = CInt(cbGrp2.SelectedValue)
            .AVD_GRUPPE3 = CInt(cbGrp3.SelectedValue)
            .AVD_GRUPPE4 = CInt(cbGrp4.SelectedValue)
            ' Nothing for a Date is its zero value with Ticks 0, which SetDepartment reads back as
            ' no end date.
            If chkSlutNull.Checked Then .SLUTT_DATO = Nothing Else _
                .SLUTT_DATO = dtpSlutt.Value
            .FARGE = CInt(cbColor.SelectedValue)
        End With
        Return Res
    End Function


    ''' <summary>
    ''' Call SetComboboxes first, so each SelectedValue assignment has a bound list to match
    ''' against.
    ''' </summary>
    Public Sub SetDepartment(ByVal Dep As clsDepartment)
        With Dep
            txtAvd_nr.Text = .AVD_NR.ToString
            cbFirma.SelectedValue = .FIRMA_NR
            txtNavn.Text = .TEKST
            txtNummer.Text = .AVDELING.ToString
            cbOverAvd.SelectedValue = .OVER_AVD
            If .KLOKKE_AVD = -1 Then txtKlokkeAvd.Text = "" _
            Else txtKlokkeAvd.Text = .KLOKKE_AVD.ToString
            txtKortBes.Text = .KORT_BESKRIVELSE
            cbKommune.SelectedValue = .KOMMUNE_NR
            cbType.SelectedValue = .AVD_TYPE
            chkAktiv.Checked = .AKTIV
            cbEksportAvd.SelectedValue = .EKSPORT_AVD
            cbGrp1.SelectedIndex = 0
            cbGrp2.SelectedIndex = 0
            cbGrp3.SelectedIndex = 0
            cbGrp4.SelectedIndex = 0
            cbGrp1.SelectedValue = .AVD_GRUPPE1
            cbGrp2.SelectedValue = .AVD_GRUPPE2
            cbGrp3.SelectedValue = .AVD_GRUPPE3
            cbGrp4.SelectedValue = .AVD_GRUPPE4
            ' Zero ticks means no end date. The picker then shows today, so it has a usable value
            ' if the user clears the box.
            chkSlutNull.Checked = (.SLUTT_DATO.Ticks = 0)
            If .SLUTT_DATO.Ticks > 0 Then dtpSlutt.Value = .SLUTT_DATO _
            Else dtpSlutt.Value = Date.Today
            cbColor.SelectedValue = .FARGE
            ' Setting SelectedValue raises SelectedIndexChanged only when the index changes. This
            ' call keeps the panel correct when the same color stays selected.
            PreviewBRARALIXColor(.FARGE)
        End With
    End Sub

    ''' <summary>
    ''' Only assigns data sources. The display and value members are not set here, yet ReadUIData
    ''' reads each SelectedValue as an integer.
    ''' </summary>
    Public Sub SetComboboxes(ByVal dtFirma As DataTable, ByVal dtKommune As DataTable, ByVal dtOverAvd As DataTable, ByVal dtEksport As DataTable, ByVal dtType As DataTable, _
                             ByVal dtColors As DataTable, ByVal dtGroups1 As DataTable, ByVal dtGroups2 As DataTable, ByVal dtGroups3 As DataTable, _
                             ByVal dtGroups4 As DataTable)
        cbFirma.DataSource = dtFirma
        cbOverAvd.DataSource = dtOverAvd
        cbKommune.DataSource = dtKommune
        cbType.DataSource = dtType
        cbColor.DataSource = dtColors
        cbGrp1.DataSource = dtGroups1
        cbGrp2.DataSource = dtGroups2
        cbGrp3.DataSource = dtGroups3
        cbGrp4.DataSource = dtGroups4
        cbEksportAvd.DataSource = dtEksport
    End Sub

    ''' <summary>
    ''' Prepares the form for a new entry. The combos reset here need their data sources, since
    ''' setting SelectedIndex to 0 on an empty list throws. Company, parent department,
    ''' municipality, type and color are left as they are.
    ''' </summary>
    Public Sub ResetUI()
        txtAvd_nr.Text = ""
        txtNummer.Text = ""
        txtNavn.Text = ""
        txtKlokkeAvd.Text = ""
        chkAktiv.Checked = False
        SupressColorCheckedEvent = True
        pnlColor.BackColor = System.Drawing.SystemColors.Control
        txtKortBes.Text = ""
        SupressColorCheckedEvent = False
        cbEksportAvd.SelectedIndex = 0
        cbGrp1.SelectedIndex = 0
        cbGrp2.SelectedIndex = 0
        cbGrp3.SelectedIndex = 0
        cbGrp4.SelectedIndex = 0
        ' Starts with no end date, so the picker stays disabled through
        ' chkSlutNull_CheckedChanged.
        chkSlutNull.Checked = True
        dtpSlutt.Value = Date.Today

    End Sub
End Class
