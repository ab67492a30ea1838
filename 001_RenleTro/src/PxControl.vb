' Runs a background thread that owns one PxComm reader connection, reached over Ethernet or a
' serial port. The thread turns queued ThreadTask requests and auto-scan flags into inventory
' passes, status checks and events. Callers on other threads use Start, StartTask and the scanning
' properties. The control thread dequeues tasks under a lock on mPxTasks, polls the
' ManualResetEvents without blocking, and raises StatusChange, RFIDTagsRead and
' ReaderInformationChange from its own thread. A failed read with a nonzero status code, or an
' exception, clears mIsConnected, and the next loop pass tries to reconnect.
Imports System.Threading
Imports RenleTro.RFID.TagSys.Px
Imports RenleTro.Logger

Public Class PxControl
#Region " Structures & Enumerations"
    ''' <summary>
    ''' Byte-backed states for the control thread. Stopped and Errored are only passed to
    ''' StatusChange; the loop never queues or dispatches them.
    ''' </summary>
    Public Enum ReaderTask As Byte
        Idle = 0
        Initializing = 1
        C270Inventory = 2
        ISOInventory = 3
        C270AutoInventory = 4
        ISOAutoInventory = 5
        SetOutput = 6
        GetIO = 7
        GetReaderStatus = 8
        AutoScanning = 9
        Stopped = 254
        Errored = 255
    End Enum
    ''' <summary>
    ''' A unit of work for the control thread. StartTask and the loop enqueue instances, and the
    ''' loop keeps the last one dequeued in mCurrentTask and switches on its Task.
    ''' </summary>
    Public Class ThreadTask
        Public InputstoMonitor As Byte
        Public OutputState As Boolean
        Public TimeOut As Integer = 0
        Public Task As ReaderTask
        ''' <summary>
        ''' Defaults to Idle, so a bare instance only makes the loop wait on the shutdown event.
        ''' </summary>
        Public Sub New()
            Task = ReaderTask.Idle
        End Sub
        Public Sub New(ByVal Task As ReaderTask)
            Me.Task = Task
        End Sub
    End Class
#End Region
    ''' <summary>
    ''' Milliseconds the Idle case waits on the shutdown event in each pass. Together with the
    ''' counter limit of 20, it gives a reader status check about every 5 seconds of idling.
    ''' </summary>
    Private Const ThreadSleep As Integer = 250
#Region " Private Variables"
    Private mIPAddress As String = "192.168.0.2"
    Private mIPPort As Integer = 4001
    Private mUserName As String = "root"
    Private mPassword As String = "YOUR_PASSWORD"

    Private WithEvents mP101 As New PxComm
    ''' <summary>
    ''' Serial port used when not Nothing. The IP constructors set it to Nothing, so P101InitEntry
    ''' takes the Ethernet path instead.
    ''' </summary>
    Private mComPort As String = "COM1"

    Private mControlName As String = "P101 Control"
    ''' <summary>
    ''' Last task taken from mPxTasks. Only the control thread replaces it, while CurrentTask reads
    ''' its Task from the callers' threads.
    ''' </summary>
    Private mCurrentTask As New ThreadTask
    Private mIsRunning As Boolean = False
    Private mIsConnected As Boolean = False

    ''' <summary>
    ''' Set by Stop and StopWithWait and checked at the top of each loop pass. It is cleared again
    ''' when the thread exits, so a later Start does not stop at once.
    ''' </summary>
    Private mStopRequested As Boolean = False
    Private mC270AutoScanning As Boolean = False
    Private mISOAutoScanning As Boolean = False
    Private mAutoScanning As Boolean = False

    'Thread Control
    Private mPxControlThread As System.Threading.Thread
    ''' <summary>
    ''' Created fresh in Start along with the three auto-scan events. Setting it ends the loop
    ''' either during the Idle wait or at the zero-timeout check at the end of a pass.
    ''' </summary>
    Private mShutdownP101ControlThread As ManualResetEvent
    Private mInputLevelChangeEvent As ManualResetEvent
    Private mC270AutoScanEvent As ManualResetEvent
    Private mISOAutoScanEvent As ManualResetEvent
    Private mAutoScanEvent As ManualResetEvent
    Private mPxTasks As Queue(Of ThreadTask)
    ''' <summary>
    ''' One reusable instance that the automatic-operations block enqueues: the same object goes
    ''' into the queue each time, with its Task field rewritten to the mode wanted.
    ''' </summary>
    Private mTask As New ThreadTask(ReaderTask.Idle)

    'Inputs 
    Private mInputsToMonitor As Byte = 0

#End Region

#Region " Constructors"
    ''' <summary>
    ''' Creates the task queue and the input-level event, and sets the application log to a daily
    ''' file with this base name. The shutdown and auto-scan events are left to Start.
    ''' </summary>
    Public Sub New()
        mPxTasks = New Queue(Of ThreadTask)
        mInputLevelChangeEvent = New ManualResetEvent(False)
        My.Application.Log.DefaultFileLogWriter.BaseFileName = "P101Control"
        My.Application.Log.DefaultFileLogWriter.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
    End Sub

    Public Sub New(ByVal IPAddress As String, ByVal Port As Integer, ByVal Name As String)
        Me.New()                        'Call Base New first
        Me.mIPAddress = IPAddress
        Me.mIPPort = Port
        mControlName = Name
        mComPort = Nothing              'No COM port: the thread connects to the IP address
    End Sub

    Public Sub New(ByVal IPAddress As String, ByVal IPPort As Integer, ByVal UserName As String, ByVal Password As String, ByVal Name As String)
        Me.New()                        'Call Base New first
        Me.mIPAddress = IPAddress
        Me.mIPPort = IPPort
        Me.mUserName = UserName
        Me.mPassword = Password
        Me.mControlName = Name
        mComPort = Nothing              'No COM port: the thread connects to the IP address
    End Sub

    ''' <summary>
    ''' Serial-port constructor. The address fields keep their defaults and are not used, because
    ''' mComPort is not Nothing.
    ''' </summary>
    Public Sub New(ByVal ComPort As String, ByVal Name As String)
        Me.New()                        'Call Base New first
        mControlName = Name
        mComPort = ComPort
    End Sub
#End Region

#Region "Public Properties"

    Public Property InputsToMonitor() As Byte
        Get
            Return mInputsToMonitor
        End Get
        Set(ByVal value As Byte)
            mInputsToMonitor = value
            mInputLevelChangeEvent.Set()
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal value As String)
            mIPAddress = value
        End Set
    End Property

    Public Property IPPort() As Integer
        Get
            Return mIPPort
        End Get
        Set(ByVal value As Integer)
            mIPPort = value
        End Set
    End Property

    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(ByVal value As String)
            mComPort = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mControlName
        End Get
        Set(ByVal value As String)
            mControlName = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            mUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return mIsRunning
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    ''' <summary>
    ''' Reads the shared mCurrentTask, which the control thread replaces on each dequeue, so the
    ''' value can change between calls.
    ''' </summary>
    Public ReadOnly Property CurrentTask() As ReaderTask
        Get
            Return mCurrentTask.Task
        End Get
    End Property

    ''' <summary>
    ''' mC270AutoScanEvent is only created in Start, so this setter relies on Start having run. True
    ''' makes the loop run a C270 inventory at the top of each pass and queue C270AutoInventory,
    ''' unless AutoScanning is on. False resets the event.
    ''' </summary>
    Public Property C270AutoScanning() As Boolean
        Get
            Return mC270AutoScanning
        End Get
        Set(ByVal value As Boolean)
            mC270AutoScanning = value
            If mC270AutoScanning Then
                mC270AutoScanEvent.Set()
            Else
                mC270AutoScanEvent.Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same scheme as C270AutoScanning, for ISO inventories, and it likewise needs Start first.
    ''' When the loop picks a marker to queue, it ranks below AutoScanning and C270AutoScanning.
    ''' </summary>
    Public Property ISOAutoScanning() As Boolean
        Get
            Return mISOAutoScanning
        End Get
        Set(ByVal value As Boolean)
            mISOAutoScanning = value
            If mISOAutoScanning Then
                mISOAutoScanEvent.Set()
            Else
                mISOAutoScanEvent.Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same scheme for the combined scan, which runs AutoScanThreadEntry on each pass. It has the
    ''' highest priority when the loop picks which marker task to queue.
    ''' </summary>
    Public Property AutoScanning() As Boolean
        Get
            Return mAutoScanning
        End Get
        Set(ByVal value As Boolean)
            mAutoScanning = value
            If mAutoScanning Then
                mAutoScanEvent.Set()
            Else
                mAutoScanEvent.Reset()
            End If
        End Set
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' All three events are raised on the control thread, so a slow handler delays the next loop
    ''' pass.
    ''' </summary>
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As PxControl, ByVal TagList As List(Of UInt64))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As PxControl, ByVal Status As ReaderTask)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As PxControl, ByVal ReaderInfo As String)

    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate
