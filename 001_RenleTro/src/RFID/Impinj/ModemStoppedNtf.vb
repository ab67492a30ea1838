#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class ModemStoppedNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum ModemStopReasonCode As Byte
        ResultOfCommand = &H0
        ToMeetRegulation = &H1
        HardwareError = &H2
    End Enum

#End Region

#Region " My Stuff "

    Public ModemStopReason As ModemStoppedNtf.ModemStopReasonCode

    ''' <summary>Attempts to parse some data into a ModemStoppedNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As ModemStoppedNtf

        Try
            Return ModemStoppedNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a ModemStoppedNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As ModemStoppedNtf
        Dim Ntf As New ModemStoppedNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The whole payload is this single mandatory byte; a stop reason not listed prints as its
        ' number.
        Ntf.ModemStopReason = CType(rdr.ReadManFixUInt8(), ModemStoppedNtf.ModemStopReasonCode)

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Modem Stop Ntf: {0}", ModemStopReason)
    End Function

#End Region

End Class
End Namespace
