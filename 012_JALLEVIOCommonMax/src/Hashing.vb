' Computes MD5 digests, either of raw bytes or of a string's UTF-8 bytes reduced to an Integer.
Option Explicit On
Option Strict On

Imports System.Security.Cryptography

Imports System.Text
Public Class Hash
    Public Shared Function GetMD5(ByVal Input As Byte()) As Byte()
        Dim md5 As New MD5CryptoServiceProvider()
        Return md5.ComputeHash(Input)
    End Function
End Class

Public Class Hashing


    Public Shared Function ComputeTruncatedMD5(ByVal sInput As String) As Integer
        Dim md5 As New MD5CryptoServiceProvider()

        Dim ue As New UTF8Encoding()
        Dim ByteSource As Byte() = ue.GetBytes(sInput)
        Dim ByteHash As Byte() = md5.ComputeHash(ByteSource)

        ' Reads only digest bytes 0-3, in the machine's byte order.
        Return BitConverter.ToInt32(ByteHash, 0)


    End Function

End Class
