Imports System.IO
Imports System.Text
Imports Xunit
Imports JALLEVIO.Security.Cryptography

Public Class MD5Tests
    <Fact>
    Public Sub HashesFileBytesAndString()
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, "abc")
        Try
            ' The file overload returns the digest of the file's bytes as upper-case hex; this is
            ' the standard MD5 of "abc".
            Assert.Equal("900150983CD24FB0D6963F7D28E17F72", JALLEVIO.Security.MD5.CalculateMD5Hash(path))
        Finally
            File.Delete(path)
        End Try
        ' Once the file is gone, the same call returns Nothing instead of throwing.
        Assert.Null(JALLEVIO.Security.MD5.CalculateMD5Hash(path))
        ' The byte overload returns the 16 raw digest bytes, which are formatted here to compare
        ' with the file result.
        Dim digest As Byte() = JALLEVIO.Security.MD5.CalculateMD5Hash(Encoding.ASCII.GetBytes("abc"))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", BitConverter.ToString(digest).Replace("-", ""))
        ' The string overload gives the same digest in lower-case hex, so the overloads differ
        ' only in letter case.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", JALLEVIO.Security.MD5.CalculateMD5HashFromString("abc"))
    End Sub
End Class

Public Class TwoWayCodingTests
    <Fact>
    Public Sub EncodeAndDecodeGiveTheInputBack()
        Dim text As String = "Data Source=localhost,1433;User ID=sa"
        Dim coded As String = TwoWayCoding.Encode(text, 1234)
        Assert.NotEqual(text, coded)
        Assert.Equal(text, TwoWayCoding.Decode(coded, 1234))
        ' A wrong number does not produce garbled text; Decode returns Nothing.
        Assert.Null(TwoWayCoding.Decode(coded, 4321))
    End Sub

    <Fact>
    Public Sub EncodeWAndDecodeWGiveUnicodeBack()
        Dim text As String = "Žinutė ÆØÅ"
        ' The W variants round-trip characters outside ASCII unchanged.
        Assert.Equal(text, TwoWayCoding.DecodeW(TwoWayCoding.EncodeW(text, 77), 77))
    End Sub

    <Fact>
    Public Sub FileVariantsRoundTripAndValidateKey()
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            ' The file variant writes the coded key to path and returns True, and Decode with the
            ' same number reads it back.
            Assert.True(TwoWayCoding.Encode("KEY-1", 55, path))
            Assert.Equal("KEY-1", TwoWayCoding.Decode(55, path))
            Assert.True(TwoWayCoding.KeyValidation("KEY-1", 55, path))
            ' KeyValidation compares the given key with the one decoded from the file.
            Assert.False(TwoWayCoding.KeyValidation("KEY-2", 55, path))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub EmptyInputOrBadPasswordGiveNothing()
        Assert.Null(TwoWayCoding.Encode("", 5))
        Assert.Null(TwoWayCoding.Encode("x", 0))
    End Sub
End Class

Public Class LicenseCheckerTests
    <Theory>
    <InlineData("not a serial!")>
    <InlineData("AAAAA-AAAAA-AAAAA-AAAAA-AAAAA")>
    Public Sub MalformedOrWrongChecksumSerialsAreRefused(serial As String)
        ' Both a string outside the serial format and a well-formed five-group serial that is not
        ' accepted give Nothing from all three GetInfo calls.
        Assert.Null(LicenseChecker.GetInfoSysX(serial))
        Assert.Null(LicenseChecker.GetInfoQL(serial))
        Assert.Null(LicenseChecker.GetInfoSmsCOM(serial))
    End Sub
End Class
