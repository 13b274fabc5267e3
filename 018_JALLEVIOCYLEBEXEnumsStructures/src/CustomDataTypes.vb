' Defines the shared data types the programs exchange: enums that tag messages, files, requests,
' tables, replies and thread states, and small structures that each carry one message, request or
' batch. AppSettings lines up three tables by index (AddValue's cases, ColumnName's names and
' GetDefaultValue's defaults), so one index selects a field, its column name and its fallback
' value. SyncData round-trips its two DataTables through an XML file with Serialize and
' Deserialize. Terminals tracks per-terminal send state with a counter that only Clear resets.
' defaultAppSettings is one process-wide AppSettings copy.
Imports System.Net
Imports System.IO
Imports System.Xml.Serialization

Public Class CustomDataTypes
    ''' <summary>
    ''' application names
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ApplicationName As Integer
        appCommon   '  = 0
        appCMS      '  = 1
        appCMSadmin '  = 2
    End Enum

    Public Enum StringType As Byte
        SMS = 11
    End Enum

#Region "MessageType, FileType, SendingMessage - sending, receiving"
    ''' <summary>
    ''' file types, mainly used for CMS-admin
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum FileType As Byte
        undefined = &H0
        CRegAdmin = &H1
        CRegResultAdmin = &H2
        DBbackup = &H3
        CRegSyncData = &H4
    End Enum
    ''' <summary>
    ''' All seventeen values are distinct, so a received byte maps back to at most one member.
    ''' </summary>
    Public Enum MessageType As Byte
        msgUnicodeString = &H2
        msgCMSRequest = &H72
        msgString = &H73
        msgCRegAdminRequest = &H40
        msgFile = &H46
        msgCRegAdminTable = &H41
        msgUpdateINNtable = &H55
        msgClocking = 67 '&H43
        msgPOKclient = &H50  '80
        msgTerminalSettings = &H54  '84
        msgDataSet = &H64
        msgDataTable = &H74
        msgQueryToDataTable = &H71
        ' Request header words, sent by name in the header's msgType column.
        All_Data_Request = &H61
        Data_Request = &H62
        ' Only the CMS may send these.
        Options = &H6F
        Connection = &H63
    End Enum

    ''' <summary>
    ''' Value type carrying one message with its host; because it is a structure, setting MarkAsNew
    ''' or MarkAsDefined on a copy leaves the original unchanged.
    ''' </summary>
    Public Structure SendingMessage
        ''' <summary>
        ''' Any assigned value, True or False, resets the message: defined flag cleared, host and
        ''' payload set to Nothing, msgType and hostPort set to 0, and id set to -1. flType keeps
        ''' its value.
        ''' </summary>
        Public WriteOnly Property MarkAsNew() As Boolean
            Set(ByVal value As Boolean)
                bIsDefined = False
                hostEndPoint = Nothing
                sHostIP = Nothing
                hostPort = Nothing
                myMessage = Nothing
                msgType = Nothing
                id = -1
            End Set
        End Property
        Public id As Integer
        ''' <summary>
        ''' The assigned value is ignored. Any assignment marks the message defined until MarkAsNew
        ''' is set.
        ''' </summary>
        Public WriteOnly Property MarkAsDefined() As Boolean
            Set(ByVal value As Boolean)
                bIsDefined = True
            End Set
        End Property
        ''' <summary>
        ''' Declared without a type, so it returns the Boolean boxed as Object.
        ''' </summary>
        Public ReadOnly Property IsDefined()
            Get
                Return bIsDefined
            End Get
        End Property
        Public msgType As CustomDataTypes.MessageType
        Public flType As CustomDataTypes.FileType
        ''' <summary>
        ''' Payload typed as Object, so any content fits; MarkAsNew sets it to Nothing.
        ''' </summary>
        Public myMessage As Object
        Public sHostIP As String
        Public hostPort As Integer
        Public hostEndPoint As EndPoint

        Private bIsDefined As Boolean
    End Structure
