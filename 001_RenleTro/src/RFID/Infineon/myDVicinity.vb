' Builds and decodes Infineon my-d Vicinity custom commands carried inside ISO15693 frames. Every
' builder sets the ISO15693 command code to the custom code A0h and puts the real operation in the
' data. That data is the manufacturer code, the UID when addressed, the operation code, the page
' address and a zero byte, followed by any payload. Each public builder has an addressed overload
' taking a UID and an unaddressed one, and both delegate to a private worker. The Parse functions
' reduce the matching ISO15693Response to success plus an error code, and for reads and rereads
' also an 8-byte page value.
Imports RenleTro.Utility
Imports RenleTro.RFID
Imports RenleTro.RFID.ISO15693

Namespace RFID.Infineon
	Public Class myDVicinity

#Region "Types"

		''' <summary>
		''' These operation codes are placed in the command data after the manufacturer code and
		''' optional UID, not in the ISO15693 command byte.
		''' </summary>
		Public Enum CommandId As Byte
			Read = &H10
			Write = &H30
			WriteByte = &H90
			WriteAndReRead = &HB0
			RestrictedWrite = &H0
			RestrictedWriteAndReRead = &H80
		End Enum

		Public Function CommandIdToString(CmdId As CommandId) As String
			Select Case CmdId
				Case CommandId.Read : Return "Read"
				Case CommandId.Write : Return "Write"
				Case CommandId.WriteByte : Return "Write Byte"
				Case CommandId.WriteAndReRead : Return "Write and Reread"
				Case CommandId.RestrictedWrite : Return "Restricted Write"
				Case CommandId.RestrictedWriteAndReRead : Return "Restricted Write and Reread"
				' Unknown values report their decimal number, for example 32 gives "Unknown
				' Infineon my-d Vicinity CommandId: 32".
				Case Else : Return "Unknown Infineon my-d Vicinity CommandId: " & CByte(CmdId)
			End Select
		End Function

		Public Enum TagType As Byte
			SRF55V02P = &H40
			SRF55V10P = &H00
			SRF55V02S = &H50
			SRF55V10S = &H10
		End Enum

#End Region


#Region "Constants"

		''' <summary>
		''' Written as the first data byte of every custom frame built here.
		''' </summary>
		Public Const ICMFGCode As Byte = 5
		''' <summary>
		''' Used as the ISO15693 command code for all the operations below.
		''' </summary>
		Public Const CustomCommandId As Byte = &HA0

#End Region


#Region "Build"

		Public Shared Function BuildRead(UID As UInt64, PageAddress As Byte) As ISO15693Command
			Return BuildRead(UID, PageAddress, True)
		End Function

		Public Shared Function BuildRead(PageAddress As Byte) As ISO15693Command
			' The UID argument 0 is ignored because WithUID is False, so the frame is sent without
			' the Addressed flag and without a UID.
			Return BuildRead(0, PageAddress, False)
		End Function

		''' <summary>
		''' For example, an unaddressed read of page 3 gives data 05h, 10h, 03h, 00h. The addressed
		''' form inserts the UID right after 05h.
		''' </summary>
		Private Shared Function BuildRead(UID As UInt64, PageAddress As Byte, WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New RenleTro.Utility.ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				' The flag is OR-ed into the existing flags so HighDataRate is kept.
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.Read)
			writer.Write(PageAddress)
			writer.Write(CByte(0)) ' missing byte address, only provide block address

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

		Public Shared Function BuildWrite(UID As UInt64, PageAddress As Byte, Data As Byte()) As ISO15693Command
			Return BuildWrite(UID, PageAddress, Data, True)
		End Function

		Public Shared Function BuildWrite(PageAddress As Byte, Data As Byte()) As ISO15693Command
			Return BuildWrite(0, PageAddress, Data, False)
		End Function

		Private Shared Function BuildWrite(UID As UInt64, PageAddress As Byte, Data As Byte(), WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.Write)
			writer.Write(PageAddress)
			writer.Write(CByte(0)) ' missing byte address, only provide block address
			' The payload follows the zero byte unchanged, at whatever length the caller passes.
			writer.Write(Data)

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

		Public Shared Function BuildWriteByte(UID As UInt64, PageAddress As Byte, ByteAddress As Byte, Data As Byte) As ISO15693Command
			Return BuildWriteByte(UID, PageAddress, ByteAddress, Data, True)
		End Function

		Public Shared Function BuildWriteByte(PageAddress As Byte, ByteAddress As Byte, Data As Byte) As ISO15693Command
			Return BuildWriteByte(0, PageAddress, ByteAddress, Data, False)
		End Function

		Private Shared Function BuildWriteByte(UID As UInt64, PageAddress As Byte, ByteAddress As Byte, Data As Byte, WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.WriteByte)
			writer.Write(PageAddress)
			' Here the zero byte sits between the page address and the byte address, followed by
			' the single data byte: 05h, UID if addressed, 90h, page, 00h, ByteAddress, Data.
			writer.Write(CByte(0))
			writer.Write(ByteAddress)
			writer.Write(Data)

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

		Public Shared Function BuildWriteAndReread(UID As UInt64, PageAddress As Byte, Data As Byte()) As ISO15693Command
			Return BuildWriteAndReread(UID, PageAddress, Data, True)
		End Function

		Public Shared Function BuildWriteAndReread(PageAddress As Byte, Data As Byte()) As ISO15693Command
			Return BuildWriteAndReread(0, PageAddress, Data, False)
		End Function

		Private Shared Function BuildWriteAndReread(UID As UInt64, PageAddress As Byte, Data As Byte(), WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.WriteAndReRead)
			writer.Write(PageAddress)
			writer.Write(CByte(0)) ' missing byte address, only provide block address
			writer.Write(Data)

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

		Public Shared Function BuildRestrictedWrite(UID As UInt64, PageAddress As Byte, CounterValue As UInt32) As ISO15693Command
			Return BuildRestrictedWrite(UID, PageAddress, CounterValue, True)
		End Function

		Public Shared Function BuildRestrictedWrite(PageAddress As Byte, CounterValue As UInt32) As ISO15693Command
			Return BuildRestrictedWrite(0, PageAddress, CounterValue, False)
		End Function

		Private Shared Function BuildRestrictedWrite(UID As UInt64, PageAddress As Byte, CounterValue As UInt32, WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.RestrictedWrite)
			writer.Write(PageAddress)
			writer.Write(CByte(0)) ' missing byte address, only provide block address
			' The counter value takes the place of a data payload; its byte layout is decided by
			' ByteWriter.
			writer.Write(CounterValue)

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

		Public Shared Function BuildRestrictedWriteAndReread(UID As UInt64, PageAddress As Byte, CounterValue As UInt32) As ISO15693Command
			Return BuildRestrictedWriteAndReread(UID, PageAddress, CounterValue, True)
		End Function

		Public Shared Function BuildRestrictedWriteAndReread(PageAddress As Byte, CounterValue As UInt32) As ISO15693Command
			Return BuildRestrictedWriteAndReread(0, PageAddress, CounterValue, False)
		End Function

		Private Shared Function BuildRestrictedWriteAndReread(UID As UInt64, PageAddress As Byte, CounterValue As UInt32, WithUID As Boolean) As ISO15693Command
			Dim Cmd As New ISO15693Command(RequestFlags.HighDataRate)
			Cmd.CmdId = CustomCommandId ' set as custom, Infineon command Id is part of data

			Dim writer As New ByteWriter(True)
			writer.Write(ICMFGCode)
			If WithUID Then
				writer.Write(UID)
				Cmd.Flags = Cmd.Flags Or RequestFlags.Addressed
			End If
			writer.Write(CommandId.RestrictedWriteAndReRead)
			writer.Write(PageAddress)
			writer.Write(CByte(0)) ' missing byte address, only provide block address
			writer.Write(CounterValue)

			Cmd.SetData(writer.Data)

			Return Cmd
		End Function

