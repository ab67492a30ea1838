' Drives an RFID reader from a background worker. ThreadMain loops, retrying S00xInitEntry until
' the reader connects, then drains queued ControlCommands and, while auto-scanning, runs one ISO
' inventory per pass. Callers never touch the reader directly: the AutoScanning setter only
' enqueues a command, and results come back through events raised on the worker thread. Between
' passes the loop waits on shutdown, the command queue or the auto-scan event, and a wake-up
' timeout triggers a reader info poll as a heartbeat. mIsConnected is the shared flag that
' failures in the inventory, status and heartbeat steps clear, so the next pass reconnects.
Imports System.IO.Ports
Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports RenleTro.RFID.ISO15693
Imports RenleTro.Communications
Imports System.Collections.Generic

Namespace RFID.TagSys.S002

    Public Class S002Control
        Inherits RenleTro.Threading.ThreadManager


#Region "Class Definition"
        Private Const ThreadSleep As Integer = 250
        Public Event RFIDTagsRead As RFIDTagsReadDelegate
        Public Event StatusChange As StatusChangeDelegate
        Public Event InputLevelChange As InputLevelChangeDelegate
        Public Event GetIOLevel As GetIOLevelDelegate
        Public Event ReaderInformationChange As ReaderInformationChangeDelegate
        Public Event ISOTagIdRead As ISOTagIdReadDelegate
        Private Const CLASS_NAME As String = "S00x Control"
        Private Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
        Private Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
        Private Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 10000


#End Region

