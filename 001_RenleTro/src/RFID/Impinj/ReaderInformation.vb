' Holds the four 32-bit values a Mach1 reader reports about itself and formats them; each version
' field goes through Mach1Misc.UInt32ToVersionStr, and the uptime is read as seconds.
Namespace RFID.Impinj
<CLSCompliant(False)>
Public Structure ReaderInformation
    Public SoftwareVersion As UInt32
    Public FirmwareVersion As UInt32
    Public FPGAVersion As UInt32
    Public Uptime As UInt32

    Public ReadOnly Property SoftwareVersionAsString() As String
        Get
            Return Mach1Misc.UInt32ToVersionStr(SoftwareVersion, False)
        End Get
    End Property
    Public ReadOnly Property FirmwareVersionAsString() As String
        Get
            Return Mach1Misc.UInt32ToVersionStr(FirmwareVersion, False)
        End Get
    End Property
    Public ReadOnly Property FPGAVersionAsString() As String
        Get
            Return Mach1Misc.UInt32ToVersionStr(FPGAVersion, False)
        End Get
    End Property
    Public ReadOnly Property UptimeAsTimespan() As TimeSpan
        Get
            ' For example, Uptime 90061 is 1 day, 1 hour, 1 minute and 1 second, which ToString
            ' prints as 1.01:01:01.
            Return TimeSpan.FromSeconds(Uptime)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0}, {1}, {2}, {3}", _
                             SoftwareVersionAsString, _
                             FirmwareVersionAsString, _
                             FPGAVersionAsString, _
                             UptimeAsTimespan)
    End Function
End Structure
End Namespace
