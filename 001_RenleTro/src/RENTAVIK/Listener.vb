' Accepts incoming TCP connections asynchronously and turns each connected socket into a Session.
' BeginAcceptSession stores the caller's callback and starts an accept on the wrapped TcpListener.
' When the accept completes, the internal handler wraps the result in an AcceptAsyncResult and
' passes it to that callback. The callback then calls EndAcceptSession to get the Session. Only
' one callback is held at a time, so each BeginAcceptSession call replaces the one stored before.
Namespace RENTAVIK
    <CLSCompliant(True)> _
    Public Class Listener
        Private mTcpListener As System.Net.Sockets.TcpListener
        Private mSessionCallback As AsyncCallback
        Private mSessionState As Object

        Public ReadOnly Property Server() As Net.Sockets.Socket
            Get
                If mTcpListener Is Nothing Then Return Nothing
                Return mTcpListener.Server
            End Get
        End Property

        Public Sub New(ByVal IPAdrs As System.Net.IPAddress, ByVal Port As Integer)
            mTcpListener = New Net.Sockets.TcpListener(IPAdrs, Port)
        End Sub

        Public Sub Start()
            If mTcpListener Is Nothing Then Exit Sub
            mTcpListener.Start()
        End Sub

        Public Sub [Stop]()
            If mTcpListener Is Nothing Then Exit Sub
            mTcpListener.Stop()
        End Sub

        Public Function BeginAcceptSession(ByVal Callback As AsyncCallback, ByVal State As Object) As IAsyncResult
            If mTcpListener Is Nothing Then Return Nothing
            mSessionCallback = Callback
            mSessionState = State
            ' The TcpListener itself is passed as the async state, so the completion handler can
            ' check that it is still bound before calling back.
            Return mTcpListener.BeginAcceptSocket(AddressOf TcpListener_AsyncCallback, mTcpListener)   ' Issue an AsyncAccept()
        End Function

        Public Function EndAcceptSession(ByVal ar As IAsyncResult) As Session
            ' Accepts either the wrapper given to the callback or the raw result returned by
            ' BeginAcceptSession. EndAcceptSocket needs the underlying result, so the wrapper is
            ' unwrapped first.
            If TypeOf (ar) Is AcceptAsyncResult Then ar = DirectCast(ar, AcceptAsyncResult).InnerAsyncResult
            If mTcpListener Is Nothing Then Return Nothing
            Dim SessSocket As Net.Sockets.Socket = mTcpListener.EndAcceptSocket(ar)
            ' Only a connected socket becomes a Session, and keep-alive is set on it first;
            ' otherwise Nothing is returned.
            If SessSocket IsNot Nothing AndAlso SessSocket.Connected Then
                Communications.Misc.SetKeepAlive(SessSocket, 30000UI, 5000UI)
                Return New Session(SessSocket, False)
            End If
            Return Nothing
        End Function

        Private Sub TcpListener_AsyncCallback(ar As IAsyncResult)
            Dim TcpListener As Net.Sockets.TcpListener = TryCast(ar.AsyncState, Net.Sockets.TcpListener)
            If TcpListener Is Nothing Then Exit Sub
            ' A stopped listener no longer has a bound socket, so the completion is dropped and
            ' the caller's callback is not invoked.
            If TcpListener.Server Is Nothing OrElse (Not (TcpListener.Server.IsBound)) Then Exit Sub
            Try
                If (mSessionCallback IsNot Nothing) Then
                    mSessionCallback(New AcceptAsyncResult(ar, Me))
                End If
            Catch ex As Exception
                ' Exceptions from the caller's callback are logged, not rethrown. With no session
                ' or channel given, the logged text carries only the "RENTAVIK: " prefix.
                LogMsg(Nothing, Nothing, Logger.LogLevel.Error, "Exception in Listener.TcpListener_AsyncCallback: {0}", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps the socket-accept result so it can be handed to the caller's callback. Completion
        ''' state and the wait handle come from the inner result, while AsyncState returns the
        ''' owning Listener.
        ''' </summary>
        Public Class AcceptAsyncResult
            Implements IAsyncResult
            Private mAsyncResult As IAsyncResult
            Private mListener As Listener
            Public Sub New(ByVal AsyncResult As IAsyncResult, ByVal Listener As Listener)
                mAsyncResult = AsyncResult
                mListener = Listener
            End Sub
            Public ReadOnly Property InnerAsyncResult() As IAsyncResult
                Get
                    Return Me.mAsyncResult
                End Get
            End Property
            Public ReadOnly Property Listener() As Listener
                Get
                    Return Me.mListener
                End Get
            End Property

            Public ReadOnly Property AsyncState() As Object Implements System.IAsyncResult.AsyncState
                Get
                    Return Me.mListener
                End Get
            End Property

            Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
                Get
                    Return mAsyncResult.AsyncWaitHandle
                End Get
            End Property

            Public ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
                Get
                    Return mAsyncResult.CompletedSynchronously
                End Get
            End Property

            Public ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
                Get
                    Return mAsyncResult.IsCompleted
                End Get
            End Property
        End Class

    End Class
End Namespace