#End Region

#Region "Public Subs"
    ''' <summary>
    ''' Does nothing while a thread is running. StartTask is queued before the thread starts, so the
    ''' loop takes it on its first connected pass. The events are recreated here, so each run begins
    ''' with all of them unset.
    ''' </summary>
    Public Sub Start(ByVal StartTask As ThreadTask)
        If mIsRunning = False Then
            If mPxTasks Is Nothing Then
                mPxTasks = New Queue(Of ThreadTask)
            End If
            mPxTasks.Enqueue(StartTask)

            mShutdownP101ControlThread = New System.Threading.ManualResetEvent(False)
            mISOAutoScanEvent = New System.Threading.ManualResetEvent(False)
            mC270AutoScanEvent = New System.Threading.ManualResetEvent(False)
            mAutoScanEvent = New System.Threading.ManualResetEvent(False)

            mPxControlThread = New System.Threading.Thread(AddressOf P101ControlThreadEntry)
            mPxControlThread.Name = "P101 Control: " & mControlName
            ' The flag is set before Thread.Start, so a thread that exits at once leaves it False.
            mIsRunning = True
            mPxControlThread.Start()
        End If
    End Sub
    Public Sub Start()
        Me.Start(New ThreadTask(ReaderTask.Idle))
    End Sub
    ''' <summary>
    ''' Signals the thread and returns without waiting; IsRunning stays True until the loop has
    ''' exited.
    ''' </summary>
    Public Sub [Stop]()
        If mIsRunning = False Then Exit Sub

        AutoScanning = False
        mStopRequested = True

        mShutdownP101ControlThread.Set()
    End Sub

    ''' <summary>
    ''' Like Stop, but clears all three scan modes and blocks on Join until the thread has
    ''' disconnected and raised Stopped. The events fire on that thread, so a call from one of their
    ''' handlers would wait on itself forever.
    ''' </summary>
    Public Sub StopWithWait()
        If mIsRunning = False Then Exit Sub

        AutoScanning = False
        ISOAutoScanning = False
        C270AutoScanning = False
        mStopRequested = True

        mShutdownP101ControlThread.Set()
        mPxControlThread.Join()
    End Sub

    'Tasks
    Public Sub StartTask(ByVal Task As ThreadTask)
        ' Queue(Of T) is not synchronized, so the calling thread and the control thread both lock
        ' this queue.
        If mPxTasks IsNot Nothing Then
            SyncLock mPxTasks
                mPxTasks.Enqueue(Task)
            End SyncLock
        End If
    End Sub

    Public Sub SetOutput(ByVal OutputState As Boolean)
        Dim Task As New ThreadTask(ReaderTask.SetOutput)
        Task.OutputState = OutputState
        Me.StartTask(Task)
    End Sub

