Imports System.Runtime.InteropServices

Public Class SystemTimeStructures

	''' <summary>
	''' Eight UShort fields in sequence give a 16-byte layout, so SYSTEMTIME.FromBytes needs exactly
	''' 16 bytes.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> _
	<Serializable()> _
	<CLSCompliant(False)> _
	Public Structure SYSTEMTIME

		Public wYear As UShort
		Public wMonth As UShort
		Public wDayOfWeek As UShort
		Public wDay As UShort
		Public wHour As UShort
		Public wMinute As UShort
		Public wSecond As UShort
		Public wMilliseconds As UShort
		Public Shared Function FromBytes(ByVal Bytes() As Byte) As SYSTEMTIME
			Return StructureConversion.FromBytes(Of SYSTEMTIME)(Bytes)
		End Function

		Public Function ToBytes() As Byte()
			Return StructureConversion.ToBytes(Of SYSTEMTIME)(Me)
		End Function

		''' <summary>
		''' wDayOfWeek is not set and stays 0. The date and time parts are copied as they are, with
		''' no time zone conversion.
		''' </summary>
		Public Shared Function FromDateTime(ByVal Time As DateTime) As SYSTEMTIME

			Dim ret As New SYSTEMTIME
			With ret
				.wDay = System.Convert.ToUInt16(Time.Day)
				.wHour = System.Convert.ToUInt16(Time.Hour)
				.wYear = System.Convert.ToUInt16(Time.Year)
				.wMilliseconds = System.Convert.ToUInt16(Time.Millisecond)
				.wMinute = System.Convert.ToUInt16(Time.Minute)
				.wMonth = System.Convert.ToUInt16(Time.Month)
				.wSecond = System.Convert.ToUInt16(Time.Second)
			End With
			Return ret

		End Function

	End Structure

	''' <summary>
	''' With Unicode each 32-character name takes 64 bytes, so the layout is 4+64+16+4+64+16+4 = 172
	''' bytes. Names longer than 31 characters are cut to leave room for the terminator.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
	<Serializable()> _
	<CLSCompliant(False)> _
	Public Structure TIME_ZONE_INFORMATION

		' the current bias for local time translation on this computer, in minutes. The bias is the difference, in minutes, between Coordinated Universal Time (UTC) and local time. All translations between UTC and local time are based on the following formula:    UTC = local time + bias
		<MarshalAs(UnmanagedType.I4)> Public Bias As Int32

		' A description for standard time on this operating system, such as "Pacific Standard Time."
		<MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> Public StandardName As String

		' A SYSTEMTIME structure containing a date and local time when the transition from daylight saving time to standard time occurs on this operating system. If this date is not specified, the wMonth member in the SYSTEMTIME structure must be zero. If this date is specified, the DaylightDate value in the DYNAMIC_TIME_ZONE_INFORMATION structure must also be specified. Otherwise, the system assumes the time zone data is invalid and no changes will be applied.
		Public StandardDate As SYSTEMTIME

		' The bias value to be used during local time translations that occur during standard time. This value is added to the value of the Bias member to form the bias used during standard time. In most time zones, the value of this member is zero.
		<MarshalAs(UnmanagedType.I4)> Public StandardBias As Int32

		' A description for daylight saving time on this operating system, such as "Pacific Daylight Time."
		<MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> Public DaylightName As String

		' A SYSTEMTIME structure containing a date and local time when the transition from standard time to daylight saving time occurs on this operating system. If this date is not specified, the wMonth member in the SYSTEMTIME structure must be zero. If this date is specified, the DaylightDate value in the DYNAMIC_TIME_ZONE_INFORMATION structure must also be specified. Otherwise, the system assumes the time zone data is invalid and no changes will be applied.
		Public DaylightDate As SYSTEMTIME

		' The bias value to be used during local time translations that occur during daylight saving time. This value is added to the value of the Bias member to form the bias used during daylight saving time. In most time zones, the value of this member is -60.
		<MarshalAs(UnmanagedType.I4)> Public DaylightBias As Int32

		Private Const LENGHT_Array As Integer = 44

		''' <summary>
		''' The array length must equal the 172-byte layout, or StructureConversion throws
		''' ArgumentException.
		''' </summary>
		Public Shared Function FromBytes(ByVal tzi_bytes() As Byte) As TIME_ZONE_INFORMATION
			Return StructureConversion.FromBytes(Of TIME_ZONE_INFORMATION)(tzi_bytes)
		End Function

		Public Function ToBytes() As Byte()
			Return StructureConversion.ToBytes(Of TIME_ZONE_INFORMATION)(Me)
		End Function

		''' <summary>
		''' Returns the settings of this computer. The structure is filled in place through the
		''' ByRef parameter.
		''' </summary>
		Public Shared Function GetCurrent() As TIME_ZONE_INFORMATION
			Dim lpTimeZoneInformation As New TIME_ZONE_INFORMATION
			GetTimeZoneInformation(lpTimeZoneInformation)


			Return lpTimeZoneInformation
		End Function

	End Structure

	Private Declare Function GetTimeZoneInformation Lib "kernel32" _
		(<Out()> ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Long

	''' <summary>
	''' Only the names and the standard and daylight biases are compared. Bias and the transition
	''' dates are not, so two zones that differ only there count as equal.
	''' </summary>
	Public Shared Function AreTimeZonesEqual(ByVal Zone1 As TIME_ZONE_INFORMATION, ByVal Zone2 As TIME_ZONE_INFORMATION) As Boolean
		If Zone1.StandardBias <> Zone2.StandardBias _
		 OrElse Zone1.StandardName <> Zone2.StandardName _
		 OrElse Zone1.DaylightBias <> Zone2.DaylightBias _
		 OrElse Zone1.DaylightName <> Zone2.DaylightName Then Return False
		Return True
	End Function

End Class
