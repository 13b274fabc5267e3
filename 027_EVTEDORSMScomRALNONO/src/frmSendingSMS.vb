Imports _i = EVTEDOR.SMScom.iSMSsender
Imports EVTEDOR.SMScom.Common.Objects
Public Class frmSendingSMS
#Region "Declarations"
    Private RemObjURL As String
    Private SMS As String
    Private ManagerID As Integer
    Private SessionID As Integer
    Private tblReceivers As DataTable
    Private ManagerPhone As String
    Private Mode As Common.SMSType
    Private Schedules As List(Of Common.ScheduleMSG)
    Private SMSes As Common.SMS_ForSending


    Private pErrorString As String
    ''' <summary>
    ''' Holds "RemObjURLnotSet", "SMStextToLong", "serverSMSlegthLimit", "Exception",
    ''' "ErrorOnClientSide" or "SMSsent". It stays empty when no run has set it.
    ''' </summary>
    ReadOnly Property ErrorString() As String
        Get
            Return pErrorString
        End Get
    End Property

    Private pExceptionString As String
    ''' <summary>
    ''' After "SMSsent" this holds the total sent length. After "ErrorOnClientSide" it holds the
    ''' per-receiver notes. Otherwise it holds the exception or limit details.
    ''' </summary>
    ReadOnly Property ExceptionString() As String
        Get
            Return pExceptionString
        End Get
    End Property

    Private BRARALIXLicence As String
    Public ProceedError As Boolean
    Private Const SMSLength As Integer = 153

    Private SMSsender As _i.iIISobject
    Private SMSsender_conStr As String
    Private SMSsender_selectedLanguge As String
    Private sendingIsCanceled As Boolean = False
    Private LanguageIsSet As Boolean = False
#End Region

#Region "Libraries Objects Declaration"
    Delegate Sub SetTextCallback(ByVal text As String)
    Delegate Sub SetPrgBarMaxValueCallback(ByVal value As Integer)
    Delegate Sub PerformPrgBarStepCallback(ByVal value As Integer)
#End Region

