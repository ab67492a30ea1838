' Builds an outgoing L400 command on top of StxNGPayload: the payload id holds the command id and
' the data bytes hold its arguments. Each constructor sets CmdId first, so an id above 7FFFh is
' rejected before any data is added. The byte-array overload goes through SetData, while the
' scalar overloads add one value with AppendData.
Imports RenleTro.Utility

Namespace RFID.TagSys.L400

    Friend Class L400Command
        Inherits StxNGPayload

        Public Sub New(ByVal Payload As StxNGPayload)
            MyBase.New(Payload)
        End Sub

        Public Sub New(ByVal CmdId As CommandId)
            Me.CmdId = CmdId
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As Byte())
            Me.CmdId = CmdId
            SetData(Data)
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As Boolean)
            Me.CmdId = CmdId
            AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As Byte)
            Me.CmdId = CmdId
            AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As UInt16)
            Me.CmdId = CmdId
            AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As UInt32)
            Me.CmdId = CmdId
            AppendData(Data)
        End Sub

        Public Property CmdId() As CommandId
            Get
                Return CType(mPayloadId, CommandId)
            End Get
            Set(ByVal Value As CommandId)
                ' Ids of 8000h and above are refused because L400Response treats any payload id
                ' above 7FFFh as an error code.
                If CUShort(Value) > 32767 Then Throw New ArgumentOutOfRangeException("CmdId", Value, "CmdId must be between 0000h and 7FFFh")
                mPayloadId = CUShort(Value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Produces the name from CommandIdToString, a colon, then the data bytes as two-digit
            ' hex separated by spaces, such as "name: 01 A0".
            Return String.Format("{0}: {1}", Misc.CommandIdToString(CmdId), mData.AsString("X2", " "))
        End Function


    End Class

End Namespace
