' Decodes a custom tag-operation notification made of one mandatory result byte and optional
' parameters chosen by a peeked id. Id 1 is a fixed UInt16 reply length and id 2 is a variable
' byte array reply. TryParse turns any exception thrown by Parse into Nothing.
Imports RenleTro.Utility.ArrayEx

Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class TagCustomNtf
        Inherits Mach1Ntf

        Enum CustomResultCode As Byte
            ModemReceivedATagReplyPriorToTheTimeout = &H0
            ModemTimeoutNoReplyExpected = &H1
            ModemTimeoutWithoutReceivingAnExpectedReply = &H2
            FailedReaderErrorTagLost = &H3
        End Enum

        Public CustomResult As CustomResultCode
        Public CustomReplyLength As UInt16
        ''' <summary>
        ''' Starts as an empty array so that ToString has something to format when id 2 never
        ''' appears.
        ''' </summary>
        Public CustomReply() As Byte = {}

        Friend Shared Function TryParse(ByVal Data() As Byte) As TagCustomNtf
            Try
                Return TagCustomNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As TagCustomNtf
            Dim NewMessage As New TagCustomNtf
            Dim pr As New Mach1ParamReader(Data)

            ' The byte is stored in the enum without a range check, so a value outside the four
            ' named codes keeps its number.
            NewMessage.CustomResult = pr.ReadManFixUInt8

            ' Optional parameters may repeat, and a later one overwrites the earlier value. An
            ' unknown id makes Parse return Nothing instead of throwing.
            While Not pr.EndOfData
                Select Case pr.PeekOptParamId
                    Case 1
                        NewMessage.CustomReplyLength = pr.ReadOptFixUInt16

                    Case 2
                        NewMessage.CustomReply = pr.ReadOptVarUInt8

                    Case Else
                        Return Nothing

                End Select
            End While

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Tag Custome Ntf: {0}, {1}, ({2})", _
                                 CustomResult, _
                                 CustomReplyLength, _
                                 CustomReply.AsString("X2", " "))
        End Function
    End Class
End Namespace
