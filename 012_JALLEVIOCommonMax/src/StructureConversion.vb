' Converts structures to and from raw byte arrays through the marshaller: ToBytes copies through a
' temporary unmanaged buffer, and FromBytes reads directly from the pinned array.
Imports System.Runtime.InteropServices

Public Class StructureConversion
	Public Shared Function ToBytes(Of T As Structure)(ByVal Struct As T) As Byte()

		Dim infoSize As Integer = Marshal.SizeOf(Struct)
		Dim res(infoSize - 1) As Byte

		Dim buffer As IntPtr = Marshal.AllocHGlobal(infoSize)
		Try
			Marshal.StructureToPtr(Struct, buffer, false)
			Marshal.Copy(buffer, res, 0, infoSize)
			Return res
		Catch ex As Exception
			Throw
		Finally
			' The unmanaged buffer is freed even when marshalling fails.
			Marshal.FreeHGlobal(buffer)
		End Try

	End Function

	Public Shared Function FromBytes(Of T As Structure)(
	 ByVal info() As Byte) As T
		Dim returnVal As New T
		' The array length must equal the marshalled size of the structure, as produced by
		' ToBytes.
		If info.Length <> Marshal.SizeOf(returnVal) Then Throw New ArgumentException("Information size is incorrect", "input array")

		Dim pinnedArray As GCHandle = GCHandle.Alloc(info, GCHandleType.Pinned)
		Try
			Dim res As Object = Marshal.PtrToStructure(pinnedArray.AddrOfPinnedObject, GetType(T))
			returnVal = res
			Return returnVal
		Catch ex As Exception
			Throw
		Finally
			pinnedArray.Free()
		End Try
	End Function

End Class
