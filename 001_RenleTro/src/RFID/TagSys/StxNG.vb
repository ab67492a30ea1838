' Talks to a reader over Ethernet or serial through one ByteStreamIO link. Each StxNGPayload is
' wrapped in an StxNGFrame for sending, and the reply's payload is unwrapped for the caller.
' Incoming bytes gather in mRxDataHoldBuffer between DataRx callbacks, and mRxEvent hands the
' newest parsed frame over. Callers connect, then call TxCommand, then RxResponse, which blocks
' until a frame arrives after the send or the timeout ends.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading

Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.TagSys

Public Class StxNG

#Region "FIELDS..."

    Private mRdrCom As RenleTro.Communications.ByteStreamIO

    Private mRxDataHoldBuffer() As Byte = {}
    Private mRxEvent As New RxFrameEvent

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

        ' Clears bytes left from a previous link so they are not parsed together with the new
        ' stream.
        mRxDataHoldBuffer = {}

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

        mRxDataHoldBuffer = {}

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

    Public Function TxCommand(ByVal Payload As StxNGPayload) As Boolean

        ' Nothing converts to a Byte of 0, so this overload sends with address 0.
        Return TxCommand(Nothing, Payload)

    End Function

    Public Function TxCommand(ByVal Adrs As Byte, ByVal Payload As StxNGPayload) As Boolean

        Try

            'Clear before sending a new command....

            mRxEvent.[Event].Reset()

            'Create StxNG frame...

            Dim TxFrame As New StxNGFrame(Adrs, Payload)

            DebugPrintFrame("Tx", TxFrame)

            Dim TxBytes() As Byte = TxFrame.GetFrameBytes()

            Return mRdrCom.Send(TxBytes, TxBytes.Length)

        Catch Exception As Exception

            ' A failure is logged with its exception message, and the method then falls through to
            ' return False.
            AppLogger.LogMsg(CType(1, LogLevel), "Exception in StxNG.TxCommand: {0}", Exception.Message)

        End Try

        Return False

    End Function

    Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As StxNGPayload

        ' A Timeout of -1 waits without limit, and Nothing means the wait ran out. The event stays
        ' set until the next TxCommand, so a repeated call unwraps the stored frame again.
        If mRxEvent.[Event].WaitOne(Timeout, False) = True Then Return mRxEvent.RxFrame.GetPayload()

        Return Nothing

    End Function

    Private Sub mRdrCom_DataRx(ByVal RdrCom As RenleTro.Communications.ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)

        Dim RxBytes() As Byte = mRxDataHoldBuffer.Concat(mRxDataHoldBuffer.Length, Data, Count)

        While RxBytes.Length > 0

            ' Each frame that TryParse returns is signalled. Nothing ends the loop, and whatever
            ' RxBytes then holds is kept for the next callback.
            Dim RxFrame As StxNGFrame = StxNGFrame.TryParse(RxBytes)

            If RxFrame Is Nothing Then Exit While

            DebugPrintFrame("Rx", RxFrame)

            mRxEvent.Set(RxFrame)

        End While

        ' Bytes that could not yet form a frame are kept and joined with the next incoming data.
        mRxDataHoldBuffer = RxBytes

    End Sub

#End Region

#End Region

#Region "SUPPORT FUNCTIONS..."

    Private Shared Sub DebugPrintFrame(ByVal Label As String, ByVal Frame As StxNGFrame)
    End Sub

#End Region

#Region "INTERNAL CLASSES..."

    Friend Class RxFrameEvent

        Public [Event] As ManualResetEvent
        Public RxFrame As StxNGFrame

        Public Sub New()

            [Event] = New ManualResetEvent(False)
            RxFrame = Nothing

        End Sub

        Public Sub [Set](ByVal RxFrame As StxNGFrame)

            ' The frame is stored before the event is signalled, so a waiter released by Set reads
            ' this frame and not an older one.
            Me.RxFrame = RxFrame

            [Event].Set()

        End Sub

    End Class

#End Region

End Class

End Namespace
