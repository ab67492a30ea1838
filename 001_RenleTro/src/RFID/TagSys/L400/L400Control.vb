' Runs a control loop on the ThreadManager thread that owns one L400Comm connection. The loop
' connects over Ethernet or else probes serial ports, configures the reader, then repeatedly
' drains queued ControlCommands and polls tags while auto-scanning. When it is idle for the wakeup
' interval, it checks the reader with SystemGetInformation. Callers act only through properties
' such as AutoScanning, which queue commands, and get results through the StatusChange,
' RFIDTagsRead and ReaderInformationChange events raised from inside the loop. The shared
' mIsConnected flag decides each pass: when it is cleared by a failure or an address change, the
' next pass reinitializes the reader.
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility

Imports System.Collections.Generic
Imports System.Threading

Namespace RFID.TagSys.L400
	''' <summary>
	''' The main control for tag reading.  Handles all operations with the physical reader.
	''' </summary>
	''' <remarks>This is a new class meant to replace the older LibL400Control class to provide
	''' more reliability and to enable the use of down converters in the system.  It uses the
	''' LibL400 library to control the RFID reader and multiplexer.</remarks>
	Public Class L400Control : Inherits ThreadManager

		Private Const ThreadSleep As Integer = 250

#Region "Control and Status Events"

		Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As L400Control, ByVal TagList As List(Of TagEvent))
		Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As L400Control, ByVal ReaderInfo As SystemInformation)
		Public Delegate Sub StatusChangeDelegate(ByVal sender As L400Control, ByVal Status As ReaderTask)

		''' <summary>
		''' Is triggered when the reader reports new tag data.
		''' </summary>
		''' <remarks>This event is fired based on the mask set with the 
		''' L400Control.L400Comm.EventSetMask(TagEventMask) method.</remarks>
		Public Event RFIDTagsRead As RFIDTagsReadDelegate
		''' <summary>
		''' Is triggered when the control state changes.
		''' </summary>
		Public Event StatusChange As StatusChangeDelegate
		''' <summary>
		''' Is triggered when the control refresh the information about the physical reader
		''' </summary>
		Public Event ReaderInformationChange As ReaderInformationChangeDelegate

#End Region

#Region "Private Constants"

		Private Const CLASS_NAME As String = "L400 Control"

		Private Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
		Private Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
		Private Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 10000

#End Region

#Region "Private Instance Variables"

		''' <summary>
		''' The timeout given to WaitAny in ThreadMain. With the default of 10000 ms, a connected
		''' reader with no work is probed about every ten seconds.
		''' </summary>
		Private mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS

		''' <summary>
		''' One comm object is reused across reconnects; L400InitEntry disconnects it before each
		''' new connection attempt.
		''' </summary>
		Private mL400 As L400Comm = New L400Comm()
		Private mIPAddress As String = "192.168.0.31"
		Private mComPort As String = "Com3"
		Private mBaudRate As Integer

		Private mErrorCode As Integer
		Private mErrorMessage As String

		Private mRFConfig As RFConfiguration
		Private mMuxConfig() As MuxPattern

		Private mCurrentTask As ThreadTask = New ThreadTask()
		''' <summary>
		''' Filled by the AutoScanning setter and by L400InitEntry, and drained only by the control
		''' loop while connected. Its WaitDequeue handle wakes the loop's WaitAny.
		''' </summary>
		Private mCommandQueue As BlockingQueue(Of ControlCommands)

		''' <summary>
		''' Set True only at the end of a fully successful L400InitEntry. Any failed reader call, or
		''' a changed IP address or COM port, clears it so the next loop pass reconnects.
		''' </summary>
		Private mIsConnected As Boolean = False
		Private mUseUSB As Boolean = False
		''' <summary>
		''' Reflects reader state confirmed by ProcessCommandQueue, not the last value requested
		''' through the AutoScanning property.
		''' </summary>
		Private mAutoScanning As Boolean = False

		Private mL400ControlThread As Thread
		Private mAutoScanEvent As ManualResetEvent
		''' <summary>
		''' Set while auto-scanning and included in the WaitAny handles. While it is set, WaitAny
		''' returns at once, so tags are polled on every pass with only the 100 ms shutdown wait
		''' between polls.
		''' </summary>
		Private mPollBufferEvent As ManualResetEvent

		Private mL400Tasks As Queue(Of ThreadTask)

		' Thread Variables
		Private mTask As ThreadTask = New ThreadTask(ReaderTask.Idle)

#End Region

