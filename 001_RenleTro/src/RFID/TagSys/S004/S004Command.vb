' Builds S004 reader commands on StxE2Frame, always with the FASTMODE header. GetFrameBytes
' therefore lays each command out as header, command id, length byte, data and a two-byte CRC. The
' command id is stored in the base frame-id byte and is held to 00h–7Fh.
Imports RenleTro.Utility

Namespace RFID.TagSys.S004

''' <summary>Represents a device command, such as "Get Reader Firmware Version", "Get Serial Number", etc....</summary>
Friend Class S004Command

    Inherits StxE2Frame

    Private Const COMMAND_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.FASTMODE

    'INITIALIZATION...

    Public Sub New(ByVal CmdId As CommandId)

        MyBase.New(COMMAND_FRAME_TYPE)

        Me.CmdId = CmdId

    End Sub

    Public Sub New(ByVal CmdId As CommandId, ByVal Data() As Byte)

        MyBase.New(COMMAND_FRAME_TYPE)

        Me.CmdId = CmdId

        SetData(Data)

    End Sub

    Public Sub New(ByVal CmdId As CommandId, ByVal Data As List(Of Byte()))

        MyBase.New(COMMAND_FRAME_TYPE)

        Me.CmdId = CmdId

        ' Each array is appended as its own data part to the base class's empty list, and
        ' GetFrameBytes copies the parts back to back.
        mData.AddRange(Data)

    End Sub

    'PROPERTIES...

    Public Property CmdId() As CommandId

        Get
            Return CType(mFrameId, CommandId)
        End Get
        Set(ByVal Value As CommandId)

            ' S004Response.IsError reads ids above 7Fh as error codes, so a command id of &H80 or
            ' higher is rejected here.
            If Value > &H7F Then Throw New ArgumentOutOfRangeException("CmdId", Value, "CmdId must be between 00h and 7Fh")

            mFrameId = Value

        End Set

    End Property

    'METHODS...

    Public Overrides Function ToString() As String

        Dim FrameStr As String = String.Format("{0}: ", CommandIdToString(CmdId))

        If mData IsNot Nothing Then

            Dim DataBytes() As Byte

            For Each DataBytes In mData

                FrameStr &= DataBytes.AsString("X2", " ")

            Next

        End If

        Return FrameStr

    End Function

End Class

End Namespace