#Region "Member Variables"
        ''' <summary>
        ''' This is the timeout for the WaitAny in ThreadMain. When it elapses with nothing
        ''' signalled, the loop polls reader info to check the link.
        ''' </summary>
        Private mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS

        Private mS002 As New S002Comm
        Private mComPort As String = "COM1"
        Private mErrorCode As Integer
        Private mErrorMessage As String
        Private mCurrentTask As New ThreadTask
        ''' <summary>
        ''' It is filled from caller threads by the AutoScanning setter and dequeued only in
        ''' ThreadMain. Its WaitDequeue handle is one of the handles the loop waits on.
        ''' </summary>
        Private mCommandQueue As BlockingQueue(Of ControlCommands)
        Private mIsConnected As Boolean = False
        Private mAutoScanning As Boolean = False
        Private mS00xControlThread As Thread
        ''' <summary>
        ''' This is a manual-reset event, so once set it stays signalled. WaitAny then returns at
        ''' once on every pass and inventories run back to back until AutoScanStop or shutdown
        ''' resets it.
        ''' </summary>
        Private mAutoScanEvent As System.Threading.ManualResetEvent
#End Region

#Region "Construction / Destruction"

        Public Sub New()
            MyBase.New()
            mCommandQueue = New BlockingQueue(Of ControlCommands)(5)
            mAutoScanEvent = New System.Threading.ManualResetEvent(False)
        End Sub

        Public Sub New(ComPort As String)
            Me.New()
            mComPort = ComPort
        End Sub

#End Region

        ''' <summary>
        ''' This runs on the worker thread only. Start and stop act only when mAutoScanning actually
        ''' flips, so two queued starts raise a single AutoInventory event. ReadTagData and
        ''' WriteTagData do nothing here. GetReaderStatus polls the reader and raises
        ''' ReaderInformationChange or Errored.
        ''' </summary>
        Private Sub ProcessCommandQueue(CMD As ControlCommands)
            Select Case CMD
                Case ControlCommands.AutoScanStart
                    If mAutoScanning = False Then
                        mAutoScanning = True
                        RaiseEvent StatusChange(Me, ReaderTask.AutoInventory)
                        mAutoScanEvent.Set()
                    End If
                Case ControlCommands.AutoScanStop
                    ' The event is reset before the flag is checked, so a stop always halts
                    ' back-to-back passes, even when the flag is already false.
                    mAutoScanEvent.Reset()
                    If mAutoScanning = True Then
                        mAutoScanning = False
                        RaiseEvent StatusChange(Me, ReaderTask.Idle)
                    End If
                Case ControlCommands.ReadTagData
                Case ControlCommands.WriteTagData
                Case ControlCommands.GetReaderStatus
                    UpdateReaderInformationThreadEntry()
            End Select
        End Sub

#Region "Threading Events"
        Protected Overrides Sub ThreadMain()
            Dim WaitIndex As Integer = 0
            Dim bShutdown As Boolean = False
            ' WaitAny returns the lowest signalled index, so shutdown (0) beats queued commands
            ' (1), and those beat auto-scan (2). On timeout it returns 258, which is
            ' WaitHandle.WaitTimeout.
            Dim WaitHandles() As WaitHandle = {ShutdownEvent, mCommandQueue.WaitDequeue, mAutoScanEvent}
            Dim bConnected As Boolean
            Do
                Try
                    ' Until the reader is connected, each pass only retries initialisation. Queued
                    ' commands stay in the queue until a later pass finds the reader connected.
                    If mIsConnected = False Then
                        S00xInitEntry()
                    Else
                        ' All queued commands are drained before the inventory. A stop queued
                        ' during a scan therefore takes effect before the next inventory starts.
                        While Not mCommandQueue.IsEmpty
                            ProcessCommandQueue(mCommandQueue.Dequeue)
                        End While

                        If mAutoScanning = True Then
                            ISOInventoryThreadEntry()
                        End If
                    End If

                    ' This 100 ms shutdown check paces every pass, including back-to-back
                    ' inventories while mAutoScanEvent stays set.
                    If ShutdownEvent.WaitOne(100, False) = True Then
                        If mAutoScanning = True Then
                            mAutoScanEvent.Reset()
                        End If
                        bShutdown = True
                    Else
                        ' After index 0 (shutdown), another work pass runs, and then its shutdown
                        ' check above ends the loop. Index 1 or 2 simply starts a new pass.
                        WaitIndex = System.Threading.WaitHandle.WaitAny(WaitHandles, CInt(mWakeupInterval), False)
                        ' This branch runs only when no handle was signalled within
                        ' mWakeupInterval (10000 ms by default). A failed poll records the status
                        ' code and message, raises Errored and forces a reconnect on the next
                        ' pass.
                        If WaitIndex = 258 Then
                            If mS002.UpdateReaderInfo Then
                                ' do nothing, all is well
                            Else
                                mErrorCode = mS002.LastStatusCode
                                mErrorMessage = mS002.LastStatusMessage
                                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                                mIsConnected = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An exception does not end the loop or clear mIsConnected. The next pass
                    ' comes after the same waits as any other, and a shutdown ends the loop.
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    AppLogger.LogMsg(LogLevel.Log, "S00xControl: Exception in ThreadMain: {0}", ex.Message)
                    bShutdown = ShutdownEvent.WaitOne(100, False) OrElse System.Threading.WaitHandle.WaitAny(WaitHandles, CInt(mWakeupInterval), False) = 0
                End Try
            Loop While bShutdown = False
            ' Once the loop ends, the reader is disconnected and Stopped is raised last, so
            ' listeners see it after any Errored from the final pass.
            mIsConnected = False
            bConnected = False
            mS002.Disconnect()
            RaiseEvent StatusChange(Me, ReaderTask.Stopped)
        End Sub

#End Region

#Region "Properties"
        Public Overrides ReadOnly Property Name As String
            Get
                Return CLASS_NAME
            End Get
        End Property

        Public Property COMPort As String
            Get
                Return mComPort
            End Get
            Set(value As String)
                mComPort = value
            End Set
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mIsConnected
            End Get
        End Property

        Public ReadOnly Property CurrentTask As ReaderTask
            Get
                Return mCurrentTask.Task
            End Get
        End Property

        ''' <summary>
        ''' The getter reports the worker's state, but the setter only queues a command. Reading the
        ''' property right after setting it can still return the old value until the worker drains
        ''' the queue.
        ''' </summary>
        Public Property AutoScanning As Boolean
            Get
                Return mAutoScanning
            End Get
            Set(value As Boolean)
                If value = True Then
                    mCommandQueue.Enqueue(ControlCommands.AutoScanStart)
                Else
                    mCommandQueue.Enqueue(ControlCommands.AutoScanStop)
                End If
            End Set
        End Property