#End Region

    ''' <summary>
    ''' Reference type holding one terminal's identity and request state; bRequestIsSent, bNoData
    ''' and sendingTimes change only through MarkAsSent, MarkAsNoData and Clear.
    ''' </summary>
    Public Class Terminals
        Public TerminalId As Integer
        Public TerminalEndPoint As IPEndPoint
        Public Name As String
        Public DepartmentId As Integer
        Public sDepIDs As String

        ''' <summary>
        ''' Each assignment, even of False, stores the flag and adds one to sendingTimes, so three
        ''' assignments make GetSendingTimes return 3 until Clear runs.
        ''' </summary>
        Public WriteOnly Property MarkAsSent() As Boolean
            Set(ByVal value As Boolean)
                bRequestIsSent = value
                sendingTimes += 1
            End Set
        End Property
        Public WriteOnly Property MarkAsNoData() As Boolean
            Set(ByVal value As Boolean)
                bNoData = value
            End Set
        End Property
        Public ReadOnly Property RequestIsSent() As Boolean
            Get
                Return bRequestIsSent
            End Get
        End Property
        Public ReadOnly Property IsNoDataToSend() As Boolean
            Get
                Return bNoData
            End Get
        End Property
        Public ReadOnly Property GetSendingTimes() As Byte
            Get
                Return sendingTimes
            End Get
        End Property
        ''' <summary>
        ''' Returns the terminal to its unsent state, with both flags False and the send count at 0.
        ''' Identity fields are untouched.
        ''' </summary>
        Public Sub Clear()
            bRequestIsSent = False
            bNoData = False
            sendingTimes = 0
        End Sub
        ''' <summary>
        ''' Joins name and port. For example, Name Gate with port 1237 gives Gate:1237.
        ''' TerminalEndPoint must be set first, or reading this throws NullReferenceException.
        ''' </summary>
        Public ReadOnly Property DisplayName() As String
            Get
                Return String.Format("{0}:{1}", Name, TerminalEndPoint.Port)
            End Get
        End Property
        Private bRequestIsSent, bRequestIsexecuted, bNoData As Boolean
        Private sendingTimes As Byte
    End Class
    ''' <summary>
    ''' Settings values whose indices 0 to 11 line up between AddValue and ColumnName, and for 0 to
    ''' 9 also with GetDefaultValue. LastGettingDay and iUserID have no index.
    ''' </summary>
    Public Structure AppSettings
        Public Const Count As Byte = 9
        'Listener
        Public ConnectionString As String
        Public ListenerPort As Integer

        'cms-Admin
        Public MaxRetryCount As Byte
        Public SendingPause As Byte
        Public SchedulesWeekRange As Byte

        Public sDepartmentsIds As String
        Public GetClockingTime As String
        Public LastGettingDay As Byte
        Public GetAllTerminalsQuery As String
        Public WinCEterminalType As String
        Public WebTerminalType As String

        Public sTerminalsIds As String

        Public iUserID As Integer
        Public iStatusInterval As Integer

        ''' <summary>
        ''' Stores data into the field chosen by index, converting implicitly from Object.
        ''' AddValue(1, "1237") sets ListenerPort to 1237. AddValue(2, 300) fails the Byte
        ''' conversion, leaves MaxRetryCount unchanged and returns False. An index above 11 matches
        ''' no case and still returns True.
        ''' </summary>
        Public Function AddValue(index As Byte, data As Object) As Boolean
            Try
                Select Case index
                    Case 0
                        ConnectionString = data
                    Case 1
                        ListenerPort = data
                    Case 2
                        MaxRetryCount = data
                    Case 3
                        SendingPause = data
                    Case 4
                        SchedulesWeekRange = data
                    Case 5
                        sDepartmentsIds = data
                    Case 6
                        GetClockingTime = data
                    Case 7
                        GetAllTerminalsQuery = data
                    Case 8
                        WinCEterminalType = data
                    Case 9
                        WebTerminalType = data
                    Case 10
                        sTerminalsIds = data
                    Case 11
                        iStatusInterval = data
                End Select
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Builds a new array on each call. Position i names the database column for AddValue's
        ''' case i; for example, 3 is rqPauseBetweenSending for SendingPause.
        ''' </summary>
        Public Function ColumnName() As String()

            Dim columnName_ As String() = {"SqlConnectionStr", "ListenerPort", "rqMaxSendingRetryCount", "rqPauseBetweenSending",
                                           "SchedulesWeekRange",
                                           "DepartmentId", "GetClockingTime",
                                           "AllTerminalsQuery",
                                           "WinCEterminalTypeInPOKdb",
                                           "WebTerminalTypeInPOKdb",
                                           "TerminalsId", "StatusInterval"}

            Return columnName_
        End Function
        ''' <summary>
        ''' The array has 12 entries, so an index above 11 throws IndexOutOfRangeException.
        ''' </summary>
        Public Function GetColumnName(index As Byte) As Object
            Return ColumnName()(index)
        End Function
        ''' <summary>
        ''' Always 12, the length of the array that ColumnName returns.
        ''' </summary>
        Public Function GetColumnCount() As Integer
            Return ColumnName().Length
        End Function

        ''' <summary>
        ''' Returns the default for a settings index, with the array built anew on each call. Only
        ''' indices 0 to 9 exist, so 10 and 11 throw IndexOutOfRangeException. Numbers come back as
        ''' boxed Integers: index 2 gives 3, which AddValue(2, 3) narrows to Byte for MaxRetryCount.
        ''' </summary>
        Public Function GetDefaultValue(index As Byte) As Object
            Dim columnValue_ As Object() = New Object() {"Connection String is NOT Loaded", 1237, 3, 10, 12, 1, "03:03",
                                                         "SELECT KLOKKER.KLOKKE_ID As ""Id"", KLOKKE_NAVN As ""Name"", COM_PARAMETERE As ""IPEndPoint"" FROM KLOKKER WHERE KLOKKE_TYPE in (3)",
                            "3", ""}

            Return columnValue_(index)
        End Function
        ''' <summary>
        ''' Resets only the fields listed here. GetAllTerminalsQuery, WebTerminalType, iUserID and
        ''' iStatusInterval keep their values.
        ''' </summary>
        Public Sub Clear()
            ConnectionString = ""
            ListenerPort = 0

            MaxRetryCount = 0
            SendingPause = 0
            SchedulesWeekRange = 0

            sDepartmentsIds = ""
            GetClockingTime = ""
            LastGettingDay = 0

            WinCEterminalType = ""
            sTerminalsIds = ""
        End Sub
    End Structure

    ''' <summary>
    ''' content of what to write to table in database
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Structure SyncData
        ''' <summary>
        ''' In a new SyncData both tables are Nothing, and they must be set before IsEmpty is read.
        ''' </summary>
        Public SynchClockings As DataTable
        Public SynchStatus As DataTable

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' True only when both tables have no rows. And evaluates both sides, so a Nothing
                ' table in either throws NullReferenceException.
                Return SynchClockings.Rows.Count = 0 And SynchStatus.Rows.Count = 0
            End Get
        End Property
        ''' <summary>
        ''' A missing file gives an empty SyncData. Any failure is rethrown to the caller.
        ''' </summary>
        Public Shared Function Deserialize(ByVal FileName As String) As SyncData
            ' Starts from a default SyncData, so an absent file yields tables that are Nothing
            ' rather than empty DataTables.
            Dim t As SyncData
            Dim tempObj As New SyncData

            If File.Exists(FileName) Then
                Using stream As New FileStream(FileName, FileMode.Open)
                    Try
                        ' Uses the same XmlSerializer type that Serialize writes with, so a file
                        ' written by Serialize reads back into both tables.
                        Dim x As New XmlSerializer(GetType(SyncData))

                        t = x.Deserialize(stream)
                        tempObj = t

                    Catch ex As Exception
                        Throw ex
                    Finally
                        stream.Close()
                    End Try
                End Using
            End If
            Return tempObj
        End Function
        Public Sub Serialize(ByVal FileName As String)
            ' Deleting first and then opening with FileMode.Create replaces any earlier file
            ' completely. Only the public fields SynchClockings and SynchStatus are written.
            If File.Exists(FileName) Then File.Delete(FileName)
            Using stream As New FileStream(FileName, FileMode.Create)
                Dim x As New XmlSerializer(GetType(SyncData))
                x.Serialize(stream, Me)
            End Using
        End Sub
    End Structure
    ''' <summary>
    ''' syncClockings is 0 and syncStatuses is 1.
    ''' </summary>
    Public Enum ReplicationTableName As Byte
        syncClockings
        syncStatuses
    End Enum

    'Contains the source and the destination Ip Address, the destination port and the data to be transferred
    Public Structure ClockingsToCMS
        ''' <summary>
        ''' Carries one batch of clockings: the sPOKip address string, a user id and the clocking
        ''' rows.
        ''' </summary>
        Public sPOKip As String
        Public iUserID As Integer
        Public Clockings As DataTable
    End Structure

    'CMS and CRegAdmin communications
    'CRegAdminRequest
    Public Enum CRegAdminType As Byte
        ''' <summary>
        ''' Members number 0 to 7 in order, with undefined as 0.
        ''' </summary>
        undefined
        SQLselect
        SQLinsertUpdateDelete
        version
        status
        DBbackup
        AdmnAddCRegStat
        AdmnDelCommSt
    End Enum

    ''' <summary>
    ''' Holds one admin request: the action kind, its text payload, the requester's address and
    ''' port, and an ID.
    ''' </summary>
    Public Structure CRegAdminRequest
        Public Type As CRegAdminType
        Public data As String
        Public CRegAdminIP As String
        Public CRegAdminPort As Integer

        Public ID As Integer
    End Structure

#Region "CMS Requests"
    Public Enum CMSRequestType
        undefined = &H0
        rqDeleteClocking = &H40 '64
        rqSendClocking = &H63  '99
        rqPicture = &H70  '112
    End Enum

    ''' <summary>
    ''' Names both an IPAddress and port pair and an address string with a user id.
    ''' </summary>
    Public Structure CMSRequest
        Public Type As CMSRequestType
        Public IP As IPAddress
        Public Port As Integer
        Public sPOKip As String
        Public iUserID As Integer
    End Structure
