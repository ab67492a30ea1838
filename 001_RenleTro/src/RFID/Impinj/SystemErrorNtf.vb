#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class SystemErrorNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum SystemErrorReasonCode As Byte
        ModemWatchdogExpired = &H0
        Mach1FPUTimeout = &H1
        OtherSystemError = &H2
    End Enum

#End Region

#Region " My Stuff "

    Public SystemErrorReason As SystemErrorNtf.SystemErrorReasonCode
    Public State As ModemStates
    Public ErrorCode As UInt32

    ''' <summary>Attempts to parse some data into a SystemErrorNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As SystemErrorNtf

        Try
            Return SystemErrorNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a SystemErrorNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As SystemErrorNtf
        Dim Ntf As New SystemErrorNtf
        Dim rdr As New Mach1ParamReader(Data)

        Ntf.SystemErrorReason = CType(rdr.ReadManFixUInt8(), SystemErrorNtf.SystemErrorReasonCode)
        ' Reason and state are mandatory and read in this order before any optional parameters.
        Ntf.State = CType(rdr.ReadManFixUInt8(), ModemStates)

        ' Each pass peeks the parameter ID and the matching read consumes it. An unknown ID
        ' rejects the whole notification; if parameter 1 is absent, ErrorCode stays 0.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.ErrorCode = rdr.ReadOptFixUInt16()

                Case Else
                    Return Nothing
            End Select

        End While

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("System Error Ntf: {0}, {1}, {2:X4}h", _
                             SystemErrorReason, _
                             State, _
                             ErrorCode)

    End Function

#End Region

End Class
End Namespace
