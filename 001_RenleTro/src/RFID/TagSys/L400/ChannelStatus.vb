' Decodes a channel status reply from the reader into a ChannelStatus, filling groups of fields
' that a leading 16-bit mask selects. Parse moves one cursor through the response, and TryParse
' wraps Parse so that it returns Nothing instead of throwing.
Imports RenleTro.Exceptions

Namespace RFID.TagSys.L400
	''' <summary>
	''' Channel Status Class
	''' </summary>
	''' <remarks></remarks>
	Public Class ChannelStatus

		''' <summary>
		''' Keeps the raw mask so callers can tell which fields were present. Fields whose bit is
		''' clear keep their defaults of zero or False.
		''' </summary>
		Public StatusMask As UInt16

		Public OperatingTemp As SByte
		Public TempWarning As Boolean

		Public AntennaTuning As Byte
		Public DetuningWarning As Boolean

		Public AmplifierVoltage_mV As UInt16
		Public AmplifierCurrent_mA As UInt16
		Public AmpPowerCunsumptionWarning As Boolean

		Public NoiseLevelI As Byte
		Public NoiseLevelQ As Byte


		Public ReadCount As UInt32
		Public WriteCount As UInt32

		Public Sub New()
		End Sub

		Friend Shared Function TryParse(ByVal Rsp As L400Response) As ChannelStatus
			Try
				Return Parse(Rsp)
			Catch ex As Exception
				' Do Nothing
			End Try

			Return Nothing
		End Function

		''' <summary>
		''' Parses the byte array passed in from the tag reader.
		''' </summary>
		''' <param name="Rsp">The byte array rendereing from the tag reader.</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend Shared Function Parse(ByVal Rsp As L400Response) As ChannelStatus
			Dim ChanStat As New ChannelStatus()
			Dim ptr As Integer

			' ptr starts at 0 and depends on each ParseXxx call moving it forward. The groups must
			' therefore be read in bit order: a mask of &H5 reads temperature and warning, skips
			' tuning, then reads voltage, current and warning.
			Dim StatMask As UInt16 = Rsp.ParseUInt16(ptr)
			ChanStat.StatusMask = StatMask

			If (StatMask And &H1S) <> 0 Then
				ChanStat.OperatingTemp = Rsp.ParseInt8(ptr)
				ChanStat.TempWarning = Rsp.ParseBoolean(ptr)
			End If

			If (StatMask And &H2S) <> 0 Then
				ChanStat.AntennaTuning = Rsp.ParseUInt8(ptr)
				ChanStat.DetuningWarning = Rsp.ParseBoolean(ptr)
			End If

			If (StatMask And &H4S) <> 0 Then
				ChanStat.AmplifierVoltage_mV = Rsp.ParseUInt16(ptr)
				ChanStat.AmplifierCurrent_mA = Rsp.ParseUInt16(ptr)
				ChanStat.AmpPowerCunsumptionWarning = Rsp.ParseBoolean(ptr)
			End If

			If (StatMask And &H8S) <> 0 Then
				ChanStat.NoiseLevelI = Rsp.ParseUInt8(ptr)
				ChanStat.NoiseLevelQ = Rsp.ParseUInt8(ptr)
			End If

			If (StatMask And &H10S) <> 0 Then
				ChanStat.ReadCount = Rsp.ParseUInt32(ptr)
				ChanStat.WriteCount = Rsp.ParseUInt32(ptr)
			End If

			Return ChanStat
		End Function
	End Class
End Namespace
