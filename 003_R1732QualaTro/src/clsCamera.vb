' Lets the user pick a WIA video device, records its descriptive properties, and captures a JPEG
' picture from it into the first free numbered file under a per-user folder. GetDevice must
' succeed before GrabPic, because GrabPic uses SelectedDevice, which only GetDevice sets. The
' constructor sets SavePath. GrabPic reads the JPEG format identifier from the registry and
' transfers the captured item in that format. It then saves the image to disk and keeps its bytes
' in CameraMemoryStream.
Imports System.Drawing.Bitmap
Imports System.IO

Public Class clsCamera
    Private _SelectedDevice As WIA.Device
    Private _SavePath As String
    Private _DeviceName As String
    Private _DeviceDesc As String
    Private _DeviceMfg As String
    Private _DeviceWIAVersion As String
    Private _DeviceDriver As String
    ''' <summary>
    ''' Holds the bytes of the most recently transferred image and is replaced on every pass of
    ''' GrabPic's save loop.
    ''' </summary>
    Private _CameraMemoryStream As MemoryStream

    Public Property SelectedDevice() As WIA.Device
        Get
            Return _SelectedDevice
        End Get
        Set(ByVal Value As WIA.Device)
            _SelectedDevice = Value
        End Set
    End Property
    Public Property SavePath() As String
        Get
            Return _SavePath
        End Get
        Set(ByVal Value As String)
            _SavePath = Value
        End Set
    End Property
    Public Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
        Set(ByVal Value As String)
            _DeviceName = Value
        End Set
    End Property
    Public Property DeviceMfg() As String
        Get
            Return _DeviceMfg
        End Get
        Set(ByVal Value As String)
            _DeviceMfg = Value
        End Set
    End Property
    Public Property DeviceDesc() As String
        Get
            Return _DeviceDesc
        End Get
        Set(ByVal Value As String)
            _DeviceDesc = Value
        End Set
    End Property
    Public Property DeviceWIAVersion() As String
        Get
            Return _DeviceWIAVersion
        End Get
        Set(ByVal Value As String)
            _DeviceWIAVersion = Value
        End Set
    End Property
    Public Property DeviceDriver() As String
        Get
            Return _DeviceDriver
        End Get
        Set(ByVal Value As String)
            _DeviceDriver = Value
        End Set
    End Property
    Public Property CameraMemoryStream() As MemoryStream
        Get
            Return _CameraMemoryStream
        End Get
        Set(ByVal Value As MemoryStream)
            _CameraMemoryStream = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True when the dialog finishes without an exception, even if no device came back.
    ''' Returns False after any exception, with DeviceName set to a message in both no-device cases.
    ''' </summary>
    Public Function GetDevice() As Boolean
        Dim dialog As New WIA.CommonDialogClass
        Try
            Dim CameraDevice As WIA.Device

            'This section allows us to select the device
            CameraDevice = dialog.ShowSelectDevice(WIA.WiaDeviceType.VideoDeviceType, False, True)

            If CameraDevice IsNot Nothing Then
                ' Only the five listed property names are copied; unmatched names leave the
                ' earlier values in place, so values from a previous selection can survive.
                For Each prop As WIA.Property In CameraDevice.Properties
                    Select Case prop.Name()
                        Case "Manufacturer"
                            DeviceMfg = prop.Value.ToString
                        Case "Description"
                            DeviceDesc = prop.Value.ToString
                        Case "Name"
                            DeviceName = prop.Value.ToString
                        Case "WIA Version"
                            DeviceWIAVersion = prop.Value.ToString
                        Case "Driver Version"
                            DeviceDriver = prop.Value.ToString
                    End Select
                Next
                Me.SelectedDevice = CameraDevice
            Else
                ' SelectedDevice is left unchanged here, so a device chosen by an earlier call
                ' stays in use.
                DeviceName = "No WIA Devices Found!"
            End If
            Return True
        Catch ex As Exception
            If ex.Message <> "Exception from HRESULT: 0x80210015" Then 'If the user just clicks cancel, don't throw the error
                MessageBox.Show("Problem! " & ex.Message, "Problem Loading Device", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            End If
            ' SelectedDevice keeps any earlier value after a failure, and only DeviceName is
            ' overwritten.
            DeviceName = "No WIA Devices Found!"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only after a transfer in the JPEG format; returns the Boolean default False if
    ''' the capture command fails or no offered format matches.
    ''' </summary>
    Public Function GrabPic() As Boolean

        Dim item As WIA.Item
        Dim ext As String

        Try
            'This takes the picture using the camera's onboard capture software (slow)
            item = Me.SelectedDevice.ExecuteCommand("{AF933CAC-ACAD-11D2-A093-00C04F72DC3C}")

        Catch ex As Exception
            MessageBox.Show("Problem Taking Picture. Please make sure that the camera is plugged in and is not in use by another application. " & vbCrLf & "Extra Info:" & ex.Message, "Problem Grabbing Picture", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        End Try
        Dim rkey As Microsoft.Win32.RegistryKey
        ' The FormatGUID read here is compared as a string against each entry of item.Formats to
        ' find the JPEG format.
        rkey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\{D2923B86-15F1-46FF-A19A-DE825F919576}\SupportedExtension\.jpg")
        ext = rkey.GetValue("FormatGUID")
        rkey.Close()

        For Each i As String In item.Formats
            ' Only a format equal to the JPEG identifier is transferred; other formats are
            ' skipped.
            If i = ext Then

                ' Now, it is time to fetch the image from there to some certain location on your hard disk
                Dim image As WIA.ImageFile = item.Transfer(i)
                ' Tries SavePath & "1.jpg", then "2.jpg", and so on. For example, if 1.jpg and
                ' 2.jpg exist, the image is saved as 3.jpg and the loop ends at its next check.
                Dim SaveNum As Integer = 1
                Dim CreatingPic As Boolean = True
                While CreatingPic = True

                    Dim SaveNumStr As String = SaveNum.ToString
                    Dim SaveFile As String = SavePath & SaveNumStr & ".jpg"

                    If IO.File.Exists(SaveFile) = False Then
                        image.SaveFile(SaveFile)
                        CreatingPic = False
                    End If


                    ' Runs on every pass, including passes over names that already exist, so the
                    ' stream always ends up holding the transferred image's bytes.
                    Me.CameraMemoryStream = New IO.MemoryStream(image.FileData.BinaryData)
                    SaveNum = SaveNum + 1

                    ' Sets the function's return value without leaving the loop; the loop ends
                    ' when CreatingPic becomes False.
                    GrabPic = True
                End While
            End If
        Next
    End Function

    ''' <summary>
    ''' The trailing backslash on SavePath lets GrabPic append the number and extension directly.
    ''' </summary>
    Public Sub New()
        'Gets application local data directory and appends a folder called 'Card Picture Files' to the end.
        'This is where the photos will be stored.
        SavePath = System.Windows.Forms.Application.LocalUserAppDataPath & "\Card Picture Files\"

    End Sub
End Class
