' Decodes the reader's USB interface status from an L400 response, choosing the layout by
' DataLength as EthernetStatus does, but with no MAC or addresses. Parse gives Nothing for
' unrecognised lengths, and TryParse also maps read failures to Nothing.
Namespace RFID.TagSys.L400

    Public Class USBStatus
        Public InterfaceUp As Boolean
        Public LastConnection As UInt32
        Public CurrentNumberHostConnections As UInt16
        Public TotalNumberHostConnections As UInt16
        Public TotalBytesSent As UInt32
        Public TotalBytesReceived As UInt32

        Friend Shared Function TryParse(ByVal Rsp As L400Response) As USBStatus
            Try
                Return Parse(Rsp)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function Parse(ByVal Rsp As L400Response) As USBStatus
            Dim Status As New USBStatus
            ' Length 17 adds up as 1 flag byte + 4-byte last connection + two 2-byte counters +
            ' two 4-byte byte totals.
            Select Case Rsp.DataLength
                Case 1  'Disabled
                    ' Convert.ToBoolean on a byte returns True for any nonzero value.
                    Status.InterfaceUp = Convert.ToBoolean(Rsp.Data(0))
                Case 17 'Enabled
                    Status.InterfaceUp = Convert.ToBoolean(Rsp.Data(0))
                    Status.LastConnection = Rsp.GetUInt32(1)
                    Status.CurrentNumberHostConnections = Rsp.GetUInt16(5)
                    Status.TotalNumberHostConnections = Rsp.GetUInt16(7)
                    Status.TotalBytesSent = Rsp.GetUInt32(9)
                    Status.TotalBytesReceived = Rsp.GetUInt32(13)
                Case Else
                    Status = Nothing
            End Select
            Return Status
        End Function

    End Class

End Namespace
