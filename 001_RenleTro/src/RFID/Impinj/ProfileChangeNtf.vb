#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class ProfileChangeNtf
    Inherits Mach1Ntf

#Region " My Stuff "

    Public CurrentProfileIndex As Byte

    ''' <summary>Attempts to parse some data into a ProfileChangeNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As ProfileChangeNtf

        Try
            Return ProfileChangeNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a ProfileChangeNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As ProfileChangeNtf
        Dim Ntf As New ProfileChangeNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The whole payload is this single mandatory byte, kept as a raw index.
        Ntf.CurrentProfileIndex = rdr.ReadManFixUInt8()

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Profile Change Ntf: {0}", CurrentProfileIndex)
    End Function

#End Region

End Class
End Namespace
