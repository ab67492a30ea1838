' Runs a subclass's ThreadMain on one dedicated, named thread and coordinates its shutdown. Start
' creates a shutdown event and the thread together. ThreadMain can check ShutdownEvent, which
' Shutdown sets before calling the OnShutdownEventSet hook. When ThreadMain returns or throws, the
' wrapper logs it and clears the event, which lets Start launch a new thread later. Waiting for
' the thread uses Join, either right after a shutdown request or as a separate call.
#Region "Imports"
Imports System.Threading
Imports RenleTro.Logger
#End Region

Namespace Threading
Public MustInherit Class ThreadManager

#Region "Member Variables"
    Protected mThread As Thread
    ''' <summary>
    ''' Stays non-Nothing while a thread started by Start has not left its wrapper, and so also
    ''' serves as the guard against starting twice.
    ''' </summary>
    Private mShutdownEvent As ManualResetEvent
#End Region

#Region "Abstract Methods and Properties"
    Public MustOverride ReadOnly Property Name As String

    Protected MustOverride Sub ThreadMain()
#End Region

#Region "Public Properties and Methods"
    Public ReadOnly Property IsRunning As Boolean
        Get
            ' Reports False for a thread that was never started or whose ThreadMain has returned.
            If ((mThread Is Nothing) OrElse (mThread.IsAlive = False)) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Sub Start()
        ' Start Thread
        StartThread()
    End Sub

    Public Sub Shutdown()
        ShutdownThread()
    End Sub

    Public Sub Interrupt()
        InterruptThread()
    End Sub

    Public Sub Abort()
        AbortThread()
    End Sub

    Public Function ShutdownWithWait(Optional millisecondsTimeout As Integer = -1) As Boolean
        ShutdownThread()
        Return WaitOnThreadShutdown(millisecondsTimeout)
    End Function

    Public Function WaitForShutdown(Optional millisecondsTimeout As Integer = -1) As Boolean
        Return WaitOnThreadShutdown(millisecondsTimeout)
    End Function

    ''' <summary>
    ''' Blocks the calling thread, not the managed thread.
    ''' </summary>
    Public Sub Sleep(Timeout_ms As Integer)
        System.Threading.Thread.Sleep(Timeout_ms)
    End Sub
#End Region

#Region "Protected Properties and Methods"
    Protected Sub New()
    End Sub

    ' Shutdown event can be checked within the thread
    Protected ReadOnly Property ShutdownEvent As ManualResetEvent
        Get
            Return mShutdownEvent
        End Get
    End Property

    Protected Overridable Sub OnShutdownEventSet()
    End Sub
#End Region

    '
    '********************************************************************************************
    ' Private MEMBERS
    '********************************************************************************************
    '

#Region "Start and Shutdown Methods"
    Private Sub StartThread()
        ' A repeated Start is ignored until the current thread finishes and its wrapper clears the
        ' event.
        If (mShutdownEvent Is Nothing) Then
            ' Setup and start the thread
            mShutdownEvent = New ManualResetEvent(False)
            mThread = New Thread(New ThreadStart(AddressOf ThreadMainWrapper))
            mThread.Name = Name
            mThread.Start()
        End If
    End Sub

    Private Sub ShutdownThread()
        ' Setting the event will trigger the thread to respond and determine how it should exit.
        Dim evt As ManualResetEvent = mShutdownEvent
        If (evt IsNot Nothing) Then
            evt.Set()
            OnShutdownEventSet()

            ' mThread is non-Nothing here because the event is only ever created alongside it in
            ' StartThread.
            AppLogger.LogMsg(LogLevel.Trace, "ThreadManager({0}): Requested Thread Shutdown", mThread.Name)
        End If
    End Sub
#End Region

#Region "Interrupt and Abort Methods"
    Private Sub InterruptThread()
        If (mThread IsNot Nothing) Then
            mThread.Interrupt()
        End If
    End Sub

    Private Sub AbortThread()
        If (mThread IsNot Nothing) Then
            mThread.Abort()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns True at once if Start was never called. Otherwise Join waits up to the timeout,
    ''' where -1 waits indefinitely, and a timeout is logged as an error and returns False.
    ''' </summary>
    Private Function WaitOnThreadShutdown(millisecondsTimeout As Integer) As Boolean
        Dim rtnVal As Boolean = False

        ' Check if the thread is no longer running
        If (mThread Is Nothing) Then
            ' We are done
            Return True
        End If

        ' Wait for the thread to exit
        If (mThread.Join(millisecondsTimeout) = True) Then
            ' Shutdown successful
            rtnVal = True
        Else
            ' Shutdown failed
            AppLogger.LogMsg(LogLevel.Error, "ThreadManager({0}): WaitOnThreadShutdown Failed!", mThread.Name)
        End If

        ' Return the status
        Return rtnVal
    End Function

    Private Sub ThreadMainWrapper()
        AppLogger.LogMsg(LogLevel.Trace, "ThreadManager({0}): Thread Started", mThread.Name)
        Try
            ThreadMain()
        Catch Exc As System.Exception
            AppLogger.LogMsg(LogLevel.Fatal, "ThreadManager({0}): Exception in ThreadMainWrapper: {1}", mThread.Name, Exc)
        Finally
            ' Clearing the event in Finally, whether ThreadMain returned or threw, lets a later
            ' Start create a fresh thread.
            mShutdownEvent = Nothing
        End Try

        AppLogger.LogMsg(LogLevel.Trace, "ThreadManager({0}): Thread Shutdown", mThread.Name)
    End Sub

End Class
End Namespace
