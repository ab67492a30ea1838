#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class StatusReportNtf
    Inherits Mach1Ntf


#Region " My Stuff "

    Public ModemBufferOverflowNtfLoss As UInt32

    ''' <summary>Attempts to parse some data into a StatusReportNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As StatusReportNtf

        Try
            Return StatusReportNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a StatusReportNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As StatusReportNtf
        ' There are no mandatory fields, so an empty payload yields a notification with a count of
        ' 0.
        Dim Ntf As New StatusReportNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Only parameter 1 is accepted; any other ID makes Parse return Nothing, and a repeated ID
        ' keeps the last value.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.ModemBufferOverflowNtfLoss = rdr.ReadOptFixUInt32()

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

        Return String.Format("Status Report Ntf: {0}", _
                             ModemBufferOverflowNtfLoss)
    End Function

#End Region

End Class
End Namespace
