' Keeps one process-wide list of Logger objects and forwards each message to every logger in it.
' Every read or change of the list runs under a lock on the list itself, so loggers can be added
' or removed from other threads.
Option Strict On

Namespace Logger

<CLSCompliant(True)>
Public NotInheritable Class AppLogger

    Private Shared mLoggerList As New List(Of Logger)

    ''' <summary>
    ''' The list starts with a DebugLogger at LogLevel.Error, and Clear removes that one too.
    ''' </summary>
    Shared Sub New()
        mLoggerList.Add(New DebugLogger(LogLevel.Error))
    End Sub

    Public Shared Sub Clear()
        SyncLock mLoggerList
            mLoggerList.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Contains compares with Logger.Equals, so adding a logger already in the list does nothing.
    ''' </summary>
    Public Shared Sub Add(ByVal Logger As Logger)
        SyncLock mLoggerList
            If Not mLoggerList.Contains(Logger) Then
                mLoggerList.Add(Logger)
            End If
        End SyncLock
    End Sub

    Public Shared Sub Remove(ByVal Logger As Logger)
        SyncLock mLoggerList
            If mLoggerList.Contains(Logger) Then
                mLoggerList.Remove(Logger)
            End If
        End SyncLock
    End Sub

    Public Shared Sub LogMsg(
        ByVal Level As LogLevel,
        ByVal Fmt As String, ByVal ParamArray Params() As Object)

        SyncLock mLoggerList
            For Each Logger As Logger In mLoggerList
                Logger.LogMsg(Level, Fmt, Params)
            Next
        End SyncLock
    End Sub

    Public Shared Sub LogMsgUncond(
            ByVal Level As LogLevel,
            ByVal Fmt As String, ByVal ParamArray Params() As Object)

        SyncLock mLoggerList
            For Each Logger As Logger In mLoggerList
                Logger.LogMsgUncond(Level, Fmt, Params)
            Next
        End SyncLock
    End Sub

End Class

End Namespace
