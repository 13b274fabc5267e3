' Represents one row of the Msgs table and takes it through validation and saving on SQL Server.
' An instance is built from defaults or from a DataTable row. TryToSave then runs CheckMessage,
' which calls CheckReceiver and CheckTime, and on success runs the command from GetInsertCommand,
' or GetUpdateCommand once MsgExists has confirmed the row. The numeric Type value holds a group
' in its hundreds and a kind in its remainder, and IsDefault, UseTime and Group decode it to pick
' the procedures and checks that apply. DisplayErrorMessage turns TryToSave's non-zero result
' codes into resource keys.
Imports System.Data.SqlClient

<Serializable()> _
Public Class clsMsg

#Region " Declarations "
    ''' <summary>
    ''' -1 marks a message that has no database row yet; TryToSave replaces it with the value
    ''' returned by the insert.
    ''' </summary>
    Private prvRecordID As Integer
    Private prvMsgText As String
    ''' <summary>
    ''' Start and end are each kept as one full date-and-time value; the four read-only properties
    ''' below split them into date and time parts.
    ''' </summary>
    Private prvStartDate As Date
    Private prvEndDate As Date
    Private prvReceiver As Integer
    Private prvType As MessageType
    ''' <summary>
    ''' Chooses which of the two sets of receiver-check queries CheckReceiver reads from resources.
    ''' </summary>
    Private IsSystemX As Boolean
#End Region

#Region " Properties "
    Public Property RecordID() As Integer
        Get
            Return prvRecordID
        End Get
        Set(ByVal Value As Integer)
            prvRecordID = Value
        End Set
    End Property

    Public Property MsgText() As String
        Get
            Return prvMsgText
        End Get
        Set(ByVal Value As String)
            prvMsgText = Value
        End Set
    End Property

    Public ReadOnly Property StartDate() As Date
        Get
            ' Drops the time of day, so a start at 14:30:15 reads back as midnight of the same
            ' day.
            Dim tmpDat As New Date(prvStartDate.Year, prvStartDate.Month, prvStartDate.Day)
            Return tmpDat
        End Get
    End Property

    Public ReadOnly Property EndDate() As Date
        Get
            Dim tmpDat As New Date(prvEndDate.Year, prvEndDate.Month, prvEndDate.Day)
            Return tmpDat
        End Get
    End Property

    Public ReadOnly Property StartTime() As Date
        Get
            ' Keeps only hours, minutes and seconds on year 1, month 1, day 1, so times can be
            ' compared without their dates.
            Dim tmpDat As New Date(1, 1, 1, prvStartDate.Hour, prvStartDate.Minute, prvStartDate.Second)
            Return tmpDat
        End Get
    End Property

    Public ReadOnly Property EndTime() As Date
        Get
            Dim tmpDat As New Date(1, 1, 1, prvEndDate.Hour, prvEndDate.Minute, prvEndDate.Second)
            Return tmpDat
        End Get
    End Property

    Public Property Receiver() As Integer
        Get
            Return prvReceiver
        End Get
        Set(ByVal Value As Integer)
            ' Default messages keep whatever receiver they already have, because defaults are not
            ' addressed to anyone.
            If IsDefault = False Then
                prvReceiver = Value
            End If
        End Set
    End Property

    Public Property Type() As MessageType
        Get
            Return prvType
        End Get
        Set(ByVal Value As MessageType)
            prvType = Value
        End Set
    End Property

    Public ReadOnly Property IsDefault() As Boolean
        Get
            ' CUShort throws OverflowException for negative Type values or values above 65535.
            ' Otherwise any multiple of 100 counts as default: 300 gives true, 201 gives false.
            Return CUShort(prvType) Mod 100 = 0
        End Get
    End Property

    Public ReadOnly Property UseTime() As Boolean
        Get
            ' A remainder of exactly 1 selects the timed kind, so 201 gives true and 202 gives
            ' false.
            Return CUShort(Type) Mod 100 = 1
        End Get
    End Property

    Public ReadOnly Property Group() As MessageType
        Get
            ' Integer division keeps only the hundreds, so 201 and 299 both give group 2. That
            ' number is cast back to MessageType so it can be compared with the group members in
            ' CheckReceiver.
            Return CType(CUShort(Type) \ 100, MessageType)
        End Get
    End Property
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Builds an empty, unsaved message. Nothing for a Date field yields Date.MinValue.
    ''' </summary>
    Public Sub New(ByVal IsSystemX As Boolean)
        Me.RecordID = -1
        Me.MsgText = String.Empty
        Me.prvStartDate = Nothing
        Me.prvEndDate = Nothing
        Me.prvType = MessageType.WelcomeDefault
        ' The setter checks IsDefault against the type set on the line above, so it can leave the
        ' receiver unchanged.
        Me.Receiver = -1
        Me.IsSystemX = IsSystemX
    End Sub

    Public Sub New(ByRef tblMessage As DataTable)
        ' Anything other than exactly one row, including an empty table, falls back to an empty
        ' WelcomeDefault message. IsSystemX is never set here and stays False.
        If tblMessage.Rows.Count <> 1 Then
            Me.RecordID = -1
            Me.MsgText = String.Empty
            Me.prvType = MessageType.WelcomeDefault
        Else
            Dim dr As Object = tblMessage.Rows(0)

            Me.RecordID = Convert.ToInt32(dr("RecordID"))
            Me.MsgText = dr("MsgText").ToString
            Me.prvType = CType(Convert.ToInt32(dr("Type")), MessageType)
        End If
        ' This constructor never loads dates or receiver, even for a matched row.
        Me.prvStartDate = Nothing
        Me.prvEndDate = Nothing
        Me.Receiver = -1
    End Sub

    Public Sub New(ByVal RecordID As Integer, ByRef tblMessage As DataTable, ByVal IsSystemX As Boolean)
        ' Rows.Find searches by the table's primary key and throws MissingPrimaryKeyException if
        ' the table has none.
        Dim Record As Object = tblMessage.Rows.Find(RecordID)

        If Record Is Nothing Then
            Me.RecordID = -1
            Me.MsgText = String.Empty
            Me.prvStartDate = Nothing
            Me.prvEndDate = Nothing
            Me.Receiver = -1
            Me.prvType = MessageType.WelcomeDefault
        Else
            Me.prvRecordID = Convert.ToInt32(Record("RecordID"))
            Me.prvMsgText = Record("MsgText").ToString
            Me.prvType = CType(Convert.ToUInt32(Record("Type")), MessageType)
            ' Only non-default rows have meaningful StartDate, EndDate and Receiver columns, so
            ' default rows do not read them.
            If Me.IsDefault = True Then
                Me.prvStartDate = Nothing
                Me.prvEndDate = Nothing
                Me.prvReceiver = -1
            Else
                Me.prvStartDate = Convert.ToDateTime(Record("StartDate"))
                Me.prvEndDate = Convert.ToDateTime(Record("EndDate"))
                Me.prvReceiver = Convert.ToInt32(Record("Receiver"))
            End If
        End If
        Me.IsSystemX = IsSystemX
    End Sub
