' Decodes a tag read notification made of a mandatory result byte and optional parameters. Only id
' 1 is accepted, and it carries the read words as a variable UInt16 array. TryParse converts any
' exception thrown by Parse into Nothing.
Imports RenleTro.Utility.ArrayEx

Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class TagReadNtf
        Inherits Mach1Ntf

        Enum ReadResultCode As Byte
            ReadSucceded = &H0
            TagError_InsufficientPower = &H1
            ReaderError_CRCError = &H2
            TagError_MemoryLocked = &H3
            TagError_MemoryOverrun = &H4
            ReaderError_InvalidPassword = &H5
            TagError_OtherTagError = &H6
            ReaderError_TagLost = &H7
            ReaderError_TransactionFailed = &H8
        End Enum

        Public ReadResult As ReadResultCode
        ''' <summary>
        ''' Stays Nothing when the notification has no id 1 parameter, whereas a length field of 0
        ''' gives an empty array.
        ''' </summary>
        Public ReadData() As UInt16

        Friend Shared Function TryParse(ByVal Data() As Byte) As TagReadNtf
            Try
                Return TagReadNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As TagReadNtf
            Dim NewMessage As New TagReadNtf
            Dim pr As New Mach1ParamReader(Data)

            NewMessage.ReadResult = pr.ReadManFixUInt8

            ' Parameters are consumed until the stream ends. Any id other than 1 ends parsing with
            ' Nothing, including the 0 that PeekOptParamId returns when no byte can be peeked.
            While Not pr.EndOfData
                Select Case pr.PeekOptParamId
                    Case 1
                        NewMessage.ReadData = pr.ReadOptVarUInt16

                    Case Else
                        Return Nothing

                End Select
            End While

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Tag Read Ntf: {0}, ({1})", _
                                 ReadResult, _
                                 ReadData.AsString("X4", " "))
        End Function
    End Class
End Namespace
