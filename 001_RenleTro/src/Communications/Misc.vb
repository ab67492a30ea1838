Option Strict On
Option Explicit On

Imports System.Net

Namespace Communications
<CLSCompliant(false)> _
Public Module Misc
  ''' <summary>
  ''' Make a socket connection with a specified timeout.
  ''' </summary>
  ''' <param name="NewSocket">Endpoint that represent the RemoteEP</param>
  ''' <param name="RemoteEP">RemoteEP that we want to connect</param>
  ''' <param name="Timeout_ms">Socket connection timeout in milliseconds</param>
  ''' <returns>False if its we could not establish the connection successful. Else true</returns>
  ''' <remarks>http://vb.net-informations.com/communications/vb-net-socket-connect.htm</remarks>
  Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal RemoteEP As Net.EndPoint, Optional ByVal Timeout_ms As Integer = 1000) As Boolean
    ' http://vb.net-informations.com/communications/vb-net-socket-connect.htm
    Dim Res As Boolean = False
    ' BeginConnect starts the attempt without blocking, so the wait below can apply Timeout_ms; no
    ' callback or state object is used.
    Dim ConnectRes As IAsyncResult = NewSocket.BeginConnect(RemoteEP, Nothing, Nothing)
    If ConnectRes IsNot Nothing Then
      ' WaitOne returns False if Timeout_ms passes first. Connected is checked as well because the
      ' handle is also signalled when the attempt fails.
      Dim Succes As Boolean = ConnectRes.AsyncWaitHandle.WaitOne(Timeout_ms, False)
      If Succes And NewSocket.Connected Then
        NewSocket.EndConnect(ConnectRes)
        Res = True
      Else
        ' On timeout or failure the caller's socket is closed, so another attempt needs a new
        ' socket.
        NewSocket.Close()
      End If
    Else
      NewSocket.Close()
    End If
    Return Res
  End Function ' SocketConnect()

  ''' <summary>
  ''' Make a socket connection with a specified timeout
  ''' </summary>
  ''' <param name="NewSocket">RemoteEP is a host name or IP address in dotted-quad notation</param>
  ''' <param name="Address">RemoteEP is a host name or IP address in dotted-quad notation</param>
  ''' <param name="Port">TCP/IP servers port that you want to connect to</param>
  ''' <param name="Timeout_ms">Socket connection timeout in milliseconds</param>
  ''' <remarks>http://vb.net-informations.com/communications/vb-net-socket-connect.htm</remarks>
  Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal Address As Net.IPAddress, ByVal Port As Integer, Optional ByVal Timeout_ms As Integer = 1000) As Boolean
    Dim RemoteEp As New IPEndPoint(address:=Address, port:=Port)
    Return SocketConnect(NewSocket, RemoteEp, Timeout_ms)
  End Function ' SocketConnect()

  ''' <summary>
  ''' Establishes a connection to a remote host.
  ''' </summary>
  ''' <param name="NewSocket">RemoteEP is a host name or IP address in dotted-quad notation</param>
  ''' <param name="Host">RemoteEP is a host name or IP address in dotted-quad notation</param>
  ''' <param name="Port">TCP/IP servers port that you want to connect to</param>
  ''' <param name="Timeout_ms">Connection timeout in milliseconds</param>
  ''' <returns>False if its we could not establish the connection successful. Else true</returns>
  Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal Host As String, ByVal Port As Integer, Optional ByVal Timeout_ms As Integer = 1000) As Boolean
    ' GetHostAddresses throws if the host cannot be resolved, and that exception reaches the
    ' caller. Only the first resolved address is tried.
    Dim AddrList As IPAddress() = System.Net.Dns.GetHostAddresses(Host)
    ' Any addresses in the list?
    If AddrList IsNot Nothing AndAlso AddrList.Length > 0 Then
      Return SocketConnect(NewSocket, AddrList(0), Port, Timeout_ms)
    End If
    Return False
  End Function ' SocketConnect()

  ''' <summary>
  ''' Set how often packets are send if connection is idle and Set Timeoutif connection are miss.
  ''' Setting all parameters to 0 disable KeepAlive.
  ''' </summary>
  ''' <param name="Sock"> Net.Sockets.Socket for instance from ITCPClientSocket.Socket</param>
  ''' <param name="Timeout_ms">Connection timeout in milliseconds</param>
  ''' <param name="Interval_ms">Time between checks in milliseconds</param>
  ''' <remarks>http://www.codeproject.com/Articles/6787/The-new-KeepAlive-Interface</remarks>
  Public Sub SetKeepAlive(ByVal Sock As Net.Sockets.Socket, ByVal Timeout_ms As UInteger, ByVal Interval_ms As UInteger)
    Dim IOCTL_SOCKET_INIT As Net.Sockets.IOControlCode
    Dim KeepAliveEnable As UInteger

    ' Twelve bytes hold three 32-bit unsigned values in the machine's byte order: the enable flag,
    ' the idle time before the first probe, and the interval between probes, both in milliseconds.
    Dim KeepAliveValues(11) As Byte
    ' Keep-alive is enabled only when both values are nonzero. A zero in either one disables it,
    ' whatever the other value is.
    If (Timeout_ms <> 0) And (Interval_ms <> 0) Then
      KeepAliveEnable = 1              ' Enable keep alive
    Else
      KeepAliveEnable = 0              ' Disable keep alive
    End If
    Array.Copy(BitConverter.GetBytes(KeepAliveEnable), 0, KeepAliveValues, 0, 4)
    Array.Copy(BitConverter.GetBytes(Timeout_ms), 0, KeepAliveValues, 4, 4)
    Array.Copy(BitConverter.GetBytes(Interval_ms), 0, KeepAliveValues, 8, 4)

    ' This is the output buffer required by IOControl; its contents are never read.
    Dim KeepAliveReturnedValues(3) As Byte
    IOCTL_SOCKET_INIT = Net.Sockets.IOControlCode.KeepAliveValues
    Sock.IOControl(IOCTL_SOCKET_INIT, KeepAliveValues, KeepAliveReturnedValues)
  End Sub ' SetKeepAlive()
End Module ' Misc

''' <summary>
''' Sorts strings by the integer after their first three characters, so "ABC3" sorts before "ABC10",
''' although plain string order puts "ABC10" first.
''' </summary>
Public Class PortSorter : Implements Collections.IComparer
  Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
    ' Throws if an item has fewer than three characters or if the remaining text is not a number.
    Dim IntX As Integer = CInt(CStr(x).Substring(3))
    Dim IntY As Integer = CInt(CStr(y).Substring(3))
    Return IntX.CompareTo(IntY)
  End Function
End Class

End Namespace ' Communications
