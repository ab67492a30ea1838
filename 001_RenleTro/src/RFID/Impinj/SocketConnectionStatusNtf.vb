#Region " Imports "

Imports System.Text
Imports RenleTro.Utility

#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class SocketConnectionStatusNtf
    Inherits Mach1Ntf

#Region " Enums "

    ''' <summary>
    ''' A status byte not listed still casts and prints as its number.
    ''' </summary>
    Public Enum StatusCode As Byte
        SuccessfulConnection = &H0
        ConnectionFailed = &H1
    End Enum

#End Region

#Region " My Stuff "

    Public Status As SocketConnectionStatusNtf.StatusCode
    Public IPAddress As UInt32

    ''' <summary>Attempts to parse some data into a SocketConnectionStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As SocketConnectionStatusNtf

        Try
            Return SocketConnectionStatusNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a SocketConnectionStatusNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As SocketConnectionStatusNtf
        Dim Ntf As New SocketConnectionStatusNtf
        Dim rdr As New Mach1ParamReader(Data)

        Ntf.Status = CType(rdr.ReadManFixUInt8(), SocketConnectionStatusNtf.StatusCode)
        ' A payload of more than one byte is taken to carry the address parameter; a one-byte
        ' payload leaves the address 0, printed as 0.0.0.0.
        If Data.Length > 1 Then
            Ntf.IPAddress = rdr.ReadOptFixUInt32()
        Else
            Ntf.IPAddress = 0
        End If

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim Bytes() As Byte

        Bytes = BitConverter.GetBytes(Me.IPAddress)
        ' On a little-endian host GetBytes puts the low byte first; reversing puts the high byte
        ' first, so &H01020304 prints as 1.2.3.4.
        Array.Reverse(Bytes)

        Return String.Format("Socket Connection Status Ntf: {0}, {1}", Status, Bytes.AsString("D", "."))
    End Function

#End Region

End Class
End Namespace
