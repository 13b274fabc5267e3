Imports System.Text
Imports System.Xml
Imports System.Math
Imports System.IO
Imports System.Net.Sockets
Imports JALLEVIO.Security
Imports JALLEVIO.Common.Max
Imports JALLEVIO.CYLEBEX.Enums_Structures

'<<PUBLIC CLASS>>.
Partial Public Class CustomConverter
    ''' <summary>
    ''' Forwards to the four-argument overload, passing a locally declared FileType that the caller
    ''' never sees, and returns only that overload's Boolean result.
    ''' </summary>
    Public Shared Function ReceiveFile(ByVal Buffer() As Byte, ByVal fileName As String, ByVal offset As Integer) As Boolean
        Dim reserved As CustomDataTypes.FileType
        Return ReceiveFile(Buffer, fileName, offset, reserved)
    End Function
    '<<This ONLY receives the FILE and saves it to disk. Returns file name>>'
    'Begining of File = [MessageType] [Filesize] - [MD5Hash][Datafile]
    Private Shared Function ReceiveFile(ByVal CurrentSocket As Socket, ByVal msgType As CustomDataTypes.MessageType, ByRef flType As CustomDataTypes.FileType) As String
        ' Delegates with an empty temp path, so any path that overload builds from it has no
        ' directory prefix.
        Return ReceiveFile(CurrentSocket, msgType, flType, "")
    End Function
    Private Shared Function ReceiveFileWithInfo(ByVal CurrentSocket As Socket, ByVal iInfoLength As Integer) As CustomDataTypes.FileNameAndAdditionalInfo
        ' With an empty temp path the received file name is just "ReceivedTable" plus the thread
        ' ID plus ".xml", which file APIs resolve against the process's current directory.
        Return ReceiveFileWithInfo(CurrentSocket, iInfoLength, "")
    End Function
    '<<This ONLY receives the FILE and saves it to disk in the given temp path. Returns file name and additional info>>'
    Private Shared Function ReceiveFileWithInfo(ByVal CurrentSocket As Socket, ByVal iInfoLength As Integer, ByVal tempFilePath As String) As CustomDataTypes.FileNameAndAdditionalInfo
        Dim iRecBytes As Integer
        ' A single 4096-byte chunk buffer is reused for every Receive call, so each pass writes
        ' only the first iRecBytes bytes of it.
        Dim Downbytes(4095) As Byte
        Dim MD5String As String = Nothing
        Dim resultInfo As CustomDataTypes.FileNameAndAdditionalInfo
        ' The name includes the managed thread ID so receivers on different threads write
        ' different files; for example, thread 7 with tempFilePath "C:\tmp\" gives
        ' "C:\tmp\ReceivedTable7.xml". tempFilePath is concatenated directly, so it must already
        ' end with a separator.
        resultInfo.Name = tempFilePath & "ReceivedTable" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ".xml"
        'Begining of File = 
        ' | [Info] | [MD5Hash] [Datafile] |
        If CurrentSocket.Available > 0 Then  'There are bytes to read.
            Dim MD5WriteStream As FileStream = Nothing
            Try
                ' An existing file must be removed first because FileMode.CreateNew throws when
                ' the file already exists.
                If System.IO.File.Exists(resultInfo.Name) Then
                    System.IO.File.Delete(resultInfo.Name)
                End If
                ' The logged size is only an estimate: the bytes buffered right now, minus the
                ' info block and the 32 hash characters. More data may still be in transit.
                Trace.WriteLine("@ReceiveFileWithInfo / File size: " & ConvertSizeToString(CurrentSocket.Available - (iInfoLength + 32)))
                MD5WriteStream = New FileStream(resultInfo.Name, FileMode.CreateNew, FileAccess.Write)
                Dim oBinWriter As BinaryWriter = New BinaryWriter(MD5WriteStream)
                Dim iter As Integer
                Dim bFirstTime As Boolean = True
                Do While 1 = 1
                    ' Receive blocks until at least one byte arrives and then returns up to 4096
                    ' bytes.
                    iRecBytes = CurrentSocket.Receive(Downbytes, Downbytes.Length, SocketFlags.None)
                    '<<PICKUP info>>'
                    If bFirstTime Then
                        bFirstTime = False
                        Dim downInfoBytes(iInfoLength - 1) As Byte
                        For iter = 0 To iInfoLength - 1
                            downInfoBytes(iter) = Downbytes(iter)
                        Next
                        resultInfo.info = downInfoBytes
                        ' The 32 hash bytes are read as text with Encoding.Default, the same
                        ' encoding FileToBinaryArray uses to turn the hash string into bytes.
                        MD5String = System.Text.Encoding.Default.GetString(Downbytes, iInfoLength, 32)
                        For iter = iInfoLength + 32 To iRecBytes - 1
                            oBinWriter.Write(CType(Downbytes(iter), Byte))
                        Next
                    Else
                        For iter = 0 To iRecBytes - 1
                            oBinWriter.Write(CType(Downbytes(iter), Byte))
                        Next
                    End If
                    oBinWriter.Flush()
                    ' The end of the transfer is detected only by the socket draining. When
                    ' nothing is buffered, the loop polls up to five times at 50 ms intervals
                    ' (about 250 ms). If data is still absent, the file is treated as complete and
                    ' the hash comparison below decides the outcome.
                    If CurrentSocket.Available <= 0 Then
                        'Wait for available data
                        For iter = 0 To 4
                            If CurrentSocket.Available > 0 Then
                                Exit For
                            Else
                                System.Threading.Thread.Sleep(50)
                            End If
                        Next
                        If CurrentSocket.Available <= 0 Then
                            Exit Do
                        End If
                    End If
                Loop
                ' The writer and the stream are closed before the saved file is hashed by name, so
                ' all written bytes are on disk at that point.
                oBinWriter.Close()
                MD5WriteStream.Close()
                ' The comparison is an ordinary case-sensitive string equality, so the sender's
                ' hash text and the string CalculateMD5Hash returns must match exactly. On a
                ' mismatch the file is left on disk.
                If MD5String = MD5.CalculateMD5Hash(resultInfo.Name) Then
                    Trace.WriteLine("@ReceiveFile / Received successfully.")
                Else
                    Trace.WriteLine("@ReceiveFile / Received with errors.")
                    ' Callers detect failure by a Nothing Name on the returned structure;
                    ' NetworkStreamToObject tests exactly that.
                    Return Nothing
                End If
            Catch ex As Exception
                ' Only the stream is closed here. The partial file stays on disk, and the next
                ' call for the same thread deletes it before writing.
                If MD5WriteStream IsNot Nothing Then MD5WriteStream.Close()
                Trace.WriteLine("@ReceiveFile / File receiving failed.")
                Trace.WriteLine("@ERROR: " & ex.Message)
                Return Nothing
            End Try
        Else
            Trace.WriteLine("@ReceiveFile / No file to receive.")
            Return Nothing
        End If
        Return resultInfo
    End Function

    '<<This ONLY receives the FILE and saves it to disk. Returns file name>>'
    Public Shared Function ReceiveFileWithInfo(ByVal Buffer() As Byte, ByVal offset As Integer, ByVal iInfoLength As Integer) As CustomDataTypes.FileNameAndAdditionalInfo
        Return ReceiveFileWithInfo(Buffer, offset, iInfoLength, "")
    End Function

    '<<This ONLY receives the FILE and saves it to disk with the given file name. Returns file name>>'
    Public Shared Function ReceiveFileWithInfo(ByVal Buffer() As Byte, ByVal offset As Integer, ByVal iInfoLength As Integer, ByVal fileName As String) As CustomDataTypes.FileNameAndAdditionalInfo
        'Begining of File = 
        ' | [Info] | [MD5Hash] [Datafile] |
        If IsNothing(Buffer) Then
            Return Nothing
        End If
        Dim MD5String As String = Nothing
        Dim resultInfo As CustomDataTypes.FileNameAndAdditionalInfo
        resultInfo.Name = fileName
        ' Only a non-empty buffer is required. If offset, the info block and the 32 hash bytes do
        ' not fit, an index exception is raised, caught below and turned into a Nothing result.
        If Buffer.Length > 0 Then 'There are bytes to read.
            Try
                If System.IO.File.Exists(resultInfo.Name) Then
                    System.IO.File.Delete(resultInfo.Name)
                End If
                Dim iter As Integer
                ' With iInfoLength 0 the array is declared with upper bound -1, which makes it
                ' empty; info is then empty and the hash starts right at offset.
                Dim downInfoBytes(iInfoLength - 1) As Byte
                For iter = 0 To iInfoLength - 1
                    downInfoBytes(iter) = Buffer(iter + offset)
                Next
                resultInfo.info = downInfoBytes
                Dim MD5WriteStream As FileStream = New FileStream(resultInfo.Name, FileMode.CreateNew, FileAccess.Write)
                Dim oBinWriter As BinaryWriter = New BinaryWriter(MD5WriteStream)
                ' Example layout with offset 5 and iInfoLength 10: info is bytes 5-14, hash text
                ' is bytes 15-46, and bytes 47 to the end of the buffer are written to the file
                ' one byte at a time.
                For iter = iInfoLength + 32 + offset To Buffer.Length - 1
                    oBinWriter.Write(CType(Buffer.GetValue(iter), Byte))
                Next
                oBinWriter.Close()
                MD5WriteStream.Close()
                ' The hash text is taken after the file is closed, from the 32 bytes that follow
                ' the info block.
                MD5String = System.Text.Encoding.Default.GetString(Buffer, offset + iInfoLength, 32)
                ' A matching hash falls through to return resultInfo. A mismatch returns Nothing
                ' but leaves the written file in place.
                If MD5String = MD5.CalculateMD5Hash(resultInfo.Name) Then
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Trace.WriteLine("[" & Now.ToString & "] ReceiveFile / File receiving failed.")
                Trace.WriteLine("   ERROR: " & ex.Message)
                Return Nothing
            End Try
        Else
            Trace.WriteLine("[" & Now.ToString & "] ReceiveFile / No file to receive.")
            Return Nothing
        End If
        'resultInfo.Name - is the already saved FILE NAME.
        Return resultInfo
    End Function

    ''' <summary>
    ''' Repeatedly divides by 1024 and counts the unit steps. Only the remainder of the last
    ''' division survives, and it is reduced to two digits by dividing by 10. Example: 1536 bytes
    ''' gives 1 remainder 512, which becomes 51, so the output is "1,51 KB". Because an Int32 stays
    ''' below 2 GB, at most three divisions occur, so the Select Case covers every reachable unit.
    ''' </summary>
    Private Shared Function ConvertSizeToString(ByVal size As Integer) As String
        Dim convertedSize As String = Nothing
        Dim iterator As Byte = 0    'Range 1 byte (0-255) is more than enough
        Dim residue As Integer = 0
        ' Values below 1024, including zero and negatives, skip the loop, keep residue 0 and are
        ' reported in bytes, for example "0 bytes".
        Do While size \ 1024 > 0
            residue = size Mod 1024
            size = size \ 1024 '<- Integer division (Doesn's return residue)
            iterator = iterator + 1
        Loop
        ' A remainder of 995 or more rounds up to the next whole unit. Example: 2047 bytes gives 1
        ' remainder 1023, so the size becomes 2 and the output is "2 KB".
        If residue >= 995 Then
            size = size + 1
            residue = 0
            ' Rounding 1023 up to 1024 carries into the next unit. Example: 1048552 bytes gives
            ' 1023 KB remainder 1000, which becomes "1 MB".
            If size = 1024 Then
                size = 1
                iterator = iterator + 1
                residue = 0
            End If
        Else
            ' A remainder below 995 is rounded to hundredths of 1000 by its last digit, so it
            ' never exceeds 99. Example: 989 gives 98 + 1 = 99.
            If (residue Mod 10) >= 5 Then
                residue = residue \ 10 + 1
            Else
                residue = residue \ 10
            End If
        End If
        convertedSize = size.ToString
        Select Case iterator
            Case 0
                convertedSize = convertedSize & " bytes"
            Case 1
                If residue = 0 Then
                    convertedSize = convertedSize & " KB"
                Else
                    convertedSize = convertedSize & "," & residue.ToString("00") & " KB"
                End If
            Case 2
                If residue = 0 Then
                    convertedSize = convertedSize & " MB"
                Else
                    convertedSize = convertedSize & "," & residue.ToString("00") & " MB"
                End If
            Case 3
                If residue = 0 Then
                    convertedSize = convertedSize & " GB"
                Else
                    convertedSize = convertedSize & "," & residue.ToString("00") & " GB"
                End If
        End Select
        Return convertedSize
    End Function
    '<<File processing functions>>'
    Private Shared Function FileLegthToBytes(ByVal length As Int32, ByVal msgType As CustomDataTypes.MessageType) As Byte()
        Return FileLegthToBytes(length, msgType, 0)
    End Function
    ''' <summary>
    ''' Builds the 5-byte file header. Byte 0 always holds the message type. For msgFile, byte 1 is
    ''' the file type, byte 2 stays 0 and bytes 3-4 carry the ID as a big-endian 16-bit value. For
    ''' every other type, bytes 1-4 carry the length as a big-endian 32-bit value.
    ''' </summary>
    Private Shared Function FileLegthToBytes(ByVal lengthOrID As Int32, ByVal msgType As CustomDataTypes.MessageType, ByVal fileType As CustomDataTypes.FileType) As Byte()
        'FILE bytes reserved for: Message type, Size of the FILE in bytes.----------------------
        'Returns the specified lenght in a bytes array.----------------------------------------
        Dim dimension1(4) As Byte
        dimension1(0) = CByte(msgType)
        If msgType = CustomDataTypes.MessageType.msgFile Then
            dimension1(1) = CByte(fileType)
            ' IDs above 9999 are sent as 0, so a msgFile ID fits four hex digits. Example: 4660
            ' becomes "1234", so byte 3 is 0x12 and byte 4 is 0x34.
            If lengthOrID > 9999 Then
                lengthOrID = 0
            End If
            ' Hex drops leading zeros, so PadLeft restores the fixed width that the Substring
            ' calls rely on.
            Dim hexLength As String = Hex(lengthOrID)
            hexLength = hexLength.PadLeft(4, "0")
            dimension1(4) = System.Convert.ToByte(hexLength.Substring(2, 2), 16)
            dimension1(3) = System.Convert.ToByte(hexLength.Substring(0, 2), 16)
        Else
            Dim hexLength As String = Hex(lengthOrID)
            hexLength = hexLength.PadLeft(8, "0")
            dimension1(4) = System.Convert.ToByte(hexLength.Substring(6, 2), 16)
            dimension1(3) = System.Convert.ToByte(hexLength.Substring(4, 2), 16)
            dimension1(2) = System.Convert.ToByte(hexLength.Substring(2, 2), 16)
            dimension1(1) = System.Convert.ToByte(hexLength.Substring(0, 2), 16)
        End If
        Return dimension1
    End Function

    Private Shared Function FileToBinaryArray(ByVal fileName As String, ByVal msgType As CustomDataTypes.MessageType) As Byte()
        Return FileToBinaryArray(fileName, msgType, 0, 0)
    End Function
    ''' <summary>
    ''' Produces [5-byte header][32 bytes of hash text][file contents], so a 100-byte file yields
    ''' 137 bytes with the content at indices 37-136. The case ranges assume a 5-byte header and a
    ''' 32-character hash string.
    ''' </summary>
    Private Shared Function FileToBinaryArray(ByVal fileName As String, ByVal msgType As CustomDataTypes.MessageType, ByVal flType As CustomDataTypes.FileType, ByVal fileID As Int32) As Byte()
        Dim fileBuffer() As Byte
        Dim fileSize(4) As Byte
        Dim MD5HashBytes(31) As Byte
        ' A missing file returns Nothing without raising an exception, which GetArrayFromData then
        ' passes on to its caller.
        If Not System.IO.File.Exists(fileName) Then
            Trace.WriteLine("[" & Now.ToString & "]FileToBinaryArray / File not " & fileName & " not found")
            Return Nothing
        End If
        Dim fs As New FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim Downbytes As New BinaryReader(fs)
        ' The whole file is read into memory, and CInt limits fs.Length to the Int32 range.
        fileBuffer = Downbytes.ReadBytes(CInt(fs.Length))
        ' For msgFile the header carries fileID and the file type instead of the byte count. All
        ' other types send the actual length.
        If msgType = CustomDataTypes.MessageType.msgFile Then
            fileSize = FileLegthToBytes(fileID, msgType, flType)
        Else
            fileSize = FileLegthToBytes(CInt(fs.Length), msgType)
        End If
        ' The hash is computed from the file by name and sent as text bytes in Encoding.Default,
        ' which ReceiveFileWithInfo decodes with the same encoding.
        MD5HashBytes = System.Text.Encoding.Default.GetBytes(MD5.CalculateMD5Hash(fileName).ToCharArray)
        Dim iter As Integer
        Dim fileLegthIterator As Integer = 0
        Dim resultingBuffer(fileBuffer.Length + fileSize.Length + MD5HashBytes.Length - 1) As Byte
        ' A single running index walks each section. It is reset to -1 at indices 4 and 36 so that
        ' the increment after the Select brings it to 0 at the start of the next section.
        For iter = 0 To fileBuffer.Length + fileSize.Length + MD5HashBytes.Length - 1
            Select Case iter
                Case 0 To 3
                    resultingBuffer(iter) = fileSize(fileLegthIterator)
                Case 4
                    resultingBuffer(iter) = fileSize(fileLegthIterator)
                    fileLegthIterator = -1
                Case 5 To 35
                    resultingBuffer(iter) = MD5HashBytes(fileLegthIterator)
                Case 36
                    resultingBuffer(iter) = MD5HashBytes(fileLegthIterator)
                    fileLegthIterator = -1
                Case Else
                    resultingBuffer(iter) = fileBuffer(fileLegthIterator)
            End Select
            fileLegthIterator = fileLegthIterator + 1
        Next
        Downbytes.Close()
        fs.Close()
        Return resultingBuffer 'Size & MD5Hash & FILE
    End Function

    ''' <summary>
    ''' Concatenates two hex digits per byte in big-endian order and parses the result. Example:
    ''' bytes 0x00 0x01 0x02 give "000102", which is 258. Four bytes with the top bit set parse as a
    ''' negative number, and more than four bytes overflow Convert.ToInt32.
    ''' </summary>
    Private Shared Function BytesToFileLegth(ByVal FileInfo() As Byte, ByVal startIndex As Integer, ByVal length As Integer) As Int32
        Dim returnLegth As Int32 = 0
        Dim hexByteLength As String = Nothing
        Dim hexLegth As String = Nothing
        For iter As Integer = startIndex To startIndex + length - 1
            hexLegth = Hex(FileInfo(iter))
            hexLegth = hexLegth.PadLeft(2, "0")
            hexByteLength = hexByteLength + hexLegth
        Next
        returnLegth = System.Convert.ToInt32(hexByteLength, 16)
        Return returnLegth
    End Function

    ''' <summary>
    ''' Serialises the object to an XML file with its schema embedded, which FileToObject needs in
    ''' order to read it back. DataTable-based types and DataSet-based types take separate branches.
    ''' An object of the wrong type fails the implicit conversion, which is caught and returns
    ''' False.
    ''' </summary>
    Private Shared Function ObjectToFile(ByVal filePath As String, ByVal obj As Object, _
                                            ByVal objectType As CustomDataTypes.MessageType) As Boolean
        Try
            Select Case objectType
                Case CustomDataTypes.MessageType.msgDataTable, CustomDataTypes.MessageType.msgTerminalSettings
                    Dim dTable As New DataTable
                    dTable = obj
                    dTable.WriteXml(filePath, XmlWriteMode.WriteSchema)
                    Return True
                Case CustomDataTypes.MessageType.msgDataSet, CustomDataTypes.MessageType.msgPOKclient, CustomDataTypes.MessageType.msgClocking
                    Dim dSet As New DataSet
                    dSet = obj
                    dSet.WriteXml(filePath, XmlWriteMode.WriteSchema)
                    Return True
                Case Else
                    Trace.WriteLine("[" & Now.ToString & "]ObjectToFile / Conversion method to message type """ & objectType.ToString & """ not found.")
                    Return False
            End Select
        Catch ex As Exception
            Trace.WriteLine("[" & Now.ToString & "]ObjectToFile / FAILED to convert Object " & objectType.ToString & " To XML file.")
            Trace.WriteLine("   ERROR:" & ex.Message)
            Return False
        Finally
        End Try
    End Function

    '<<Specific data treatment methods, they are CYLEBEX protocol functions.>>'
    Private Shared Function IPaddressToBytes(ByVal sIP As String) As Byte()
        Dim resultBytes(3) As Byte
        Dim splitIP() As String
        Dim iterator As Integer
        Try
            splitIP = sIP.Split(".")
            For iterator = 0 To 3
                resultBytes(iterator) = CByte(splitIP(iterator))
            Next
        Catch ex As Exception
            resultBytes(0) = 0
            resultBytes(1) = 0
            resultBytes(2) = 0
            resultBytes(3) = 0
        End Try
        Return resultBytes
    End Function
    ''' <summary>
    ''' Produces a 4-byte big-endian value through eight hex digits. Example: 258 gives "00000102",
    ''' which is {0,0,1,2}. Hex of a negative Int32 already has eight digits, so negatives come out
    ''' in two's complement.
    ''' </summary>
    Private Shared Function UInt32ToBytes(ByVal [int] As Int32) As Byte()
        Dim resultBytes(3) As Byte
        Dim numberHex As String = Hex([int])
        Dim iterator As Byte
        numberHex = numberHex.PadLeft(8, "0")
        For iterator = 0 To 3
            resultBytes(iterator) = System.Convert.ToByte(numberHex.Substring(iterator * 2, 2), 16)
        Next
        Return resultBytes
    End Function
    ''' <summary>
    ''' The inverse of UInt32ToBytes. Only the first four bytes are read, and a leading byte of 0x80
    ''' or above yields a negative result.
    ''' </summary>
    Private Shared Function BytesToInt32(ByVal Bytes() As Byte) As Int32
        Dim resultString As String = Nothing
        Dim hexadecimalString As String = Nothing
        Dim iterator As Byte
        For iterator = 0 To 3
            hexadecimalString = Hex(Bytes(iterator))
            hexadecimalString = hexadecimalString.PadLeft(2, "0")
            resultString = resultString & hexadecimalString
        Next
        Return System.Convert.ToInt32(resultString, 16)
    End Function
    'CYLEBEX protocol
    Private Shared Function ConvertBytesToInt(ByVal bytesArray() As Byte) As Int32
        Dim result As Int32 = 0
        Dim negative As Boolean = False
        If bytesArray(0) > 127 Then
            negative = True
            bytesArray(0) = bytesArray(0) - 128
        End If
        For iterator As Integer = 0 To 3
            If bytesArray(iterator) <> 0 Then
                ' The power operator yields a Double that is converted back to Int32. With byte 0
                ' at most 127 the sum cannot exceed Int32.MaxValue.
                result = result + bytesArray(iterator) * (256 ^ (3 - iterator))
            End If
        Next
        If negative Then
            result = (result * -1) - 1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Prefixes the text with "Q" and encodes it as UTF-16, so the prefix takes the first two
    ''' bytes.
    ''' </summary>
    Private Shared Function EncodeQuerryW(ByVal text As String) As Byte()
        Return GetBytesW("Q" & text)
    End Function

    ''' <summary>
    ''' Stores the value as base-256 digits from byte 3 down to byte 0. A negative n is stored as |n
    ''' + 1| with bit 128 set in byte 0; for example, -1 becomes {128,0,0,0}. The +1 lets
    ''' Int32.MinValue map to {255,255,255,255} without Abs overflowing.
    ''' </summary>
    Private Shared Function ConvertIntToBytes(ByVal number As Integer) As Byte()
        Dim MyBytes(3) As Byte
        MyBytes(0) = 0
        MyBytes(1) = 0
        MyBytes(2) = 0
        MyBytes(3) = 0
        If number < 0 Then
            number = Abs(number + 1)
            MyBytes(0) = 128
        End If
        For iter As Integer = 3 To 0 Step -1
            If number = 0 Then
                Exit For
            Else
                MyBytes(iter) = MyBytes(iter) + (number Mod 256)
                number = number \ 256
            End If
        Next
        Return MyBytes
    End Function
    'additional, content, dataType and Data
    Private Shared Function GetBytesW(ByVal text As String, ByVal additional As String, ByVal type As Byte, ByVal strType As Byte) As Byte()
        Dim StringBytes() As Byte = GetBytesW(text)
        Dim lengthBytes() As Byte
        Dim MD5HashBytes() As Byte
        Dim ReturnBytes(6) As Byte 'type + strType + len(4) + additional length

        ReturnBytes(0) = type
        ReturnBytes(1) = strType

        If IsNothing(additional) OrElse additional = String.Empty Then
            ReturnBytes(6) = 0
        Else
            ' CByte overflows when additional is longer than 255 characters, so the extra header
            ' text is limited to that size.
            ReturnBytes(6) = CByte(additional.Length)
        End If

        ' The length field counts encoded bytes, two per UTF-16 character, in ConvertIntToBytes
        ' form, so that GetCharsW can decode it with ConvertBytesToInt.
        lengthBytes = ConvertIntToBytes(StringBytes.Length)
        Array.Copy(lengthBytes, 0, ReturnBytes, 2, 4)

        ' Only the text bytes are hashed; the header and the additional text are not covered by
        ' the hash.
        MD5HashBytes = MD5.CalculateMD5Hash(StringBytes)

        Dim FinalArray() As Byte
        If ReturnBytes(6) = 0 Then
            ReDim FinalArray(ReturnBytes.Length + MD5HashBytes.Length + StringBytes.Length - 1)
        Else
            ReDim FinalArray(ReturnBytes.Length + MD5HashBytes.Length + StringBytes.Length + ReturnBytes(6) - 1)
        End If

        Array.Copy(ReturnBytes, 0, FinalArray, 0, ReturnBytes.Length)
        If ReturnBytes(6) = 0 Then
            Array.Copy(MD5HashBytes, 0, FinalArray, ReturnBytes.Length, MD5HashBytes.Length)
            Array.Copy(StringBytes, 0, FinalArray, ReturnBytes.Length + MD5HashBytes.Length, StringBytes.Length)
        Else
            Dim tInfoBytes As Byte() = Encoding.Default.GetBytes(additional)
            Array.Copy(tInfoBytes, 0, FinalArray, ReturnBytes.Length, tInfoBytes.Length)
            Array.Copy(MD5HashBytes, 0, FinalArray, ReturnBytes.Length + tInfoBytes.Length, MD5HashBytes.Length)
            Array.Copy(StringBytes, 0, FinalArray, ReturnBytes.Length + tInfoBytes.Length + MD5HashBytes.Length, StringBytes.Length)
        End If

        Return FinalArray
    End Function
    'For W protocol with MSG Type
    Private Shared Function GetBytesW(ByVal text As String, ByVal type As CustomDataTypes.MessageType) As Byte()
        ' Chr puts the message type in front as a single character, so after UTF-16 encoding the
        ' type occupies the first two bytes.
        Return GetBytesW(Chr(type) & text)
    End Function

    Private Shared Function GetBytesW(ByVal text As String) As Byte()
        Dim unicodeEncoder As Encoding = Encoding.Unicode
        ' Encoding.Unicode produces UTF-16 little-endian without a byte-order mark.
        Return unicodeEncoder.GetBytes(text)
    End Function
    Private Shared Function DecodeQueryW(ByVal unicodeBytes() As Byte, ByVal length As Integer) As String
        ' Skips exactly one leading byte and decodes length bytes starting there as UTF-16.
        Return GetStringW(unicodeBytes, 1, length)
    End Function
    Private Shared Function GetStringW(ByVal unicodeBytes() As Byte) As String
        Return GetStringW(unicodeBytes, 0, unicodeBytes.Length)
    End Function
    Private Shared Function GetStringW(ByVal unicodeBytes() As Byte, ByVal startIndex As Integer, ByVal length As Integer) As String
        Dim unicodeEncoder As Encoding = Encoding.Unicode
        ' GetChars returns a Char array, which VB converts implicitly to the String result.
        Return unicodeEncoder.GetChars(unicodeBytes, startIndex, length)
    End Function
    'Converts to string and returns it
    Public Shared Function GetCharsW(ByVal bytesArray() As Byte, ByRef additional As String, ByRef type As Byte, ByRef strType As Byte) As String
        'ReturnBytes finally adopts a structure [1byte type] - [1byte strType] - [4bytes Length] - [1byte additional length] - [additional Header] - [16byte MD5Hash] - text
        Dim msgValidated As Boolean
        ' 6 is the index of the additional-length byte, not the header size; the fixed header is 7
        ' bytes, hence the "+ 1" offsets below.
        Dim HeaderLength As Object = 6
        Dim TextMD5 As Byte()
        Dim HashLength As Object = 16 'MD5 hash value length

        type = bytesArray(0)
        strType = bytesArray(1)
        Dim lengthBytes(3) As Byte
        Dim length As Int32
        Dim InfoLegth As Integer
        Array.Copy(bytesArray, 2, lengthBytes, 0, lengthBytes.Length)
        length = ConvertBytesToInt(lengthBytes)

        InfoLegth = bytesArray(HeaderLength)
        ' Example: a 27-byte message with no additional text leaves 27 - 6 - 1 - 0 - 16 = 4 bytes
        ' for text, so a declared length of 4 passes. A negative length, or one that would overrun
        ' the array, returns an empty string.
        Dim availableTextLength As Integer = bytesArray.Length - CInt(HeaderLength) - 1 - InfoLegth - CInt(HashLength)
        If length < 0 OrElse length > availableTextLength Then
            additional = ""
            Return ""
        End If
        Dim totalText(length - 1) As Byte
        Dim MD5Hash(HashLength - 1) As Byte
        Dim tInfoBytes() As Byte = Nothing

        If InfoLegth = 0 Then
            additional = ""
            Array.Copy(bytesArray, HeaderLength + 1, MD5Hash, 0, HashLength)
            Array.Copy(bytesArray, HeaderLength + HashLength + 1, totalText, 0, length)
        Else
            ReDim tInfoBytes(InfoLegth - 1)
            Array.Copy(bytesArray, HeaderLength + 1, tInfoBytes, 0, InfoLegth)
            additional = New String(Encoding.Default.GetChars(tInfoBytes))

            Array.Copy(bytesArray, HeaderLength + 1 + InfoLegth, MD5Hash, 0, HashLength)
            Array.Copy(bytesArray, HeaderLength + 1 + InfoLegth + HashLength, totalText, 0, length)
        End If
        TextMD5 = MD5.CalculateMD5Hash(totalText)

        'Validate against MD5
        msgValidated = True
        ' The check compares the first 16 bytes of the received hash with the recomputed one and
        ' stops at the first difference.
        For iterator As Integer = 0 To MD5Hash.Length - 1
            If MD5Hash(iterator) <> TextMD5(iterator) Then
                msgValidated = False
                Exit For
            End If
        Next
        If Not msgValidated Then
            Return ""
        End If
        Return GetStringW(totalText, 0, length)
    End Function
    '<<This function prepares and array to deliver>>'
    Public Shared Function GetArrayFromData(ByVal anyData As Object, ByVal msgType As CustomDataTypes.MessageType, ByVal filePath As String) As Byte()
        Return GetArrayFromData(anyData, msgType, 0, 0, filePath)
    End Function
    ''' <summary>
    ''' Dispatches on msgType to build the outgoing byte array. Unknown types and failed XML
    ''' serialisation return Nothing. Other failures are logged and return whatever arrayData held,
    ''' usually Nothing.
    ''' </summary>
    Public Shared Function GetArrayFromData(ByVal anyData As Object, ByVal msgType As CustomDataTypes.MessageType, ByVal flType As CustomDataTypes.FileType, ByVal fileID As Int32, ByVal filePath As String) As Byte()
        Dim arrayData() As Byte = Nothing
        Try
            Select Case msgType
                Case CustomDataTypes.MessageType.msgQueryToDataTable
                    ' The text is copied through a Char array, and the message type travels as a
                    ' leading UTF-16 character.
                    arrayData = GetBytesW(New String(CStr(anyData).ToCharArray), msgType)
                Case CustomDataTypes.MessageType.msgFile
                    Try
                        arrayData = FileToBinaryArray(CStr(anyData), msgType, flType, fileID)
                    Catch ex As Exception
                        Trace.WriteLine("@GetArrayFromData / FAILED to convert file To Byte Array.")
                        Trace.WriteLine("@ERROR:" & ex.Message)
                    End Try
                Case CustomDataTypes.MessageType.msgCMSRequest
                    Dim request As CustomDataTypes.CMSRequest = anyData
                    arrayData = CMSRequestToBytes(request)
                Case CustomDataTypes.MessageType.msgCRegAdminRequest
                    Dim request As CustomDataTypes.CRegAdminRequest = anyData
                    arrayData = CRegAdminRequestToBytes(request)
                    If arrayData.Length < 8 Then 'No data longer than 2 BRARALIX IDs at this moment
                        arrayData = Nothing
                    End If
                Case CustomDataTypes.MessageType.msgDataTable, CustomDataTypes.MessageType.msgDataSet, _
                    CustomDataTypes.MessageType.msgPOKclient, CustomDataTypes.MessageType.msgTerminalSettings, _
                    CustomDataTypes.MessageType.msgClocking
                    ' The file name is fixed rather than per thread, so calls that share a
                    ' filePath also share this file. filePath must end with a separator.
                    Dim XMLFilePath As String = filePath & "SendingTable.xml"
                    If System.IO.File.Exists(XMLFilePath) Then
                        Try
                            System.IO.File.Delete(XMLFilePath)
                        Catch ex As Exception
                            Trace.WriteLine(" and failed to delete.")
                            Trace.WriteLine("@ERROR:" & ex.Message)
                        End Try
                    End If
                    If ObjectToFile(XMLFilePath, anyData, msgType) Then
                        Try
                            arrayData = FileToBinaryArray(XMLFilePath, msgType)
                            ' The temporary XML is deleted with up to four attempts, sleeping 150
                            ' ms after each failure. If all attempts fail, the file remains and
                            ' nothing is logged.
                            For iterator As Integer = 0 To 3
                                Try
                                    System.IO.File.Delete(XMLFilePath)
                                    Exit For
                                Catch ex As Exception
                                    System.Threading.Thread.Sleep(150)
                                End Try
                            Next
                        Catch ex As Exception
                            Trace.WriteLine("@GetArrayFromData / FAILED to convert XML file To Byte Array.")
                            Trace.WriteLine("@ERROR:" & ex.Message)
                        End Try
                    Else
                        Return Nothing
                    End If
                Case Else
                    Trace.WriteLine("@GetArrayFromData / Message type is not recognized.")
                    Return Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine("@GetArrayFromData / Convertion failed. DataType: " & msgType.ToString)
            Trace.WriteLine("@ERROR: " & ex.Message)
        End Try
        Return arrayData
    End Function

    ''' <summary>
    ''' Builds a 12-byte base: [message type][request type][4 IP bytes][2-byte big-endian
    ''' port][4-byte big-endian ID]. Any exception while filling in the IP, port or ID is swallowed,
    ''' so the failed fields and the ones after them stay zero.
    ''' </summary>
    Private Shared Function CRegAdminRequestToBytes(ByVal request As CustomDataTypes.CRegAdminRequest) As Byte()
        'Send an admin request.
        Dim requestBytes(11) As Byte
        Dim msgBytes() As Byte = Nothing
        requestBytes(0) = CByte(CustomDataTypes.MessageType.msgCRegAdminRequest)
        requestBytes(1) = CByte(request.Type)
        Try
            Array.Copy(IPaddressToBytes(request.CRegAdminIP), 0, requestBytes, 2, 4)
            Array.Copy(UInt16ToBytes(request.CRegAdminPort), 0, requestBytes, 6, 2)
            Array.Copy(UInt32ToBytes(request.ID), 0, requestBytes, 8, 4)
        Catch ex As Exception
        End Try

        Dim DataIndex As Byte = 8

        Select Case request.Type
            ' For station add and delete requests, the base is followed by a 2-byte character
            ' count, the hash of the UTF-16 data, and the data itself. Example: "AB" is 4 bytes
            ' with count {0,2}, so with a 16-byte hash the message is 12 + 2 + 16 + 4 = 34 bytes.
            Case CustomDataTypes.CRegAdminType.AdmnAddCRegStat, CustomDataTypes.CRegAdminType.AdmnDelCommSt
                'Limit the StationInfo into up to 65536 bytes
                Dim totalBytes As Byte() = GetBytesW(New String(request.data.ToCharArray))
                ' Dividing by 2 turns the UTF-16 byte count into the character count. The Double
                ' result is converted implicitly to Int32.
                Dim stationInfoLength As Byte() = UInt16ToBytes((totalBytes.Length / 2))
                Dim stationInfoHash() As Byte = MD5.CalculateMD5Hash(totalBytes)
                ReDim msgBytes(requestBytes.Length + stationInfoLength.Length + stationInfoHash.Length + totalBytes.Length - 1)
                ' DataIndex + 4 copies all 12 base bytes. The count goes at index 12, the hash at
                ' 14, and the data right after the hash.
                Array.Copy(requestBytes, msgBytes, DataIndex + 4)
                Array.Copy(stationInfoLength, 0, msgBytes, DataIndex + 4, 2)
                Array.Copy(stationInfoHash, 0, msgBytes, DataIndex + 6, stationInfoHash.Length)
                Array.Copy(totalBytes, 0, msgBytes, DataIndex + 6 + stationInfoHash.Length, totalBytes.Length)
            Case Else
                msgBytes = requestBytes
        End Select

        Return msgBytes
    End Function
    '<<This function converts FILES into OBJECTS>>'
    Public Function FileToObject(ByVal filePath As String, ByVal objectType As CustomDataTypes.MessageType) As Object
        Dim receivedDataTable As DataTable
        Dim receivedDataSet As DataSet
        Try
            Select Case objectType
                Case CustomDataTypes.MessageType.msgDataTable, CustomDataTypes.MessageType.msgTerminalSettings
                    receivedDataTable = New DataTable
                    receivedDataTable.ReadXml(filePath)
                    Return receivedDataTable
                Case CustomDataTypes.MessageType.msgDataSet, CustomDataTypes.MessageType.msgPOKclient, CustomDataTypes.MessageType.msgClocking
                    receivedDataSet = New DataSet
                    receivedDataSet.ReadXml(filePath, XmlReadMode.ReadSchema)
                    Return receivedDataSet
                Case Else
                    Trace.WriteLine("[" & Now.ToString & "] FileToObject / Convertion method to message type """ & objectType.ToString & """ not found.")
                    Return Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine("[" & Now.ToString & "] FileToObject / Failed to convert file to " + objectType.ToString)
            Trace.WriteLine("   ERROR: " & ex.Message)
            Return Nothing
        Finally
            Try
                System.IO.File.Delete(filePath)
            Catch ex As Exception

            End Try
        End Try
    End Function
    '<<This function reads NETWORKSTREAMS and converts them into OBJECTS>>'
    Public Function NetworkStreamToObject(ByRef CurrentSocket As Socket, ByVal msgType As CustomDataTypes.MessageType, ByRef flType As CustomDataTypes.FileType) As Object
        Return NetworkStreamToObject(CurrentSocket, msgType, flType, "")
    End Function
    ''' <summary>
    ''' Reads a message body whose type the caller has already determined, and returns a
    ''' type-specific object: a string, a DataTable or DataSet, a CMSRequest, a ClockingsToCMS or a
    ''' file path. Exceptions are logged and yield whatever returnObject held, usually Nothing.
    ''' </summary>
    Public Function NetworkStreamToObject(ByRef CurrentSocket As Socket, ByVal msgType As CustomDataTypes.MessageType, ByRef flType As CustomDataTypes.FileType, ByVal tempFilePath As String) As Object
        Dim TempFileName As String
        Dim iRecBytes As Integer
        Dim Downbytes(4095) As Byte
        Dim returnObject As Object = Nothing
        Try
            Select Case msgType
                Case CustomDataTypes.MessageType.msgQueryToDataTable
                    '- Extraction of the information from the W querry string
                    Dim totalBytes() As Byte = Nothing
                    Dim buffer() As Byte
                    Dim querryText As String
                    ' The loop reads until the socket buffer is momentarily empty, with no wait
                    ' between reads, and appends each chunk to totalBytes.
                    Do While 1 = 1
                        iRecBytes = CurrentSocket.Receive(Downbytes, Downbytes.Length, SocketFlags.None)
                        ' A zero-byte read declares the array with upper bound -1, which makes it
                        ' empty, so nothing is appended for that read.
                        ReDim buffer(iRecBytes - 1)
                        For iterat As Integer = 0 To iRecBytes - 1
                            buffer(iterat) = Downbytes(iterat)
                        Next
                        If IsNothing(totalBytes) Then
                            totalBytes = buffer
                        Else
                            totalBytes = CommonProcedures.JoinByteArrays(totalBytes, buffer)
                        End If

                        If CurrentSocket.Available <= 0 Then
                            Exit Do
                        End If
                    Loop
                    querryText = DecodeQueryW(totalBytes, totalBytes.Length - 1) 'Length of the total bytes without the first byte indicating network service, e.i. (W or Q)
                    returnObject = querryText
                Case CustomDataTypes.MessageType.msgDataSet, CustomDataTypes.MessageType.msgPOKclient, _
                    CustomDataTypes.MessageType.msgDataTable, CustomDataTypes.MessageType.msgTerminalSettings, _
                    CustomDataTypes.MessageType.msgClocking
                    ' A Nothing name signals that the file receive failed.
                    TempFileName = ReceiveFile(CurrentSocket, msgType, flType, tempFilePath)
                    If IsNothing(TempFileName) Then
                        Trace.WriteLine("[" & Now.ToString & "] @NetworkStreamToObject / Failed to receive network stream.")
                        Return Nothing
                    End If
                    returnObject = FileToObject(TempFileName, msgType)
                Case CustomDataTypes.MessageType.msgCMSRequest
                    ' A single Receive is made, and only the first three bytes are interpreted:
                    ' the type, then a big-endian port.
                    CurrentSocket.Receive(Downbytes, Downbytes.Length, SocketFlags.None)
                    Dim CMSrequest As CustomDataTypes.CMSRequest = ArrayToCMSRequest(Downbytes)
                    CMSrequest.IP = Nothing
                    ' A port of 65535 (bytes {255,255}) is logged as an error but is still
                    ' returned to the caller.
                    If CMSrequest.Port = 65535 Then
                        Trace.WriteLine("@NetworkStreamToObject / Error getting port to reply for request.")
                    End If
                    returnObject = CMSrequest
                Case CustomDataTypes.MessageType.msgUpdateINNtable
                    '1- Receive the file
                    Dim FI As New CustomDataTypes.FileNameAndAdditionalInfo
                    ' The info block is fixed at 10 bytes, which BytesToClockingsSet reads as a
                    ' 4-byte user ID, 4 IP octets and a 2-byte port.
                    FI = ReceiveFileWithInfo(CurrentSocket, 10, tempFilePath)
                    If IsNothing(FI.Name) Then
                        Trace.WriteLine("[" & Now.ToString & "] @NetworkStreamToObject / Failed to receive network stream.")
                        Return Nothing
                    End If
                    Dim convInfo As New CustomDataTypes.ClockingsToCMS
                    convInfo = BytesToClockingsSet(FI.info)
                    ' The received XML file is parsed as a DataTable and then deleted by
                    ' FileToObject.
                    convInfo.Clockings = FileToObject(FI.Name, CustomDataTypes.MessageType.msgDataTable)
                    returnObject = convInfo
                Case CustomDataTypes.MessageType.msgFile
                    Dim tempFileName1 As String = ReceiveFile(CurrentSocket, msgType, flType, tempFilePath)
                    ' For plain files, the saved path itself is returned.
                    returnObject = tempFileName1
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine("[" & Now.ToString & "] @NetworkStreamToObject / Convertion failed. DataType: " + msgType.ToString)
            Trace.WriteLine("@ERROR: " & ex.Message)
        End Try
        Return returnObject
    End Function
    'This function extracts the CMS server request from a native socket stream
    Public Shared Function ArrayToCMSRequest(ByVal stream() As Byte, ByVal offset As Integer) As CustomDataTypes.CMSRequest
        Dim result As New CustomDataTypes.CMSRequest()
        Dim tempBuffer(1) As Byte
        'Get the port bytes
        Array.Copy(stream, 1 + offset, tempBuffer, 0, 2)
        result.Type = stream(0 + offset)
        result.Port = ByteArrayToInt(tempBuffer)
        Return result
    End Function
    Private Shared Function ArrayToCMSRequest(ByVal stream() As Byte) As CustomDataTypes.CMSRequest
        Dim result As New CustomDataTypes.CMSRequest()
        Dim tempBuffer(1) As Byte
        'Get the port bytes
        Array.Copy(stream, 1, tempBuffer, 0, 2)
        result.Type = stream(0)
        result.Port = ByteArrayToInt(tempBuffer)
        Return result
    End Function
    ''' <summary>
    ''' Combines the first two bytes in big-endian order, giving a value from 0 to 65535.
    ''' </summary>
    Private Shared Function ByteArrayToInt(ByVal byteArray() As Byte) As Integer
        Dim result As String = Nothing
        Dim temp As String = Nothing
        For iterator As Integer = 0 To 1
            temp = Hex(byteArray(iterator))
            temp = temp.PadLeft(2, "0")
            result = result & temp
        Next
        Return System.Convert.ToInt32(result, 16)
    End Function

    '<<This function transforms a 4 digits Int32 into a 16 bits byte() array in big endian form>>'
    Private Shared Function UInt16ToBytes(ByVal value As Int32) As Byte()
        Dim result(1) As Byte
        Dim resultString As String = Hex(value)
        resultString = resultString.PadLeft(4, "0")

        result(1) = System.Convert.ToByte(resultString.Substring(2, 2), 16)
        result(0) = System.Convert.ToByte(resultString.Substring(0, 2), 16)

        Return result
    End Function
    '<<This transforms  the bytes to clocking set>>'
    Public Shared Function BytesToClockingsSet(ByVal info() As Byte) As CustomDataTypes.ClockingsToCMS
        Dim clockingsSet As New CustomDataTypes.ClockingsToCMS() 'Default constructor
        Dim iPOKID(3) As Byte
        Array.Copy(info, 0, iPOKID, 0, 4)
        clockingsSet.iUserID = BytesToInt32(iPOKID)
        Dim IpPort(1) As Byte
        Array.Copy(info, info.Length - 2, IpPort, 0, 2)
        clockingsSet.sPOKip = info(4).ToString & "." & info(5).ToString & "." & info(6).ToString & _
                             "." & info(7).ToString & ":" & CStr(ByteArrayToInt(IpPort))
        Return clockingsSet
    End Function

End Class
