' Talks to a reader over Ethernet or serial through one ByteStreamIO link, sending StxE2Frame
' commands and returning parsed replies. Received bytes collect in mRxDataHoldBuffer across DataRx
' callbacks until whole frames can be cut from the front, and mRxEvent hands each frame to the
' waiting caller. Callers connect, then call TxCommand, then RxResponse.
Imports System.IO.Ports
Imports System.Threading

Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.TagSys

Public Class StxE2

#Region "FIELDS"

    Private mRdrCom As RenleTro.Communications.ByteStreamIO

    Private mRxDataHoldBuffer() As Byte = New Byte(-1) {}
    Private mRxEvent As New RxPayloadEvent

#End Region

#Region "EVENT DEFINITIONS..."

#End Region

#Region "PROPERTIES..."

    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mRdrCom Is Nothing Then Return False
            Return mRdrCom.IsConnected
        End Get
    End Property

#End Region

#Region "METHODS..."

#Region "CONNECT/DISCONNECT..."

    Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = 4000)

        'Disconnect before connecting...

        Disconnect()

        ' Partial bytes from an earlier link are dropped so they cannot prefix the first frame on
        ' the new one.
        mRxDataHoldBuffer = New Byte(-1) {}

        Dim EthernetClient As New RenleTro.Communications.EthernetConnection()

        mRdrCom = EthernetClient

        'Rx data when it comes in...

        AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx

        EthernetClient.Connect(IPAddress, Port)

    End Sub

    Public Sub ConnectSerial(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200, Optional ByVal Parity As Parity = Parity.None, _
                              Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As StopBits = StopBits.One)

        'Disconnect before connecting...

        Disconnect()

        mRxDataHoldBuffer = New Byte(-1) {}

        Dim SerialClient As New RenleTro.Communications.SerialConnection()

        mRdrCom = SerialClient

        'Rx data when it comes in...

        AddHandler mRdrCom.DataRx, AddressOf Me.mRdrCom_DataRx

        SerialClient.Connect(ComPort, BaudRate, Parity, DataBits, StopBits)

    End Sub

    Public Sub Disconnect()

        If (mRdrCom IsNot Nothing) AndAlso (mRdrCom.IsConnected = True) Then

            RemoveHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
            mRdrCom.Disconnect()

        End If

    End Sub

#End Region

#Region "TX/RX..."

    Public Function TxCommand(ByVal Frame As StxE2Frame) As Boolean

        Try

            'Clear before sending a new command....

            mRxEvent.[Event].Reset()

            'Clone frame and calculate length based on contents...

            Dim TxFrame As New StxE2Frame(Frame)

            DebugPrintFrame("Tx", TxFrame)

            ' The copy constructor does not copy IsVariableLength. The clone is therefore always
            ' sent with one length byte holding the total data count.
            Dim TxBytes() As Byte = TxFrame.GetFrameBytes()

            Return mRdrCom.Send(TxBytes, TxBytes.Length)

        Catch

            ' Any exception is reported as False, including a send before any connect, when
            ' mRdrCom is Nothing.
            Return False

        End Try

    End Function

    Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As StxE2Frame

        ' A Timeout of -1 waits without limit. The event stays set until the next TxCommand resets
        ' it, so a repeated call returns the stored frame again without waiting.
        If mRxEvent.[Event].WaitOne(Timeout, False) = True Then Return mRxEvent.RxFrame

        Return Nothing

    End Function

    Private Sub mRdrCom_DataRx(ByVal RdrCom As RenleTro.Communications.ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)

        Dim RxBytes() As Byte = mRxDataHoldBuffer.Concat(mRxDataHoldBuffer.Length, Data, Count)

        While RxBytes.Length > 0

            ' TryParse cuts one frame off the front of RxBytes. Nothing means the bytes are
            ' incomplete or were discarded. For example, 3 bytes of a 5-byte FASTMODE frame with
            ' no data stay held until the other 2 arrive.
            Dim RxFrame As StxE2Frame = StxE2Frame.TryParse(RxBytes)

            If RxFrame Is Nothing Then Exit While

            DebugPrintFrame("Rx", RxFrame)

            ' Each Set overwrites RxFrame, so when one callback holds several frames, RxResponse
            ' returns the last one.
            mRxEvent.Set(RxFrame)

        End While

        mRxDataHoldBuffer = RxBytes

    End Sub

#End Region

#End Region

#Region "SUPPORT FUNCTIONS..."

    Private Shared Sub DebugPrintFrame(ByVal Label As String, ByVal Frame As StxE2Frame)

    End Sub

#End Region

#Region "INTERNAL CLASSES..."

    Public Class RxPayloadEvent

        'FIELDS...

        Public [Event] As ManualResetEvent
        Public RxFrame As StxE2Frame

        'INITIALIZATION...

        Public Sub New()
            [Event] = New ManualResetEvent(False)
            RxFrame = Nothing
        End Sub

        'FUNCTIONS...

        Public Sub [Set](ByVal RxFrame As StxE2Frame)

            Me.RxFrame = RxFrame

            [Event].Set()

        End Sub

    End Class

#End Region

End Class

End Namespace
