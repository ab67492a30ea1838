Namespace RENTAVIK

    ''' <summary>
    ''' A numbered channel within a session. Only the most recent outgoing MSG and its Reply are
    ''' tracked.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class Channel
        ' Events
        Public Delegate Sub MSGReceivedDelegate(ByVal Channel As Channel, ByVal msg As Message)
        Public Event MSGReceived As MSGReceivedDelegate

        ' Private Data
        Private mSession As Session
        Private mIsClosed As Boolean
        Private mChanNum As Byte
        Private mNextMsgNum As Byte
        Private mLastMSGSent As Message
        Private mLastMSGReply As Reply

        ''' <summary>
        ''' The Session object of this Channel.
        ''' </summary>
        Public ReadOnly Property Session() As Session
            Get
                Return mSession
            End Get
        End Property

        ''' <summary>
        ''' Return true if the channel is closed, otherwise returns false.
        ''' </summary>
        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return mIsClosed
            End Get
        End Property

        ''' <summary>
        ''' The channel number.
        ''' </summary>
        Public ReadOnly Property Number() As Byte
            Get
                Return mChanNum
            End Get
        End Property

        ''' <summary>
        ''' Send a MSG message and optionally wait for a reply.
        ''' </summary>
        ''' <param name="Payload">The message payload.</param>
        ''' <param name="Reply">The Reply object in which to receive a response.</param>
        ''' <returns>Returns true if successful, false if there was a connection error.</returns>
        Public Function SendMSG(ByVal Payload As String, ByVal Reply As Reply) As Boolean
            ' The current number is used first and then advanced, wrapping from 255 to 0.
            Dim Msg As New Message(Me, MessageType.MSG, mNextMsgNum, Payload)
            Me.IncNextMsgNum()
            Me.mLastMSGSent = Msg
            ' Sending again replaces the pending Reply; an earlier Reply is then never completed
            ' by this channel and waits out its timeout.
            Me.mLastMSGReply = Reply
            Return SendFrame(Msg)
        End Function

        ''' <summary>
        ''' Create ChannelZero.
        ''' </summary>
        ''' <param name="Session">Session object.</param>
        ''' <param name="Reply">Reply object for the client 'Greeting' message.</param>
        ''' <returns>Returns the new Channel Zero object.</returns>
        ''' <remarks>As soon as the connection is established, each peer sends a "MSG[0:0:0:0]" message on channel zero.</remarks>
        Public Shared Function CreateChannelZero(ByVal Session As Session, ByVal Reply As Reply) As Channel
            ' The greeting MSG number 0 is recorded as sent without being transmitted here, so the
            ' peer's reply numbered 0 passes validation. Numbering continues at 1.
            Dim ch As New Channel(Session, 0)
            ch.mLastMSGSent = New Message(ch, MessageType.MSG, 0, Nothing)
            ch.IncNextMsgNum()
            ch.mLastMSGReply = Reply
            Return ch
        End Function

        ''' <summary>
        ''' Constuctor.
        ''' </summary>
        ''' <param name="Session">Session object.</param>
        ''' <param name="ChanNum">Channel number (0-255).</param>
        Protected Friend Sub New(ByVal Session As Session, ByVal ChanNum As Byte)
            mSession = Session
            mIsClosed = False
            mChanNum = ChanNum
            mNextMsgNum = 0
        End Sub

        ''' <summary>
        ''' Close the channel.
        ''' </summary>
        Public Sub Close()
            Me.Session.CloseChannel(Me, 200)
            mIsClosed = True
        End Sub

        ' Note: Internal Use Only
        Protected Friend Sub SendMessage(ByVal Msg As Message)
            SendFrame(Msg)
        End Sub

        '   Note: Internal Use Only
        Protected Friend Function PostFrame(f As Frame) As Boolean
            ' A frame that fails validation is dropped and False is returned.
            If Not (ValidateFrame(f)) Then Return False
            Return ReceiveFrame(f)
        End Function

        '   Note: Internal Use Only
        Protected Friend Sub AbortPendingReply()
            If mLastMSGReply IsNot Nothing Then mLastMSGReply.Abort()
        End Sub

        Private Function SendFrame(ByVal Msg As Message) As Boolean
            Dim Frame As New Frame(Me, Msg.Type, Msg.MsgNum, Msg.Payload)
            Return Me.mSession.SendFrame(Frame)
        End Function

        Private Function ReceiveFrame(f As Frame) As Boolean
            Dim Msg As New Message(f.Channel, f.Type, f.MsgNum, f.Payload)
            Dim Reply As Reply
            Select Case Msg.Type
                Case MessageType.MSG
                    RaiseEvent MSGReceived(Me, Msg)
                Case Else
                    ' Any non-MSG frame (RPY, ANS, NUL or ERR) completes the pending Reply and
                    ' clears it, so a later frame with the same number fails validation.
                    Reply = mLastMSGReply
                    mLastMSGSent = Nothing
                    mLastMSGReply = Nothing
                    If Reply IsNot Nothing Then Reply.SetMessage(Msg)
            End Select
            Return True
        End Function

        Private Function ValidateFrame(ByVal f As Frame) As Boolean
            ' Incoming MSG frames always pass; other types must carry the number of the last MSG
            ' sent.
            If f.Type <> MessageType.MSG Then
                If Me.mLastMSGSent Is Nothing Then
                    Misc.LogMsg(Me.mSession, Me, Logger.LogLevel.Warning, "Channel {0}: Received Reply for Unknown Message!", Me.Number)
                    Return False
                Else
                    If f.MsgNum <> mLastMSGSent.MsgNum Then
                        Misc.LogMsg(Me.mSession, Me, Logger.LogLevel.Warning, "Channel {0}: Received Reply for Unexpected Message Number!", Me.Number)
                        Return False
                    End If
                End If
            End If
            Return True
        End Function

        Private Sub IncNextMsgNum()
            ' Byte arithmetic past 255 raises OverflowException in VB, so the wrap is explicit.
            If mNextMsgNum < 255 Then
                mNextMsgNum += CByte(1)
            Else
                mNextMsgNum = 0
            End If
        End Sub

    End Class   ' End of Channel class

End Namespace
