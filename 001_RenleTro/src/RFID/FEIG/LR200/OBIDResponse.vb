' Wraps a received frame so its control and status bytes can be read as ControlByte and StatusCode
' values, with IsError flagging any nonzero status.
Namespace RFID.FEIG.LR200
Friend Class OBIDResponse
    Inherits OBIDFrame

    Public Sub New(ByVal Frame As OBIDFrame)
        ' Copies address, control, status and data from the parsed frame.
        MyBase.New(Frame)
    End Sub
    Public Sub New(ByVal ErrId As Byte, ByVal Data() As Byte)
        mCtrlByte = ErrId
        SetData(Data)
    End Sub

    Public Property CtrlByte() As ControlByte
        Get
            Return mCtrlByte
        End Get
        Set(ByVal Value As ControlByte)
            mCtrlByte = Value
        End Set
    End Property

    Public Property StatCode() As StatusCode
        Get
            Return mStatusByte
        End Get
        Set(ByVal Value As StatusCode)
            mStatusByte = Value
        End Set
    End Property

    Public ReadOnly Property IsError() As Boolean
        Get
            ' The status is compared as a plain byte, so every value other than 0 is treated as an
            ' error.
            Return mStatusByte > 0
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim Str As String = Nothing

        ' For an error response nothing is formatted and the result is Nothing.
        If Not IsError Then
            Str = String.Format("{0}-{1}: ", ControlByteToString(CtrlByte), StatCode)
            If mData IsNot Nothing Then
                Str = Str & RenleTro.Utility.ArrayEx.AsString(mData, "X2", " ")
            End If
        End If
        Return Str
    End Function

    Public Shared Function TryCreate(ByVal Frame As OBIDFrame) As OBIDResponse
        ' A Nothing frame, as TryParse gives for incomplete or failed input, yields Nothing
        ' instead of an exception from the copy constructor.
        If Frame IsNot Nothing Then
            Return New OBIDResponse(Frame)
        End If

        Return Nothing
    End Function
End Class
End Namespace
