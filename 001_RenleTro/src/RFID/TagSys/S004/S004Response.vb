' Wraps a frame received from the reader and reads its frame-id byte as a command id, or, above
' 7Fh, as an error id. TryCreate passes a Nothing frame straight through, which is what
' StxE2.RxResponse returns after a timeout. ToString picks its format from IsError.
Imports RenleTro.Utility

Namespace RFID.TagSys.S004

Friend Class S004Response

    Inherits StxE2Frame

    Public Sub New(ByVal Frame As StxE2Frame)

        MyBase.New(Frame)

    End Sub

    Public Sub New(ByVal ErrId As Byte, ByVal Data() As Byte)

        mFrameId = ErrId
        Me.SetData(Data)

    End Sub

    Public Property CmdId() As CommandId
        Get
            Return CType(mFrameId, CommandId)
        End Get
        Set(ByVal Value As CommandId)
            mFrameId = Value
        End Set
    End Property

    Public Property ErrId() As ErrorId
        Get
            Return CType(mFrameId, ErrorId)
        End Get
        Set(ByVal Value As ErrorId)
            mFrameId = Value
        End Set
    End Property

    Public ReadOnly Property IsError() As Boolean
        Get
            ' For example, an id of 81h gives True, and ToString then prints "81h: " followed by
            ' the ErrorIdToString text.
            Return (mFrameId > &H7F)
        End Get
    End Property

    Public Overrides Function ToString() As String

        Dim RespStr As String = Nothing

        If IsError = False Then

            RespStr = String.Format("{0}: ", CommandIdToString(CmdId))

            If mData IsNot Nothing Then

                Dim DataBytes() As Byte

                For Each DataBytes In mData

                    RespStr &= DataBytes.AsString("X2", " ") & "; "

                Next

                ' Each part is followed by "; ". Trimming only the spaces leaves the final
                ' semicolon in place.
                RespStr = RespStr.TrimEnd(" "c)

            End If

        Else

            RespStr = String.Format("{0:X2}h: {1}", Me.FrameId, ErrorIdToString(ErrId))

        End If

        Return RespStr

    End Function

    Public Shared Function TryCreate(ByVal Frame As StxE2Frame) As S004Response

        If Frame IsNot Nothing Then Return New S004Response(Frame)
        Return Nothing

    End Function

End Class

End Namespace
