' Decodes a lock notification from its single mandatory result byte; TryParse turns any exception
' thrown by Parse into Nothing.
Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class TagLockNtf
        Inherits Mach1Ntf

        Enum LockResultCode As Byte
            LockSucceded = &H0
            ReaderError_SystemError = &H1
            TagError_FieldWasPermaLocked = &H2
            TagError_MemoryOverrun = &H3
            TagError_InsufficientPower = &H4
            ReaderError_InvalidPassword = &H5
            TagError_OtherTagError = &H6
            ReaderError_TagLost = &H7
            ReaderError_TransactionFailed = &H8
        End Enum

        ''' <summary>
        ''' Codes 0 through 8 are named. A byte outside that range is still stored and appears as
        ''' its number in ToString.
        ''' </summary>
        Public LockResult As LockResultCode

        Friend Shared Function TryParse(ByVal Data() As Byte) As TagLockNtf
            Try
                Return TagLockNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As TagLockNtf
            Dim NewMessage As New TagLockNtf
            Dim pr As New Mach1ParamReader(Data)

            ' Nothing past the first byte is read, so trailing bytes do not cause a failure.
            NewMessage.LockResult = pr.ReadManFixUInt8

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Tag Lock Ntf: {0}", _
                                 LockResult)
        End Function
    End Class
End Namespace