#Region "Constructors"

		Sub New()
			mL400Tasks = New Queue(Of ThreadTask)()

			mRFConfig = New RFConfiguration()
			mMuxConfig = Nothing

			mL400Tasks = New Queue(Of ThreadTask)()
			mAutoScanEvent = New ManualResetEvent(False)

			mCommandQueue = New BlockingQueue(Of ControlCommands)(5)

			mPollBufferEvent = New ManualResetEvent(False)
		End Sub

		''' <summary>
		''' ComPort and BaudRate are stored here; the serial fallback in L400InitEntry tries every
		''' port name at 115200.
		''' </summary>
		Sub New(ByVal CmPrt As String, ByVal BdRt As Integer)
			Me.New()
			ComPort = CmPrt
			BaudRate = BdRt
		End Sub

		Sub New(ByVal IPAddress As String)
			Me.New()
			mIPAddress = IPAddress
		End Sub

		Sub New(ByVal IPAddress As String, ByVal RFConfig As RFConfiguration)
			Me.New(IPAddress)

			' Copies the configuration, so later edits to the caller's object do not change what
			' L400InitEntry sends. The RFConfig property setter, by contrast, stores the reference
			' it is given.
			mRFConfig = New RFConfiguration(RFConfig)
		End Sub

		Sub New(ByVal IPAddress As String, ByVal MuxPattern() As MuxPattern)
			Me.New(IPAddress)

			' When this array is not Nothing, L400InitEntry adds each pattern to the reader and
			' turns on ReadModeMask.Multiplexer.
			mMuxConfig = MuxPattern
		End Sub

#End Region

#Region "Properties"

		Property RFConfig() As RFConfiguration
			Get
				Return mRFConfig
			End Get
			Set(ByVal value As RFConfiguration)
				mRFConfig = value
			End Set
		End Property

		Property IPAddress() As String
			Get
				Return mIPAddress
			End Get
			Set(ByVal value As String)
				' A new address clears mIsConnected, so the loop reconnects to it on its next
				' pass; setting the same value keeps the current connection. The ComPort setter
				' follows the same rule.
				If value <> mIPAddress Then
					mIPAddress = value
					mIsConnected = False
				End If
			End Set
		End Property

		Property ComPort() As String
			Get
				Return mComPort
			End Get
			Set(ByVal value As String)
				If value <> mComPort Then
					mComPort = value
					mIsConnected = False
				End If
			End Set
		End Property

		Property UseUSB() As Boolean
			Get
				Return mUseUSB
			End Get
			Set(ByVal value As Boolean)
				mUseUSB = value
			End Set
		End Property


		Property BaudRate() As Integer
			Get
				Return mBaudRate
			End Get
			Set(ByVal value As Integer)
				mBaudRate = value
			End Set
		End Property

		ReadOnly Property LastErrorCode() As Integer
			Get
				Return mErrorCode
			End Get
		End Property

		ReadOnly Property LastErrorMessage() As String
			Get
				Return mErrorMessage
			End Get
		End Property

		ReadOnly Property IsConnected() As Boolean
			Get
				Return mIsConnected
			End Get
		End Property

		ReadOnly Property CurrentTask() As ReaderTask
			Get
				Return mCurrentTask.Task
			End Get
		End Property

		Property AutoScanning() As Boolean
			Get
				Return mAutoScanning
			End Get
			Set(ByVal Value As Boolean)
				' Only queues a command. The reader is switched and mAutoScanning updated later by
				' ProcessCommandQueue, and only while connected, so reading the property right
				' after setting it can return the old value.
				If Value Then
					mCommandQueue.Enqueue(ControlCommands.AutoScanStart)
				Else
					mCommandQueue.Enqueue(ControlCommands.AutoScanStop)
				End If
			End Set
		End Property

		Public Overrides ReadOnly Property Name() As String
			Get
				Return CLASS_NAME
			End Get
		End Property

#End Region

