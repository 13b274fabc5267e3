Imports System.Net.Sockets
Imports System.Net
Imports System.Windows.Forms
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Procedures.CustomConverter
Imports JALLEVIO.CYLEBEX.Procedures.CommonProcedures

''' <summary>
''' Classe che implementa l'inoltro delle richieste definite nel Client (cliente).
''' </summary>
''' <remarks>Questa classe garantisce che l'entità generatrici delle richieste non risultino bloccate dall'attesa della ricezione delle risposte. 
''' Essa si occupa inoltre della distribuzione geografica delle procedure di invio del messaggio e ricezione della risposta.
''' In ottica futura, questa funzionalità può essere realizzata tramite agent scritti in Visual Basic .NET.</remarks>
Public Class Sender
    Implements IDisposable

    Private SendingThread As Threading.Thread
    Private m_msg As CustomDataTypes.SendingMessage
    Private m_MainWindow As Form
    Private m_ThreadIndex As Integer
    Private m_filePath As String = ""

#Region "IDisposable Support"
    Private disposedValue As Boolean = False
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' If StartSending was never called SendingThread is Nothing, and the resulting
                    ' exception is swallowed like any other.
                    Me.SendingThread.Abort()
                Catch ex As Exception

                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Delegato che specifica la chiamata da effettuarsi in seguito al risultato di pronta ricezione.
    ''' </summary>
    ''' <remarks>Il valore del messaggio non è specificato perchè l'assembly non è destinato a gestire il conteggio del carico di rispsote.</remarks>
    Public Delegate Sub SendingResult(ByVal result As Boolean, ByVal SendId As Integer)
    Dim SendingResultCallBack As SendingResult

    ''' <summary>
    ''' This constructor leaves the window and callback unset, so SendMsg's final Invoke fails and
    ''' is only traced.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByRef MainWindow As Windows.Forms.Control, ByVal SendResult As SendingResult)
        Me.New(MainWindow, SendResult, "")
    End Sub


    Public Sub New(ByRef MainWindow As Windows.Forms.Control, ByVal SendResult As SendingResult, ByVal filePath As String)
        ' MainWindow must actually be a Form, otherwise DirectCast throws InvalidCastException.
        m_MainWindow = DirectCast(MainWindow, Form)
        Me.SendingResultCallBack = SendResult
        Me.m_filePath = filePath
    End Sub


    ''' <summary>
    ''' Funzione che attiva l'inoltro della richiesta di rete.
    ''' </summary>
    Public Sub StartSending(ByVal ThreadIndex As Integer)
        m_ThreadIndex = ThreadIndex
        SendingThread = New System.Threading.Thread(AddressOf SendMsg)
        m_msg.MarkAsNew = True
        SendingThread.Name = "Sending_Thread_" & ThreadIndex.ToString
        ' A background thread does not keep the process alive after the main window closes.
        SendingThread.IsBackground = True
        Trace.WriteLine("Starting Sending Thread " & SendingThread.Name)
        SendingThread.Start()
    End Sub
    ''' <summary>
    ''' Funzione che compila l'oggetto m_msg con i parametri dell'inoltro
    ''' </summary>
    ''' <returns>Vero se il messaggio è compatibile con l'inoltro dal trmnale (Falso nel caso opposto per CMS)</returns>
    Private Function CheckAndFillSendingMessage(ByVal myMessage As Object, ByVal shostIP As String, ByVal hostPort As Integer, ByVal hostEndPoint As EndPoint, ByVal msgType As CustomDataTypes.MessageType, ByVal SendId As Integer, _
                                                ByVal flType As CustomDataTypes.FileType, ByVal whoSending As String) As Boolean
        ' Senders other than "CMS" may not send Options or Connection messages; a whoSending of
        ' Nothing compares as not "CMS", so the default caller is rejected too.
        If whoSending <> "CMS" AndAlso (msgType = CustomDataTypes.MessageType.Options Or msgType = CustomDataTypes.MessageType.Connection) Then
            Trace.WriteLine("@CheckAndFillSendingMessage / Message Type " & msgType.ToString & " is not supported by Terminal sending function.")
            Return False
        End If

        m_msg.myMessage = myMessage
        m_msg.sHostIP = shostIP
        m_msg.hostPort = hostPort
        m_msg.hostEndPoint = hostEndPoint
        m_msg.msgType = msgType
        m_msg.flType = flType
        m_msg.id = SendId
        m_msg.MarkAsDefined = True

        Return True
    End Function

    ''' <summary>
    ''' Funzione che si occupa dell'inserimento del dato da inoltrare e della procedura di avvio.
    ''' </summary>
    ''' <returns>Questo booleano può valere vero se le condizioni di inizio trasferimento sono verificate.
    ''' Questa risorsa può rivelarsi particolarmente utile nella selezione automatica di informazioni di inoltro</returns>
    Public Overloads Function SetData(ByVal myMessage As Object, ByVal hostEndPoint As EndPoint, ByVal msgType As CustomDataTypes.MessageType, ByVal SendId As Integer, Optional ByVal flType As CustomDataTypes.FileType = Nothing, Optional ByVal whoSending As String = Nothing) As Boolean
        Dim myResult As Boolean = False
        Try
            myResult = CheckAndFillSendingMessage(myMessage, Nothing, Nothing, hostEndPoint, msgType, SendId, flType, whoSending)
        Catch ex As Exception
            Trace.WriteLine("@SetData / Failed to set data for sending message.")
            Trace.WriteLine("@ERROR / " & ex.Message)
            Return False
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' Funzione che si occupa dell'inserimento del dato da inoltrare e della procedura di avvio.
    ''' </summary>
    ''' <returns>Questo booleano può valere vero se le condizioni di inizio trasferimento sono verificate.
    ''' Questa risorsa può rivelarsi particolarmente utile nella selezione automatica di informazioni di inoltro</returns>
    Public Overloads Function SetData(ByVal myMessage As Object, ByVal sHostEndPoint As String, ByVal msgType As CustomDataTypes.MessageType, ByVal SendId As Integer, Optional ByVal flType As CustomDataTypes.FileType = Nothing, Optional ByVal whoSending As String = Nothing) As Boolean
        Dim myResult As Boolean = False
        Try
            Dim shostIP() As String = sHostEndPoint.Split(CType(":", Char))
            Dim hostPort As Integer = CInt(shostIP(1))
            myResult = CheckAndFillSendingMessage(myMessage, shostIP(0), hostPort, Nothing, msgType, SendId, flType, whoSending)
        Catch ex As Exception
            Trace.WriteLine("@SetData / Failed to set data for sending message.")
            Trace.WriteLine("@ERROR / " & ex.Message)
            Return False
        End Try
        Return myResult
    End Function


    ''' <summary>
    ''' Funzione che si occupa dell'inserimento del dato da inoltrare e della procedura di avvio.
    ''' </summary>
    ''' <returns>Questo booleano può valere vero se le condizioni di inizio trasferimento sono verificate.
    ''' Questa risorsa può rivelarsi particolarmente utile nella selezione automatica di informazioni di inoltro</returns>
    Public Overloads Function SetData(ByVal myMessage As Object, ByVal shostIP As String, ByVal hostPort As Integer, ByVal msgType As CustomDataTypes.MessageType, ByVal SendId As Integer, Optional ByVal flType As CustomDataTypes.FileType = Nothing, Optional ByVal whoSending As String = Nothing) As Boolean
        Dim myResult As Boolean = False
        Try
            myResult = CheckAndFillSendingMessage(myMessage, shostIP, hostPort, Nothing, msgType, SendId, flType, whoSending)
        Catch ex As Exception
            Trace.WriteLine("@SetData / Failed to set data for sending message.")
            Trace.WriteLine("@ERROR / " & ex.Message)
            Return False
        End Try
        Return myResult
    End Function


    ''' <summary>
    ''' Funzione che si occupa dell'inoltro tramite EndPoint gestendo il messaggio di ritorno.
    ''' </summary>
    Private Sub SendMsg()
        ' The thread polls every 100 ms until m_msg.IsDefined is true, with no timeout, so it
        ' never leaves this loop if that flag stays false.
        While Not m_msg.IsDefined
            System.Threading.Thread.Sleep(100)
        End While
        Dim result As Boolean
        ' The endpoint path is taken only when SetData received an EndPoint, which must then be an
        ' IPEndPoint for this cast.
        Try
            If IsNothing(m_msg.hostEndPoint) Then
                result = SendMessage(m_msg.myMessage, m_msg.sHostIP, m_msg.hostPort, m_msg.msgType)
            Else
                result = SendMessage(m_msg.myMessage, CType(m_msg.hostEndPoint, System.Net.IPEndPoint), m_msg.msgType)
            End If
        Catch ex As Exception
            Trace.WriteLine("@SendMsg / Sending ERROR: " & ex.Message)
            result = False
        End Try
        Try
            ' Invoke runs the callback on the window's thread and blocks until it returns; a
            ' failure there, such as a missing window, is only traced.
            m_MainWindow.Invoke(Me.SendingResultCallBack, result, m_msg.id)
        Catch ex As Exception
            Trace.WriteLine("@SendMsg delegate calling ERROR:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Funzione che inoltra un messaggio ad un indirizzo spedizione.
    ''' </summary>
    ''' <param name="shostIP">Dato in formato stringa che contiene l'indirizzo di rete</param>
    ''' <param name="hostPort">La porta utilizzata dall'host</param>
    Public Function SendMessage(ByVal myMessage As Object, ByVal shostIP As String, ByVal hostPort As Integer, ByVal msgType As CustomDataTypes.MessageType) As Boolean
        ' An IP or port that cannot be converted yields Nothing and aborts with False.
        Dim hostEndPoint As Net.IPEndPoint = ConvertIpPortToIPEndPoint(shostIP, hostPort)
        If IsNothing(hostEndPoint) Then
            Trace.WriteLine("@SendMessage / Sending aborted because of invalid IP address and/or port.")
            Return False
        End If
        Return SendMessage(myMessage, hostEndPoint, msgType)
    End Function

    ''' <summary>
    ''' Funzione che inoltra un messaggio ad un indirizzo spedizione.
    ''' </summary>
    ''' <param name="isOffline">Questo parametro viene settato a vero se la macchina Client non risponde al Ping.</param>
    Public Function SendMessage(ByVal myMessage As Object, ByVal endPoint As Net.IPEndPoint, ByVal msgType As CustomDataTypes.MessageType) As Boolean
        Dim isOffline As Boolean
        ' Callers of this overload cannot tell an unreachable client from any other failure,
        ' because isOffline is discarded.
        Return SendMessage(myMessage, endPoint, msgType, isOffline)
    End Function

    Public Function SendMessage(ByVal myMessage As Object, ByVal endPoint As Net.IPEndPoint, ByVal msgType As CustomDataTypes.MessageType, ByRef isOffline As Boolean) As Boolean

        Dim newClient As Net.Sockets.TcpClient
        Dim receiverBuff(4095) As Byte
        Dim myMessageAsArray() As Byte = Nothing
        Dim receivedString As String
        Dim K As Integer
        Dim nret As Integer
        ' A ping with a 2000 ms timeout comes first; if it fails, isOffline is set and no TCP
        ' connection is attempted.
        If My.Computer.Network.Ping(endPoint.Address.ToString, 2000) = False Then
            Trace.WriteLine("[" & Now.ToString & "] SendMessage / Ping to " & endPoint.Address.ToString & " failed.")
            isOffline = True
            Return False
        Else
            isOffline = False
        End If

        ''Converte il messaggio in Array Di Byte
        If msgType = 70 Then
            ' Only this message type passes the file type and send id to the conversion.
            myMessageAsArray = GetArrayFromData(myMessage, msgType, Me.m_msg.flType, Me.m_msg.id, Me.m_filePath)
        Else
            myMessageAsArray = GetArrayFromData(myMessage, msgType, Me.m_filePath)
        End If
        ' A message that cannot be converted is reported as failure before any connection is
        ' opened.
        If IsNothing(myMessageAsArray) Then
            Trace.WriteLine("@SendMessage / Aborted because message cannot be converted to byte Array.")
            Return False
        End If
        ''Stabilisce la connessione e invia il messaggio
        newClient = New Net.Sockets.TcpClient

        With newClient
            Try
                .Connect(endPoint)
            Catch ex As Exception
                Trace.WriteLine("[" & Now.ToString & "] SendMessage / Message not sent to client " & endPoint.ToString)
                .Close()
                Return False
            End Try

            Try
                ' The whole converted message is written in a single call before waiting for the
                ' reply.
                .GetStream.Write(myMessageAsArray, 0, myMessageAsArray.Length)

                ''Attende la risposta dal server
                K = 0
                ' The reply wait is bounded at 600 polls of 100 ms, about 60 seconds; on timeout the
                ' connection is closed, False is returned and isOffline stays False.
                While Not .GetStream.DataAvailable
                    Application.DoEvents()
                    K += 1
                    Threading.Thread.Sleep(100)
                    If K = 600 Then
                        Return False
                    End If
                End While

                receivedString = ""
                ' The reply is read while bytes are buffered, and also while what came is still the
                ' start of "OK", in chunks of up to 4096 bytes decoded with the system default code
                ' page and concatenated.
                Do While .GetStream.DataAvailable OrElse (receivedString.Length < "OK".Length AndAlso "OK".StartsWith(receivedString))
                    nret = .GetStream.Read(receiverBuff, 0, receiverBuff.Length)
                    If nret = 0 Then Exit Do
                    receivedString &= Text.Encoding.Default.GetString(receiverBuff, 0, nret)
                Loop

                ' The reply must be exactly "OK"; any extra bytes, whitespace or different case count
                ' as a sending error.
                If receivedString <> "OK" Then
                    Trace.WriteLine("[" & Now.ToString & "] SendMessage / Client: " & endPoint.ToString & " / Sending Error: " & receivedString)
                    Return False
                Else
                    ' For Table messages myMessage must be a DataTable, as it is cast here to log its
                    ' name.
                    If msgType = CustomDataTypes.MessageType.msgDataTable Then
                        Trace.WriteLine("[" & Now.ToString & "] SendMessage / Message sent, client: " & endPoint.ToString & " data table " & CType(myMessage, System.Data.DataTable).TableName)
                    Else
                        Trace.WriteLine("[" & Now.ToString & "] SendMessage / Message sent, client: " & endPoint.ToString & " type " & msgType.ToString)
                    End If
                    Return True
                End If
            Finally
                .Close()
            End Try

        End With

    End Function

End Class