#End Region


#Region "Parse"

		''' <summary>
		''' Page data comes back through Data, and the ErrorCode outputs are Optional so callers may
		''' ignore them.
		''' </summary>
		Public Shared Function ParseRead(Rsp As ISO15693Response, ByRef Data As UInt64, Optional ByRef Errorcode As Byte = 0) As Boolean
			Return ParseGenericRead(Rsp, Data, Errorcode)
		End Function

		Public Shared Function ParseWrite(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
			Return ParseGeneric(Rsp, ErrorCode)
		End Function

		''' <summary>
		''' Write, write-byte and restricted-write replies carry no data that is checked here; only
		''' the error flag decides the result.
		''' </summary>
		Public Shared Function ParseWriteByte(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
			Return ParseGeneric(Rsp, ErrorCode)
		End Function

		''' <summary>
		''' Reread variants expect the page contents back and share the 8-byte check in
		''' ParseGenericRead.
		''' </summary>
		Public Shared Function ParseWriteAndReread(Rsp As ISO15693Response, ByRef Data As UInt64, Optional ByRef ErrorCode As Byte = 0) As Boolean
			Return ParseGenericRead(Rsp, Data, ErrorCode)
		End Function


		Public Shared Function ParseRestrictedWrite(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean
			Return ParseGeneric(Rsp, ErrorCode)
		End Function

		Public Shared Function ParseRestrictedWriteAndReread(Rsp As ISO15693Response, ByRef Data As UInt64, Optional ByRef ErrorCode As Byte = 0) As Boolean
			Return ParseGenericRead(Rsp, Data, ErrorCode)
		End Function

		''' <summary>
		''' Data is zeroed first so callers see 0 whenever the result is False. Success needs a
		''' non-error response carrying exactly 8 data bytes. A non-error reply of any other length
		''' returns False while ErrorCode stays as the caller passed it.
		''' </summary>
		Private Shared Function ParseGenericRead(Rsp As ISO15693Response, ByRef Data As UInt64, ByRef ErrorCode As Byte) As Boolean
			Dim Result As Boolean = False

			Data = 0
			If ParseGeneric(Rsp, ErrorCode) Then
				If (Rsp.DataLength = 8) Then
					' BitConverter reads the 8 bytes in the machine's byte order, so on
					' little-endian hosts the first received byte becomes the lowest byte of Data.
					Data = BitConverter.ToUInt64(Rsp.Data, 0)
					Result = True
				End If
			End If

			Return Result
		End Function

		''' <summary>
		''' ErrorCode is written only on an error response and keeps its incoming value on success,
		''' so callers should rely on the return value rather than expect ErrorCode to be reset.
		''' </summary>
		Private Shared Function ParseGeneric(Rsp As ISO15693Response, ByRef ErrorCode As Byte) As Boolean
			Dim Result As Boolean = False

			If Rsp.IsError = False Then
				Result = True
			Else
				ErrorCode = CByte(Rsp.ErrId)
			End If

			Return Result
		End Function

#End Region

	End Class
End Namespace