#End Region

#Region " Methods - SQL "
    Public Function GetInsertCommand(ByRef Connection As SqlConnection) As SqlCommand
        Dim command As SqlCommand

        ' Default messages are stored by text and type alone. The other messages also send their
        ' validity window and receiver.
        If Me.IsDefault = True Then
            command = New SqlCommand("EXEC dbo.mca_InsertDefault @MsgText, @Type", Connection)
            command.Parameters.Add("@MsgText", SqlDbType.NVarChar).Value = prvMsgText
            command.Parameters.Add("@Type", SqlDbType.Int).Value = prvType
        Else
            command = New SqlCommand("EXEC dbo.mca_Insert @MsgText, @StartDate, @EndDate, @Type, @Receiver", Connection)
            command.Parameters.Add("@MsgText", SqlDbType.NVarChar).Value = prvMsgText
            command.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = prvStartDate
            command.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = prvEndDate
            command.Parameters.Add("@Type", SqlDbType.Int).Value = prvType
            command.Parameters.Add("@Receiver", SqlDbType.Int).Value = prvReceiver
        End If

        Return command
    End Function

    Public Function GetUpdateCommand(ByRef Connection As SqlConnection) As SqlCommand
        Dim command As SqlCommand
        If Me.IsDefault = True Then
            ' A default update changes only the text of the given record; its type and other
            ' columns are left as stored.
            command = New SqlCommand("EXEC dbo.mca_UpdateDefault @MsgText, @RecordID", Connection)
            command.Parameters.Add("@MsgText", SqlDbType.NVarChar).Value = prvMsgText
            command.Parameters.Add("@RecordID", SqlDbType.Int).Value = prvRecordID
        Else
            command = New SqlCommand("EXEC dbo.mca_Update @MsgText, @StartDate, @EndDate, @Type, @Receiver, @RecordID", Connection)
            command.Parameters.Add("@MsgText", SqlDbType.NVarChar).Value = prvMsgText
            command.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = prvStartDate
            command.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = prvEndDate
            command.Parameters.Add("@Type", SqlDbType.Int).Value = prvType
            command.Parameters.Add("@Receiver", SqlDbType.Int).Value = prvReceiver
            command.Parameters.Add("@RecordID", SqlDbType.Int).Value = prvRecordID
        End If

        Return command
    End Function

    Public Function GetDeleteCommand(ByRef Connection As SqlConnection) As SqlCommand
        Dim where As String, itemName As String, itemValue As Integer

        ' A default is deleted by type, which removes every row sharing that Type value. Any other
        ' message is deleted by its own RecordID.
        If Me.IsDefault Then
            where = "Type = @Type"
            itemName = "@Type"
            ' The enum value converts implicitly to Integer for the @Type parameter.
            itemValue = Me.Type
        Else
            where = "RecordID = @RecordID"
            itemName = "@RecordID"
            itemValue = Me.RecordID
        End If

        Dim command As New SqlCommand("delete from Msgs where " & where, Connection)
        command.Parameters.Add(itemName, SqlDbType.Int).Value = itemValue

        Return command
    End Function
