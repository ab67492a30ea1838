#Region " Imports "

Imports RenleTro.Utility

#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class CheckAntennaNtf
    Inherits Mach1Ntf

#Region " My Stuff "

    ''' <summary>
    ''' Matches Mach1Misc.NumAntennas; the array size and the length check below both depend on it.
    ''' </summary>
    Private Const NUM_ANTENNAS As Integer = 4

    ''' <summary>
    ''' Sized for four entries up front, so Parse only fills slots and never resizes.
    ''' </summary>
    Public AntennaStatus(NUM_ANTENNAS - 1) As AntennaStatus

    ''' <summary>Attempts to parse some data into a CheckAntennaNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As CheckAntennaNtf

        Try
            Return CheckAntennaNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a CheckAntennaNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As CheckAntennaNtf
        Dim Ntf As New CheckAntennaNtf
        Dim rdr As New Mach1ParamReader(Data)
        Dim bytes() As Byte

        ' One variable-length field holds one status byte per antenna, in index order.
        bytes = rdr.ReadManVarUInt8()

        ' Any other length returns Nothing instead of filling the array in part; TryParse passes
        ' that Nothing on.
        If bytes.Length <> NUM_ANTENNAS Then
            Return Nothing
        End If

        For Idx As Integer = 0 To NUM_ANTENNAS - 1
            Ntf.AntennaStatus(Idx) = CType(bytes(Idx), AntennaStatus)
        Next

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Check Antenna Ntf: {0}", Me.AntennaStatus.AsString(Nothing, ", "))
    End Function

#End Region

End Class
End Namespace
