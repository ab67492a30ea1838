' Turns the payload of an inventory notification into public fields. Parse reads the mandatory
' fields in a fixed order through Mach1ParamReader, then loops over optional parameters keyed by a
' one-byte ID, and gives Nothing if it meets an ID it does not know. TryParse wraps Parse so that
' any exception also becomes Nothing. The read-only properties derive flags and display text from
' the parsed fields, and ToString combines them.
#Region " Imports "

Imports RenleTro.Utility

#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class InventoryNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum Gen2ReadResultCode As Byte
        ReadSuccess = &H0
        NoResponse = &H1
        CRCError = &H2
        MemoryLocked = &H3
        MemoryOverrun = &H4
        OtherTagError = &H5
        OtherReaderError = &H6
    End Enum

    Public Enum AccumulationStatusCode As Byte
        InvNtfBypass = &H0
        InvNtfAdded = &H1
        InvNtfRemoved = &H2
        InvNtfOverflowed = &H3
    End Enum

#End Region

#Region " My Stuff "

    Public EPC() As UInt16
    Public Halted As Byte
    Public RSSI As SByte
    Public Gen2PC As UInt16
    Public EPCCRC As UInt16
    Public Gen2ReadResult As InventoryNtf.Gen2ReadResultCode
    ''' <summary>
    ''' Stays Nothing unless optional parameter 2 is present; the other optional fields keep their
    ''' default of zero when absent.
    ''' </summary>
    Public Gen2ReadData() As UInt16
    Public Gen2Handle As UInt16
    Public Antenna As Antenna
    Public ReadCount As UInt16
    Public FirstSeenAgo As UInt32
    Public LastSeenAgo As UInt32
    Public AccumStatus As InventoryNtf.AccumulationStatusCode

    ReadOnly Property EPCString() As String
        Get
            Return Me.EPC.AsString("X4", "")
        End Get
    End Property

    ReadOnly Property DataString() As String
        Get
            Return Me.Gen2ReadData.AsString("X4", "")
        End Get
    End Property

    ReadOnly Property ModemIsHalted() As Boolean
        Get
            Return Me.Halted <> 0
        End Get
    End Property

    ''' <summary>
    ''' Tests bit 8 of the PC word: &amp;H3000 has it clear, so it counts as EPC; &amp;H3100 has it
    ''' set, so it does not.
    ''' </summary>
    ReadOnly Property IsEPCApplication() As Boolean
        Get
            Return (Me.Gen2PC And &H100) = 0
        End Get
    End Property

    ReadOnly Property IsIS15961Application() As Boolean
        Get
            Return Not Me.IsEPCApplication
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the low byte of the PC word, so &amp;H3195 gives &amp;H95.
    ''' </summary>
    ReadOnly Property NSIApplicationByte() As Byte
        Get
            Return CByte(Me.Gen2PC And &HFF)
        End Get
    End Property

    ''' <summary>
    ''' Each set antenna bit appends a comma and its number, and the leading comma is then cut off:
    ''' Antenna1 with Antenna3 builds ",1,3", which becomes "1,3".
    ''' </summary>
    ReadOnly Property AntennaString() As String
        Get
            Dim str As String = ""

            If (Me.Antenna And Impinj.Antenna.Antenna1) <> 0 Then
                str += ",1"
            End If
            If (Me.Antenna And Impinj.Antenna.Antenna2) <> 0 Then
                str += ",2"
            End If
            If (Me.Antenna And Impinj.Antenna.Antenna3) <> 0 Then
                str += ",3"
            End If
            If (Me.Antenna And Impinj.Antenna.Antenna4) <> 0 Then
                str += ",4"
            End If

            ' With no antenna bit set (for example when optional parameter 4 was absent), the
            ' string is empty and Substring(1) is skipped.
            If str.Length <> 0 Then
                str = str.Substring(1)
            End If

            Return str

        End Get
    End Property

    ''' <summary>Attempts to parse some data into a InventoryNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As InventoryNtf

        ' Reader exceptions, such as those from a truncated payload, reach the caller as the same
        ' Nothing that Parse returns for an unknown optional ID.
        Try
            Return InventoryNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a InventoryNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As InventoryNtf
        Dim Ntf As New InventoryNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' These reads must follow the payload order, because each one continues from where the
        ' previous read stopped.
        Ntf.EPC = rdr.ReadManVarUInt16()
        Ntf.Halted = rdr.ReadManFixUInt8()
        Ntf.RSSI = rdr.ReadManFixInt8()
        Ntf.Gen2PC = rdr.ReadManFixUInt16()
        Ntf.EPCCRC = rdr.ReadManFixUInt16()

        ' An optional ID that appears more than once simply overwrites the earlier value, so the
        ' last occurrence wins.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.Gen2ReadResult = CType(rdr.ReadOptFixUInt8(), InventoryNtf.Gen2ReadResultCode)

                Case &H2
                    Ntf.Gen2ReadData = rdr.ReadOptVarUInt16()

                Case &H3
                    Ntf.Gen2Handle = rdr.ReadOptFixUInt16()

                Case &H4
                    Ntf.Antenna = CType(rdr.ReadOptFixUInt8(), Impinj.Antenna)

                Case &H5
                    Ntf.ReadCount = rdr.ReadOptFixUInt16()

                Case &H6
                    Ntf.FirstSeenAgo = rdr.ReadOptFixUInt32()

                Case &H7
                    Ntf.LastSeenAgo = rdr.ReadOptFixUInt32()

                Case &H8
                    Ntf.AccumStatus = CType(rdr.ReadOptFixUInt8(), InventoryNtf.AccumulationStatusCode)

                ' One unrecognised ID throws away the whole notification, including the mandatory
                ' fields already read.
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

        ' Of the optional fields, only the read data and antennas are shown; the read result,
        ' handle, counts, times and accumulation status are left out.
        Return String.Format("Inventory Ntf: {0}, {1}, {2}, {3:X4}h, {4:X4}h, {5}, {6}", _
                             EPCString, ModemIsHalted, RSSI, Gen2PC, EPCCRC, DataString, AntennaString)
    End Function

#End Region

End Class
End Namespace
