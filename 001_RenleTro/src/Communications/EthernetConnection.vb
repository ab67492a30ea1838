' TCP client for ByteStreamIO. Connect opens an IPv4 socket through Misc.SocketConnect with a
' 1000-millisecond bound, then starts an asynchronous receive loop. Each callback passes the bytes
' to OnDataRx and starts the next read with the same StateObject. The loop stops when the peer
' closes, a receive error occurs, or the socket no longer reports connected; only the first two
' raise ConnectionStatusChanged(False). DataRx and LineRx therefore run on the socket's callback
' thread, not on the thread that called Connect.
Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.Logger

Namespace Communications

Public Class EthernetConnection
    Inherits ByteStreamIO

    Private Class StateObject
        ''' <summary>
        ''' Each read takes at most 8192 bytes, so a larger message arrives over several DataRx
        ''' calls.
        ''' </summary>
        Public Const BUFFER_SIZE As Integer = 8192
        Public Buffer(BUFFER_SIZE - 1) As Byte
        Public WorkSocket As Socket = Nothing
    End Class

    ''' <summary>
    ''' Milliseconds. The receive timeout applies only to synchronous Receive calls, so it never
    ''' ends the asynchronous read loop.
    ''' </summary>
    Private Const SOCKET_CONNECT_TIMEOUT As Integer = 1000

    Private mSocket As Socket

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            If mSocket Is Nothing Then Return False
            Return mSocket.Connected
        End Get
    End Property

    Public Overloads Function Connect(ByVal IPAddress As String,
                                      ByVal Port As Integer) As Boolean
        Try
            mSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            mSocket.ReceiveTimeout = SOCKET_CONNECT_TIMEOUT
            mSocket.SendTimeout = SOCKET_CONNECT_TIMEOUT
            mSocket.NoDelay = True

            ' When the helper reports failure, Connect returns False and no read is started.
            If Misc.SocketConnect(mSocket, IPAddress, Port, SOCKET_CONNECT_TIMEOUT) Then
                Dim so As New StateObject
                ' Only the first read is started here; every later read is started from the
                ' callback.
                mSocket.BeginReceive(so.Buffer,
                                     0,
                                     StateObject.BUFFER_SIZE,
                                     SocketFlags.None,
                                     AddressOf mSocket_ReceiveAsyncCallback,
                                     so)
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException
            AppLogger.LogMsg(LogLevel.Error, "Exception in EthernetConnection.ConnectEthernet: {0}", ex.Message)
            Return False

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in EthernetConnection.ConnectEthernet: {0}", ex.Message)
            mSocket.Close()
            Return False
        End Try
    End Function

    Public Overrides Sub Disconnect()
        Try
            ' Shutdown throws on a socket that never connected; the exception is logged and Close
            ' is then skipped.
            mSocket.Shutdown(SocketShutdown.Both)
            mSocket.Close()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in EthernetConnection.Disconnect: {0}", ex.Message)
        End Try
    End Sub

    Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
        Try
            Dim Transferred As Integer = 0
            Dim Success As Boolean = False
            ' Success requires the first Size bytes to be accepted in one call. A partial send
            ' returns False without retrying.
            Transferred = mSocket.Send(Buffer, Size, SocketFlags.None)
            If Transferred = Size Then
                Success = True
            Else
                Success = False
            End If

            Return Success
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in EthernetConnection.Send: {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub mSocket_ReceiveAsyncCallback(ByVal ar As IAsyncResult)
        Try
            ' After Disconnect the socket reports not connected, so the pending callback ends
            ' without raising a status change. EndReceive on a closed socket throws, and that
            ' exception is logged below.
            If mSocket.Connected Then
                Dim SO As StateObject = TryCast(ar.AsyncState, StateObject)
                If SO IsNot Nothing Then
                    Dim Count As Integer
                    Dim SocketError As SocketError
                    Count = mSocket.EndReceive(ar, SocketError)
                    ' A zero count means the peer closed the connection. In that case, or on an
                    ' error, no further read is started: the socket is closed and the loss raised.
                    If Count > 0 And SocketError = System.Net.Sockets.SocketError.Success Then
                        OnDataRx(SO.Buffer, Count)
                        ' A fresh buffer is allocated after the handlers have run, so a handler
                        ' that keeps the old array still sees its data unchanged.
                        SO.Buffer = New Byte(StateObject.BUFFER_SIZE) {}
                        mSocket.BeginReceive(SO.Buffer, 0, StateObject.BUFFER_SIZE, SocketFlags.None, AddressOf mSocket_ReceiveAsyncCallback, SO)
                    Else
                        mSocket.Close()
                        OnConnectionStatusChanged(False)
                    End If
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in EthernetConnection.mSocket_ReceiveAsyncCallback: {0}", ex.Message)
        End Try
    End Sub
End Class


End Namespace
