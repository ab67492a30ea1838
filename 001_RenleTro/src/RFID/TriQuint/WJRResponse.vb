' Wraps a reader frame as a response and reads its status byte as a status code, where FFh marks
' an error. It formats a normal response as the command name with a hex payload, and an error as
' the error id from the first payload byte followed by that id's text.
Namespace RFID.TriQuint
Friend Class WJRResponse
    Inherits WJRFrame

    ' Constructors ---------------------------------------------------------------------------------
    Public Sub New(Frame As WJRFrame)
        MyBase.New(Frame)
    End Sub

    Public Sub New(StatusByte As Byte, Data() As Byte)
        mStatusByte = StatusByte
        Me.SetData(Data)
    End Sub


    ' Properties -----------------------------------------------------------------------------------
    Public Property StatCode() As StatusCode
        Get
            Return CType(mStatusByte, StatusCode)
        End Get
        Set(ByVal value As StatusCode)
            mStatusByte = CByte(value)
        End Set
    End Property

    Public ReadOnly Property IsError As Boolean
        Get
            Return (mStatusByte = &HFF)
        End Get
    End Property


    ' Methods --------------------------------------------------------------------------------------
#Region "ToString Methods"
    Public Overrides Function ToString() As String
        Dim returnStr As String = Nothing
        If (IsError = False) Then
            returnStr = String.Format("{0}: ", WJRSupport.CommandIdToString(mCmdByte))
            If (mData IsNot Nothing) Then
                returnStr &= Utility.ArrayEx.AsString(Of Byte)(mData, "X2", " ")
            End If
        ElseIf ((mData IsNot Nothing) AndAlso (mData.Length > 0)) Then
            ' For an error whose payload starts with 05h, this gives "05h: " followed by the error
            ' text; an error with no payload leaves the result Nothing.
            returnStr = String.Format("{0:X2}h: {1}", mData(0), WJRSupport.ErrorIdToString(mData(0)))
        End If
        Return returnStr
    End Function
#End Region

    ''' <summary>
    ''' Returns Nothing for a Nothing frame instead of wrapping it.
    ''' </summary>
    Public Shared Function TryCreate(Frame As WJRFrame) As WJRResponse
        If (Frame IsNot Nothing) Then
            Return New WJRResponse(Frame)
        End If
        Return Nothing
    End Function

End Class
End Namespace
