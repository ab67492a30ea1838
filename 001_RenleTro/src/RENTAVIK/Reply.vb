' Lets a thread that sent a MSG block until its reply arrives. SetMessage stores the response and
' signals the event, while Abort signals without a message. WaitForReply reports whether a real
' response was stored.
Namespace RENTAVIK
    <CLSCompliant(True)> _
    Public Class Reply
        Private mWaitHandle As System.Threading.AutoResetEvent
        Private mIsComplete As Boolean = False
        Private mMsg As Message = Nothing

        Public Sub New()
            mWaitHandle = New System.Threading.AutoResetEvent(False)
        End Sub

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return mIsComplete
            End Get
        End Property
        ''' <summary>
        ''' Type and Payload read the stored message, so they only work once IsComplete is True;
        ''' before completion or after Abort they fail with a null reference.
        ''' </summary>
        Public ReadOnly Property Type() As MessageType
            Get
                Return mMsg.Type
            End Get
        End Property
        Public ReadOnly Property Payload() As String
            Get
                Return mMsg.Payload
            End Get
        End Property

        Public Function WaitForReply(ByVal millisecondsTimeout As Integer, Optional ByVal exitContext As Boolean = False) As Boolean
            ' The wait's own result is ignored. Only SetMessage makes this return True, so a
            ' timeout and an Abort both give False.
            mWaitHandle.WaitOne(millisecondsTimeout, exitContext)
            Return mIsComplete
        End Function
        Protected Friend Sub SetMessage(ByVal Msg As Message)
            mMsg = Msg
            mIsComplete = True
            mWaitHandle.Set()
        End Sub
        Protected Friend Sub Abort()
            mMsg = Nothing
            mIsComplete = False
            mWaitHandle.Set()
        End Sub
    End Class
End Namespace
