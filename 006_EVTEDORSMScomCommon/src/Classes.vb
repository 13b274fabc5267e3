''' <summary>
''' This class will store all needed data for additional manager, whith which it is possible to send SMS from SMScom
''' </summary>
<Serializable()> Public Class ManagerData
    ''' <summary>Identefier of manager in SMS_Managers table</summary>
    Public ID As Integer = 0
    Public FirstName As String = ""
    Public SecondName As String = ""
    Public PhoneNumber As String = ""
    Public UserName As String = ""
End Class


''' <summary>
''' Bundles what one send request needs: the manager, two license strings and the messages, each
''' message paired with the IDs of its receivers.
''' </summary>
<Serializable()> Public Class SMS_ForSending

    ''' <summary>
    ''' Additional manager, whith which it is possible to send SMS from SMScom
    ''' </summary>
    Public PersonalData As ManagerData

    'License of remoted object
    Public BRARALIXLicense As String = String.Empty

    'SMS License
    Public SMSLicense As String = String.Empty

    ''' <summary>
    ''' Counts receivers. When SMSes holds exactly one message with an empty receiver list, the
    ''' count comes from the Receivers hashtable. Otherwise it sums every message's list, so lists
    ''' of 3 and 4 give 7, and no messages give 0.
    ''' </summary>
    Public ReadOnly Property Count()
        Get
            Dim answer As Integer = 0

            If Me.SMSes.Count = 1 AndAlso Me.SMSes.Item(0).Receivers.Count = 0 Then
                Return Me.Receivers.Count
            Else
                Dim sms As clsSMSwithReceivers
                For Each sms In SMSes
                    answer += sms.Receivers.Count
                Next

                Return answer
            End If

        End Get
    End Property

    ''' <summary>
    ''' The class never creates this table, so it stays Nothing until a caller assigns it. Count
    ''' reads it only in the single-message case.
    ''' </summary>
    Public Receivers As Hashtable
    Public SMSes As New List(Of clsSMSwithReceivers)
End Class


<Serializable()> Public Class clsSMSwithReceivers

    ''' <summary>
    ''' Receiver IDs as integers; Count adds up the size of this list across all messages.
    ''' </summary>
    Public Receivers As New List(Of Integer)
    Public SMS As String = String.Empty
    Public Length As Integer = 0
End Class

Public Class QueryParameters
    Public SQLParameters() As SqlClient.SqlParameter
    Public IDArray() As Integer
    Public QueryFragment As String
End Class


Public Class ScheduleTemplate
    Public RECEIVERS As New List(Of Integer)
    Public SCHEDULE As New DataTable
End Class

Public Class NodeData
    Public Name As String
    Public ID As Integer
    Public Filled As Boolean
    Public Type As NodeType

    ''' <summary>
    ''' Copies each argument into its matching field with no checks.
    ''' </summary>
    Public Sub New(ByVal iID As Integer, ByVal sName As String, _
                    ByVal bFilled As Boolean, _
                                ByVal _Type As NodeType)
        Name = sName
        ID = iID
        Filled = bFilled
        Type = _Type
    End Sub
End Class

Public Class SessionData
    ''' <summary>
    ''' Starts at -1 rather than 0 until a session ID is assigned.
    ''' </summary>
    Public SesID As Integer = -1
    Public Sessions As DataTable
    Public Receivers As DataTable
    Public Answers As DataTable
    Public PreviewText, SessionDateText, SessionStartText, SessionEndText As String
End Class

Public Class SessionCash
    ''' <summary>
    ''' Both halves are created with the object, so neither is Nothing on a new instance.
    ''' </summary>
    Public ClosedSessions As New SessionData
    Public OpenSessions As New SessionData
End Class

Public Class ScheduleMSG
    Public Receivers As New Hashtable()
    Public SchMsg As String = ""
End Class
