#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class TemperatureAlertNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum ReasonCode As Byte
        SuccessfulConnection = &H0
        ConnectionFailed = &H1
    End Enum

#End Region

#Region " My Stuff "

    Public Reason As TemperatureAlertNtf.ReasonCode
    Public Temperature As SByte

    ''' <summary>Attempts to parse some data into a TemperatureAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As TemperatureAlertNtf

        Try
            Return TemperatureAlertNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a TemperatureAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As TemperatureAlertNtf
        Dim Ntf As New TemperatureAlertNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Reason byte first, then one signed temperature byte, read in this order.
        Ntf.Reason = CType(rdr.ReadManFixUInt8(), TemperatureAlertNtf.ReasonCode)
        ' The temperature is read as a signed byte, so values below zero stay negative, in the
        ' range -128 to 127.
        Ntf.Temperature = rdr.ReadManFixInt8()

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Temperature Alert Ntf: {0}, {1}", _
                             Reason, _
                             Temperature)
    End Function

#End Region

End Class
End Namespace
