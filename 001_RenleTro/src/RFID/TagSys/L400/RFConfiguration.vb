' Holds the RF settings that L400Control sends with RFSetConfig during initialization. The
' defaults are ISO15693 tags, emit and receive masks of 1, and 1000 mW. The copy constructor
' copies all four fields, Parse reads them from a response, and TryParse returns Nothing on any
' exception.
Imports RenleTro.Exceptions

Namespace RFID.TagSys.L400
	''' <summary>
	''' RFConfiguration Class holds the configuration for the RFID unit.
	''' </summary>
	Public Class RFConfiguration

		Public RFTagType As TagType = TagType.ISO15693
		Public EmitChannelMask As UInt32 = 1
		Public RcvChannelMask As UInt32 = 1
		Public OutPutPower_mW As UInt16 = 1000

		Public Sub New()
		End Sub

		Public Sub New(ByVal RFConfig As RFConfiguration)
			RFTagType = RFConfig.RFTagType
			EmitChannelMask = RFConfig.EmitChannelMask
			RcvChannelMask = RFConfig.RcvChannelMask
			OutPutPower_mW = RFConfig.OutPutPower_mW
		End Sub

		Public Sub New(ByVal RFTagType As TagType, ByVal EmittingChannelMask As UInt32, ByVal ReceivingChannelMask As UInt32, ByVal OutPutPower_mW As UInt16)
			Me.RFTagType = RFTagType
			EmitChannelMask = EmittingChannelMask
			RcvChannelMask = ReceivingChannelMask
			Me.OutPutPower_mW = OutPutPower_mW
		End Sub


		Friend Shared Function TryParse(ByVal Rsp As L400Response) As RFConfiguration
			Try
				Return Parse(Rsp)
			Catch ex As Exception
				' Do Nothing
			End Try

			Return Nothing
		End Function

		Friend Shared Function Parse(ByVal Rsp As L400Response) As RFConfiguration
			Dim RFConfig As New RFConfiguration()
			RFConfig.RFTagType = CType(Rsp.GetUInt8(0), TagType)
			RFConfig.EmitChannelMask = Rsp.GetUInt32(1)
			RFConfig.RcvChannelMask = Rsp.GetUInt32(5)
			' The offsets match MuxPattern's layout for the same fields, so power is at 13, after
			' the type byte and the 4-byte fields at 1, 5 and 9.
			RFConfig.OutPutPower_mW = Rsp.GetUInt16(13)

			Return RFConfig
		End Function
	End Class
End Namespace
