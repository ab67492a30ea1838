' Wraps an Ethernet or serial byte stream to exchange frames with the reader. TxCommand copies
' outgoing frames and sends them as raw bytes. Incoming bytes arrive through the DataRx handler,
' are appended to a hold buffer, parsed into frames and queued, and RxResponse dequeues them. A
' connect call must come first, since sending with no connection returns False. Each connect
' replaces the previous connection and drops any leftover bytes from it.
Imports System.IO.Ports

Imports RenleTro.Communications
Imports RenleTro.Utility.ArrayEx

Namespace RFID.TriQuint
Public Class WJRProtocol

    ' Member Variables -----------------------------------------------------------------------------
    Private mRdrCom As ByteStreamIO

    ''' <summary>
    ''' Holds the bytes left over after the last parse, which are prefixed to the next received
    ''' chunk.
    ''' </summary>
    Private mRxDataHoldBuffer() As Byte = New Byte() {}
    Private mRxRspQueue As New Utility.BlockingQueue(Of WJRFrame)(5)

    Private mRxEvent As New RxPayloadEvent
    Public Class RxPayloadEvent
        Public Sub [Set](ByVal RxFrame As WJRFrame)
            Me.RxFrame = RxFrame
            [Event].Set()
        End Sub
        Public [Event] As New System.Threading.ManualResetEvent(False)
        Public RxFrame As WJRFrame = Nothing
    End Class


    ' Properties -----------------------------------------------------------------------------------
    Public ReadOnly Property IsConnected As Boolean
        Get
            If (mRdrCom Is Nothing) Then Return False
            Return mRdrCom.IsConnected
        End Get
    End Property


    ' Methods --------------------------------------------------------------------------------------
#Region "Connection Methods"
    Public Sub ConnectEthernet(IPAddress As String, Optional Port As Integer = 4000)
        Me.Disconnect()
        mRxDataHoldBuffer = New Byte() {}
        Dim EthCom = New EthernetConnection
        mRdrCom = EthCom
        ' The handler is attached before Connect so that data arriving as soon as the link opens
        ' reaches the parser.
        AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
        EthCom.Connect(IPAddress, Port)
    End Sub

    Public Sub ConnectSerial(ComPort As String, Optional BaudRate As Integer = 57600,
                             Optional Parity As Parity = Parity.None, Optional DataBits As Integer = 8,
                             Optional StopBits As StopBits = StopBits.One)

        Me.Disconnect()
        mRxDataHoldBuffer = New Byte() {}
        Dim SerCom As New SerialConnection
        mRdrCom = SerCom
        AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
        SerCom.Connect(ComPort, BaudRate, Parity, DataBits, StopBits)
    End Sub

    Public Sub Disconnect()
        If ((mRdrCom IsNot Nothing) AndAlso (mRdrCom.IsConnected)) Then
            RemoveHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx
            mRdrCom.Disconnect()
        End If
    End Sub
#End Region
#Region "Tx/Rx Methods"
    Public Function TxCommand(Frame As WJRFrame) As Boolean
        Try
            ' Any exception in this block, including the one from sending when no connection has
            ' been made, is swallowed and reported as a False return.
            mRxEvent.Event.Reset()
            Dim TxFrame As New WJRFrame(Frame)
            DebugPrintFrame("Tx", TxFrame)
            Dim FrameBytes() As Byte = TxFrame.GetFrameBytes

            Return mRdrCom.Send(FrameBytes, FrameBytes.Length)
        Catch Exc As Exception
        End Try
        Return False
    End Function

    Public Function RxResponse(Optional Timeout As Integer = -1) As WJRFrame
        Dim Rsp As WJRFrame = Nothing
        ' Waits up to Timeout milliseconds for a parsed frame, passing the default of -1 through
        ' unchanged; Nothing means no frame was dequeued.
        If mRxRspQueue.TryDequeue(Rsp, Timeout) Then
            Return Rsp
        End If

        Return Nothing
    End Function

#End Region


    ' Private Methods ------------------------------------------------------------------------------
    Private Sub mRdrCom_DataRx(RdrCom As ByteStreamIO, Data() As Byte, Count As Integer)

        ' Only the first Count bytes of Data are used, placed after the bytes left over from the
        ' previous call.
        Dim RxData() As Byte = Concat(mRxDataHoldBuffer, mRxDataHoldBuffer.Length, Data, Count)

        Do While (RxData.Length > 0)
            ' Try to parse the data into a frame
            Dim Frame As WJRFrame
            Frame = WJRFrame.TryParse(RxData)

            ' Parsing stops at the first point where TryParse yields no frame, and whatever RxData
            ' then holds is kept for the next call.
            If (Frame Is Nothing) Then
                Exit Do
            End If

            DebugPrintFrame("Rx", Frame)
            mRxRspQueue.Enqueue(Frame)
        Loop

        'save off the rest of the data for next time
        mRxDataHoldBuffer = RxData
    End Sub

    Private Shared Sub DebugPrintFrame(Label As String, Frame As WJRFrame)
    End Sub

End Class
End Namespace
