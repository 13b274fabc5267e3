Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Procedures

''' <summary>
''' The CMS service's listener: one message per connection. The first byte is the MessageType; the
''' rest is decoded by CustomConverter, answered "OK" and handed to CMSclient.ReceivedObjectAnalyzer.
''' A client's status poll ("s" + "sendingReportGET|id") is answered with the reports filed for
''' that request id, or "empty".
''' </summary>
Public Class Listener
    Private m_Address As IPAddress
    Private m_Port As Integer
    Private m_TcpListener As TcpListener
    ''' <summary>
    ''' Shared by every Listener instance and keyed by request id. All access is under SyncLock on
    ''' the dictionary itself.
    ''' </summary>
    Private Shared m_Reports As New Dictionary(Of Integer, List(Of String))

    Public Sub New(ByVal address As IPAddress, ByVal port As Integer)
        m_Address = address
        m_Port = port
    End Sub

    ''' <summary>
    ''' The accept loop runs on a background thread, so it does not keep the process alive by
    ''' itself; Program.Main sleeps to keep it running.
    ''' </summary>
    Public Sub Start()
        m_TcpListener = New TcpListener(m_Address, m_Port)
        m_TcpListener.Start()
        Dim listenThread As New Thread(AddressOf Listen)
        listenThread.IsBackground = True
        listenThread.Start()
    End Sub

    ''' <summary>
    ''' Stopping the TcpListener makes the pending AcceptSocket throw, which ends Listen's loop.
    ''' GetListenerPort then returns -1.
    ''' </summary>
    Public Sub [Stop]()
        m_TcpListener.Stop()
        m_TcpListener = Nothing
    End Sub

    ''' <summary>
    ''' Negative when the listener is not running.
    ''' </summary>
    Public Function GetListenerPort() As Integer
        If m_TcpListener Is Nothing Then Return -1
        Return m_Port
    End Function

    ''' <summary>
    ''' Files a report line for the client's status poll of this request id.
    ''' </summary>
    Public Shared Sub AddReport(ByVal requestId As Integer, ByVal report As String)
        ' The first report for an id creates its list. Reports pile up until a poll for that id
        ' takes them all.
        SyncLock m_Reports
            If Not m_Reports.ContainsKey(requestId) Then m_Reports(requestId) = New List(Of String)
            m_Reports(requestId).Add(report)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts one background thread per accepted connection. The loop ends only through an
    ''' exception, such as the one Stop causes.
    ''' </summary>
    Private Sub Listen()
        Try
            Do
                Dim receiveThread As New Thread(AddressOf Receive)
                receiveThread.IsBackground = True
                receiveThread.Start(m_TcpListener.AcceptSocket())
            Loop
        Catch ex As Exception
            Trace.WriteLine("@Listener / Stopped: " & ex.Message)
        End Try
    End Sub

    Private Sub Receive(ByVal state As Object)
        Dim socket As Socket = CType(state, Socket)
        Dim msgType As CustomDataTypes.MessageType
        Dim received As Object = Nothing
        Dim clientIP As IPAddress = CType(socket.RemoteEndPoint, IPEndPoint).Address
        Try
            Dim typeByte(0) As Byte
            ' The constant is in seconds; ReceiveTimeout takes milliseconds.
            socket.ReceiveTimeout = CustomConstants.connectionTimeOut * 1000
            ' A return of 0 means the peer closed without sending. The Finally block still closes
            ' the socket.
            If socket.Receive(typeByte, 1, SocketFlags.None) = 0 Then Return
            msgType = CType(typeByte(0), CustomDataTypes.MessageType)
            ' Waits at most 10 × 50 ms = 500 ms for more bytes to arrive, so the status poll below
            ' can size its buffer from Available.
            For i As Integer = 0 To 9
                If socket.Available > 0 Then Exit For
                Thread.Sleep(50)
            Next
            If msgType = CustomDataTypes.MessageType.msgString Then
                ' Reads only the bytes buffered at this moment. A poll is answered directly and
                ' never reaches ReceivedObjectAnalyzer.
                Dim poll(socket.Available - 1) As Byte
                socket.Receive(poll, poll.Length, SocketFlags.None)
                socket.Send(Text.Encoding.Default.GetBytes(GetReport(Text.Encoding.Default.GetString(poll))))
                Return
            End If
            Dim flType As CustomDataTypes.FileType
            received = New CustomConverter().NetworkStreamToObject(socket, msgType, flType, IO.Path.GetTempPath())
            ' Nothing means decoding failed. The client gets the corrupted-package text, and the
            ' return skips the analysis.
            If received Is Nothing Then
                socket.Send(Text.Encoding.Default.GetBytes(CustomConstants.corruptedPackageDeleted))
                Return
            End If
            ' "OK" is sent, and the socket is then closed in Finally, before analysis starts, so
            ' the client does not wait for ReceivedObjectAnalyzer.
            socket.Send(Text.Encoding.Default.GetBytes("OK"))
        Catch ex As Exception
            Trace.WriteLine("@Listener / Receiving from " & clientIP.ToString & " failed: " & ex.Message)
            Return
        Finally
            socket.Close()
        End Try
        Try
            ' Runs only when no return or exception happened above. msgType and received come from
            ' the decoding, and any failure is only traced.
            Trace.WriteLine(New CMSclient().ReceivedObjectAnalyzer(msgType, received, clientIP))
        Catch ex As Exception
            Trace.WriteLine("@Listener / " & msgType.ToString & " from " & clientIP.ToString & " failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' "sendingReportGET|id": the reports not yet fetched for that id, one a line, else "empty".
    ''' </summary>
    Private Function GetReport(ByVal request As String) As String
        Dim requestId As Integer
        ' A missing "|" makes IndexOf return -1, so the whole text is parsed. A failed parse
        ' leaves requestId at 0, so id 0 is looked up.
        Integer.TryParse(request.Substring(request.IndexOf("|"c) + 1), requestId)
        SyncLock m_Reports
            If Not m_Reports.ContainsKey(requestId) Then Return CustomConstants.textEmpty
            ' Reports are joined with CRLF and then removed, so each report is delivered to only
            ' one poll.
            Dim reports As String = String.Join(vbCrLf, m_Reports(requestId))
            m_Reports.Remove(requestId)
            Return reports
        End SyncLock
    End Function
End Class