#Region "Public Methods"

		''' <summary>
		''' AutoScanStart does nothing if already scanning, and marks scanning only after both
		''' TurnRFOn and ReadStart succeed. AutoScanStop resets the poll event first, so polling
		''' stops even if ReadStop or TurnRFOff then fails; in that case mAutoScanning stays True.
		''' </summary>
		Private Sub ProcessCommandQueue(ByVal CMD As ControlCommands)
			Select Case CMD
				Case ControlCommands.AutoScanStart
					If Not mAutoScanning Then
						If mL400.TurnRFOn() Then
							If mL400.ReadStart() Then
								mAutoScanning = True

								RaiseEvent StatusChange(Me, ReaderTask.AutoInventory)

								mPollBufferEvent.Set()
							End If
						End If
					End If

				Case ControlCommands.AutoScanStop
					mPollBufferEvent.Reset()

					If mAutoScanning Then
						If mL400.ReadStop() Then
							If mL400.TurnRFOff() Then
								mAutoScanning = False
								RaiseEvent StatusChange(Me, ReaderTask.Idle)
							End If
						End If
					End If

				Case ControlCommands.EventPoll
					GetTagsThreadEntry()

				Case ControlCommands.GetReaderStatus
					UpdateReaderInformationThreadEntry()
			End Select
		End Sub

		''' <summary>
		''' Main Loop for the L400 control thread.
		''' </summary>
		Protected Overrides Sub ThreadMain()
			' Order matters: WaitAny reports the lowest signalled index, so shutdown (0) wins over
			' the queue (1) and the poll event (2).
			Dim [Handles]() As System.Threading.WaitHandle = {ShutdownEvent, mCommandQueue.WaitDequeue, mPollBufferEvent}

			Dim ShuttingDown As Boolean = False

			Do

				Try

					' While disconnected the queue is not drained, so commands wait until
					' L400InitEntry succeeds.
					If mIsConnected Then
						Do Until mCommandQueue.IsEmpty

							ProcessCommandQueue(mCommandQueue.Dequeue())

						Loop

						' Added check for autoscanning to prevent reaproccessing commands when no longer queing 
						If mAutoScanning Then
							GetTagsThreadEntry()
						End If
					Else
						L400InitEntry()
					End If

					' Checked with a short wait before the long WaitAny, so a shutdown during
					' auto-scanning stops reading and RF before the loop exits.
					If ShutdownEvent.WaitOne(100, False) Then
						If mAutoScanning Then
							mPollBufferEvent.Reset()
							mL400.ReadStop()
							mL400.TurnRFOff()
						End If
						ShuttingDown = True
					Else
						' Only a timeout is handled here. A signalled queue or poll event simply
						' starts the next pass, where commands are drained or tags polled, and a
						' shutdown signal is caught by the 100 ms check on that pass.
						Dim ret As Integer = WaitHandle.WaitAny([Handles], mWakeupInterval, False)

						' 1 = mCommandQueue.WaitDequeue
						' 2 = mPollBufferEvent
						If ret = WaitHandle.WaitTimeout Then
							' A failed probe saves the status code and message for LastErrorCode
							' and LastErrorMessage, and clears mIsConnected so the next pass
							' reinitializes.
							If Not mL400.SystemGetInformation(Nothing) Then
								mErrorCode = mL400.LastStatusCode
								mErrorMessage = mL400.LastStatusMessage
								' Added for better error handling/reporting
								RaiseEvent StatusChange(Me, ReaderTask.Errored)
								mIsConnected = False
							End If

						End If
					End If

				Catch ex As Exception
					' The exception is reported and logged but the loop keeps running with
					' mIsConnected unchanged, so the failing step is tried again on the next pass.
					RaiseEvent StatusChange(Me, ReaderTask.Errored)
					AppLogger.LogMsg(LogLevel.Exception, "L400Control: Exception in ThreadMain: {0}", ex.Message)
				End Try

			Loop Until ShuttingDown

			' Changed section that turns off RF and disconects
			mIsConnected = False
			Dim RFreadingFlag As Boolean = False

			' Read and RF are turned off only when ReadIsReading answers and reports reading. If
			' the query itself fails, RFIsOn is used instead.
			If mL400.ReadIsReading(RFreadingFlag) Then
				If RFreadingFlag Then
					mL400.ReadStop()
					mL400.TurnRFOff()
				End If
			Else
				' If the reader crashes while Read is in progress the ReadIsReading call above fails
				' so Add check for rf set on as a back up.  If not needed it still does not harm to attemtp this here.
				If mL400.RFIsOn(RFreadingFlag) Then
					If RFreadingFlag Then
						mL400.TurnRFOff()
					End If
				End If
			End If

			' Disconnect always runs after the loop, and Stopped is the last status raised.
			mL400.Disconnect()
			RaiseEvent StatusChange(Me, ReaderTask.Stopped)

		End Sub

#End Region