#End Region

#Region " Methods - Check "
    ''' <summary>
    ''' Asks the stored procedure whether the window, type and receiver clash with another message.
    ''' RecordID is passed so the procedure can tell this message apart from the others. A true
    ''' result makes CheckMessage return 4.
    ''' </summary>
    Public Function CheckTime(ByRef Connection As SqlConnection) As Boolean
        Dim query As String = "exec dbo.mca_CheckNewMessage @StartDate, @EndDate, @Type, @Receiver, @RecordID"
        Dim CheckCmd As New SqlCommand
        CheckCmd = New SqlCommand(query, Connection)

        CheckCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = Me.prvStartDate
        CheckCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = Me.prvEndDate
        CheckCmd.Parameters.Add("@Type", SqlDbType.Int).Value = Me.Type
        CheckCmd.Parameters.Add("@Receiver", SqlDbType.Int).Value = Me.Receiver
        CheckCmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me.RecordID
        Dim CheckDate As Object = Convert.ToBoolean(CheckCmd.ExecuteScalar)
        Dim ret1 As Boolean = CheckDate Is Nothing OrElse Convert.ToBoolean(CheckDate)

        Return ret1
    End Function

    Public Function CheckReceiver(ByRef Connection As SqlConnection) As Boolean
        Dim sql As String = String.Empty

        ' Each receiver group is checked against a resource query for terminals, departments or
        ' persons, and IsSystemX picks the variant. Groups not listed here need no receiver check
        ' and pass straight away.
        Select Case Group
            Case MessageType.Welcome
                If Me.IsSystemX Then
                    sql = My.Resources.CheckQueries.SysX_CheckReceiverTerminal
                Else
                    sql = My.Resources.CheckQueries.BRARALIX_CheckReceiverTerminal
                End If

            Case MessageType.Department
                If Me.IsSystemX Then
                    sql = My.Resources.CheckQueries.SysX_CheckReceiverDepartment
                Else
                    sql = My.Resources.CheckQueries.BRARALIX_CheckReceiverDepartment
                End If

            Case MessageType.Personal
                If Me.IsSystemX Then
                    sql = My.Resources.CheckQueries.SysX_CheckReceiverPerson
                Else
                    sql = My.Resources.CheckQueries.BRARALIX_CheckReceiverPerson
                End If
            Case Else
                Return True
        End Select

        Dim cmd As New SqlCommand(sql, Connection)
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.Receiver
        ' A Nothing scalar converts to 0, so a missing result fails the check just as a zero count
        ' does.
        Dim i As Integer = CType(cmd.ExecuteScalar, Integer)
        If i > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Result codes are 0 for valid, 1 for empty text, 3 for an unknown receiver and 4 for a time
    ''' clash. Default messages pass as long as they have text. The receiver check runs first, so
    ''' the time query only runs for a valid receiver.
    ''' </summary>
    Public Function CheckMessage(ByRef Connection As SqlConnection) As Integer
        If MsgText.Length = 0 Then
            Return 1
        ElseIf Me.IsDefault = False Then
            If CheckReceiver(Connection) = False Then
                Return 3
            ElseIf CheckTime(Connection) = True Then
                Return 4
            End If
        End If

        Return 0
    End Function

    Public Function MsgExists(ByRef Connection As SqlConnection) As Boolean
        Dim query As String = "select count(RecordID) from Msgs where RecordID = @RecordID"
        Dim cmd As New SqlCommand(query, Connection)
        cmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me.RecordID

        If cmd.ExecuteScalar Is Nothing Then
            Return False
        Else
            ' The count becomes a Boolean, so 0 gives False and any positive count gives True.
            Return Convert.ToBoolean(cmd.ExecuteScalar)
        End If
    End Function

    ''' <summary>
    ''' Counts the stored rows that share this message's Type, or returns -1 when the query returns
    ''' no scalar.
    ''' </summary>
    Public Function GetDefMsgCount(ByRef Connection As SqlConnection) As Integer
        Dim query As String = "SELECT COUNT(RecordID) FROM Msgs WHERE Type = @Type"
        Dim cmd As New SqlCommand(query, Connection)
        cmd.Parameters.Add("@Type", SqlDbType.Int).Value = CInt(Me.Type)

        If Not cmd.ExecuteScalar Is Nothing Then
            Return Convert.ToInt32(cmd.ExecuteScalar)
        Else
            Return -1
        End If
    End Function
