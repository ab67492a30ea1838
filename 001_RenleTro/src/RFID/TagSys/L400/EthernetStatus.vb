' Decodes the reader's Ethernet interface status from an L400 response and exposes the addresses
' as dotted strings. The payload length tells how much is present. Parse picks the layout by
' DataLength and returns Nothing for any unrecognised length, while TryParse also turns read
' errors into Nothing, so the caller sees both kinds of failure the same way.
Imports RenleTro.Utility

Namespace RFID.TagSys.L400

    Public Class EthernetStatus

        ''' <summary>
        ''' Starts as six zero bytes, and stays that way when the response carries only the one-byte
        ''' interface flag.
        ''' </summary>
        Public MACAddress As Byte() = New Byte(5) {}    '6 bytes max
        Public InterfaceUp As Boolean
        Public IPAddress As UInt32
        Public NetworkMask As UInt32
        Public Gateway As UInt32
        Public DNS As UInt32
        Public LastConnection As UInt32
        Public CurrentNumberHostConnections As UInt16
        Public TotalNumberHostConnections As UInt16
        Public TotalBytesSent As UInt32
        Public TotalBytesReceived As UInt32

        Public ReadOnly Property IPAddressString() As String
            Get
                Return UInt32ToIPAddressString(IPAddress)
            End Get
        End Property

        Public ReadOnly Property NetworkMaskString() As String
            Get
                Return UInt32ToIPAddressString(NetworkMask)
            End Get
        End Property

        Public ReadOnly Property GatewayString() As String
            Get
                Return UInt32ToIPAddressString(Gateway)
            End Get
        End Property

        Public ReadOnly Property DNSString() As String
            Get
                Return UInt32ToIPAddressString(DNS)
            End Get
        End Property

        Friend Shared Function TryParse(ByVal Rsp As L400Response) As EthernetStatus
            Try
                Return Parse(Rsp)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function Parse(ByVal Rsp As L400Response) As EthernetStatus
            Dim Status As New EthernetStatus
            ' Each accepted length maps to one layout: 1 is the flag alone, and 7 puts the 6-byte
            ' MAC before the flag. 39 adds up as 6 MAC + 1 flag + four 4-byte addresses + 4-byte
            ' last connection + two 2-byte counters + two 4-byte byte totals.
            Select Case Rsp.DataLength
                ' The shorter layouts leave the other fields at their zero defaults, so the
                ' address strings then read 0.0.0.0.
                Case 1  'Disabled
                    Status.InterfaceUp = Rsp.GetBoolean(0)
                Case 7  'Enabled
                    Status.MACAddress = Rsp.GetBytes(0, 6)
                    Status.InterfaceUp = Rsp.GetBoolean(6)
                Case 39 'Enabled
                    Status.MACAddress = Rsp.GetBytes(0, 6)
                    Status.InterfaceUp = Rsp.GetBoolean(6)
                    Status.IPAddress = Rsp.GetIPAdrs(7)
                    Status.NetworkMask = Rsp.GetIPAdrs(11)
                    Status.Gateway = Rsp.GetIPAdrs(15)
                    Status.DNS = Rsp.GetIPAdrs(19)
                    Status.LastConnection = Rsp.GetUInt32(23)
                    Status.CurrentNumberHostConnections = Rsp.GetUInt16(27)
                    Status.TotalNumberHostConnections = Rsp.GetUInt16(29)
                    Status.TotalBytesSent = Rsp.GetUInt32(31)
                    Status.TotalBytesReceived = Rsp.GetUInt32(35)
                Case Else
                    ' Any other length, for example 17, yields Nothing rather than a partly filled
                    ' object.
                    Status = Nothing
            End Select
            Return Status
        End Function

        ''' <summary>
        ''' Bytes come out in host order, exactly as in EthernetConfig.
        ''' </summary>
        Private Shared Function UInt32ToIPAddressString(ByVal Value As UInt32) As String
            Return BitConverter.GetBytes(Value).AsString("D", ".")
        End Function

    End Class

End Namespace
