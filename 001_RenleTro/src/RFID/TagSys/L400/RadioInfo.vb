' Decodes the radio module's hardware and firmware identification, plus its RF channel and I/O set
' counts, from an L400 response. Parse reads the fields in sequence through one index, RsltIdx,
' that every Parse call shares. The statement order must therefore match the field order in the
' payload, and TryParse returns Nothing on any failure.
Imports RenleTro.Utility

Namespace RFID.TagSys.L400

    Public Class RadioInfo
        Public HardwareReference As String
        Public HardwareVersion As String
        Public FirmwareReference As String
        Public FirmwareVersion As String
        Public AvailableRFChannels As Byte
        Public AvailableIOSets As Byte

        Friend Shared Function TryParse(ByVal Rsp As L400Response) As RadioInfo
            Try
                Return Parse(Rsp)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function Parse(ByVal Rsp As L400Response) As RadioInfo
            Dim Info As New RadioInfo
            Dim RsltIdx As Integer = 0
            Info.HardwareReference = Rsp.ParseString(RsltIdx)
            Info.HardwareVersion = Rsp.ParseVersionLong(RsltIdx).AsString("D", ".")
            Info.FirmwareReference = Rsp.ParseString(RsltIdx)
            Info.FirmwareVersion = Rsp.ParseVersionShort(RsltIdx).AsString("D", ".")
            Info.AvailableRFChannels = Rsp.ParseUInt8(RsltIdx)
            Info.AvailableIOSets = Rsp.ParseUInt8(RsltIdx)
            Return Info
        End Function

    End Class

End Namespace