#Region "Thread Entries"
    ''' <summary>
    ''' Main loop of the control thread. While disconnected, a pass only tries to connect. Once
    ''' connected, a pass runs any signalled auto scans, takes at most one queued task, dispatches
    ''' on the current task, then queues a marker for the active scan mode. An escaping exception
    ''' ends the loop with Errored, and the code after the Try then disconnects and reports Stopped.
    ''' </summary>
    Private Sub P101ControlThreadEntry()
        Dim Counter As Integer = 0
        Try
            While mStopRequested = False
                If mIsConnected = False Then
                    'We aren't connected try to init the connection
                    mCurrentTask.Task = ReaderTask.Initializing
                    P101InitEntry()
                Else
                    ' Zero-timeout waits only test the events, so they add no delay; with several
                    ' modes on, each signalled scan runs in the same pass.
                    If mC270AutoScanEvent.WaitOne(0, False) Then
                        C270InventoryThreadEntry()
                    End If
                    If mISOAutoScanEvent.WaitOne(0, False) Then
                        ISOInventoryThreadEntry()
                    End If

                    If mAutoScanEvent.WaitOne(0, False) Then
                        AutoScanThreadEntry()
                    End If
                    'Let's check for a Task
                    Dim Dequeued As Boolean = False
                    ' The dequeue uses the same lock as StartTask. StatusChange is raised after
                    ' the lock is released, so it is not held while handlers run.
                    SyncLock mPxTasks
                        If mPxTasks.Count > 0 Then
                            mCurrentTask = mPxTasks.Dequeue
                            Dequeued = True
                        End If
                    End SyncLock
                    If Dequeued Then
                        RaiseEvent StatusChange(Me, mCurrentTask.Task)
                    End If

                    ' A dequeued task stays in mCurrentTask, so an inventory would repeat until
                    ' another dequeued task replaces it. With no scan mode on, the block below
                    ' queues Idle in the same pass, so the task normally runs once.
                    Select Case mCurrentTask.Task
                        Case ReaderTask.C270Inventory
                            Call C270InventoryThreadEntry()

                        Case ReaderTask.ISOInventory
                            Call ISOInventoryThreadEntry()

                        ' The auto modes do their work through the events at the top of the pass.
                        ' These markers only keep the block below from queuing the same marker
                        ' again.
                        Case ReaderTask.C270AutoInventory

                        Case ReaderTask.ISOAutoInventory

                        Case ReaderTask.AutoScanning

                        Case ReaderTask.GetReaderStatus
                            UpdateReaderInformationThreadEntry()

                        Case ReaderTask.Idle
                            ' The 250 ms wait both idles the thread and lets Stop end the loop
                            ' promptly.
                            If mShutdownP101ControlThread.WaitOne(ThreadSleep, False) Then
                                Exit While
                            End If
                            'Handle a true idle state
                            Counter += 1
                            ' Every 20 idle passes, about 5 seconds, UpdateReaderInfo serves as a
                            ' link check. On failure, the next pass goes back to P101InitEntry.
                            If Counter >= 20 Then
                                If mP101.UpdateReaderInfo() = False Then
                                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                                    mIsConnected = False
                                End If
                                Counter = 0
                            End If
                    End Select

                    'Handle Automatic operations
                    'NOTE: this isn't wildly inefficient but, if you need something really fast with low polling times you might want
                    '  to start a specialized thread to do this with real threading on a multiprocessor machine this kinda hack here is just dumb
                    SyncLock mPxTasks
                    ' Markers are chosen by priority: AutoScanning, then C270, then ISO, else
                    ' Idle. A marker is queued only when the current task differs, so a steady
                    ' mode does not fill the queue. Example: with only ISOAutoScanning on and the
                    ' current task Idle, ISOAutoInventory is queued; once it is dequeued, queuing
                    ' stops.
                    If mAutoScanning Then
                        If mCurrentTask.Task <> ReaderTask.AutoScanning Then
                            mTask.Task = ReaderTask.AutoScanning
                            mPxTasks.Enqueue(mTask)
                        End If
                    ElseIf mC270AutoScanning Then
                        If mCurrentTask.Task <> ReaderTask.C270AutoInventory Then
                            mTask.Task = ReaderTask.C270AutoInventory
                            mPxTasks.Enqueue(mTask)
                        End If
                    ElseIf mISOAutoScanning Then
                        If mCurrentTask.Task <> ReaderTask.ISOAutoInventory Then
                            mTask.Task = ReaderTask.ISOAutoInventory
                            mPxTasks.Enqueue(mTask)
                        End If
                    Else
                        If mCurrentTask.Task <> ReaderTask.Idle Then
                            mTask.Task = ReaderTask.Idle
                            mPxTasks.Enqueue(mTask)
                        End If
                    End If
                    End SyncLock
                End If

                ' Checked again without waiting, so a Stop during a connect attempt or a busy pass
                ' ends the loop before the next pass.
                If mShutdownP101ControlThread.WaitOne(0, False) Then
                    Exit While
                End If
            End While
        Catch ex As Exception
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
        End Try
        ' The flags are reset before Stopped is raised, so handlers see IsRunning as False and may
        ' call Start again.
        mIsConnected = False
        mIsRunning = False
        mStopRequested = False
        mP101.Disconnect()
        RaiseEvent StatusChange(Me, ReaderTask.Stopped)
    End Sub

    ''' <summary>
    ''' Connects by Ethernet when mComPort is Nothing, otherwise by serial at 38400 baud. Both
    ''' UpdateReaderInfo and TurnRFOn must succeed before mIsConnected is set; if either fails, the
    ''' flag stays False and the loop retries on its next pass.
    ''' </summary>
    Private Sub P101InitEntry()
        Dim [Continue] As Boolean = False
        Dim InputState(7), OutputState(7) As Boolean 'Set 8 outputs as the size here in case we instanctiated a hopper with 8 ports

        If mComPort Is Nothing Then mP101.ConnectEthernet(mIPAddress, mIPPort) Else mP101.Connect(mComPort, 38400)

        [Continue] = mP101.UpdateReaderInfo
        If [Continue] Then
            RaiseEvent ReaderInformationChange(Me, mP101.ReaderIdentification & " : " & mP101.FirmWareVersion)

            'Turn on RF
            [Continue] = mP101.TurnRFOn
        End If

        If [Continue] Then
            mIsConnected = True
        Else
            If mP101.LastStatusCode < 0 Then
            End If
        End If
    End Sub


#Region " Read Chip Actions"
    ''' <summary>
    ''' Runs one ISO inventory while connected. RFIDTagsRead is raised even after a failure or while
    ''' disconnected, possibly with an empty list.
    ''' </summary>
    Private Sub AutoScanThreadEntry()
        Dim Data As New List(Of UInt64)
        Dim TagList As New List(Of UInt64)
        Try
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        End Try

        Data.AddRange(TagList)
        If mIsConnected = True Then
            Try
                If mP101.ISOInventory(TagList) = False Then
                    If mP101.LastStatusCode <> 0 Then
                        RaiseEvent StatusChange(Me, ReaderTask.Errored)
                        mIsConnected = False
                    End If
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, ex.Message)
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                mIsConnected = False
            End Try
            Data.AddRange(TagList)
        End If

        RaiseEvent RFIDTagsRead(Me, Data)
    End Sub

    ''' <summary>
    ''' A False result with LastStatusCode 0 keeps the connection. A nonzero code or an exception
    ''' marks the reader disconnected. RFIDTagsRead is then raised with whatever TagList holds.
    ''' </summary>
    Private Sub C270InventoryThreadEntry()
        Dim TagList As New List(Of UInt64)
        Try
            If mP101.C270Inventory(TagList) = False Then
                If mP101.LastStatusCode <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    mIsConnected = False
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        End Try
        RaiseEvent RFIDTagsRead(Me, TagList)
    End Sub

    ''' <summary>
    ''' Same error handling as C270InventoryThreadEntry, using the ISO inventory command.
    ''' </summary>
    Private Sub ISOInventoryThreadEntry()
        Dim TagList As New List(Of UInt64)
        Try
            If mP101.ISOInventory(TagList) = False Then
                If mP101.LastStatusCode <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    mIsConnected = False
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        End Try

        RaiseEvent RFIDTagsRead(Me, TagList)
    End Sub

