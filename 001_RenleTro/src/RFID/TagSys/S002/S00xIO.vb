' Holds the reader's input/output pin states decoded from a four-byte status reply. TryParse reads
' byte 0 for the four VIO bits plus the signal-detection bit in its top bit, byte 1 for DIO and
' byte 2 for SIO. Byte 3 carries the SVIO bits in its low nibble and the SDIO bits in its high
' nibble.
Namespace RFID.TagSys.S002
    Public Class S00xIO
        Public SignalDetectionPin As Boolean
        Public VIO1 As Boolean
        Public VIO2 As Boolean
        Public VIO3 As Boolean
        Public VIO4 As Boolean
        Public DIO1 As Boolean
        Public DIO2 As Boolean
        Public DIO3 As Boolean
        Public DIO4 As Boolean
        Public SIO1 As Boolean
        Public SIO2 As Boolean
        Public SIO3 As Boolean
        Public SIO4 As Boolean
        Public SVIO1 As Boolean
        Public SVIO2 As Boolean
        Public SVIO3 As Boolean
        Public SVIO4 As Boolean
        Public SDIO1 As Boolean
        Public SDIO2 As Boolean
        Public SDIO3 As Boolean
        Public SDIO4 As Boolean

        ''' <summary>
        ''' Any length other than exactly 4 bytes returns Nothing rather than throwing. Each flag
        ''' tests one mask; for example, byte 3 = 21h sets SVIO1 (01h) and SDIO2 (20h) and leaves
        ''' the rest false. Bits 10h to 40h of byte 0 and the high nibbles of bytes 1 and 2 are not
        ''' read.
        ''' </summary>
        Public Shared Function TryParse(ByVal Data() As Byte) As S00xIO
            Dim I As New S00xIO
            If Data.Length = 4 Then
                Try
                    I.SignalDetectionPin = ((Data(0) And &H80) <> 0)
                    I.VIO1 = ((Data(0) And &H1) <> 0)
                    I.VIO2 = ((Data(0) And &H2) <> 0)
                    I.VIO3 = ((Data(0) And &H4) <> 0)
                    I.VIO4 = ((Data(0) And &H8) <> 0)

                    I.DIO1 = ((Data(1) And &H1) <> 0)
                    I.DIO2 = ((Data(1) And &H2) <> 0)
                    I.DIO3 = ((Data(1) And &H4) <> 0)
                    I.DIO4 = ((Data(1) And &H8) <> 0)

                    I.SIO1 = ((Data(2) And &H1) <> 0)
                    I.SIO2 = ((Data(2) And &H2) <> 0)
                    I.SIO3 = ((Data(2) And &H4) <> 0)
                    I.SIO4 = ((Data(2) And &H8) <> 0)

                    I.SVIO1 = ((Data(3) And &H1) <> 0)
                    I.SVIO2 = ((Data(3) And &H2) <> 0)
                    I.SVIO3 = ((Data(3) And &H4) <> 0)
                    I.SVIO4 = ((Data(3) And &H8) <> 0)

                    ' The same byte 3 as the SVIO flags is read here, but through its upper four
                    ' bits, 10h to 80h.
                    I.SDIO1 = ((Data(3) And &H10) <> 0)
                    I.SDIO2 = ((Data(3) And &H20) <> 0)
                    I.SDIO3 = ((Data(3) And &H40) <> 0)
                    I.SDIO4 = ((Data(3) And &H80) <> 0)

                Catch ex As Exception
                    I = Nothing
                End Try
            Else
                I = Nothing
            End If
            Return I
        End Function


    End Class
End Namespace
