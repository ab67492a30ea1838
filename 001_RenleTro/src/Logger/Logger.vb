Namespace Logger

    ''' <summary>
    ''' Reports events/faults and diagnostic information during operation.
    ''' </summary>
    <CLSCompliant(True)> _
    Public MustInherit Class Logger

        ''' <summary>
        ''' Current log level.
        ''' </summary>
        Protected mCurrentLogLevel As LogLevel = LogLevel.Error
        ''' <summary>
        ''' Alternate logger to forward through in case of log exceptions.
        ''' </summary>
        Protected mAltLogger As Logger = Nothing
        ''' <summary>
        ''' Format used for message timestamps.
        ''' </summary>
        Protected mTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New()
            ' With no arguments the logger starts at the Error level with no fallback logger.
            mCurrentLogLevel = LogLevel.Error
            mAltLogger = Nothing
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="AltLogger">Secondary logger for fault-handling (may be Nothing)</param>
        Public Sub New(ByVal AltLogger As Logger)
            mCurrentLogLevel = LogLevel.Error
            mAltLogger = AltLogger
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New(ByVal LogLevel As LogLevel)
            CurrentLogLevel = LogLevel
            mAltLogger = Nothing
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="AltLogger">Secondary logger for fault-handling (may be Nothing)</param>
        Public Sub New(ByVal LogLevel As LogLevel, ByVal AltLogger As Logger)
            CurrentLogLevel = LogLevel
            mAltLogger = AltLogger
        End Sub

        ''' <summary>
        ''' Gets/sets the current log level.
        ''' </summary>
        ''' <value>Current log level.</value>
        Public Property CurrentLogLevel() As LogLevel
            Get
                Return mCurrentLogLevel
            End Get
            Set(ByVal Value As LogLevel)
                mCurrentLogLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets/sets the timestamp format used for messages.  (Default: "yyyy-MM-dd HH:mm:ss"))
        ''' </summary>
        ''' <remarks>See System.DateTime.ToString() for information on format strings.</remarks>
        Public Property TimestampFormat() As String
            Get
                Return mTimestampFormat
            End Get
            Set(ByVal Value As String)
                ' The value is not checked here; a bad format string only shows up when a message
                ' is formatted.
                mTimestampFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' Logs a message.  (To provide a custom timestamp, use LogMessage() instead.)
        ''' </summary>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        ''' <remarks>The message will be logged only if Level is &lt;= to CurrentLogLevel.</remarks>
        Public Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            ' A message passes when its level value is at or below CurrentLogLevel, so raising
            ' CurrentLogLevel lets more messages through.
            If Level <= Me.mCurrentLogLevel Then
                LogMsgUncond(Level, Fmt, Params)
            End If
        End Sub

        ''' <summary>
        ''' Unconditionally logs a message.  (To provide a custom timestamp, use LogMessage() instead.)
        ''' </summary>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        ''' <remarks>The message will be logged regardless of the current log-level filtering!</remarks>
        Public Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            ' Swallows every exception, so logging never throws into the caller. This also absorbs
            ' a failure of the fallback logger in LogTheMessage.
            Try
                LogTheMessage(DateTime.Now, Level, Fmt, Params)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Logs a message.
        ''' </summary>
        ''' <param name="Timestamp">Timestamp to associate with the message.</param>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        Protected Sub LogTheMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            Dim bLoggedOK As Boolean = False

            ' Attempt to Log to Implementation Class
            Try
                ' An exception from the implementation counts as a failure, the same as a False
                ' return.
                bLoggedOK = LogMessage(Timestamp, Level, Fmt, Params)
            Catch ex As Exception
            End Try

            ' Attempt to Log to AltLogger
            If (Not (bLoggedOK)) AndAlso (Me.mAltLogger IsNot Nothing) Then
                ' Calls the fallback's LogMessage directly. The fallback's own level filter and
                ' its own fallback are therefore never applied, and an exception here goes up to
                ' LogMsgUncond.
                Me.mAltLogger.LogMessage(Timestamp, Level, Fmt, Params)
            End If
        End Sub

        ''' <summary>
        ''' Implementation of the message-logging function.
        ''' </summary>
        ''' <param name="Timestamp">Timestamp to associate with the message.</param>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        ''' <returns>Returns true if the message is logged successfully, or false otherwise.</returns>
        Protected Friend MustOverride Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean

        ''' <summary>
        ''' Formats a message for logging.
        ''' </summary>
        ''' <param name="Timestamp">Timestamp to associate with the message.</param>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        ''' <returns>Returns the formatted message.</returns>
        Protected Function FormatMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As String
            ' If Fmt and Params do not match, or Fmt is Nothing, a placeholder naming the raw Fmt
            ' replaces the text. The entry is still written.
            Dim Msg As String = "?"
            Try
                Msg = String.Format(Fmt, Params)
            Catch ex As Exception
                Msg = String.Format("Exception in Logger.FormatMessage (Fmt='{1}')", Level, Fmt)
            End Try
            ' Timestamp.ToString runs outside the Try, so an invalid TimestampFormat makes this
            ' function throw. Level prints as its enum name, e.g. "<timestamp>: Warning: Disk
            ' low".
            Return String.Format("{0}: {1}: {2}", Timestamp.ToString(Me.mTimestampFormat), LevelName(Level), Msg)
        End Function

    End Class

    ''' <summary>
    ''' Logs messages to a Windows Event Log.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class WindowsEventLogLogger
        Inherits Logger

        ''' <summary>
        ''' The standard system Application event log-file name.
        ''' </summary>
        Public Const DEFAULT_SYSTEM_EVENT_LOG_NAME As String = "Application"

        ''' <summary>
        ''' Handle to the EventLog object used to log messages.
        ''' </summary>
        Protected mEventLog As New System.Diagnostics.EventLog

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs implicitly: Error level, no fallback logger. The source
            ' becomes the assembly name.
            Me.InitEventLog()
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New(ByVal LogLevel As LogLevel)
            MyBase.New(LogLevel)
            Me.InitEventLog()
        End Sub

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="LogLevel">Current log level.</param>
        ''' <param name="Source">EventLog source.</param>
        Public Sub New(ByVal LogLevel As LogLevel, ByVal Source As String)
            MyBase.New(LogLevel)
            ' This overload does not call InitEventLog; the given Source is the only one applied.
            Me.SetEventSource(Source)
        End Sub

        ''' <summary>
        ''' Gets/sets the Windows EventLog source used for log entries.
        ''' </summary>
        Public Property Source() As String
            Get
                Return mEventLog.Source
            End Get
            Set(ByVal Value As String)
                Me.SetEventSource(Value)
            End Set
        End Property

        ''' <summary>
        ''' Sets the Windows EventLog source used for log entries.
        ''' </summary>
        Public Sub SetEventSource(ByVal Source As String)
            ' If the check, the creation or the assignment throws (registering a source commonly
            ' needs administrative rights), the exception is swallowed. In that case Source is not
            ' changed by this call, and later writes may fail over to the fallback logger.
            Try
                If (Not (System.Diagnostics.EventLog.SourceExists(Source))) Then
                    ' New sources are registered under the Application log.
                    System.Diagnostics.EventLog.CreateEventSource(Source, DEFAULT_SYSTEM_EVENT_LOG_NAME)
                End If
                mEventLog.Source = Source
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Implements the message-logging function, using the Windows EventLog for output.
        ''' </summary>
        ''' <param name="Timestamp">Timestamp to associate with the message.</param>
        ''' <param name="Level">Message log-level.</param>
        ''' <param name="Fmt">Format string.</param>
        ''' <param name="Params">Optional parameters for format string.</param>
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            Try
                ' The event log records its own time, so Timestamp is not written. FormatMessage
                ' is not used here, so a format error returns False and sends the message to the
                ' fallback logger. The event ID is 0 and the category is the numeric Level.
                mEventLog.WriteEntry(String.Format(Fmt, Params), LogLevelToEventLogEntryType(Level), 0, CShort(Level))
                Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Converts a RenleTro.Logger.LogLevel to a System.Diagnostics.EventLogEntryType
        ''' </summary>
        ''' <returns>The equivalent System.Diagnostics.EventLogEntryType value.</returns>
        Protected Function LogLevelToEventLogEntryType(ByVal Level As LogLevel) As System.Diagnostics.EventLogEntryType
            ' Critical and Error both map to Error; Configuration and any unknown level map to
            ' Information.
            Select Case Level
                Case LogLevel.Critical
                    Return EventLogEntryType.Error
                Case LogLevel.Error
                    Return EventLogEntryType.Error
                Case LogLevel.Warning
                    Return EventLogEntryType.Warning
                Case LogLevel.Information
                    Return EventLogEntryType.Information
                Case LogLevel.Configuration
                    Return EventLogEntryType.Information
                Case Else
                    Return EventLogEntryType.Information
            End Select
        End Function

        ''' <summary>
        ''' Initialize the EventLog object.
        ''' </summary>
        Protected Sub InitEventLog()
            Me.SetEventSource(My.Application.Info.AssemblyName)
        End Sub

    End Class

End Namespace
