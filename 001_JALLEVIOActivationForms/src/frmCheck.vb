' Runs a license-activation dialog that moves between four display modes: key entry, checking,
' success and failure. Clicking Next in key-entry mode collects the stored BRARALIX license, the
' typed key and a remote object URL, switches to checking mode and passes them to a
' BackgroundWorker. The worker asks a remote iSMSLicenseCheck object over HTTP remoting to verify
' the pair. It then marshals license storage, the activation flag and error dialogs back to the UI
' thread through Invoke. The completion handler picks the success or failure mode from
' IsActivated, and each button's meaning depends on the current mode.
Imports JALLEVIO.MiscForms
Imports System.Data.Odbc
Imports System.ComponentModel
Imports EVTEDOR.SMScom.BRARALIX.DBActions


Public Class frmCheck
    ''' <summary>
    ''' Every button and text handler branches on this value, and only ChangeMode assigns it.
    ''' </summary>
    Private DisplayMode As ActivationMode
    Private DataControl As clsDataControl
    ''' <summary>
    ''' Written only through SetActivationStatus on the UI thread. If the remote call fails, it
    ''' keeps its previous value, which is False on the first attempt.
    ''' </summary>
    Private IsActivated As Boolean
    Private ValidationData As clsForValidationThread
    'Временный класс для передачи данных методам фоновой работы
    Private Class clsForValidationThread
        Public BRARALIXLicense As String
        Public SMSLicense As String
        Public ErrorMessage As String
        Public RemObjUrl As String
    End Class

    ''' <summary>
    ''' These delegates let the worker run form and data code on the UI thread via Me.Invoke.
    ''' </summary>
    Private Delegate Sub dAddLicense(ByVal Lic As String)
    Private Delegate Sub dChangeFormStatus(ByVal status As Boolean)
    Private Delegate Sub dShowMessage(ByVal Msg As Byte, ByVal MsgText As String)

    ''' <summary>
    ''' Builds only the controls. It sets no resource texts, no DataControl and no starting mode.
    ''' </summary>
    Sub New()
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' The order matters: static texts are set first, then the data source, and the form opens in
    ''' key-entry mode.
    ''' </summary>
    Sub New(ByVal dc As clsDataControl)

        Me.InitializeComponent()

        Me.InitStControls()
        DataControl = dc
        Me.ChangeMode(ActivationMode.ENTER_KEY)

    End Sub

    Private Sub InitStControls()
        Me.lblInformation.Text = My.Resources.Text.ask_web
        Me.lblSupport.Text = My.Resources.Text.ask_mail
        Me.linkWeb.Text = My.Resources.Text.ask_web_adress
        Me.linkEmail.Text = My.Resources.Text.ask_mail_adress

    End Sub


#Region " Change Sizes of fORM"
    ''' <summary>
    ''' Each mode toggles the key panel, the buttons and the progress indicator. RESULT_OK is the
    ''' only case that sets btnNext visible, and DisplayMode is recorded after the controls change.
    ''' </summary>
    Sub ChangeMode(ByVal Mode As ActivationMode)
        Select Case Mode
            Case ActivationMode.ENTER_KEY
                Me.lblTopMessage.Text = My.Resources.Text.ask_header
                Me.btnNext.Text = My.Resources.Text.ask_btnOK
                Me.btnBack.Text = My.Resources.Text.ask_btnCancel
                Me.pnlLicensecontrols.Visible = True
                Me.btnBack.Visible = True
                Me.pbCheck.Visible = False
            Case ActivationMode.RESULT_BAD_KEY
                Me.pnlLicensecontrols.Visible = False
                Me.lblTopMessage.Text = My.Resources.Text.fail_header
                Me.btnNext.Text = My.Resources.Text.fail_btnOK
                Me.btnBack.Text = My.Resources.Text.fail_btnCancel
                Me.btnBack.Visible = True
                Me.pbCheck.Visible = False
            Case ActivationMode.RESULT_OK
                Me.pnlLicensecontrols.Visible = False
                Me.lblTopMessage.Text = My.Resources.Text.suc_header
                Me.btnNext.Text = My.Resources.Text.suc_btnOK
                Me.btnBack.Visible = False
                Me.btnNext.Visible = True
                Me.pbCheck.Visible = False
            Case ActivationMode.CHECKING
                Me.pnlLicensecontrols.Visible = False
                Me.lblTopMessage.Text = My.Resources.Text.checking_header
                Me.pbCheck.Visible = True
                Me.btnNext.Text = My.Resources.Text.checking_btnOK
                Me.btnBack.Visible = False
        End Select
        DisplayMode = Mode
    End Sub
#End Region


    ''' <summary>
    ''' Any TypeID other than the two handled values leaves the caption and text empty and the icon
    ''' at its default. The exception text goes into the dialog's details, and the dialog is shown
    ''' modally, owned by this form.
    ''' </summary>
    Private Sub ShowExceptionMessage(ByVal TypeID As Byte, ByVal ExcText As String)
        Dim MsgIcon As IconType
        Dim msgCaption As String
        Dim msgText As String

        Dim frmMsg As New frmMessage
        msgText = String.Empty : msgCaption = String.Empty
        frmMsg.ShowButtons = Buttons.OKButton
        Select Case TypeID
            Case MsgType.APP_EXCEPTION
                MsgIcon = IconType.Error
                msgCaption = My.Resources.Text.msg_app_excetion_caption
                msgText = My.Resources.Text.msg_app_exception_text
            Case MsgType.REM_EXCEPTION
                MsgIcon = IconType.Error
                msgCaption = My.Resources.Text.msg_rem_exception_caption
                msgText = My.Resources.Text.msg_rem_exception_text
        End Select
        frmMsg.SetIcon(MsgIcon)
        frmMsg.SetText(msgCaption, msgText, ExcText)
        frmMsg.ShowDetails = True
        frmMsg.ShowDialog(Me)

    End Sub

    Private Sub SetActivationStatus(ByVal Status As Boolean)
        IsActivated = Status
    End Sub


