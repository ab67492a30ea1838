Imports System.Threading

Namespace Utility
''' <summary>
''' A thread-safe first-in first-out queue. Dequeue waits for an item; WaitDequeue is signalled
''' while items wait, so it can go into WaitHandle.WaitAny.
''' </summary>
Public Class BlockingQueue(Of T)
    ''' <summary>
    ''' Also the lock object: Enqueue, TryDequeue and IsEmpty all lock on this queue before touching
    ''' it.
    ''' </summary>
    Private mQueue As Queue(Of T)
    ''' <summary>
    ''' Set exactly while the queue holds items. Enqueue sets it and TryDequeue resets it only after
    ''' taking the last item, both under the lock, so a waiter never sleeps while items are queued.
    ''' </summary>
    Private mItemsWaiting As New ManualResetEvent(False)

    Public Sub New(ByVal Capacity As Integer)
        mQueue = New Queue(Of T)(Capacity)
    End Sub

    Public Sub Enqueue(ByVal Item As T)
        SyncLock mQueue
            mQueue.Enqueue(Item)
            mItemsWaiting.Set()
        End SyncLock
    End Sub

    Public Function Dequeue() As T
        Dim Item As T
        ' With an infinite timeout TryDequeue only returns once it has taken an item, so this loop
        ' just retries until one arrives.
        Do Until TryDequeue(Item, Timeout.Infinite)
        Loop
        Return Item
    End Function

    Public Function TryDequeue(ByRef Item As T, ByVal TimeoutMs As Integer) As Boolean
        ' The deadline is fixed once, so wake-ups that lose the item to another consumer do not
        ' restart the timeout. Any other negative timeout is treated as zero.
        Dim Deadline As Date = Now.AddMilliseconds(Math.Max(TimeoutMs, 0))
        Do
            SyncLock mQueue
                If mQueue.Count > 0 Then
                    Item = mQueue.Dequeue()
                    If mQueue.Count = 0 Then mItemsWaiting.Reset()
                    Return True
                End If
            End SyncLock
            ' Waits only for the time left. For example, with TimeoutMs 100 and a first wake-up at
            ' 30 ms whose item was taken by another thread, the next wait is at most 70 ms.
            Dim Remaining As Integer = If(TimeoutMs = Timeout.Infinite, Timeout.Infinite, CInt(Math.Max((Deadline - Now).TotalMilliseconds, 0)))
            If Not mItemsWaiting.WaitOne(Remaining) Then Return False
        Loop
    End Function

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            SyncLock mQueue
                Return mQueue.Count = 0
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property WaitDequeue() As WaitHandle
        Get
            Return mItemsWaiting
        End Get
    End Property
End Class
End Namespace
