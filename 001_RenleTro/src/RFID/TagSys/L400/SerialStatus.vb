' Decodes serial-port statistics from a reader response at fixed offsets, from a baud-rate code
' byte at 0 to the 4-byte received count at 13, 17 bytes in all. TryParse turns any parse
' exception into Nothing.
Imports RenleTro.Exceptions

Namespace RFID.TagSys.L400
	Public Class SerialStatus

		Public CurrentBaudRate As BaudRates
		Public LastConnection As UInt32
		Public CurrentNumberHostConnections As UInt16
		Public TotalNumberHostConnections As UInt16
		Public TotalBytesSent As UInt32
		Public TotalBytesReceived As UInt32

		Public Sub New()
		End Sub

		Friend Shared Function TryParse(ByVal Rsp As L400Response) As SerialStatus
			Try
				Return Parse(Rsp)
			Catch ex As Exception
				' Do Nothing
			End Try

			Return Nothing
		End Function

		Friend Shared Function Parse(ByVal Rsp As L400Response) As SerialStatus
			Dim SerStat As New SerialStatus()

			' The raw byte is cast straight to BaudRates, so an unknown code becomes an enum value
			' with no name instead of an error.
			SerStat.CurrentBaudRate = CType(Rsp.Data(0), BaudRates)
			SerStat.LastConnection = Rsp.GetUInt32(1)
			SerStat.CurrentNumberHostConnections = Rsp.GetUInt16(5)
			SerStat.TotalNumberHostConnections = Rsp.GetUInt16(7)
			SerStat.TotalBytesSent = Rsp.GetUInt32(9)
			SerStat.TotalBytesReceived = Rsp.GetUInt32(13)

			Return SerStat
		End Function
	End Class
End Namespace
