' Wraps an OpenNETCF RAPI connection to a Windows CE handheld, together with its ActiveSync
' monitor, behind one shared instance returned by GetInstance. Each file method connects RAPI
' first. It then checks the fixed handheld folder and the application's desktop folder before
' copying, deleting or listing files. ActiveSync and RAPI events from the library are re-raised as
' this class's own state-change events, and the latest ActiveSync state is kept in a field. Start
' and Stop only set running flags, and StopWithWait disconnects RAPI before calling Stop.
Imports OpenNETCF.Desktop.Communication
Imports System.Threading

Public Class ActiveSyncManager

    Public Enum RAPIStates
        Connected
        Disconnected
    End Enum

    Public Enum ActiveSyncStates
        Active
        Answer
        Disconnect
        [Error]
        Inactive
        IPChange
        Listening
        Terminated
    End Enum

    Public Enum FileRecordStatus
        NoTagXRefRecord
        UnknownDatabaseError
        Success
        FailedDatabase
        TagXRefDoesNotMatch
        MultipleRecordsTagXRef
        InvalidRecordFormat
    End Enum

    Public Enum FileRecordType
        MoveItem
        LocationUpdate
    End Enum

    Public Enum FileTransferStatus
        MoveItemsRetrieved
        MoveItemsNotPresent
        LocationUpdatesRetrieved
        LocationUpdatesNotPresent
        LocationFileSent
        LocationFileNotPresent
        LocationItemsFileSent
        LocationItemsFileNotPresent
        FileTransferError
    End Enum

    ''' <summary>
    ''' Every event passes the raising manager as sender, which is always the single shared
    ''' instance.
    ''' </summary>
    Public Delegate Sub ActiveSyncStateChangeDelegate(ByVal sender As ActiveSyncManager, ByVal State As ActiveSyncStates)
    Public Delegate Sub RAPIStateChangeDelegate(ByVal sender As ActiveSyncManager, ByVal State As RAPIStates)
    Public Delegate Sub FileTransferedDelegate(ByVal sender As ActiveSyncManager, ByVal FileStatus As FileTransferStatus)
    Public Delegate Sub FileRecordCompleteDelegate(ByVal sender As ActiveSyncManager, ByVal RecordType As FileRecordType, ByVal Record As String, ByVal Status As FileRecordStatus)

    Private Const IDLE_TIMEOUT As Integer = 3000
    Private Const VALID_TAG_ID_LENGTH As Integer = 16
    ''' <summary>
    ''' File names given to the copy, delete and list methods are appended to this folder directly,
    ''' so they must be bare names with no leading backslash.
    ''' </summary>
    Private Const HandHeldDirectory As String = "\program files\artifacttrac\"
    ''' <summary>
    ''' The application's folder with a trailing backslash, so FileName is simply concatenated;
    ''' because it is Public Shared, callers can reassign it before a copy.
    ''' </summary>
    Public Shared DesktopDirectory As String = My.Application.Info.DirectoryPath & "\"
    ''' <summary>
    ''' Created on first use of the class; the constructor is Protected, so GetInstance is how other
    ''' code reaches it, and every caller shares the one RAPI object.
    ''' </summary>
    Private Shared mAsyncMgr As ActiveSyncManager = New ActiveSyncManager

    Public Event ActiveSyncStateChange As ActiveSyncStateChangeDelegate
    Public Event RAPIStateChange As RAPIStateChangeDelegate
    Public Event FileTransfered As FileTransferedDelegate
    Public Event FileRecordComplete As FileRecordCompleteDelegate

    ''' <summary>
    ''' Stays Inactive until the first ActiveSync event arrives; only the handlers below change it.
    ''' </summary>
    Private mAsyncState As ActiveSyncStates = ActiveSyncStates.Inactive
    Private mLockObj As Object = New Object
    Private WithEvents mRAPI As RAPI
    Private WithEvents mASync As ActiveSync
    Private mIsRunning As Boolean = False
    Private mStopRequested As Boolean = False
    Private mShutDownThread As ManualResetEvent
    Private mGetMoveItemsFileEvent As ManualResetEvent
    Private mGetLocationUpdatesFileEvent As ManualResetEvent
    Private mSendFilesEvent As ManualResetEvent
    Private mCurrentMoveFileName As String
    Private mCurrentLocationFileName As String

    ''' <summary>
    ''' Returns the full desktop path when the file was copied, or an empty string when the device
    ''' file is absent or the user declines replacement. For example, with "a.xml" already on the
    ''' desktop and ConfirmReplacement True, answering No returns "". With ConfirmReplacement False
    ''' the desktop file is overwritten, because the copy passes True for overwrite.
    ''' </summary>
    Public Function CopyFileToDesktop(ByVal FileName As String, ByVal ConfirmReplacement As Boolean) As String
        Dim DialogResult As Integer
        Dim CopyFile As Boolean = True

        Try
            ' Connect(True) runs before every device check, so this works whether or not
            ' RAPIConnect was called earlier.
            mRAPI.Connect(True)

            If mRAPI.DeviceFileExists(ActiveSyncManager.HandHeldDirectory & FileName) Then
                If IO.File.Exists(DesktopDirectory & FileName) Then
                    If ConfirmReplacement Then
                        DialogResult = MsgBox("This file already exists on the desktop, would you like to replace it?" & vbCrLf & FileName, MsgBoxStyle.YesNo, "Confirm Replacement")
                        If DialogResult = MsgBoxResult.No Then CopyFile = False
                    End If
                End If
            Else
                CopyFile = False
            End If

            If CopyFile Then
                mRAPI.CopyFileFromDevice(DesktopDirectory & FileName, ActiveSyncManager.HandHeldDirectory & FileName, True)
                CopyFileToDesktop = DesktopDirectory & FileName
            Else
                CopyFileToDesktop = ""
            End If

        Catch ex As Exception
            ' Any RAPI or IO failure is rethrown wrapped, with the original kept as
            ' InnerException, so callers must catch it.
            Throw New Exception("Error copying file to the desktop", ex)
        End Try

    End Function

    ''' <summary>
    ''' Works like CopyFileToDesktop in the other direction: the desktop file must exist, and a
    ''' device copy is overwritten unless the user answers No. The result is the device path, or an
    ''' empty string when nothing was copied.
    ''' </summary>
    Public Function CopyFileToHandHeld(ByVal FileName As String, _
                                       ByVal ConfirmReplacement As Boolean) As String

        Dim DialogResult As Integer
        Dim CopyFile As Boolean = True

        Try
            mRAPI.Connect(True)

            If IO.File.Exists(DesktopDirectory & FileName) Then
                'file exists on desktop
                If mRAPI.DeviceFileExists(ActiveSyncManager.HandHeldDirectory & FileName) Then
                    'file exists on desktop and on handheld
                    If ConfirmReplacement Then
                        'user wants to see If they should replace
                        DialogResult = MsgBox("This file already exists on the device, would you like to replace it?" & vbCrLf & FileName, MsgBoxStyle.YesNo, "Confirm replacement")
                        If DialogResult = MsgBoxResult.No Then CopyFile = False
                    Else
                        'just replace it
                        CopyFile = True
                    End If
                End If
            Else
                'file not on desktop
                CopyFile = False
            End If

            If CopyFile Then
                mRAPI.CopyFileToDevice(DesktopDirectory & FileName, ActiveSyncManager.HandHeldDirectory & FileName, True)
                CopyFileToHandHeld = ActiveSyncManager.HandHeldDirectory & FileName
            Else
                CopyFileToHandHeld = ""
            End If

        Catch ex As Exception
            Throw New Exception("Error copying file to the handheld", ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the file existed and was deleted. A missing file leaves the
    ''' function's default of False, and any RAPI error is caught and also gives False.
    ''' </summary>
    Public Function DeleteFileFromHandHeld(ByVal FileName As String) As Boolean

        Try
            mRAPI.Connect(True)

            If mRAPI.DeviceFileExists(ActiveSyncManager.HandHeldDirectory & FileName) Then
                mRAPI.DeleteDeviceFile(ActiveSyncManager.HandHeldDirectory & FileName)
                DeleteFileFromHandHeld = True
            End If

        Catch ex As Exception
            DeleteFileFromHandHeld = False
        End Try

    End Function

    ''' <summary>
    ''' Collects the bare names of .xml files in the handheld folder. When EnumFiles returns
    ''' Nothing, a message is shown and an empty list is returned. On an exception a message box is
    ''' shown and the function returns Nothing, so callers should check for Nothing as well as for
    ''' an empty list.
    ''' </summary>
    Public Function ListHHFiles() As List(Of String)
        Dim FileList As FileList
        Dim HH_FileNames As List(Of String) = New List(Of String)

        Try
            mRAPI.Connect(True)
            FileList = mRAPI.EnumFiles(ActiveSyncManager.HandHeldDirectory & "*.xml")
            If Not IsNothing(FileList) Then
                For Each HandHeldFile As FileInformation In FileList
                    HH_FileNames.Add(HandHeldFile.FileName)
                Next
            End If

            If FileList Is Nothing Then
                MsgBox("No files found on handheld to synchronize")
            End If

            Return HH_FileNames
        Catch ex As Exception
            MsgBox("Error listing files on hendheld:  " & ex.Message)
        End Try
    End Function

    Public Shared Function GetInstance() As ActiveSyncManager
        Return mAsyncMgr
    End Function

    ''' <summary>
    ''' Returns False when the RAPI object was never created; otherwise it asks the library whether
    ''' a device is attached, without connecting.
    ''' </summary>
    Public ReadOnly Property IsDevicePresent() As Boolean
        Get
            If mRAPI Is Nothing Then
                Return False
            Else
                Return mRAPI.DevicePresent
            End If
        End Get
    End Property

    Public ReadOnly Property ActiveSyncState() As ActiveSyncStates
        Get
            Return mAsyncState
        End Get
    End Property

    ''' <summary>
    ''' The guard stops repeated calls from reconnecting an open session; unlike the file methods,
    ''' this calls Connect without arguments.
    ''' </summary>
    Public Sub RAPIConnect()
        If Not mRAPI.Connected Then mRAPI.Connect()
    End Sub

    Public Sub RAPIDisconnect()
        If mRAPI.Connected Then mRAPI.Disconnect()
    End Sub

    ''' <summary>
    ''' A second Start while already running changes nothing.
    ''' </summary>
    Public Sub Start()
        If Not mIsRunning Then
            mStopRequested = False
            mIsRunning = True
        End If
    End Sub

    Public Sub [Stop]()
        mStopRequested = True
        mIsRunning = False
    End Sub

    ''' <summary>
    ''' Closes the device session as well as clearing the running flags, which plain Stop leaves
    ''' open.
    ''' </summary>
    Public Sub StopWithWait()
        RAPIDisconnect()
        [Stop]()
    End Sub

    ''' <summary>
    ''' Each ActiveSync handler stores the new state before raising the event, so a subscriber that
    ''' reads ActiveSyncState sees the new value.
    ''' </summary>
    Private Sub mActivesync_Active() Handles mASync.Active
        mAsyncState = ActiveSyncStates.Active
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Answer() Handles mASync.Answer
        mAsyncState = ActiveSyncStates.Answer
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Disconnect() Handles mASync.Disconnect
        mAsyncState = ActiveSyncStates.Disconnect
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Error() Handles mASync.Error
        mAsyncState = ActiveSyncStates.Error
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Inactive() Handles mASync.Inactive
        mAsyncState = ActiveSyncStates.Inactive
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    ''' <summary>
    ''' Subscribers receive only the IPChange state; the address is not part of the event arguments.
    ''' </summary>
    Private Sub mActivesync_IPChange(ByVal IP As Integer) Handles mASync.IPChange
        mAsyncState = ActiveSyncStates.IPChange
        Dim newIP As String = ActiveSync.IntToDottedIP(IP)
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Listen() Handles mASync.Listen
        mAsyncState = ActiveSyncStates.Listening
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    Private Sub mActivesync_Terminated() Handles mASync.Terminated
        mAsyncState = ActiveSyncStates.Terminated
        RaiseEvent ActiveSyncStateChange(Me, mAsyncState)
    End Sub

    ''' <summary>
    ''' RAPI connection changes are forwarded without being stored here; the library's Connected and
    ''' DevicePresent values are read live instead.
    ''' </summary>
    Private Sub mRAPI_RAPIConnected() Handles mRAPI.RAPIConnected
        RaiseEvent RAPIStateChange(Me, RAPIStates.Connected)
    End Sub

    Private Sub mRAPI_RAPIDisconnected() Handles mRAPI.RAPIDisconnected
        RaiseEvent RAPIStateChange(Me, RAPIStates.Disconnected)
    End Sub

    ''' <summary>
    ''' The ActiveSync object comes from the new RAPI instance, and both WithEvents fields must be
    ''' set here for their Handles clauses to attach.
    ''' </summary>
    Protected Sub New()
        mIsRunning = False
        mStopRequested = False
        mRAPI = New RAPI()
        mASync = mRAPI.ActiveSync
    End Sub

End Class
