Imports RenleTro.Utility

Namespace RFID.TriQuint
''' <summary>
''' One packet of the reader's serial protocol. The host sends requests and the reader answers
''' each with one or more responses:
''' request  SOF, address, length, command, data, CRC;
''' response SOF, address, length, command, status, data, CRC.
''' SOF is 01h and the address is the broadcast address. The length counts the bytes after SOF,
''' CRC included, so it locates the CRC and the end of the packet. The CRC is the inverted
''' CRC-16/CCITT (polynomial 1021h, start FFFFh) of the bytes between SOF and CRC, low byte first.
''' Bytes before a SOF and packets with a bad CRC are ignored.
''' </summary>
Public Class WJRFrame

    Public Const SOF As Byte = &H1

    Protected mCmdByte As Byte
    Protected mStatusByte As Byte
    Protected mData() As Byte = New Byte() {}

    Public Sub New()
    End Sub

    Public Sub New(ByVal Frame As WJRFrame)
        mCmdByte = Frame.mCmdByte
        mStatusByte = Frame.mStatusByte
        SetData(Frame.mData)
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            Return mData
        End Get
    End Property

    Public Sub SetData(ByVal Data() As Byte)
        mData = If(Data Is Nothing, New Byte() {}, ArrayEx.Clone(Data))
    End Sub

    ''' <summary>The request packet of this frame's command and data.</summary>
    Public Function GetFrameBytes() As Byte()
        Dim Packet() As Byte = ArrayEx.Concat(New Byte() {SOF, WJRComm.ReaderAddressAny, CByte(mData.Length + 5), mCmdByte}, mData)
        Dim Crc As UShort = Crc16(Packet, 1, Packet.Length - 1)
        Return ArrayEx.Concat(Packet, New Byte() {CByte(Crc And &HFF), CByte(Crc >> 8)})
    End Function

    ''' <summary>
    ''' Takes the first whole response packet off the front of Bytes, or returns Nothing (leaving
    ''' the start of an incomplete packet in Bytes) when there is none yet.
    ''' </summary>
    Public Shared Function TryParse(ByRef Bytes() As Byte) As WJRFrame
        Do
            Dim Start As Integer = Array.IndexOf(Bytes, SOF)
            If Start < 0 Then Start = Bytes.Length
            Bytes = ArrayEx.GetSubset(Bytes, Start, Bytes.Length - Start)
            If Bytes.Length < 3 Then Return Nothing
            Dim Total As Integer = Bytes(2) + 1
            If Total < 7 Then
                ' Not a packet: look for the next SOF.
                Bytes = ArrayEx.GetSubset(Bytes, 1, Bytes.Length - 1)
                Continue Do
            End If
            If Bytes.Length < Total Then Return Nothing

            Dim Packet() As Byte = ArrayEx.GetSubset(Bytes, 0, Total)
            Bytes = ArrayEx.GetSubset(Bytes, Total, Bytes.Length - Total)
            If Crc16(Packet, 1, Total - 3) = (Packet(Total - 2) Or (CUShort(Packet(Total - 1)) << 8)) Then
                Dim Frame As New WJRFrame
                Frame.mCmdByte = Packet(3)
                Frame.mStatusByte = Packet(4)
                Frame.mData = ArrayEx.GetSubset(Packet, 5, Total - 7)
                Return Frame
            End If
        Loop
    End Function

    Private Shared Function Crc16(ByVal Bytes() As Byte, ByVal Index As Integer, ByVal Count As Integer) As UShort
        Dim Crc As Integer = &HFFFF
        For i As Integer = Index To Index + Count - 1
            Crc = Crc Xor (CInt(Bytes(i)) << 8)
            For Bit As Integer = 1 To 8
                Crc = If((Crc And &H8000) <> 0, (Crc << 1) Xor &H1021, Crc << 1) And &HFFFF
            Next
        Next
        Return CUShort(Crc Xor &HFFFF)
    End Function

End Class
End Namespace