#Region "Form Methods"
    Public Sub New(ByVal remObj As _i.iIISobject, _
                   ByVal clientDBconnectionString As String, _
                   ByVal UIlanguage As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.SMSsender = remObj
        Me.SMSsender_conStr = clientDBconnectionString
        Me.SMSsender_selectedLanguge = UIlanguage

    End Sub
    Private Sub frmSendingSMS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblStatus.Text = ""
        prgSending.Minimum = 0
        prgSending.Step = 1
        prgSending.Value = 0
    End Sub
    Private Sub SetText(ByVal text As String)
        lblStatus.Text = text
    End Sub
    Private Sub SetPrgBarMaxValue(ByVal value As Integer)
        prgSending.Maximum = value
    End Sub
    Private Sub PerformPrgBarStep(ByVal value As Integer)
        ' Steps one at a time and stops at Maximum. A value of zero or less does nothing.
        While value > 0
            If prgSending.Value >= prgSending.Maximum Then
                Exit Sub
            Else
                prgSending.PerformStep()
            End If
            value -= 1
        End While
    End Sub
    Private Sub bgwSender_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwSender.DoWork
        ' Resource strings read on the worker thread follow that thread's UI culture, so it is set
        ' before the first status text. An invalid culture name makes the worker fail before
        ' anything is sent.
        If Not LanguageIsSet Then
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(SMSsender_selectedLanguge)
            LanguageIsSet = True
        End If
        ProceedError = True
        SendSMStoRemObject()
    End Sub
    ''' <summary>
    ''' Every run ends here, including failures and cancel, on the form's thread once the dialog
    ''' is shown. The caller must read ErrorString, not DialogResult, to learn the outcome.
    ''' </summary>
    Private Sub bgwSender_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwSender.RunWorkerCompleted
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub bgwSender_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwSender.ProgressChanged
        ' The percentage must lie between Minimum and Maximum, or the assignment throws.
        prgSending.Value = e.ProgressPercentage
    End Sub
    Public Sub Init(ByVal SMS As Common.SMS_ForSending)
        Me.SMSes = SMS
    End Sub
    ''' <summary>
    ''' The flag is checked before each receiver. Receivers not reached yet are neither sent nor
    ''' logged.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        sendingIsCanceled = True
        bgwSender.CancelAsync()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Init must be called before this. RunWorkerAsync throws if the worker is still busy.
    ''' </summary>
    Public Sub StartSendings()
        bgwSender.RunWorkerAsync()
    End Sub
    Private Sub SendSMStoRemObject()
        Dim ReceiversCount As Integer

        Dim TotalReceivers As Integer = 0
        Dim TotalSMSlength As Integer = 0
        Dim sentReceivers As Integer = 0
        Dim sentSMSlength As Integer = 0
        Dim EmpID As Integer
        Dim PhoneNumber As String
        Dim BRARALIXLicense As String
        Dim SMSLicense As String
        Try
            ' With no sender object, nothing is sent and ErrorString is "RemObjURLnotSet".
            If IsNothing(SMSsender) Then
                pErrorString = "RemObjURLnotSet"
                Exit Try
            End If

            ' SMSes must be set through Init first. Otherwise the outer Catch reports it as
            ' "Exception" with the error message.
            EmpID = SMSes.PersonalData.ID
            PhoneNumber = SMSes.PersonalData.PhoneNumber
            BRARALIXLicense = SMSes.BRARALIXLicense
            SMSLicense = SMSes.SMSLicense
            'prepare visualisation representation
            UpdateSendingStatus(My.Resources.sendingPrg.beforeSending)
            For Each SMS As Common.clsSMSwithReceivers In SMSes.SMSes
                'use common library
                SMS.Length = Common.SMS.Counter.CountLength(SMS.SMS)
                ' This check runs in the counting pass, so a long text stops the whole batch
                ' before any message is sent. ExceptionString then holds the counted length.
                If SMS.Length > 10 Then
                    Me.pErrorString = "SMStextToLong"
                    Me.pExceptionString = SMS.Length.ToString
                    Exit Try
                End If
                ReceiversCount = GetEmployeeTable(SMSes.Receivers, SMS.Receivers).Count
                TotalReceivers += ReceiversCount
                ' Progress is weighted by length. For example, two messages of lengths 2 and 1
                ' going to 3 and 4 receivers give 2*3 + 1*4 = 10, and each receiver below then
                ' steps the bar by its message's length.
                TotalSMSlength += SMS.Length * ReceiversCount
            Next
            UpdatePrgBarMaxValue(TotalSMSlength)
            'begin to sending
            'reset errors and exceptions info - as they are not ment to change within single sending (for each recipient most probably error/exception will be similar) 
            'inside for each cycle of recipients
            pErrorString = String.Empty
            pExceptionString = String.Empty
            UpdateSendingStatus(My.Resources.sendingPrg.startSending)

            For Each SMS As Common.clsSMSwithReceivers In SMSes.SMSes
                Dim Receivers As Hashtable = GetEmployeeTable(SMSes.Receivers, SMS.Receivers)
                Dim Receiver As DictionaryEntry
                Dim Employee As EmployeeInfo
                Dim eReceiver As DictionaryEntry
                Dim sendingStatusStr As String
                Dim Text As String = SMS.SMS
                Dim isSMSsent As Boolean

                Dim ErrorNr As String
                Dim ErrorStr As String

                For Each eReceiver In Receivers
                    Receiver = eReceiver
                    ' A cancelled run also ends in RunWorkerCompleted with DialogResult OK. The
                    ' receiver already being sent is finished first.
                    If sendingIsCanceled Then Exit Sub
                    Employee = Receiver.Value
                    SMSsender.SendSMSAtOnce(EmpID, 0, PhoneNumber, Text, SMS.Length, Employee, pExceptionString, BRARALIXLicense)

                    ' A limit or exception is only recorded when the batch has no error yet, so
                    ' the first one found is kept.
                    If pErrorString = String.Empty And pExceptionString <> String.Empty Then
                        'analyze exception - if error on sending because of server SMS length limit then record the limit
                        If pExceptionString.Contains("serverSMSlegthLimit") Then
                            ErrorStr = "0"
                            Try
                                ' Text such as "serverSMSlegthLimit5" leaves "5". ExceptionString
                                ' becomes "<length>|5", or "<length>|10" when the remainder is not
                                ' a number.
                                ErrorNr = pExceptionString.Replace("serverSMSlegthLimit", "")
                                ErrorStr = Integer.Parse(ErrorNr)
                            Catch ex As Exception
                                ErrorStr = 10.ToString
                                'error can not be detected
                            End Try
                            pErrorString = "serverSMSlegthLimit"
                            pExceptionString = SMS.Length.ToString & "|" & ErrorStr
                        Else
                            pErrorString = "Exception"
                            'pExceptionString will be left with error information 
                        End If
                    End If

                    'prepare sending report 
                    sendingStatusStr = ""
                    If Employee.IsSMSsent Then
                        sentReceivers += 1
                        sentSMSlength += SMS.Length
                        sendingStatusStr = String.Format(My.Resources.sendingPrg.sendingStatus, sentReceivers, TotalReceivers, sentSMSlength, TotalSMSlength)
                    Else
                        sendingStatusStr = String.Format(My.Resources.sendingPrg.sendingFailed, Employee.GetName, Employee.GetPhoneNumber)
                    End If

                    'update sending progress and report about post
                    UpdatePerformPrgBarStep(SMS.Length)
                    UpdateSendingStatus(sendingStatusStr)

                    'leave this loged update of logs at this place - there is not understandable to idetify in this class if employee is sended(then save status to log record) or unsended(then save status and then clear it)
                    isSMSsent = BRARALIX.DBActions.POKclient.Insert_SentSMS(SMSsender_conStr, _
                                                                               Employee.SMSsentTime, _
                                                                               EmpID, _
                                                                               Employee.GetEmployeeID, _
                                                                               Text, _
                                                                               SMS.Length, _
                                                                                Employee.IsSMSsent, _
                                                                               Employee.SendingError)
                    'manage errors handling and record last error reason to report
                    If pErrorString = "Exception" Or pErrorString = "serverSMSlegthLimit" Then
                        'error while passing SMS to remote side has happened
                    Else
                        'error pass to remote side - now all errors are returned by remote object and if error happens during handling request for saving log info employee.ErrorInfo string can be filled and caught on the client side
                        If Not Employee.IsSMSsent Then
                            'SMS is not sent it is clear to have error string - proceed to next receiver but save info about last error on this client side and update last error and Exception (in this case there is no meaning to make some difference betwean records to pErroString and pExceptionString?
                            pErrorString = "ErrorOnClientSide"
                            If isSMSsent Then
                                pExceptionString &= String.Format(My.Resources.Messages.SMSnotSentLogged, Employee.GetName, Employee.GetPhoneNumber) & Environment.NewLine & Environment.NewLine
                            Else
                                pExceptionString &= String.Format(My.Resources.Messages.SMSnotSentNotLogged, Employee.GetName, Employee.GetPhoneNumber) & Environment.NewLine & Environment.NewLine
                            End If
                        Else
                            'sms is sent but there are some problems with logging at client side (db connectivity,...) - collect info for result notification and continue in sending
                            If Not isSMSsent Then
                                pErrorString = "ErrorOnClientSide"
                                pExceptionString &= String.Format(My.Resources.Messages.SMSSentNotLogged, Employee.GetName, Employee.GetPhoneNumber)
                            End If
                        End If

                    End If
                Next

            Next
            'final condition
            If pErrorString = String.Empty And pExceptionString = String.Empty Then
                ' The reported length counts only receivers marked as sent.
                Me.pErrorString = "SMSsent"
                Me.pExceptionString = sentSMSlength.ToString
            End If

        Catch ex As Exception
            Me.pErrorString = "Exception"
            Me.pExceptionString = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns the receivers renumbered from key 1. An empty EmpList selects every entry of
    ''' EmpTable, in the table's enumeration order.
    ''' </summary>
    Private Function GetEmployeeTable(ByVal EmpTable As Hashtable, ByVal EmpList As List(Of Integer)) As Hashtable
        Dim EmpKey As Integer
        Dim ListCount As Integer
        Dim returnTable As New Hashtable
        Dim eEmp As DictionaryEntry
        Dim Emp As DictionaryEntry
        ListCount = 1
        'if list is empty this means that sms is dedicated for all
        If EmpList.Count = 0 Then
            'take full EmpTable and convert it into hashtable
            For Each eEmp In EmpTable
                Emp = eEmp
                returnTable.Add(ListCount, Emp.Value)
                ListCount += 1
            Next
            Return returnTable
        End If
        'if is filled then copy dedicated employees from EmpTable
        For Each EmpKey In EmpList
            ' A listed ID missing from EmpTable is stored with a Nothing value. An ID listed twice
            ' gets two entries, so that receiver is sent to twice.
            returnTable.Add(ListCount, EmpTable(EmpKey))
            ListCount += 1
        Next
        Return returnTable
    End Function

#Region "Updating GUI controls from 'second' threads"
    ''' <summary>
    ''' Invoke runs the update on the UI thread and blocks the worker until it finishes.
    ''' </summary>
    Private Sub UpdateSendingStatus(ByVal text As String)
        If Me.lblStatus.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetText)
            Me.Invoke(d, New Object() {text})
        Else
            lblStatus.Text = text
        End If
    End Sub
    Private Sub UpdatePrgBarMaxValue(ByVal value As Integer)
        If Me.prgSending.InvokeRequired Then
            Dim d As New SetPrgBarMaxValueCallback(AddressOf SetPrgBarMaxValue)
            Me.Invoke(d, New Object() {value})
        Else
            prgSending.Maximum = value
        End If
    End Sub
    Private Sub UpdatePerformPrgBarStep(ByVal value As Integer)
        If Me.prgSending.InvokeRequired Then
            Dim d As New PerformPrgBarStepCallback(AddressOf PerformPrgBarStep)
            Me.Invoke(d, New Object() {value})
        Else
            While value > 0
                If prgSending.Value >= prgSending.Maximum Then
                    Exit Sub
                Else
                    prgSending.PerformStep()
                End If
                value -= 1
            End While
        End If
    End Sub
#End Region
#End Region


End Class
