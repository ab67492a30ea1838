Imports RenleTro.Utility

Namespace RFID.TagSys.Px
''' <summary>
''' The frame id either echoes a command id or, above 7Fh, carries an error id. The same byte backs
''' both CmdId and ErrId.
''' </summary>
Friend Class PxResponse
    Inherits StxE2Frame

    Public Sub New(ByVal Frame As StxE2Frame)
        MyBase.New(Frame)
    End Sub

    ''' <summary>
    ''' Create a new StxE2 Response
    ''' </summary>
    ''' <param name="ErrId">ErrId</param>
    ''' <param name="Data">Data bytes to be sent with the command</param>
    Public Sub New(ByVal ErrId As Byte, ByVal Data() As Byte)
        mFrameId = ErrId
        SetData(Data)
    End Sub

    ''' <summary>
    ''' Gets or Sets the CmdId to be sent
    ''' </summary>
    Public Property CmdId() As CommandId
        Get
            Return CType(mFrameId, CommandId)
        End Get
        Set(ByVal Value As CommandId)
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the ErrId
    ''' </summary>
    Public Property ErrId() As ErrorId
        Get
            Return CType(mFrameId, ErrorId)
        End Get
        Set(ByVal Value As ErrorId)
            mFrameId = CByte(Value)
        End Set
    End Property

    ''' <summary>
    ''' Returns true if this Response is an Error Response (FrameId above 7Fh)
    ''' </summary>
    Public ReadOnly Property IsError() As Boolean
        Get
            ' For example, 7Fh is read as a command and 80h as the error "Unknown Tag".
            Return (mFrameId > &H7F)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim tmpStr As String = Nothing
        If IsError = False Then
            tmpStr = String.Format("{0}: ", PxSupport.CommandIdToString(CmdId))
            If mData IsNot Nothing Then
                For Each bytes As Byte() In mData
                    tmpStr &= ArrayEx.AsString(bytes, "X2", " ")
                Next
            End If
        Else
            ' An error renders as, for example, "C1h: No Tag Detected".
            tmpStr = String.Format("{0:X2}h: {1}", FrameId, PxSupport.ErrorIdToString(ErrId))
        End If
        Return tmpStr
    End Function

    ''' <summary>
    ''' Creates a PxResponse from a frame, or returns Nothing when there is no frame
    ''' </summary>
    ''' <param name="Frame"></param>
    Public Shared Function TryCreate(ByVal Frame As StxE2Frame) As PxResponse
        ' A missing frame gives Nothing instead of an exception, so callers test the result for
        ' Nothing.
        If Frame Is Nothing Then Return Nothing
        Return New PxResponse(Frame)
    End Function
End Class
End Namespace
