Imports System.IO

Public Class FilesAndBytes

	Private Sub New()
	End Sub

	''' <summary>
	''' Returns Nothing when the file does not exist; an empty file gives a zero-length array.
	''' </summary>
	Public Shared Function FileToByteArray(ByVal sFilePath As String) As Byte()
		Dim fs As FileStream = Nothing

		If File.Exists(sFilePath) = False Then
			Return Nothing
		End If

		Dim fInfo As New FileInfo(sFilePath)
		' Throws OverflowException for files longer than Int32.MaxValue bytes.
		Dim lngLen As Integer = CType(fInfo.Length, Integer)

		fs = New FileStream(sFilePath, FileMode.Open, FileAccess.Read)
		Dim bytearr(lngLen - 1) As Byte       ' declare Byte Array with size of the lngLen
		fs.Read(bytearr, 0, lngLen)              ' read the file
		fs.Close()

		Return bytearr                          ' return the byte data
	End Function

End Class