#Region "Private Methods"

		''' <summary>
		''' Unless UseUSB is set, connects over Ethernet to mIPAddress and counts a successful
		''' SystemGetInformation as found. Otherwise it tries serial ports, then configures the
		''' reader in a chain in which each step runs only if every earlier step succeeded.
		''' </summary>
		Private Sub L400InitEntry()
			Dim LCDMode As LCDMode = Nothing

			Dim Inventorying As Boolean
			Dim InvMaskFlags As ReadModeMask

			Dim Initialized As Boolean = False


			Dim SerPort As String
			Dim MuxP As MuxPattern

			RaiseEvent StatusChange(Me, ReaderTask.Initializing)

			If Not UseUSB Then

				If mL400.IsConnected Then
					mL400.Disconnect()
				End If

				mL400.ConnectEthernet(mIPAddress, 4000)

				Try
					Initialized = mL400.SystemGetInformation(Nothing)
				Catch ex As Exception
				End Try

			End If

			If Initialized Then
				RaiseEvent ReaderInformationChange(Me, mL400.ReaderSystemInformation)

			Else
				If mL400.IsConnected Then
					mL400.Disconnect()
				End If

				' Ports are tried in ordinal string order, so COM1 comes before COM3 but COM10
				' comes before COM2. The first port that answers SystemGetInformation is kept.
				Dim SerPorts() As String = System.IO.Ports.SerialPort.GetPortNames
				Try
					Array.Sort(SerPorts)

					For Each SerPort In SerPorts
						Try
							mL400.ConnectSerial(SerPort, 115200)

							Initialized = mL400.SystemGetInformation(Nothing)
							If Initialized Then
								RaiseEvent ReaderInformationChange(Me, mL400.ReaderSystemInformation)
								Exit For
							End If
						Catch ex As Exception
						End Try
					Next

					' This throw only reaches the catch below, which logs it as fatal. The method
					' goes on with Initialized False, so the whole configuration chain is skipped.
					If Not Initialized Then
						Throw New Exception("No compatible tag reader was found")
					End If

				Catch ex As Exception
					AppLogger.LogMsgUncond(LogLevel.Fatal, "Error in L400InitEntry:  {0}", ex.Message)
				End Try
			End If

			' The first call that fails turns every later guarded step into a no-op and leaves
			' mIsConnected False.
			If Initialized Then Initialized = mL400.LCDGetMode(LCDMode)

			If Initialized Then
				' The two-line message is written only when the display is not already in
				' user-message mode.
				If LCDMode <> LCDMode.UserMessage Then
					If Initialized Then Initialized = mL400.LCDSetMode(LCDMode.UserMessage)
					If Initialized Then Initialized = mL400.LCDDisplayMessage(LCDLine.FirstLine, "Powered By")
					If Initialized Then Initialized = mL400.LCDDisplayMessage(LCDLine.SecondLine, " RenleTro")
				End If
			End If
			Inventorying = False
			InvMaskFlags = ReadModeMask.None

			' Any running read is stopped and RF turned off so configuration starts from an idle
			' reader. The result of TurnRFOff is not checked, unlike the other steps.
			If Initialized Then Initialized = mL400.ReadIsReading(Inventorying)
			If Initialized Then
				If Inventorying Then Initialized = mL400.ReadStop()
			End If

			If Initialized Then mL400.TurnRFOff()
			' Patterns are cleared on every initialization, so reconnecting does not stack
			' duplicates on the reader.
			If Initialized Then Initialized = mL400.MuxClearPatterns()
			If Initialized AndAlso mRFConfig IsNot Nothing Then Initialized = mL400.RFSetConfig(mRFConfig)
			If Initialized AndAlso mMuxConfig IsNot Nothing Then
				' NOTE:  This code isn't being performed, so it is not known whether this works.
				For Each MuxP In mMuxConfig
					Initialized = mL400.MuxAddPattern(MuxP)
					If Not Initialized Then Exit For
				Next
				' Multiplexer mode is added only when patterns are configured; otherwise
				' ReadSetModeMask receives None.
				InvMaskFlags = InvMaskFlags Or ReadModeMask.Multiplexer
			End If
			' Limits reported events to TagNew, which sets what EventsPoll returns to RFIDTagsRead
			' handlers.
			If Initialized Then Initialized = mL400.EventSetMask(TagEventMask.TagNew)
			If Initialized Then Initialized = mL400.ReadSetModeMask(InvMaskFlags)

			' Fixed parameter writes for each tag type, part of the same guarded chain: if the
			' reader rejects any of them, the control stays disconnected and is retried.
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C370, 2, 1)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C370, 3, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C370, 0, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C370, 1, 6)

			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 10, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 8, 65535)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 6, 4)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 7, 28)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 9, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 4, 1)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 3, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 0, 1)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 1, 1)

			If Initialized Then Initialized = mL400.TagSetParam(TagType.ISO15693, 11, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 3, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 0, 1)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 2, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 4, 0)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 5, 2)
			If Initialized Then Initialized = mL400.TagSetParam(TagType.C270, 1, 16)
			' Success is the only place mIsConnected becomes True.
			If Initialized Then
				mIsConnected = True
				RaiseEvent StatusChange(Me, ReaderTask.Idle)
				' The reader was stopped with RF off above, so auto scanning that ran before a lost
				' connection is started again.
				If mAutoScanning Then
					mAutoScanning = False
					mCommandQueue.Enqueue(ControlCommands.AutoScanStart)
				End If
			Else
				' A negative status code shuts the thread manager down and reports Errored. Any
				' other failure leaves mIsConnected False, so ThreadMain calls this method again
				' after its wait.
				If mL400.LastStatusCode < 0 Then
					Shutdown()
					RaiseEvent StatusChange(Me, ReaderTask.Errored)
				End If
			End If

		End Sub

		' Updated section to prevent crash
		Private Sub GetTagsThreadEntry()

			Dim newTags As New List(Of TagEvent)

			Try

				' A False return with status OKAY is not treated as an error.
				If Not mL400.EventsPoll(newTags, False) Then
					If mL400.LastStatusCode <> StatusCodes.OKAY Then
						RaiseEvent StatusChange(Me, ReaderTask.Errored)
						mIsConnected = False
					End If
				End If

			Catch ex As Exception
				RaiseEvent StatusChange(Me, ReaderTask.Errored)
				mIsConnected = False
				AppLogger.LogMsg(LogLevel.Exception, "L400Control: Exception in GetTagsThreadEntry: {0}", ex.Message)

			End Try

			' Raised on every call, even after a failure or exception, with whatever EventsPoll
			' put in the list, which may be empty.
			RaiseEvent RFIDTagsRead(Me, newTags)
		End Sub

		''' <summary>
		''' Runs for the GetReaderStatus command. On failure it reports Errored and clears
		''' mIsConnected; on success it republishes ReaderSystemInformation.
		''' </summary>
		Private Sub UpdateReaderInformationThreadEntry()

			' refresh the release information for the physical reader
			If Not mL400.SystemGetInformation(Nothing) Then
				RaiseEvent StatusChange(Me, ReaderTask.Errored)
				mIsConnected = False
			Else
				RaiseEvent ReaderInformationChange(Me, mL400.ReaderSystemInformation)
			End If

		End Sub

		''' <summary>
		''' Uses its own L400Comm, so any running control's connection is left alone. Returns True
		''' only when the port connects and SystemGetInformation succeeds, and disconnects in every
		''' case, ignoring errors from disconnecting after a failure.
		''' </summary>
		Public Shared Function DetectReader(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200) As Boolean
			Dim bReturn As Boolean = False

			Dim L400 As New L400Comm

			Try
				L400.ConnectSerial(ComPort, BaudRate)

				If L400.IsConnected Then
					If L400.SystemGetInformation(Nothing) Then
						bReturn = True
					Else
						bReturn = False
					End If
				Else
					bReturn = False
				End If

				L400.Disconnect()
				L400 = Nothing

			Catch ex As Exception

				bReturn = False
				If L400 IsNot Nothing Then
					Try
						L400.Disconnect()
					Catch
					End Try
				End If

			End Try

			Return bReturn
		End Function

#End Region

#Region "Private Types"

		''' <summary>
		''' Values reported through StatusChange; Stopped and Errored sit at the top of the Byte
		''' range.
		''' </summary>
		Public Enum ReaderTask As Byte
			Idle = 0
			Initializing = 1
			AutoInventory = 4
			WriteTagData = 5
			ICode1AutoInventory = 6
			GetReaderStatus = 8
			Stopped = 254
			Errored = 255
		End Enum

		' NOTE: These are used when the controller is in idle mode to trigger different operations.
		Public Enum ControlCommands
			AutoScanStart = 0
			AutoScanStop = 1
			EventPoll = 2
			GetReaderStatus = 3
		End Enum

		''' <summary>
		''' CurrentTask returns the Task field of this holder; the parameterless constructor starts
		''' it as Idle.
		''' </summary>
		Public Class ThreadTask
			Public DataToWrite() As Byte
			Public WriteOptionFlag As Boolean
			Public UID() As Byte = Nothing
			Public Task As ReaderTask

			Sub New()
				Task = L400Control.ReaderTask.Idle
			End Sub

			Sub New(ByVal Task As ReaderTask)
				Me.Task = Task
			End Sub
		End Class

#End Region

	End Class


End Namespace