#Region " Worker Events"
    Private Sub txtLicense_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLicense.TextChanged
        ' Next is enabled only in key-entry mode with a non-empty key. In other modes, text
        ' changes leave the button alone.
        If DisplayMode = ActivationMode.ENTER_KEY Then
            If txtLicense.Text.Length > 0 Then
                btnNext.Enabled = True
            Else
                btnNext.Enabled = False
            End If
        End If
    End Sub

 
    ''' <summary>
    ''' Runs after DoWork returns by either path, so a failed remote call still ends in the failure
    ''' view unless an earlier run had set IsActivated.
    ''' </summary>
    Private Sub bgwCheck_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwCheck.RunWorkerCompleted

        If IsActivated Then
            ChangeMode(ActivationMode.RESULT_OK)
        Else
            ChangeMode(ActivationMode.RESULT_BAD_KEY)
        End If
    End Sub

    Private Sub bgwCheck_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwCheck.DoWork
        Dim Data As clsForValidationThread = CType(e.Argument, clsForValidationThread)
        Dim Accepted As Boolean
        ' The channel is released again, so the SMS window can register its own.
        Dim Channel As New Runtime.Remoting.Channels.Http.HttpClientChannel
        Try
            ' The Finally block below unregisters this channel even after the catch's Return.
            Runtime.Remoting.Channels.ChannelServices.RegisterChannel(Channel, False)
            ' GetObject only builds a proxy. No network contact happens until CheckSMSLicense is
            ' called.
            Dim Checker As iSMSLicenseCheck = CType(Activator.GetObject(GetType(iSMSLicenseCheck), Data.RemObjUrl), iSMSLicenseCheck)
            Accepted = Checker.CheckSMSLicense(Data.BRARALIXLicense, Data.SMSLicense)
        Catch ex As Exception
            Data.ErrorMessage = ex.Message
            ' Invoke blocks the worker until the dialog closes. Return then skips storing the
            ' license and updating the status.
            Me.Invoke(New dShowMessage(AddressOf ShowExceptionMessage), MsgType.REM_EXCEPTION, ex.Message)
            Return
        Finally
            Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(Channel)
        End Try
        Try
            ' The license is stored only when the remote check accepts it. A failure here is
            ' reported as an application error, and the status update after it is skipped.
            If Accepted Then Me.Invoke(New dAddLicense(AddressOf DataControl.InsertLicense), Data.SMSLicense)
            Me.Invoke(New dChangeFormStatus(AddressOf SetActivationStatus), Accepted)
        Catch ex As Exception
            Data.ErrorMessage = ex.Message
            Me.Invoke(New dShowMessage(AddressOf ShowExceptionMessage), MsgType.APP_EXCEPTION, ex.Message)
        End Try
    End Sub

#End Region

#Region " BTN Next"

    ''' <summary>
    ''' The replacement worker has no cancellation pending, which is what ends the loop in
    ''' btnNext_Click.
    ''' </summary>
    Private Sub RecreateNewWorker()
        Me.bgwCheck.Dispose()
        Me.bgwCheck = New BackgroundWorker
        Me.bgwCheck.WorkerSupportsCancellation = True

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Select Case DisplayMode
            Case ActivationMode.ENTER_KEY

                ' A fresh object is built for each attempt and reaches DoWork as e.Argument.
                ValidationData = New clsForValidationThread
                With ValidationData
                    .ErrorMessage = ""
                    .BRARALIXLicense = DataControl.BraralixLicence
                    .SMSLicense = txtLicense.Text
                    .RemObjUrl = DataControl.GetRemObjURL()
                End With

                ChangeMode(ActivationMode.CHECKING)
                bgwCheck.RunWorkerAsync(ValidationData)

            Case ActivationMode.RESULT_BAD_KEY
                ' On failure, Next closes the dialog with Cancel, while Back returns to key entry.
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

            Case ActivationMode.CHECKING

                ' DoWork never reads CancellationPending, so the loop swaps in a new worker once
                ' and the form returns to key entry without waiting for the remote call.
                bgwCheck.CancelAsync()
                Do While bgwCheck.CancellationPending
                    RecreateNewWorker()
                Loop

                ChangeMode(ActivationMode.ENTER_KEY)
            Case ActivationMode.RESULT_OK
                Me.DialogResult = Windows.Forms.DialogResult.OK
        End Select
    End Sub
#End Region

#Region " BTN Back"
    ''' <summary>
    ''' Back is hidden in the checking and success modes, so only failure (retry) and key entry
    ''' (cancel) are handled.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Select Case DisplayMode
            Case ActivationMode.RESULT_BAD_KEY
                ChangeMode(ActivationMode.ENTER_KEY)

            Case ActivationMode.ENTER_KEY
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End Select
    End Sub
#End Region


End Class
