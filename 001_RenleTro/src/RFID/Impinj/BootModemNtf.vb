#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class BootModemNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum BootReasonCode As Byte
        BootSuccessful = &H0
        BootInProgress = &H1
        BootFailedDueToInvalidFirmware = &H2
        BootFailedDueToHardwareComTimeout = &H3
        BootFailedDueToUnknownHardware = &H4
    End Enum

#End Region

#Region " My Stuff "

    Public BootReason As BootModemNtf.BootReasonCode
    Public PercentDone As Byte

    ''' <summary>Attempts to parse some data into a BootModemNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As BootModemNtf

        Try
            Return BootModemNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a BootModemNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As BootModemNtf
        Dim Ntf As New BootModemNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Only the reason byte is mandatory; parameter 1 is optional.
        Ntf.BootReason = CType(rdr.ReadManFixUInt8(), BootModemNtf.BootReasonCode)

        ' If parameter 1 is absent, PercentDone stays 0. Any other ID makes Parse return Nothing,
        ' and a repeated ID keeps the last value.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.PercentDone = rdr.ReadOptFixUInt8()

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

        ' PercentDone prints as a plain number, with no percent sign.
        Return String.Format("Boot Modem Ntf: {0}, {1}", _
                             BootReason, _
                             PercentDone)

    End Function

#End Region

End Class
End Namespace
