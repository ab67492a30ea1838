Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.TagSys.Px
''' <summary>
''' A command frame. CmdId is stored in the frame id byte of StxE2Frame.
''' </summary>
Friend Class PxCommand
    Inherits StxE2Frame
    Private Const COMMAND_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.NOTADDRESSED

    Public Sub New(ByVal Frame As StxE2Frame)
        MyBase.New(Frame)
    End Sub


    ''' <summary>
    ''' Create a new PxCommand command of type CmdId
    ''' </summary>
    ''' <param name="CmdId">CmdId to be sent</param>
    Public Sub New(ByVal CmdId As CommandId)
        MyBase.New(CByte(14))
        Me.CmdId = CmdId
    End Sub

    ''' <summary>
    ''' Create a new PxCommand command of type CmdId with the specified data
    ''' </summary>
    Public Sub New(ByVal CmdId As CommandId, ByVal Data() As Byte)
        MyBase.New(CByte(14))
        Me.CmdId = CmdId
        Me.SetData(Data)
    End Sub

    ''' <summary>
    ''' Gets or Sets the CmdId to be sent
    ''' </summary>
    Public Property CmdId() As CommandId
        Get
            Return CType(mFrameId, CommandId)
        End Get
        Set(ByVal Value As CommandId)
            ' Command ids stop at 7Fh because response frame ids above 7Fh mean errors (see
            ' PxResponse.IsError).
            If Value > &H7FS Then
                Throw New ArgumentOutOfRangeException("CmdId", Value, "CmdId must be between 00h and 7Fh")
            End If
            mFrameId = CByte(Value)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim tmpStr As String = PxSupport.CommandIdToString(CmdId) & ": "
        If mData IsNot Nothing Then
            ' Each byte array becomes hex with spaces; for example, {&H01, &HA2} gives "01 A2".
            ' The arrays are joined with no separator between them.
            For Each bytes As Byte() In mData
                tmpStr &= ArrayEx.AsString(bytes, "X2", " ")
            Next
        End If
        Return tmpStr
    End Function

End Class
End Namespace
