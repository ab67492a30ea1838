' Appends log messages to one UTF-8 text file per day in a chosen directory, named from a prefix
' and the date of each message's timestamp. By default the directory is the application's folder
' and the prefix is the assembly name. Each write reopens the file in append mode under a lock
' held by this instance, and failures are swallowed and returned only as False.
Option Strict On

Imports System.IO
Imports System.Text
Imports RenleTro.My
Imports RenleTro.Logger

Namespace Logger

<CLSCompliant(True)>
Public Class FileLogger
    Inherits Logger

    Protected mLogFileDir As String = Nothing
    Protected mLogFileNamePrefix As String = Nothing
    ''' <summary>
    ''' Lets only one thread at a time do the open, append and close in LogMessageToFile on this
    ''' instance; other instances writing the same file do not share this lock.
    ''' </summary>
    Protected mLogFileLockObj As New Object()

    Public Sub New()
        MyBase.New()

        Me.InitLogFilePath()
        mLogFileNamePrefix = My.Application.Info.AssemblyName
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)

        Me.InitLogFilePath()
        mLogFileNamePrefix = My.Application.Info.AssemblyName
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel, ByVal LogFileDir As String, ByVal LogFileNamePrefix As String)
        MyBase.New(LogLevel)

        Me.SetLogFileDirectory(LogFileDir)
        mLogFileNamePrefix = LogFileNamePrefix
    End Sub

    ''' <summary>
    ''' The getter gives the directory, not a file path; a failed set silently keeps the old value.
    ''' </summary>
    Public Property LogFilePath() As String
        Get
            Return mLogFileDir
        End Get
        Set(ByVal Value As String)
            Me.SetLogFileDirectory(Value)
        End Set
    End Property

    Public ReadOnly Property LogFileNamePrefix() As String
        Get
            Return mLogFileNamePrefix
        End Get
    End Property

    ''' <summary>
    ''' Uses the current date, so a message with an older timestamp can go to a different file than
    ''' this one.
    ''' </summary>
    Public ReadOnly Property CurrentLogFileName() As String
        Get
            Return Me.BuildLogFileName(DateTime.Now)
        End Get
    End Property

    ''' <summary>
    ''' Resolves Dir to an absolute path and creates it if it is missing before storing it; any
    ''' exception leaves mLogFileDir unchanged.
    ''' </summary>
    Public Sub SetLogFileDirectory(ByVal Dir As String)
        Try
            Dir = Path.GetFullPath(Dir)
            If Not Directory.Exists(Dir) Then Directory.CreateDirectory(Dir)
            mLogFileDir = Dir
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
    End Sub

    Protected Friend Overrides Function LogMessage(
            ByVal Timestamp As DateTime,
            ByVal Level As LogLevel,
            ByVal Fmt As String,
            ByVal ParamArray Params() As Object) As Boolean
        Try
            Dim Message As String = String.Format(Fmt, Params)
            Return Me.LogMessageToFile(Timestamp, Me.FormatMessage(Timestamp, Level, Fmt, Params))
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
        Return False
    End Function

    Protected Function BuildLogFileName(ByVal dt As DateTime) As String
        ' Builds "<dir>\<prefix> - yyyy-MM-dd.log" from the message timestamp, so a new file
        ' starts with each new date.
        Return Path.Combine(mLogFileDir, mLogFileNamePrefix & " - " & dt.ToString("yyyy-MM-dd") & ".log")
    End Function

    Protected Function LogMessageToFile(
            ByVal Timestamp As DateTime,
            ByVal Message As String) As Boolean
        Try
            ' Creates the directory again if it was deleted; a Nothing directory makes this throw,
            ' and the method returns False.
            If Not Directory.Exists(mLogFileDir) Then Directory.CreateDirectory(mLogFileDir)
            SyncLock mLogFileLockObj
                Dim Filename As String = Me.BuildLogFileName(Timestamp)
                Using sw As New StreamWriter(Filename, True, Encoding.UTF8)
                    sw.WriteLine(Message)
                End Using
            End SyncLock
            Return True
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
        Return False
    End Function

    Protected Sub InitLogFilePath()
        Dim ExePath As String = My.Application.Info.DirectoryPath
        Me.SetLogFileDirectory(ExePath)
    End Sub
End Class

End Namespace
