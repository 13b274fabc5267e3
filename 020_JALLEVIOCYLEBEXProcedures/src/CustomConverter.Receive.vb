Imports System.Net.Sockets
Imports JALLEVIO.CYLEBEX.Enums_Structures

Partial Public Class CustomConverter
    '<<This ONLY receives the FILE from a buffer and saves it to disk with the given file name>>'
    'Buffer from offset = [4 bytes: file size, or FileType 0 ID ID for msgFile] [MD5Hash] [Datafile]
    Private Shared Function ReceiveFile(ByVal Buffer() As Byte, ByVal fileName As String, ByVal offset As Integer, ByRef flType As CustomDataTypes.FileType) As Boolean
        Dim FI As CustomDataTypes.FileNameAndAdditionalInfo = ReceiveFileWithInfo(Buffer, offset, 4, fileName)
        If IsNothing(FI.Name) Then Return False
        ' The first byte is the file type in the msgFile layout; a size below 16 MB leaves it 0 (undefined).
        flType = CType(FI.info(0), CustomDataTypes.FileType)
        Return True
    End Function

    '<<This ONLY receives the FILE from the socket (type byte already read) and saves it in the temp path. Returns file name>>'
    Private Shared Function ReceiveFile(ByVal CurrentSocket As Socket, ByVal msgType As CustomDataTypes.MessageType, ByRef flType As CustomDataTypes.FileType, ByVal tempFilePath As String) As String
        Dim FI As CustomDataTypes.FileNameAndAdditionalInfo = ReceiveFileWithInfo(CurrentSocket, 4, tempFilePath)
        If IsNothing(FI.Name) Then Return Nothing
        If msgType = CustomDataTypes.MessageType.msgFile Then flType = CType(FI.info(0), CustomDataTypes.FileType)
        Return FI.Name
    End Function

    '[type] [request type] [reply port, 2 bytes] and, for the terminal to send back with its clockings,
    'the 10 bytes that BytesToClockingsSet reads: [user ID, 4 bytes] [client IPv4, 4 bytes] [client port, 2 bytes]
    Private Shared Function CMSRequestToBytes(ByVal request As CustomDataTypes.CMSRequest) As Byte()
        Dim requestBytes(13) As Byte
        Dim clientPort As Integer = 0
        Dim clientEndPoint() As String = (request.sPOKip & "").Split(":"c)
        If clientEndPoint.Length > 1 Then Integer.TryParse(clientEndPoint(1), clientPort)
        requestBytes(0) = CByte(CustomDataTypes.MessageType.msgCMSRequest)
        requestBytes(1) = CByte(request.Type)
        Array.Copy(UInt16ToBytes(request.Port), 0, requestBytes, 2, 2)
        Array.Copy(UInt32ToBytes(request.iUserID), 0, requestBytes, 4, 4)
        Array.Copy(IPaddressToBytes(clientEndPoint(0)), 0, requestBytes, 8, 4)
        Array.Copy(UInt16ToBytes(clientPort), 0, requestBytes, 12, 2)
        Return requestBytes
    End Function
End Class
