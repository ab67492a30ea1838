' Holds one multiplexer pattern: tag type, emit, receive and phase-shift channel masks, output
' power and limits. L400Control sends such patterns with MuxAddPattern, and TryParse returns
' Nothing instead of throwing.
Imports RenleTro.Exceptions

Namespace RFID.TagSys.L400
	Public Class MuxPattern

		Public RFTagType As TagType
		Public EmitChannelMask As UInt32
		Public RcvChannelMask As UInt32
		Public PhaseShiftMask As UInt32
		Public OutPutPower_mW As UInt16
		Public MaxTime_ms As UInt16
		Public MaxRounds As UInt16

		Public Sub New()
		End Sub
		
		Friend Shared Function TryParse(ByVal Rsp As L400Response) As MuxPattern
			Try
				Return Parse(Rsp)
			Catch ex As Exception
				' Do Nothing
			End Try

			Return Nothing
		End Function

		Friend Shared Function Parse(ByVal Rsp As L400Response) As MuxPattern
			Dim MuxPatt As New MuxPattern()

			' Fixed layout: a type byte at 0, 4-byte masks at 1, 5 and 9, then 2-byte fields at
			' 13, 15 and 17, 19 bytes in all.
			MuxPatt.RFTagType = CType(Rsp.GetUInt8(0), TagType)
			MuxPatt.EmitChannelMask = Rsp.GetUInt32(1)
			MuxPatt.RcvChannelMask = Rsp.GetUInt32(5)
			MuxPatt.PhaseShiftMask = Rsp.GetUInt32(9)
			MuxPatt.OutPutPower_mW = Rsp.GetUInt16(13)
			MuxPatt.MaxTime_ms = Rsp.GetUInt16(15)
			MuxPatt.MaxRounds = Rsp.GetUInt16(17)

			Return MuxPatt
		End Function
	End Class
End Namespace
