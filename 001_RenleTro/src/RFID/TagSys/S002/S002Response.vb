' Wraps a received StxE2Frame as a reply whose single frame id serves as either a command id or an
' error id. Ids up to 7Fh echo a command and higher ids are errors. CmdId and ErrId are two typed
' views of the same mFrameId, and ToString chooses between them from IsError.
Imports RenleTro.Utility

Namespace RFID.TagSys.S002
    Friend Class S002Response
        Inherits StxE2Frame

        Public Sub New(ByVal Frame As StxE2Frame)
            MyBase.New(Frame)
        End Sub

        Public Sub New(ByVal ErrId As Byte, ByVal Data() As Byte)
            mFrameId = ErrId
            SetData(Data)
        End Sub

        ''' <summary>
        ''' A Nothing frame yields Nothing, without calling the base copy constructor with it.
        ''' </summary>
        Public Shared Function TryCreate(ByVal Frame As StxE2Frame) As S002Response
            If Not Frame Is Nothing Then
                Return New S002Response(Frame)
            Else
                Return Nothing
            End If
        End Function

        Public Property CmdId As CommandId
            Get
                Return mFrameId
            End Get
            Set(value As CommandId)
                mFrameId = value
            End Set
        End Property
        Public Property ErrId As ErrorId
            Get
                Return mFrameId
            End Get
            Set(value As ErrorId)
                mFrameId = value
            End Set
        End Property
        Public ReadOnly Property IsError As Boolean
            Get
                ' For example, 05h is a command echo, while C1h is an error that ErrorIdToString
                ' renders as "No Tag Detected".
                Return (mFrameId > &H7F)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim sRet As String = Nothing
            If Not IsError Then
                sRet = String.Format("{0}: ", CommandIdToString(CmdId))
                If Not mData Is Nothing Then
                    For Each aryBytes As Byte() In mData
                        sRet = sRet & aryBytes.AsString("X2", " ") & "; "
                    Next
                    ' This trims the trailing space, so the last array ends with ";".
                    sRet = sRet.TrimEnd(CChar(" "))
                End If
            Else
                sRet = String.Format("{0:X2}h: {1}", FrameId, ErrorIdToString(ErrId))
            End If
            Return sRet
        End Function
    End Class
End Namespace
