#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class AccumulationStatusNtf
    Inherits Mach1Ntf

#Region " Enums "

    ''' <summary>
    ''' A status byte not listed still casts and prints as its number.
    ''' </summary>
    Public Enum StatusCode As Byte
        BufferHasJustEmptied = &H0
        BufferHasJustFilled = &H1
    End Enum

#End Region

#Region " My Stuff "

    Public Status As AccumulationStatusNtf.StatusCode

    ''' <summary>Attempts to parse some data into a AccumulationStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As AccumulationStatusNtf

        Try
            Return AccumulationStatusNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a AccumulationStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As AccumulationStatusNtf
        Dim Ntf As New AccumulationStatusNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The whole payload is this single mandatory byte; any bytes after it are not read.
        Ntf.Status = CType(rdr.ReadManFixUInt8(), AccumulationStatusNtf.StatusCode)

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Accumulation Status Ntf: {0}", Status)
    End Function

#End Region

End Class
End Namespace
