Imports System.IO.Ports
Imports RenleTro.Logger

Namespace Communications

''' <summary>
''' Serial link. DataRx and LineRx run on the connection's reader thread, so Windows Forms handlers of
''' DataRx or LineRx must marshal to the UI thread before touching controls.
''' </summary>
Public Class SerialConnection
    Inherits ByteStreamIO

    Private Const COM_WRITE_TIMEOUT As Integer = 1000   'milliseconds
    Private Const COM_READ_TIMEOUT As Integer = 1500    'milliseconds

    ''' <summary>
    ''' The reader thread hands received bytes on once at least this many wait.
    ''' </summary>
    Private mReceiveBytesThreshold As Integer = 1

    Private mSerialPort As SerialPort

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property ReceiveBytesThreshold() As Integer
        Get
            Return mReceiveBytesThreshold
        End Get
        Set(ByVal value As Integer)
            mReceiveBytesThreshold = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            If mSerialPort Is Nothing Then Return False
            Return mSerialPort.IsOpen
        End Get
    End Property

    Public Overloads Function Connect(ByVal ComPort As String,
                                      ByVal BaudRate As Integer,
                                      ByVal Parity As Parity,
                                      ByVal DataBits As Integer,
                                      ByVal StopBits As StopBits) As Boolean
        Return Connect(ComPort, BaudRate, Parity, DataBits, StopBits, Handshake.None)
    End Function

    ''' <summary>
    ''' Each call creates a new SerialPort. The reader thread starts only after Open succeeds, so a
    ''' failed Open logs, returns False and leaves no thread.
    ''' </summary>
    Public Overloads Function Connect(ByVal ComPort As String,
                                      ByVal BaudRate As Integer,
                                      ByVal Parity As Parity,
                                      ByVal DataBits As Integer,
                                      ByVal StopBits As StopBits,
                                      ByVal HandShaking As Handshake) As Boolean
        Try
            mSerialPort = New SerialPort(ComPort, BaudRate, Parity, DataBits, StopBits)
            mSerialPort.Handshake = HandShaking

            mSerialPort.ReadTimeout = COM_READ_TIMEOUT
            mSerialPort.WriteTimeout = COM_WRITE_TIMEOUT
            mSerialPort.Open()

            ' SerialPort.DataReceived and ReceivedBytesThreshold are not served everywhere (Mono),
            ' so a reader thread waits for ReceiveBytesThreshold bytes and hands them on itself.
            Dim Reader As New System.Threading.Thread(AddressOf ReadPort)
            Reader.IsBackground = True
            Reader.Start(mSerialPort)

            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SerialConnection.ConnectSerial: {0}", ex.Message)
            Return False
        End Try
    End Function

    Public Overrides Sub Disconnect()
        Try
            ' Errors, including calling this with no port ever created, are logged rather than
            ' thrown.
            mSerialPort.Close()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SerialConnection.Disconnect: {0}", ex.Message)
        End Try
    End Sub

    Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
        Try
            ' Unread received bytes and unsent output are dropped before each write, so any reply
            ' from an earlier send that has not yet been read is lost.
            mSerialPort.DiscardOutBuffer()
            mSerialPort.DiscardInBuffer()
            mSerialPort.Write(Buffer, 0, Size)
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SerialConnection.Send: {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub ReadPort(ByVal Port As Object)
        Dim SerialPort As SerialPort = CType(Port, SerialPort)
        Try
            Do While SerialPort Is mSerialPort AndAlso SerialPort.IsOpen
                If SerialPort.BytesToRead >= mReceiveBytesThreshold Then
                    mSerialPort_DataReceived(SerialPort, Nothing)
                Else
                    System.Threading.Thread.Sleep(10)
                End If
            Loop
        Catch ex As Exception
            ' The port was closed under the thread.
        End Try
    End Sub

    Private Sub mSerialPort_DataReceived(ByVal sender As Object,
                                         ByVal e As SerialDataReceivedEventArgs)
        Try
            ' Only the bytes available right now are read. The rest arrive in later events, so one
            ' message may reach OnDataRx in several pieces.
            Dim Length As Integer = mSerialPort.BytesToRead
            If Length > 0 Then
                Dim Buffer(Length - 1) As Byte
                mSerialPort.Read(Buffer, 0, Length)
                MyBase.OnDataRx(Buffer, Length)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in ReaderCommunication.mSerialPort_DataReceived: {0}", ex.Message)
        End Try
    End Sub

End Class


End Namespace
