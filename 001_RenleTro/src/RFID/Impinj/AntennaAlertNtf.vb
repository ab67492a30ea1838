#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class AntennaAlertNtf
    Inherits Mach1Ntf

#Region " My Stuff "

    Public Antenna As Impinj.Antenna
    Public AntennaStatus As Impinj.AntennaStatus

    ''' <summary>Attempts to parse some data into a AntennaAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As AntennaAlertNtf

        Try
            Return AntennaAlertNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a AntennaAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As AntennaAlertNtf
        Dim Ntf As New AntennaAlertNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Two mandatory bytes, antenna then status, cast straight to their enums with no range
        ' check.
        Ntf.Antenna = CType(rdr.ReadManFixUInt8(), Impinj.Antenna)
        Ntf.AntennaStatus = CType(rdr.ReadManFixUInt8(), Impinj.AntennaStatus)

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return String.Format("Antenna Status Ntf: {0}, {1}", Me.Antenna, Me.AntennaStatus)
    End Function

#End Region

End Class
End Namespace
