' Represents one protocol message on a Channel, holding its type, message number and text payload.
' A Nothing payload is always stored as an empty string. SendRPY, SendANS, SendNUL and SendERR
' each build a response of their type that reuses this message's channel and number, then pass it
' to Channel.SendMessage.
Namespace RENTAVIK
    <CLSCompliant(True)> _
    Public Class Message
        Private mChannel As Channel
        Private mType As MessageType
        Private mMsgNum As Byte
        Private mPayload As String

        Public ReadOnly Property Type() As MessageType
            Get
                Return mType
            End Get
        End Property
        Public ReadOnly Property Channel() As Channel
            Get
                Return mChannel
            End Get
        End Property
        Public ReadOnly Property ChanNum() As Byte
            Get
                ' Read through the channel, so this fails with a null reference if the message was
                ' built with no channel.
                Return mChannel.Number
            End Get
        End Property
        Public ReadOnly Property MsgNum() As Byte
            Get
                Return mMsgNum
            End Get
        End Property
        Public ReadOnly Property Size() As Integer
            Get
                If (Me.mPayload Is Nothing) Then Return 0
                Return mPayload.Length
            End Get
        End Property
        ''' <summary>
        ''' Never returns Nothing, and Size reports 0 for an empty payload.
        ''' </summary>
        Public Property Payload() As String
            Get
                If mPayload Is Nothing Then Return ""
                Return mPayload
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mPayload = Value
            End Set
        End Property
        ''' <summary>
        ''' Responses keep the received message number. The receiving channel compares it with the
        ''' number of its last sent MSG before accepting the reply.
        ''' </summary>
        Public Sub SendRPY(ByVal SendPayload As String)
            Me.Channel.SendMessage(New Message(mChannel, MessageType.RPY, mMsgNum, SendPayload))
        End Sub
        Public Sub SendANS(ByVal SendPayload As String)
            Me.Channel.SendMessage(New Message(mChannel, MessageType.ANS, mMsgNum, SendPayload))
        End Sub
        Public Sub SendNUL()
            Me.Channel.SendMessage(New Message(mChannel, MessageType.NUL, mMsgNum))
        End Sub
        Public Sub SendERR(ByVal ErrCode As Integer, Optional ByVal Message As String = Nothing)
            ' With no text, for example SendERR(550), the payload is "<error code='550'></error>".
            Dim s As String = String.Format("<error code='{0}'>{1}</error>", ErrCode, Message)
            Me.Channel.SendMessage(New Message(mChannel, MessageType.ERR, mMsgNum, s))
        End Sub

        Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, ByVal MsgNum As Byte)
            mChannel = Channel
            mType = Type
            mMsgNum = MsgNum
            mPayload = ""
        End Sub
        Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, ByVal MsgNum As Byte, ByVal Payload As String)
            mChannel = Channel
            mType = Type
            mMsgNum = MsgNum
            If Payload Is Nothing Then Payload = ""
            mPayload = Payload
        End Sub

    End Class
End Namespace
