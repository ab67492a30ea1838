' Holds a reader's identity and version details as plain text fields, with no parsing or
' validation of its own.
Namespace RFID.TriQuint
Friend Class ReaderInformation
    Public DeviceModelNumber As String
    Public DeviceSerialNumber As String
    Public HardwareVersion As String
    Public ManufactureDate As String
    Public ManufacturerName As String
    Public FirmwareVersion As String
    Public BootloaderVersion As String
End Class
End Namespace
