' Decodes a kill notification whose payload is a single mandatory result byte; TryParse returns
' Nothing for any exception thrown by Parse.
Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class TagKillNtf
        Inherits Mach1Ntf

        Enum KillResultCode As Byte
            KillSucceded = &H0
            ReaderError_SystemError = &H1
            TagError_TagCannotBeKilled = &H2
            ReaderError_InvalidPassword = &H3
            TagError_InsufficientPower = &H4
            TagError_OtherTagError = &H5
            ReaderError_TagLost = &H6
            ReaderError_TransactionFailed = &H7
        End Enum

        ''' <summary>
        ''' Holds the raw result byte. An undefined value such as 9 is kept as is and printed as 9
        ''' by ToString.
        ''' </summary>
        Public KillResult As KillResultCode

        Friend Shared Function TryParse(ByVal Data() As Byte) As TagKillNtf
            Try
                Return TagKillNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As TagKillNtf
            Dim NewMessage As New TagKillNtf
            Dim pr As New Mach1ParamReader(Data)

            ' Nothing after the result byte is read, so any trailing data is ignored.
            NewMessage.KillResult = pr.ReadManFixUInt8

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Tag Kill Ntf: {0}", _
                                 KillResult)
        End Function
    End Class
End Namespace
