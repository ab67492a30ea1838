Namespace RENTAVIK
    ''' <summary>
    ''' Serialised as a header "[TYPE:channel:msgnum:size]" plus CRLF, followed by the payload and
    ''' then the trailer.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class Frame
        Private Const FrameTrailer As String = ""
        Private mChannel As Channel
        Private mType As MessageType
        ''' <summary>
        ''' Only values 0 to 255 fit, and BuildHeader writes the number as decimal text.
        ''' </summary>
        Private mMsgNum As Byte
        Private mPayload As String ' Payload

        Public ReadOnly Property Type() As MessageType
            Get
                Return mType
            End Get
        End Property
        Public ReadOnly Property TypeAsString() As String
            Get
                Return GetMessageTypeString(mType)
            End Get
        End Property
        Public ReadOnly Property Channel() As Channel
            Get
                Return mChannel
            End Get
        End Property
        Public ReadOnly Property MsgNum() As Byte
            Get
                Return mMsgNum
            End Get
        End Property
        ''' <summary>
        ''' Counts the payload's UTF-8 bytes, as they go on the wire. A Nothing payload throws here;
        ''' Channel builds frames from Message.Payload, which is never Nothing.
        ''' </summary>
        Public ReadOnly Property Size() As Integer
            Get
                ' The count is of bytes, not characters: a payload of "héllo" has five characters
                ' but gives 6, because the accented letter takes two bytes.
                Return Text.Encoding.UTF8.GetByteCount(Me.mPayload)
            End Get
        End Property
        Public Property Payload() As String
            Get
                Return mPayload
            End Get
            Set(ByVal Value As String)
                ' The header is rebuilt from the current payload on every call, so changing the
                ' payload after construction keeps the size field consistent with it.
                mPayload = Value
            End Set
        End Property

        Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, ByVal MsgNum As Byte)
            mChannel = Channel
            mType = Type
            mMsgNum = MsgNum
            ' With this empty payload, Size is 0 and the header ends in ":0]".
            mPayload = ""
        End Sub

        Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, ByVal MsgNum As Byte, ByVal Payload As String)
            mChannel = Channel
            mType = Type
            mMsgNum = MsgNum
            ' Payload is stored without any check.
            mPayload = Payload
        End Sub

        ''' <summary>
        ''' Example: RPY on channel 3, message 7, payload "hello" gives "[RPY:3:7:5]" followed by
        ''' CRLF.
        ''' </summary>
        Public Function BuildHeader() As String
            ' The & operator turns the channel number, message number and size into decimal text.
            ' A message number of 255 appears as "255".
            Return "[" & _
                    GetMessageTypeString(Me.mType) & ":" & _
                    Me.mChannel.Number & ":" & _
                    Me.mMsgNum & ":" & _
                    Me.Size & "]" & vbCrLf
        End Function

        Public Overrides Function ToString() As String
            Dim s As String = ""
            ' The order of header, payload and trailer must hold. The header's size field is taken
            ' from the payload alone, so the trailer's bytes are not counted in it.
            s &= Me.BuildHeader()
            s &= Me.mPayload
            s &= FrameTrailer
            Return s
        End Function

        Public Function GetBytes() As Byte()
            ' This uses the same UTF-8 encoding that Size counts with. The payload bytes sent
            ' therefore match the size written in the header.
            Return Text.Encoding.UTF8.GetBytes(Me.ToString())
        End Function

        ''' <summary>
        ''' Any unrecognised type string maps to UNK rather than throwing.
        ''' </summary>
        Public Shared Function GetMessageType(ByVal TypeStr As String) As MessageType
            ' A Nothing TypeStr matches none of the listed codes, so it also reaches Case Else.
            Select Case TypeStr
                Case "UNK" : Return MessageType.UNK
                Case "MSG" : Return MessageType.MSG
                Case "ANS" : Return MessageType.ANS
                Case "RPY" : Return MessageType.RPY
                Case "NUL" : Return MessageType.NUL
                Case "ERR" : Return MessageType.ERR
                Case Else : Return MessageType.UNK
            End Select
        End Function
        ''' <summary>
        ''' This is the reverse of GetMessageType, and the six listed values round-trip. Any other
        ''' enum value is written as "UNK", so a header only ever carries one of the six codes.
        ''' </summary>
        Public Shared Function GetMessageTypeString(ByVal Type As MessageType) As String
            Select Case Type
                Case MessageType.UNK : Return "UNK"
                Case MessageType.MSG : Return "MSG"
                Case MessageType.ANS : Return "ANS"
                Case MessageType.RPY : Return "RPY"
                Case MessageType.NUL : Return "NUL"
                Case MessageType.ERR : Return "ERR"
                Case Else : Return "UNK"
            End Select
        End Function

    End Class
End Namespace
