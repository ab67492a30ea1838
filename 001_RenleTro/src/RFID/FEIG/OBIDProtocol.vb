Imports RenleTro.Utility
Imports RenleTro.Communications

Namespace RFID.FEIG
''' <summary>
''' Talks OBID over a single Ethernet or serial link. Received frames are passed to a waiter through
''' one reset event that holds only the latest frame.
''' </summary>
Public Class OBIDProtocol
    Private mRdrCom As ByteStreamIO
    Private mRxDataHoldBuffer() As Byte
    Private mRxEvent As New RxPayloadEvent()

    ''' <summary>
    ''' Only one frame is kept. A frame that arrives before RxResponse reads the current one
    ''' overwrites it.
    ''' </summary>
    Public Class RxPayloadEvent
        Public [Event] As New System.Threading.ManualResetEvent(False)
        Public RxFrame As OBIDFrame = Nothing

        Public Sub [Set](ByVal RxFrame As OBIDFrame)
            Me.RxFrame = RxFrame
            [Event].Set()
        End Sub
    End Class

    Public Sub New()
        ' Starts with an empty array rather than Nothing, so the hold buffer can be concatenated
        ' and measured from the first receive on.
        ReDim mRxDataHoldBuffer(-1)
    End Sub
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mRdrCom Is Nothing Then Return False
            Return mRdrCom.IsConnected
        End Get
    End Property

    Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = 4000)
        Disconnect()

        ' Clears leftover bytes from the previous link. Otherwise they would be parsed as the
        ' start of the new stream.
        ReDim mRxDataHoldBuffer(-1)

        mRdrCom = New RenleTro.Communications.EthernetConnection()
        With CType(mRdrCom, EthernetConnection)
            AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
            .Connect(IPAddress, Port)
        End With
    End Sub
    Public Sub ConnectSerial(ByVal ComPort As String, _
                             Optional ByVal BaudRate As Integer = 115200, _
                             Optional ByVal Parity As System.IO.Ports.Parity = IO.Ports.Parity.None, _
                             Optional ByVal DataBits As Integer = 8, _
                             Optional ByVal StopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.One)
        Disconnect()

        ReDim mRxDataHoldBuffer(-1)

        mRdrCom = New RenleTro.Communications.SerialConnection()
        With CType(mRdrCom, SerialConnection)
            AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
            .Connect(ComPort, BaudRate, Parity, DataBits, StopBits)
        End With
    End Sub

    Public Sub Disconnect()
        ' The handler is detached and the link closed whether or not it still reports connected.
        If mRdrCom IsNot Nothing Then
            RemoveHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
            mRdrCom.Disconnect()
            mRdrCom = Nothing
        End If
    End Sub

    Public Function TxCommand(ByVal Frame As OBIDFrame) As Boolean
        Dim TxBytes() As Byte

        Try
            ' Reset comes before sending, so RxResponse does not return a frame that was signalled
            ' before this command went out.
            mRxEvent.Event.Reset()

            With New OBIDFrame(Frame)
                DebugPrintFrame("Tx", Frame)
                TxBytes = .GetFrameBytes
            End With

            ' Any exception, including sending before a connect, is turned into False.
            Return mRdrCom.Send(TxBytes, TxBytes.Length)
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Timeout is in milliseconds, and -1 waits forever. On timeout the result is Nothing. The
    ''' event stays set until the next TxCommand, so repeated calls return the same frame.
    ''' </summary>
    Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As OBIDFrame
        If mRxEvent.Event.WaitOne(Timeout, False) Then
            Return mRxEvent.RxFrame
        End If

        Return Nothing
    End Function

    Private Sub mRdrCom_DataRx(ByVal RdrCom As ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)
        ' A chunk may hold part of a frame, one frame or several. Whatever does not form a whole
        ' frame is carried over to the next chunk.
        Dim RxData() As Byte

        ' assemble all of the received data into the Rx buffer
        RxData = ArrayEx.Concat(mRxDataHoldBuffer, mRxDataHoldBuffer.Length, Data, Count)

        ' process all of the frames in the data stream
        Do While RxData.Length > 0
            ' TryParse removes a parsed frame from the front of RxData. When it returns Nothing,
            ' what is left of RxData after any skipped bytes is kept for the next chunk.
            Dim RxFrame As OBIDFrame

            ' extract the next frame from the buffer
            RxFrame = OBIDFrame.TryParse(RxData)

            ' if no frame was received, exit
            If RxFrame Is Nothing Then Exit Do

            ' Each frame overwrites the previous one, so after one chunk only the last frame is
            ' readable.
            DebugPrintFrame("Rx", RxFrame)

            ' set the frame and awake anyone that is waiting
            mRxEvent.Set(RxFrame)
        Loop

        ' store whatever didn't get decoded back in the hold buffer
        mRxDataHoldBuffer = RxData
    End Sub

    Private Shared Sub DebugPrintFrame(ByVal Label As String, ByVal Frame As OBIDFrame)
    End Sub
End Class
End Namespace
