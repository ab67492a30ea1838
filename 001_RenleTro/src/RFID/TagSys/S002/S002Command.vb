' Builds outgoing command frames on the StxE2Frame base. Each constructor passes the same byte to
' the base, sets the command id through the range-checked CmdId property, then loads data either
' as one byte array through SetData or as a list of arrays appended to mData. ToString renders the
' command name followed by every data array in two-digit hex.
Imports System.Collections.Generic
Imports RenleTro.Utility

Namespace RFID.TagSys.S002
    Friend Class S002Command
        Inherits StxE2Frame

        Private Const COMMAND_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.NOTADDRESSED
#Region "Constructors"
        Public Sub New(ByVal CmdId As CommandId)
            MyBase.New(CByte(14))
            Me.CmdId = CmdId
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data() As Byte)
            MyBase.New(CByte(14))
            Me.CmdId = CmdId
            SetData(Data)
        End Sub

        Public Sub New(ByVal CmdId As CommandId, ByVal Data As List(Of Byte()))
            MyBase.New(CByte(14))
            Me.CmdId = CmdId
            mData.AddRange(Data)
        End Sub

#End Region

#Region "Properties"

        Public Property CmdId As CommandId
            Get
                Return mFrameId
            End Get
            Set(value As CommandId)
                ' The upper limit matches S002Response.IsError, which reads any frame id above 7Fh
                ' as an error reply. For example, 80h throws ArgumentOutOfRangeException and
                ' leaves mFrameId unchanged.
                If value <= &H7F Then
                    mFrameId = value
                Else
                    Throw New System.ArgumentOutOfRangeException("CmdId", value, "CmdId must be between 00h and 7Fh")
                End If
            End Set
        End Property

#End Region

#Region "Public Methods"
        Public Overrides Function ToString() As String
            Dim sRet As String

            sRet = String.Format("{0}: ", CommandIdToString(CmdId))
            If Not mData Is Nothing Then
                For Each aryBytes As Byte() In mData
                    ' Arrays are joined with no separator between them, unlike
                    ' S002Response.ToString, which adds "; " after each array.
                    sRet = sRet & aryBytes.AsString("X2", " ")
                Next
            End If
            Return sRet
        End Function
#End Region

    End Class
End Namespace
