' Stand-in for WIA, the Windows Image Acquisition COM library (a camera behind it), which can't be
' had here. Only the members that clsCamera calls are here. There is one video device, a camera
' whose Take Picture command shoots a JPEG of a scene it draws itself. Like the WIA install, it
' registers the JPEG format that clsCamera looks up (HKCR\CLSID\{D2923B86-...}\SupportedExtension\.jpg).
Imports System.Drawing.Imaging
Imports System.IO

Public Enum WiaDeviceType
    UnspecifiedDeviceType = 0
    ScannerDeviceType = 1
    CameraDeviceType = 2
    VideoDeviceType = 3
End Enum

Public Class CommonDialogClass
    ''' <summary>With one device of the type asked for, it is chosen without asking.</summary>
    Public Function ShowSelectDevice(Optional ByVal DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType,
                                     Optional ByVal AlwaysSelectDevice As Boolean = False,
                                     Optional ByVal CancelError As Boolean = False) As Device
        If DeviceType = WiaDeviceType.VideoDeviceType OrElse DeviceType = WiaDeviceType.UnspecifiedDeviceType Then Return New Device()
        If CancelError Then Throw New Runtime.InteropServices.COMException("Exception from HRESULT: 0x80210015", &H80210015)
        Return Nothing
    End Function
End Class

Public Class [Property]
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As Object
    Friend Sub New(ByVal Name As String, ByVal Value As Object)
        Me.Name = Name
        Me.Value = Value
    End Sub
End Class

Public Class Device
    Public Const TakePicture As String = "{AF933CAC-ACAD-11D2-A093-00C04F72DC3C}"
    Private Shared mShots As Integer

    Public ReadOnly Property Properties As New List(Of [Property]) From {
        New [Property]("Name", "Loopback Video Camera"), New [Property]("Manufacturer", "stand-in"),
        New [Property]("Description", "WIA video device stand-in"), New [Property]("WIA Version", "2.0"),
        New [Property]("Driver Version", "1.0")}

    Shared Sub New()
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("CLSID\{D2923B86-15F1-46FF-A19A-DE825F919576}\SupportedExtension\.jpg").SetValue("FormatGUID", FormatID.wiaFormatJPEG)
    End Sub

    Public Function ExecuteCommand(ByVal CommandID As String) As Item
        If CommandID <> TakePicture Then Throw New Runtime.InteropServices.COMException("Unsupported command " & CommandID)
        mShots += 1
        Using Shot As New Bitmap(640, 480)
            Using G As Graphics = Graphics.FromImage(Shot)
                G.Clear(Color.SteelBlue)
                G.DrawString("Shot " & mShots & " at " & Now.ToString("HH:mm:ss"), SystemFonts.DefaultFont, Brushes.White, 10, 10)
            End Using
            Dim Jpeg As New MemoryStream()
            Shot.Save(Jpeg, ImageFormat.Jpeg)
            Return New Item(Jpeg.ToArray())
        End Using
    End Function
End Class

Public Class FormatID
    Public Const wiaFormatJPEG As String = "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
End Class

Public Class Item
    Private ReadOnly mJpeg As Byte()
    Friend Sub New(ByVal Jpeg As Byte())
        mJpeg = Jpeg
    End Sub
    Public ReadOnly Property Formats As New List(Of String) From {FormatID.wiaFormatJPEG}
    Public Function Transfer(Optional ByVal FormatID As String = WIA.FormatID.wiaFormatJPEG) As ImageFile
        If Not Formats.Contains(FormatID) Then Throw New Runtime.InteropServices.COMException("Unsupported format " & FormatID)
        Return New ImageFile(mJpeg)
    End Function
End Class

Public Class Vector
    Public ReadOnly Property BinaryData As Byte()
    Friend Sub New(ByVal Data As Byte())
        BinaryData = Data
    End Sub
End Class

Public Class ImageFile
    Public ReadOnly Property FileData As Vector
    Friend Sub New(ByVal Data As Byte())
        FileData = New Vector(Data)
    End Sub
    Public Sub SaveFile(ByVal Filename As String)
        File.WriteAllBytes(Filename, FileData.BinaryData)
    End Sub
End Class
