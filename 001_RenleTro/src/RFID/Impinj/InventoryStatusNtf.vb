#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class InventoryStatusNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum TransmitterStatusCode As Byte
        Disabled = &H0
        Enabled = &H1
    End Enum

#End Region

#Region " My Stuff "

    Public TransmitterStatus As InventoryStatusNtf.TransmitterStatusCode
    Public ActiveAntenna As Antenna
    ''' <summary>
    ''' Kept as the raw value received; ToString prints it unconverted.
    ''' </summary>
    Public Frequency As UInt16
    Public InventoryAttemptCount As UInt16

    ''' <summary>Attempts to parse some data into a InventoryStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As InventoryStatusNtf

        Try
            Return InventoryStatusNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a InventoryStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As InventoryStatusNtf
        Dim Ntf As New InventoryStatusNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Transmitter status is the only mandatory field; a byte not listed still casts and prints
        ' as a number.
        Ntf.TransmitterStatus = CType(rdr.ReadManFixUInt8(), InventoryStatusNtf.TransmitterStatusCode)

        ' IDs 1 to 3 may come in any order, and absent ones stay 0. Any other ID makes Parse
        ' return Nothing.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.ActiveAntenna = CType(rdr.ReadOptFixUInt8(), Antenna)

                Case &H2
                    Ntf.Frequency = rdr.ReadOptFixUInt16()

                Case &H3
                    Ntf.InventoryAttemptCount = rdr.ReadOptFixUInt16()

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

        Return String.Format("Inventory Status Ntf: {0}, {1}, {2}, {3}", _
                             TransmitterStatus, ActiveAntenna, Frequency, InventoryAttemptCount)
    End Function

#End Region

End Class
End Namespace
