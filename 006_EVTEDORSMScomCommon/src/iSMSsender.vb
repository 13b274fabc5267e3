Namespace Global.EVTEDOR.SMScom.iSMSsender
    ''' <summary>
    ''' The remote SMS sender, reached over .NET Remoting at the URL stored per manager. It lives
    ''' here, beside Objects.EmployeeInfo, so that the client and the sender load one type.
    ''' </summary>
    Public Interface iIISobject
        ''' <summary>Returns "OK" when the sender is alive.</summary>
        Function TestObject() As String
        Function GetSMSsenderVersion() As String
        ''' <summary>
        ''' Sends one text to one employee. The sender sets the employee's IsSMSsent, SMSsentTime
        ''' and SendingError, and leaves ErrorText empty on success.
        ''' </summary>
        Sub SendSMSAtOnce(ByVal ManagerID As Integer, ByVal SessionID As Integer, ByVal ManagerPhone As String, _
                          ByVal Text As String, ByVal Parts As Integer, ByRef Employee As Common.Objects.EmployeeInfo, _
                          ByRef ErrorText As String, ByVal License As String)
    End Interface
End Namespace
