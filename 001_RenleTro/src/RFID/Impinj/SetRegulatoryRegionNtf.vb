#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class SetRegulatoryRegionNtf
    Inherits Mach1Ntf

#Region " Enums "

    ''' <summary>
    ''' A result byte not listed still casts and prints as its number.
    ''' </summary>
    Public Enum ResultCode As Byte
        Successful = &H0
        NotValidRegulatoryCalibration = &H1
        ErrorSettingRegulatoryRegion = &H2
    End Enum

#End Region

#Region " My Stuff "

    Public Result As SetRegulatoryRegionNtf.ResultCode

    ''' <summary>Attempts to parse some data into a SetRegulatoryRegionNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As SetRegulatoryRegionNtf

        Try
            Return SetRegulatoryRegionNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a SetRegulatoryRegionNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As SetRegulatoryRegionNtf
        Dim Ntf As New SetRegulatoryRegionNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The whole payload is this single mandatory byte; any bytes after it are not read.
        Ntf.Result = CType(rdr.ReadManFixUInt8(), SetRegulatoryRegionNtf.ResultCode)

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Set Regulatory Region Ntf: {0}", Result)
    End Function

#End Region

End Class
End Namespace
