#Region " Imports "

Imports RenleTro.RFID.Impinj

#End Region

Namespace RFID.Impinj
''' <summary>
''' Base type for every parsed notification; each subclass overrides ToString to give readable text.
''' </summary>
<CLSCompliant(False)> _
Public Class Mach1Ntf

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return "Mach1 Ntf"
    End Function

End Class
End Namespace
