''' <summary>
''' Converts between Int32 values and big-endian byte arrays by way of hexadecimal text. Each value
''' is written as zero-padded hex and cut into two-digit byte pairs, and each array is joined back
''' into hex and parsed. The four-byte and two-byte methods mirror each other, so the bytes from one
''' feed its partner.
''' </summary>
Public Class BytesArray

	Sub New()
	End Sub

	Public Shared Function Int32ToBytes(ByVal int As Int32) As Byte()
		Dim HexInt32Str As String
		Dim ByteArray(3) As Byte
		Dim j As Byte

		HexInt32Str = CStr(Hex(int))
		' Negative input already yields eight hex digits in two's complement, so -1 becomes FF FF
		' FF FF and BytesToInt32 turns that back into -1. 258 pads to 00000102.
		HexInt32Str = HexInt32Str.PadLeft(8, "0"c)
		For j = 0 To 3
			ByteArray(j) = System.Convert.ToByte(HexInt32Str.Substring((j * 2), 2), 16)
		Next
		Return ByteArray
	End Function

	Public Shared Function BytesToInt32(ByVal Bytes() As Byte) As Int32
		Dim HexInt32Str As String = Nothing
		Dim ByteAsHex As String = Nothing
		Dim j As Byte

		' From Byte(0) To Byte(3)
		For j = 0 To 3
			ByteAsHex = CStr(Hex(Bytes(j)))
			ByteAsHex = ByteAsHex.PadLeft(2, "0"c)
			HexInt32Str = HexInt32Str + ByteAsHex

		Next
		Return System.Convert.ToInt32(HexInt32Str, 16)
	End Function

	Public Shared Function ShortInt32ToBytes(ByVal int As Int32) As Byte()
		Dim HexInt32Str As String
		Dim ByteArray(1) As Byte

		HexInt32Str = CStr(Hex(int))
		' The result is meant for 0 to 65535; for example, 300 pads to 012C and gives bytes 01 2C.
		HexInt32Str = HexInt32Str.PadLeft(4, "0"c)

		ByteArray(1) = System.Convert.ToByte(HexInt32Str.Substring(2, 2), 16)
		ByteArray(0) = System.Convert.ToByte(HexInt32Str.Substring(0, 2), 16)
		Return ByteArray
	End Function

	Public Shared Function BytesToIntShortInt32(ByVal Bytes() As Byte) As Int32
		Dim HexInt32Str As String = Nothing
		Dim ByteAsHex As String = Nothing
		Dim j As Integer

		' From Byte(0) To Byte(1)
		For j = 0 To 1
			ByteAsHex = CStr(Hex(Bytes(j)))
			ByteAsHex = ByteAsHex.PadLeft(2, "0"c)
			HexInt32Str = HexInt32Str + ByteAsHex

		Next
		Return System.Convert.ToInt32(HexInt32Str, 16)
	End Function

End Class
