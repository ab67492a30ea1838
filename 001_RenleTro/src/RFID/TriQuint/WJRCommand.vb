' Builds a reader command frame from a command id and an optional payload, and renders it as the
' command's name followed by its payload bytes in hex.
Namespace RFID.TriQuint
Friend Class WJRCommand
    Inherits WJRFrame

    ' Constructors ---------------------------------------------------------------------------------
    Public Sub New(CmdByte As CmdId)
        ' Writes the field directly, so the 45h upper bound checked in the CmdByte setter is not
        ' applied here.
        mCmdByte = CByte(CmdByte)
    End Sub

    Public Sub New(CmdByte As CmdId, Data() As Byte)
        Me.New(CmdByte)
        Me.SetData(Data)
    End Sub


    ' Properties -----------------------------------------------------------------------------------
    Public Property CmdByte() As CmdId
        Get
            Return CType(mCmdByte, CmdId)
        End Get
        Set(ByVal value As CmdId)
            ' Validate
            If (CByte(value) > &H45) Then
                Throw New ArgumentOutOfRangeException("CmdId", value, "CmdId must be between 01h and 45h")
            End If
            mCmdByte = CByte(value)
        End Set
    End Property
    ' Methods --------------------------------------------------------------------------------------
#Region "ToString Methods"
    Public Overrides Function ToString() As String
        Dim NewString As String = String.Format("{0}: ", WJRSupport.CommandIdToString(mCmdByte))

        If (mData IsNot Nothing) Then
            ' Payload bytes appear as two-digit hex separated by spaces, so bytes 1 and 171 give
            ' "01 AB".
            NewString &= Utility.ArrayEx.AsString(Of Byte)(mData, "X2", " ")
        End If
        Return NewString
    End Function
#End Region
End Class
End Namespace
