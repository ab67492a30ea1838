' Decodes a tag write notification into a result code and an optional error row address, with
' TryParse mapping any exception thrown by Parse to Nothing.
Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class TagWriteNtf
        Inherits Mach1Ntf

        Enum WriteResultCode As Byte
            WriteSucceded = &H0
            ReaderError_SystemError = &H1
            TagError_MemoryLocked = &H2
            TagError_MemoryOverrun = &H3
            TagError_InsufficientPower = &H4
            ReaderError_InvalidPassword = &H5
            TagError_OtherTagError = &H6
            ReaderError_TagLost = &H7
            ReaderError_TransactionFailed = &H8
        End Enum

        Public WriteResult As WriteResultCode
        ''' <summary>
        ''' Stays 0 when optional parameter 1 is absent, so a 0 here does not by itself show that
        ''' the parameter was sent.
        ''' </summary>
        Public ErrorRowAddress As UInt16

        Friend Shared Function TryParse(ByVal Data() As Byte) As TagWriteNtf
            Try
                Return TagWriteNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As TagWriteNtf
            Dim NewMessage As New TagWriteNtf
            Dim pr As New Mach1ParamReader(Data)

            NewMessage.WriteResult = pr.ReadManFixUInt8

            ' Only id 1 is accepted, and it is read as the id byte plus a UInt16. A repeated id 1
            ' overwrites the earlier value, and any other id returns Nothing.
            While Not pr.EndOfData
                Select Case pr.PeekOptParamId
                    Case 1
                        NewMessage.ErrorRowAddress = pr.ReadOptFixUInt16

                    Case Else
                        Return Nothing

                End Select
            End While

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            ' The address prints as four hex digits with an h suffix, so 18 becomes 0012h.
            Return String.Format("Tag Write Ntf: {0}, {1:X4}h", _
                                 WriteResult, _
                                 ErrorRowAddress)
        End Function
    End Class
End Namespace
