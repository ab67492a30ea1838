' Decodes the reader's identification block. L400Control publishes it through
' ReaderInformationChange after a successful SystemGetInformation. Strings and versions are read
' in a fixed order with one cursor, and versions are formatted with AsString using "." as the
' separator.
Imports RenleTro.Exceptions
Imports RenleTro.Utility

Namespace RFID.TagSys.L400
	''' <summary>
	''' System Information Class.
	''' </summary>
	''' <remarks>Contains the System version information for the tag reader Hardware and 
	''' Firmware.</remarks>
	Public Class SystemInformation

		Public HardwareReference As String
		Public HardwareVersion As String
		Public FirmwareReference As String
		Public FirmwareVersion As String
		Public ReaderName As String
		Public ReaderDescription As String
		Public ReaderLocation As String
		Public ContactEmailAddress As String
		Public ReaderUptimeSeconds As UInt32

		Public ReadOnly Property ReaderUptime As TimeSpan
			Get
				' Converts the raw second count, so for example 90061 seconds becomes 1 day, 1
				' hour, 1 minute and 1 second.
				Return TimeSpan.FromSeconds(ReaderUptimeSeconds)
			End Get
		End Property

		Public Sub New()
		End Sub

		Friend Shared Function TryParse(ByVal Rsp As L400Response) As SystemInformation
			Try
				Return Parse(Rsp)
			Catch ex As Exception
				' Do Nothing
			End Try

			Return Nothing
		End Function

		Friend Shared Function Parse(ByVal Rsp As L400Response) As SystemInformation
			Dim SysInfo As New SystemInformation()
			' ptr starts at 0 and moves with each field read, so adding, removing or reordering a
			' field shifts every field after it.
			Dim ptr As Integer

			SysInfo.HardwareReference = Rsp.ParseString(ptr)
			SysInfo.HardwareVersion = Rsp.ParseVersionShort(ptr).AsString("D", ".")
			SysInfo.FirmwareReference = Rsp.ParseString(ptr)
			SysInfo.FirmwareVersion = Rsp.ParseVersionLong(ptr).AsString("D", ".")
			SysInfo.ReaderName = Rsp.ParseString(ptr)
			SysInfo.ReaderDescription = Rsp.ParseString(ptr)
			SysInfo.ReaderLocation = Rsp.ParseString(ptr)
			SysInfo.ContactEmailAddress = Rsp.ParseString(ptr)
			SysInfo.ReaderUptimeSeconds = Rsp.ParseUInt32(ptr)

			Return SysInfo
		End Function
	End Class
End Namespace