#End Region

#Region "Private Helper Routines"
        ''' <summary>
        ''' Each step runs only if the previous one succeeded: read reader info (raising
        ''' ReaderInformationChange with the firmware version), call TurnRFOn(False), then
        ''' SetTagType(ALLTags). mIsConnected becomes true only when all three succeed. Otherwise no
        ''' event is raised, and ThreadMain retries after its waits.
        ''' </summary>
        Private Sub S00xInitEntry()
            Dim bConnected As Boolean = False
            Dim bSensors(7) As Boolean
            Dim bActuators(7) As Boolean

            'Initialization of the S00x
            mS002.Connect(mComPort, 38400)
            bConnected = mS002.UpdateReaderInfo
            If bConnected Then
                RaiseEvent ReaderInformationChange(Me, mS002.FirmWareVersion)
                bConnected = mS002.TurnRFOn(False)
            End If

            If bConnected Then
                bConnected = mS002.SetTagType(TagType.ALLTags)
            End If

            If bConnected = True Then
                mIsConnected = True
            Else
                If mS002.LastStatusCode >= 0 Then
                Else
                End If
            End If
        End Sub

        Private Sub C270InventoryThreadEntry()
            Dim cFirstTagRead As ULong = 0
            Dim ListTagsRead As List(Of ULong) = New List(Of ULong)(1)

            Try


            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, ex.ToString)
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                mIsConnected = False
            End Try

            RaiseEvent RFIDTagsRead(Me, ListTagsRead)

        End Sub

        ''' <summary>
        ''' RFIDTagsRead is raised after every attempt, even a failed one or one that threw, with
        ''' whatever IDs the list holds. Listeners therefore also receive empty scans.
        ''' </summary>
        Private Sub ISOInventoryThreadEntry()

            Dim ListTagsRead As New List(Of ULong)

            Try
                If mS002.ISOInventory(ListTagsRead) = False Then
                    If mS002.LastStatusCode <> 0 Then 'Special case of calling inventory no tags is not a real error
                        RaiseEvent StatusChange(Me, ReaderTask.Errored)
                        mIsConnected = False
                    End If
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, ex.Message)
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                mIsConnected = False
            End Try

            RaiseEvent RFIDTagsRead(Me, ListTagsRead)

        End Sub

        ''' <summary>
        ''' This is reached through GetReaderStatus commands. On success it reports
        ''' ReaderIdentification, whereas S00xInitEntry reports FirmWareVersion.
        ''' </summary>
        Private Sub UpdateReaderInformationThreadEntry()
            If mS002.UpdateReaderInfo = False Then
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                mIsConnected = False
            Else
                RaiseEvent ReaderInformationChange(Me, mS002.ReaderIdentification)
            End If
        End Sub

#End Region

