#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class GPIAlertNtf
    Inherits Mach1Ntf


#Region " My Stuff "

    Public TriggeredInput As Byte
    Public GPIStatus As Byte

    ''' <summary>Attempts to parse some data into a GPIAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As GPIAlertNtf

        Try
            Return GPIAlertNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a GPIAlertNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As GPIAlertNtf
        Dim Ntf As New GPIAlertNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The triggered input is the only mandatory field.
        Ntf.TriggeredInput = rdr.ReadManFixUInt8()

        ' If parameter 1 is absent, GPIStatus stays 0, which a reported zero cannot be told apart
        ' from. Any other ID makes Parse return Nothing.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.GPIStatus = rdr.ReadOptFixUInt8()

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

        Return String.Format("GPI Alert Ntf: {0}, {1}", _
                             TriggeredInput, _
                             GPIStatus)
    End Function

#End Region

End Class
End Namespace
