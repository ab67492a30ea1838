' Wraps a received StxNG payload as an L400 reply whose payload id is either the echoed command id
' or, when above 7FFFh, an error id. IsError draws that line. ToString uses it to choose between a
' command-name-plus-hex view and an error-code-plus-message view built from Misc.
Imports RenleTro.Utility

Namespace RFID.TagSys.L400

    Friend Class L400Response
        Inherits StxNGPayload


        ''' <summary>
        ''' Constructor for received Stx Payloads
        ''' </summary>
        ''' <param name="Payload"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Payload As StxNGPayload)
            MyBase.New(Payload)
        End Sub

        ''' <summary>
        ''' Stores ErrId directly with no range check, so any value from 0 to FFFFh is accepted.
        ''' </summary>
        Public Sub New(ByVal ErrId As UInt16, ByVal Data As Byte())
            mPayloadId = ErrId
            SetData(Data)
        End Sub

        Public Property CmdId() As CommandId
            Get
                Return CType(mPayloadId, CommandId)
            End Get
            Set(ByVal Value As CommandId)
            End Set
        End Property

        Public Property ErrId() As ErrorId
            Get
                Return CType(mPayloadId, ErrorId)
            End Get
            Set(ByVal Value As ErrorId)
                mPayloadId = CUShort(Value)
            End Set
        End Property

        Public ReadOnly Property IsError() As Boolean
            Get
                ' Payload id 32768 (8000h) counts as an error; 32767 (7FFFh) does not.
                Return mPayloadId > 32767
            End Get
        End Property

        Public Overrides Function ToString() As String
            If IsError = False Then
                Return String.Format("{0}: {1}", Misc.CommandIdToString(CmdId), mData.AsString("X2", " "))
            End If
            ' Error ids are shown as four hex digits, so 32768 prints as "8000h: " followed by the
            ' message from ErrorIdToString.
            Return String.Format("{0:X4}h: {1}", PayloadId, Misc.ErrorIdToString(ErrId))
        End Function

        ''' <summary>
        ''' -If the associated StxNG Payload is Nothing, will return Nothing.
        ''' </summary>
        ''' <param name="Payload">L400Response</param>
        ''' <returns></returns>
        Public Shared Function TryCreate(ByVal Payload As StxNGPayload) As L400Response
            ' Passes a missing payload through as Nothing instead of building a response around
            ' it.
            If Payload Is Nothing Then Return Nothing
            Return New L400Response(Payload)
        End Function


    End Class

End Namespace
