#Region " Imports "


#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class InvalidCommandNtf
    Inherits Mach1Ntf

#Region " Enums "

    ''' <summary>
    ''' Values map the reason byte; a byte not listed still casts, and ToString then shows its
    ''' number.
    ''' </summary>
    Public Enum ReasonCode As Byte
        InvalidCategory = &H0
        InvalidCRC = &H1
        InvalidMID = &H2
        OtherInvalidHeader = &H3
        InvalidModemState = &H4
        ParameterOutOfRange = &H5
        ParameterMissing = &H6
        InvalidOptionalParamId = &H7
        OtherParameterError = &H8
        OutOfSync = &H9
        InvalidRFUBitInLength = &HA
        CommandInProgress = &HB   ' < Not in the programmers guide
    End Enum

#End Region

#Region " My Stuff "

    Public Reason As InvalidCommandNtf.ReasonCode
    Public State As ModemStates
    ''' <summary>
    ''' Header and length of the rejected frame, printed as four hex digits each.
    ''' </summary>
    Public RxHeader As UInt16
    Public RxLength As UInt16

    ''' <summary>Attempts to parse some data into an InvalidCommandNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As InvalidCommandNtf

        ' Any exception from Parse is swallowed here, so callers only see Nothing and never the
        ' cause.
        Try
            Return InvalidCommandNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into an InvalidCommandNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As InvalidCommandNtf
        Dim Ntf As New InvalidCommandNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' The reader is read in sequence, so these four reads must keep the order of the fields in
        ' the payload.
        Ntf.Reason = CType(rdr.ReadManFixUInt8(), InvalidCommandNtf.ReasonCode)
        Ntf.State = CType(rdr.ReadManFixUInt8(), ModemStates)
        Ntf.RxHeader = rdr.ReadManFixUInt16()
        Ntf.RxLength = rdr.ReadManFixUInt16()

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Return String.Format("Invalid Command Ntf: {0}, {1}, {2:X4}h, {3:X4}h", _
                             Reason, _
                             State, _
                             RxHeader, _
                             RxLength)
    End Function

#End Region

End Class
End Namespace
