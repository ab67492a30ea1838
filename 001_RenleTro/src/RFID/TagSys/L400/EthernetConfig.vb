' Holds the reader's Ethernet settings decoded from an L400 response and renders each address as
' dotted text. Parse reads the DHCP flag at offset 0, then four 4-byte addresses at offsets 1, 5,
' 9 and 13 (IP, mask, gateway, DNS), so the layout spans 17 bytes. TryParse wraps Parse for
' callers that want Nothing instead of an exception.
Imports RenleTro.Utility

Namespace RFID.TagSys.L400
    Public Class EthernetConfig
        Public DHCPEnabled As Boolean
        Public IPAddress As UInt32
        Public NetworkMask As UInt32
        Public Gateway As UInt32
        Public DNS As UInt32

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

        ''' <summary>
        ''' Swallows any exception raised by Parse and returns Nothing, so callers must test the
        ''' result before using it.
        ''' </summary>
        Friend Shared Function TryParse(ByVal Rsp As L400Response) As EthernetConfig
            Try
                Return Parse(Rsp)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function Parse(ByVal Rsp As L400Response) As EthernetConfig
            Dim NetConfig As New EthernetConfig
            NetConfig.DHCPEnabled = Rsp.GetBoolean(0)
            NetConfig.IPAddress = Rsp.GetIPAdrs(1)
            NetConfig.NetworkMask = Rsp.GetIPAdrs(5)
            NetConfig.Gateway = Rsp.GetIPAdrs(9)
            NetConfig.DNS = Rsp.GetIPAdrs(13)
            Return NetConfig
        End Function

        ''' <summary>
        ''' BitConverter emits the bytes in host order, so on a little-endian host the lowest byte
        ''' of Value is printed first; for example &amp;H0100A8C0 gives 192.168.0.1.
        ''' </summary>
        Private Shared Function UInt32ToIPAddressString(ByVal Value As UInt32) As String
            Return BitConverter.GetBytes(Value).AsString("D", ".")
        End Function

    End Class
End Namespace