#Region "Public Helper Routines"
        ''' <summary>
        ''' The check uses its own S002Comm, separate from mS002. It returns true only if the port
        ''' connects and reader info can be read, and it disconnects on both the normal path and the
        ''' exception path.
        ''' </summary>
        Public Shared Function DetectReader(ComPort As String, Optional ByVal BaudRate As Integer = 38400) As Boolean
            Dim bFound As Boolean = False
            Dim S002 As New S002Comm
            Try
                S002.Connect(ComPort, BaudRate)
                If S002.IsConnected Then
                    If S002.UpdateReaderInfo Then
                        ' Hot Damn found one
                        bFound = True
                    Else
                        bFound = False
                    End If
                Else
                    bFound = False
                End If
                S002.Disconnect()
                S002 = Nothing
            Catch ex As Exception
                bFound = False
                If S002 IsNot Nothing Then
                    Try
                        S002.Disconnect()
                    Catch
                    End Try
                End If
            End Try
            Return bFound
        End Function

        ''' <summary>
        ''' After the baud sweep, bFound being true only means no exception occurred; a port that
        ''' fails to open at some rate is simply skipped. The final result comes from a normal
        ''' connect at BaudRate, judged as in DetectReader.
        ''' </summary>
        Public Shared Function TakeOutofStandaloneMode(ComPort As String, Optional ByVal BaudRate As Integer = 38400) As Boolean
            Dim bFound As Boolean = False
            Dim S002 As S002Comm
            Dim SerialConnection As SerialConnection
            Dim thisBaud As Integer
            Dim aryBaudRate() As Integer = {9600, 19200, 38400, 4800}

            ' We will try to put the S002 into setup mode, then try to use it
            ' but the setup mode will drop out at the slightest unrecognized command
            ' So we have to go through each baud rate and connect and disconnect quickly with give it one shot to be recognized
            Try
                SerialConnection = New SerialConnection
                ' The rates are tried in the order 9600, 19200, 38400 and 4800. Each gets a single
                ' "S", and the port is closed before the next rate is tried.
                For Each thisBaud In aryBaudRate
                    If SerialConnection.Connect(ComPort, thisBaud, Parity.None, 8, StopBits.One) Then
                        SerialConnection.Send("S")
                        SerialConnection.Disconnect()
                    End If

                Next
                bFound = True
            Catch ex As Exception
                bFound = False
            End Try

            If bFound Then
                ' Now just try to connect like normal
                Try
                    S002 = New S002Comm
                    S002.Connect(ComPort, BaudRate)
                    If S002.IsConnected Then
                        If S002.UpdateReaderInfo Then
                            ' Hot Damn found one
                            bFound = True
                        Else
                            bFound = False
                        End If
                    Else
                        bFound = False
                    End If
                    S002.Disconnect()
                    S002 = Nothing
                Catch ex As Exception
                    bFound = False
                End Try
            End If

            Return bFound
        End Function
#End Region

#Region "Public structures and enums and interfaces"
        Public Delegate Sub RFIDTagsReadDelegate(sender As S002Control, TagList As List(Of ULong))
        Public Delegate Sub StatusChangeDelegate(sender As S002Control, Status As ReaderTask)
        Public Delegate Sub InputLevelChangeDelegate(sender As S002Control, InputLevel As Byte)
        Public Delegate Sub GetIOLevelDelegate(sender As S002Control, IOStatus As S00xIO)
        Public Delegate Sub ReaderInformationChangeDelegate(sender As S002Control, ReaderInfo As String)
        ''' <summary>
        ''' Unlike the other delegates, this one carries no sender argument.
        ''' </summary>
        Public Delegate Sub ISOTagIdReadDelegate(ISOTagInfo As TagInfo)

        Public Enum ControlCommands
            AutoScanStart
            AutoScanStop
            ReadTagData
            WriteTagData
            GetReaderStatus

        End Enum

        ''' <summary>
        ''' Stopped (FEh) and Errored (FFh) sit at the top of the byte range, apart from the
        ''' sequential task values.
        ''' </summary>
        Public Enum ReaderTask As Byte
            Idle
            Initializing
            C270Inventory
            ISOInventory
            C270AutoInventory
            AutoInventory
            SetOutput
            GetIO
            GetReaderStatus
            AutoScanning
            Stopped = &HFE
            Errored = &HFF
        End Enum

        ''' <summary>
        ''' This holds the parameters for one reader job. Within this class only Task is read,
        ''' through CurrentTask.
        ''' </summary>
        Public Class ThreadTask
            Public StartBlock As Byte
            Public NumBlocks As Byte
            Public DataToWrite() As Byte
            Public WriteOptionFlag As Boolean
            Public BlockSize As Byte
            Public UID() As Byte = Nothing
            Public Task As ReaderTask = ReaderTask.Idle
            Public Sub New()

            End Sub

            Public Sub New(ByVal Task As ReaderTask)
                Me.Task = Task
            End Sub
        End Class
#End Region

    End Class
End Namespace
