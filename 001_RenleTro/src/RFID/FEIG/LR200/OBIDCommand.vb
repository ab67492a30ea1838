' Builds LR200 command frames whose control byte is limited to 00h through B2h, and prints them as
' the command name followed by the data bytes in hex.
Namespace RFID.FEIG.LR200
Friend Class OBIDCommand
    Inherits OBIDFrame

    Public Sub New(ByVal CmdId As ControlByte)
        Me.CmdId = CmdId
    End Sub
    Public Sub New(ByVal CmdId As ControlByte, ByVal Data() As Byte)
        Me.New(CmdId)
        SetData(Data)
    End Sub
    Public Property CmdId() As ControlByte
        Get
            Return mCtrlByte
        End Get
        Set(ByVal Value As ControlByte)
            ' The constructors assign through this property, so an out-of-range id throws from New
            ' as well.
            If CType(Value, Byte) > &HB2 Then
                Throw New ArgumentOutOfRangeException("CmdId", Value, "CmdId must be between 00h and B2h")
            End If

            mCtrlByte = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim Str As String

        Str = String.Format("{0}: ", ControlByteToString(CmdId))

        If mData IsNot Nothing Then
            Str = Str & RenleTro.Utility.ArrayEx.AsString(mData, "X2", " ")
        End If

        Return Str
    End Function
End Class
End Namespace