#End Region

    Public Enum CMSscheduleType As Byte
        ''' <summary>
        ''' Daily is 0, Weekly 1 and Once 2.
        ''' </summary>
        Daily = 0
        Weekly
        Once
    End Enum
    Public Enum CMSautoActionType As Byte
        GetClockings = 0
        SendData
    End Enum

#Region "Qtable, List of Qtables for BRARALIX"
    ''' <summary>
    ''' Mixes explicit and implicit codes. AllTerminals follows &amp;H41 as &amp;H42, and
    ''' POKclientConfig becomes &amp;H43. The report words restart at 0, so CLIENT_POSITION_DATA is
    ''' 5. No two members share a value.
    ''' </summary>
    Public Enum TableNames As Byte
        AllTables = &H41
        AllTerminals '= &H42
        POKclientConfig
        Messages = &H4D
        Employees = &H45
        Departments = &H44

        TimeBanks = &H54
        Schedules = &H53
        SelectedTerminals = &H40
        PlannedBreaks = &H50
        TerminalsList = &H4C
        ContactDetails = &H5A
        Groups_Departments = &H47
        EMPLOYEE_CARDS = &H4B
        TUR = &H55
        ' Table words of the SysX CMS reports, in the order of their status codes 0 to 5.
        CLIENT_REGISTRATION_DATA = 0
        HOUR_CODE_DATA
        SCHEDULE_DATA
        CONTR_ORG_DATA
        CLOCKINGS
        CLIENT_POSITION_DATA
    End Enum
    ''' <summary>
    ''' Pairs a table's caption and TableNames code with its query text.
    ''' </summary>
    Public Structure QueryToTable
        Public TableCaption As String
        Public TableName As TableNames
        Public Query As String
    End Structure
#End Region

#Region "BRARALIX client"
    ''' <summary>
    ''' unknown is 0, then the rest follow 1 to 5 in order through WEB_MANAGER.
    ''' </summary>
    Public Enum ClientApplication As Byte
        unknown
        BRARALIX
        SystemX
        POKcollectCl
        SysXcollectCl
        WEB_MANAGER
    End Enum

    ''' <summary>
    ''' The first three members are 0, 1 and 2; the rest jump to the fixed codes 9, 98 and 99.
    ''' </summary>
    Public Enum ReplyToBRARALIX As Byte
        terminalOffline
        terminalClockingsReceived
        RequestIsSent
        summary = &H9 '9'
        corrupted = &H62  '98
        failed = &H63  '99
    End Enum

    Public Structure TerminalWeb
        Public TerminalID As Integer
        Public Name As String
        Public sDeps As String
        Public sLicense As String
    End Structure
#End Region

    ''' <summary>
    ''' Couples a file name with arbitrary extra bytes.
    ''' </summary>
    Public Structure FileNameAndAdditionalInfo
        Public Name As String
        Public info As Byte()
    End Structure

    ''' <summary>
    ''' One shared copy for the whole process. AppSettings is a structure, so reading it into a
    ''' variable copies it, and changes to that copy do not reach this field.
    ''' </summary>
    Public Shared defaultAppSettings As AppSettings


    ''' <summary>
    ''' Unnumbered members follow the previous value: NotDefined is 0, ListenerNotConnected 1 and
    ''' PausedByUser 5. The values 3 and 6 have no name.
    ''' </summary>
    Public Enum ThreadStatus
        NotDefined
        ListenerNotConnected
        Running '=2
        Resumed = 4
        PausedByUser
        PausingByUser = 7
    End Enum

End Class
