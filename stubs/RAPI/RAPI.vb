' Stand-in for OpenNETCF.Desktop.Communication (RAPI and ActiveSync, to a Windows Mobile handheld
' through Windows' rapi.dll), which can't be had here. Only the members that GardeNix
' ActiveSyncManager calls are here. A local folder stands in for the handheld's file system:
' RAPI.DeviceFolder (from the environment variable RAPI_DEVICE_FOLDER, else <temp>/handheld). The
' handheld is docked while that folder exists, and a device path such as \program files\a.xml names
' a file under it. ActiveSync watches the folder and raises its events as the handheld is docked and
' taken away; RAPI raises RAPIConnected and RAPIDisconnected as it connects and disconnects.
Imports System.IO
Imports System.Threading

Namespace OpenNETCF.Desktop.Communication

    Public Class RAPI
        Public Shared DeviceFolder As String = If(Environment.GetEnvironmentVariable("RAPI_DEVICE_FOLDER"), Path.Combine(Path.GetTempPath(), "handheld"))

        Public Event RAPIConnected()
        Public Event RAPIDisconnected()

        Private mConnected As Boolean

        Public Sub New()
            ' The RAPI session ends when the handheld is taken away.
            AddHandler ActiveSync.Disconnect, AddressOf Disconnect
        End Sub

        Public ReadOnly Property ActiveSync As New ActiveSync()

        Public ReadOnly Property Connected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        Public ReadOnly Property DevicePresent As Boolean
            Get
                Return Directory.Exists(DeviceFolder)
            End Get
        End Property

        Public Sub Connect(Optional ByVal WaitForInit As Boolean = True)
            If mConnected Then Return
            If Not DevicePresent Then Throw New IOException("No handheld is connected (" & DeviceFolder & " is missing).")
            mConnected = True
            RaiseEvent RAPIConnected()
        End Sub

        Public Sub Disconnect()
            If Not mConnected Then Return
            mConnected = False
            RaiseEvent RAPIDisconnected()
        End Sub

        Public Function DeviceFileExists(ByVal RemoteFileName As String) As Boolean
            Return File.Exists(OnDevice(RemoteFileName))
        End Function

        Public Sub CopyFileFromDevice(ByVal LocalFileName As String, ByVal RemoteFileName As String, ByVal Overwrite As Boolean)
            File.Copy(OnDevice(RemoteFileName), LocalFileName, Overwrite)
        End Sub

        Public Sub CopyFileToDevice(ByVal LocalFileName As String, ByVal RemoteFileName As String, ByVal Overwrite As Boolean)
            File.Copy(LocalFileName, OnDevice(RemoteFileName), Overwrite)
        End Sub

        Public Sub DeleteDeviceFile(ByVal RemoteFileName As String)
            File.Delete(OnDevice(RemoteFileName))
        End Sub

        ''' <summary>The files that a device path with wildcards in its last part names; Nothing when none does.</summary>
        Public Function EnumFiles(ByVal FileName As String) As FileList
            Dim local = OnDevice(FileName)
            Dim folder As New DirectoryInfo(Path.GetDirectoryName(local))
            If Not folder.Exists Then Return Nothing
            Dim found As New FileList()
            For Each f In folder.GetFiles(Path.GetFileName(local))
                found.Add(New FileInformation(f.Name))
            Next
            Return If(found.Count = 0, Nothing, found)
        End Function

        ''' <summary>The local path of a device path.</summary>
        Private Function OnDevice(ByVal RemoteFileName As String) As String
            If Not mConnected Then Throw New IOException("RAPI is not connected.")
            Return Path.Combine(DeviceFolder, RemoteFileName.TrimStart("\"c).Replace("\"c, Path.DirectorySeparatorChar))
        End Function
    End Class

    Public Class ActiveSync
        Public Event Active()
        Public Event Answer()
        Public Event Disconnect()
        Public Event [Error]()
        Public Event Inactive()
        Public Event IPChange(ByVal IP As Integer)
        Public Event Listen()
        Public Event Terminated()

        Private mDocked As Boolean

        Friend Sub New()
            Call New Thread(AddressOf Watch) With {.IsBackground = True, .Name = "ActiveSync"}.Start()
        End Sub

        ''' <summary>Docked: ActiveSync answers, gets the handheld's address and goes active. Taken away:
        ''' it disconnects and goes inactive.</summary>
        Private Sub Watch()
            Do
                Dim docked = Directory.Exists(RAPI.DeviceFolder)
                If docked <> mDocked Then
                    mDocked = docked
                    If docked Then
                        RaiseEvent Answer()
                        RaiseEvent IPChange(BitConverter.ToInt32(Net.IPAddress.Loopback.GetAddressBytes(), 0))
                        RaiseEvent Active()
                    Else
                        RaiseEvent Disconnect()
                        RaiseEvent Inactive()
                    End If
                End If
                Thread.Sleep(100)
            Loop
        End Sub

        ''' <summary>The address as ActiveSync hands it over, first byte lowest, in dotted form.</summary>
        Public Shared Function IntToDottedIP(ByVal IP As Integer) As String
            Return New Net.IPAddress(BitConverter.GetBytes(IP)).ToString()
        End Function
    End Class

    Public Class FileList
        Inherits List(Of FileInformation)
    End Class

    Public Class FileInformation
        Public ReadOnly Property FileName As String

        Friend Sub New(ByVal FileName As String)
            Me.FileName = FileName
        End Sub
    End Class

End Namespace