#End Region


    ''' <summary>
    ''' Handles a GetReaderStatus task. On success it reports identification and firmware joined by
    ''' " : "; on failure it reports Errored and drops the connection.
    ''' </summary>
    Private Sub UpdateReaderInformationThreadEntry()
        Dim InputState(7), OutputState(7) As Boolean 'Set 8 outputs as the size here in case we instanctiated a hopper with 8 ports

        If mP101.UpdateReaderInfo = False Then
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        Else
            RaiseEvent ReaderInformationChange(Me, mP101.ReaderIdentification & " : " & mP101.FirmWareVersion)
        End If
    End Sub

#End Region

#End Region

#Region " Helpers"

    ''' <summary>
    ''' Probes a port with its own short-lived PxComm, leaving the control thread's connection
    ''' alone. It returns True only when the port opens and UpdateReaderInfo answers. The default
    ''' probe rate is 115200, while P101InitEntry connects at 38400.
    ''' </summary>
    Public Shared Function DetectReader(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200) As Boolean
        Dim ReturnState As Boolean = False
        Dim Reader As New PxComm
        Try
            Reader.Connect(ComPort, BaudRate)

            If Reader.IsConnected = True Then

                'Attempt to GetReaderIdentification
                If Reader.UpdateReaderInfo = True Then
                    ReturnState = True
                Else
                    ReturnState = False
                End If
            Else
                ReturnState = False
            End If

            Reader.Disconnect()
            Reader = Nothing
        Catch ex As Exception
            ReturnState = False
            ' Reader is still set here, since the Nothing assignment follows Disconnect. Any error
            ' from this second Disconnect is ignored, so the probe returns False.
            If Reader IsNot Nothing Then
                Try
                    Reader.Disconnect()
                Catch
                End Try
            End If
        End Try
        Return ReturnState
    End Function
#End Region

End Class