#End Region

#Region " Methods "
    Public Sub DisplayErrorMessage(ByVal ErrorCode As Integer)
        Dim Msg As String = String.Empty
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(clsMsg))

        ' The result code selects the resource key, so code 3 reads "Error3"; the same codes come
        ' from TryToSave and CheckMessage.
        Msg = resources.GetString("Error" & ErrorCode.ToString)
        Dim MsgTitle As String = resources.GetString("ErrorTitle")

        MsgBox(Msg, MsgBoxStyle.Critical, MsgTitle)
    End Sub

    ''' <summary>
    ''' Add chooses insert or update. The result is 0 on success, a CheckMessage code, or 5 when the
    ''' record to update no longer exists.
    ''' </summary>
    Public Function TryToSave(ByVal Add As Boolean, ByRef Connection As SqlConnection) As Integer
        ' The connection is opened only if closed, but the Finally block closes it on every path.
        ' This includes early returns and exceptions, and connections that came in already open.
        If Connection.State = ConnectionState.Closed Then
            Connection.Open()
        End If

        Try
            Dim Return1 As Integer = CheckMessage(Connection)

            If Return1 = 0 Then
                If Add = True Then
                    ' The insert procedure's scalar result becomes the new RecordID.
                    ' Convert.ToInt32 turns a Nothing result into 0.
                    Me.RecordID = Convert.ToInt32(GetInsertCommand(Connection).ExecuteScalar)
                Else
                    If MsgExists(Connection) = True Then
                        GetUpdateCommand(Connection).ExecuteNonQuery()
                    Else
                        Return 5
                    End If
                End If
                Return 0
            Else
                Return Return1
            End If
        Finally
            Connection.Close()
        End Try
    End Function
#End Region

End Class

''' <summary>
''' Holds the four connection settings as public strings, which the parameterless constructor sets
''' to empty.
''' </summary>
Public Class ConnData
    Public Server, User, Password, Database As String

    Public Sub New()
        Database = String.Empty
        Server = String.Empty
        Password = String.Empty
        User = String.Empty
    End Sub

    Public Sub New(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal Database As String)
        Me.Server = Server
        Me.User = User
        Me.Password = Password
        Me.Database = Database
    End Sub
End Class
