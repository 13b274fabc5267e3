' Computes MD5 digests of a file, a byte array or a string. The file variant returns uppercase hex
' with no separators, the string variant returns lowercase hex, and the array variant returns the
' raw 16 bytes.
Imports System
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class MD5
    '方法1：
    '计算并返回指定文件的 MD5 校验和值
    Shared Function CalculateMD5Hash(ByVal sFilePath As String) As String

        ' A missing file and a read failure both yield Nothing.
        If Not System.IO.File.Exists(sFilePath) Then
            Return Nothing
        End If

        Dim sOutput As String = Nothing
        Dim bytHash As Byte() = Nothing
        Dim bytStream As FileStream = Nothing

        '定义MD5服务提供程序
        Dim md5Obj As New MD5CryptoServiceProvider()

        Try
            ' ReadWrite sharing lets the file be hashed while another process has it open for
            ' writing.
            bytStream = New FileStream _
            (sFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            '对指定的 Stream 对象中的元素计算哈希值
            bytHash = md5Obj.ComputeHash(bytStream)
            bytStream.Close()
            '将 32 位散列值（128 位）转换为以破折号分隔的十六进制对的字符串。
            sOutput = System.BitConverter.ToString(bytHash)
            ' BitConverter gives "A1-B2-..." so removing dashes leaves 32 hex digits.
            sOutput = sOutput.Replace("-", String.Empty)
        Catch ex As System.Exception
            '异常处理
            sOutput = Nothing
        Finally
            ' Closes the stream again if ComputeHash threw before the earlier Close.
            If bytStream IsNot Nothing Then bytStream.Close()
        End Try

        Return sOutput

    End Function

    '方法2：
    '将原始的输入数组转换为新的数组，其中包含指定数组的 MD5 散列值。
    Shared Function CalculateMD5Hash(ByVal byteArray() As Byte) As Byte()
        Dim bytMD5() As Byte
        Dim md5Obj As New MD5CryptoServiceProvider()
        bytMD5 = md5Obj.ComputeHash(byteArray)
        Return bytMD5
    End Function

    '方法三：
    Shared Function CalculateMD5HashFromString(ByVal input As String) As String
        Dim md5Obj As New MD5CryptoServiceProvider()
        ' Encoding.Default makes non-ASCII results depend on the system code page.
        Dim bytValue As [Byte]() = System.Text.Encoding.Default.GetBytes(input)
        Dim hash As [Byte]() = md5Obj.ComputeHash(bytValue)
        Dim strBuilder As New StringBuilder()
        For i As Integer = 0 To hash.Length - 1
            ' "x2" pads each byte to two lowercase digits, e.g. 10 becomes "0a".
            strBuilder.Append(hash(i).ToString("x2"))
        Next
        Return strBuilder.ToString()
    End Function

End Class
