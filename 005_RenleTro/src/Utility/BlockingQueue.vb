Imports System.Threading

'Defines a thread-safe blocking queue with a fixed internal buffer size.
'For both the enqueue and dequeue operations, the caller can specify the
'amount of time that should be waited upon trying to satisfy the request
'before a TimeoutException is generated.

Namespace Utility
''' <summary>
''' Ring buffer of Size items, guarded by mSyncRoot. The two manual-reset events mirror its state:
''' mWaitEnqueue is signalled while there is room, and mWaitDequeue while at least one item is held.
''' </summary>
Public Class BlockingQueue(Of T)
    Protected mBuffer() As T
    Protected mCount As Integer
    Protected mSize As Integer
    Protected mHead As Integer
    Protected mTail As Integer

    Protected ReadOnly mSyncRoot As Object           'Synchronizes all access

    Protected mWaitEnqueue As ManualResetEvent      'Used to block while waiting to enqueue.
    Protected mWaitDequeue As ManualResetEvent      'Used to block while waiting to dequeue.

    Public Sub New(ByVal Size As Integer)
        If Size < 2 Then Throw New ArgumentOutOfRangeException("The Size must be greater than one (1) to be considered a queue.")

        mSyncRoot = New Object
        mSize = Size
        ReDim mBuffer(mSize)

        mCount = 0
        mHead = 0
        mTail = 0

        ' Starts empty: producers may proceed, and consumers block until the first item arrives.
        mWaitEnqueue = New ManualResetEvent(True)
        mWaitDequeue = New ManualResetEvent(False)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mCount                           ' Used to safely get the current count of items in the buffer
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return mSize                            ' Used to safely get the current size of the buffer
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mCount = 0                       ' Used to safely test if it's empty
        End Get
    End Property

    Public ReadOnly Property IsFull As Boolean
        Get
            Return mCount = mSize                  ' Used to safely test if it's full via the total items buffered
        End Get
    End Property

    Public ReadOnly Property WaitDequeue As WaitHandle
        Get
            Return mWaitDequeue                    ' Exposed for users that my want to wait on the dequeue
        End Get
    End Property

    Public ReadOnly Property WaitEnqueue As WaitHandle
        Get
            Return mWaitEnqueue                    ' Exposed for users that my want to wait on the enqueue
        End Get
    End Property

    Public Sub Enqueue(ByVal Item As T)
        Enqueue(Item, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Loops because a woken thread may find the free slot already taken by another producer.
    ''' Timeout.Infinite waits without limit, and running out of time throws TimeoutException
    ''' instead of returning.
    ''' </summary>
    Public Sub Enqueue(ByVal Item As T, ByVal millisecondsTimeout As Integer)
        ' Enqueue, waiting until there is room in the buffer.

        Do
            SyncLock mSyncRoot
                If mCount < mSize Then
                    ' The queue has space. Put the object in the buffer.
                    PutObject(Item)
                    Return
                End If
            End SyncLock

            ' The queue is full. Wait for space to become available.
            If Not WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout) Then
                Throw New TimeoutException
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Never waits: a full queue returns False at once.
    ''' </summary>
    Public Overridable Function TryEnqueue(ByVal Item As T) As Boolean
        ' Try to enqueue the object. If the queue is not full, enqueue the
        ' object and return true. Otherwise, return false to indicate the
        ' operation failed.

        SyncLock mSyncRoot
            If mCount < mSize Then
                PutObject(Item)
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits the same way as Enqueue, but a timeout returns False instead of throwing.
    ''' </summary>
    Public Overridable Function TryEnqueue(ByVal Item As T, ByVal millisecondsTimeout As Integer) As Boolean
        ' Try to enqueue the object. If the queue is full, wait until there is
        ' room in the queue or the timeout expires. Return true if the object
        ' was enqueued, false if the operation timed out.

        Do
            SyncLock mSyncRoot
                If mCount < mSize Then
                    PutObject(Item)

                    Return True
                End If
            End SyncLock

            ' The queue is full. Wait for space to become available.

            If Not WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout) Then
                Return False
            End If
        Loop
    End Function

    Public Function Dequeue() As T
        Return Dequeue(Timeout.Infinite)
    End Function

    ''' <summary>
    ''' Rechecks after each wake like Enqueue, and throws TimeoutException when the budget runs out.
    ''' </summary>
    Public Function Dequeue(ByVal millisecondsTimeout As Integer) As T
        ' Dequeue, waiting until there is an item in the buffer.

        Do
            SyncLock mSyncRoot
                If mCount > 0 Then
                    ' Get the object from the buffer.
                    Return GetObject()
                End If
            End SyncLock

            ' Wait for an item to appear in the queue.
            If Not WaitOnManualResetEvent(mWaitDequeue, millisecondsTimeout) Then
                Throw New TimeoutException
            End If
        Loop
    End Function

    ''' <summary>
    ''' On failure Item is set to the default of T, so check the result before using Item.
    ''' </summary>
    Public Function TryDequeue(ByRef Item As T) As Boolean
        ' Try to dequeue the object. If the queue is not empty, dequeue an
        ' object and return true. Otherwise, return false to indicate the
        ' operation failed.

        SyncLock mSyncRoot
            If mCount > 0 Then
                Item = GetObject()

                Return True
            Else
                Item = Nothing

                Return False
            End If
        End SyncLock
    End Function

    Public Function TryDequeue(ByRef Item As T, ByVal millisecondsTimeout As Integer) As Boolean
        ' Try to dequeue the object. If the queue is empty, wait until there is
        ' an item in the queue or the timeout expires. Return true if the object
        ' was dequeued, false if the operation timed out.

        Do
            SyncLock mSyncRoot
                If mCount > 0 Then
                    ' Get the object from the buffer.
                    Item = GetObject()

                    Return True
                End If
            End SyncLock

            ' The queue is empty. Wait for something to arrive.
            If Not WaitOnManualResetEvent(mWaitDequeue, millisecondsTimeout) Then
                Item = Nothing

                Return False
            End If
        Loop
    End Function

    ''' <summary>
    ''' Returns the head item without removing it or touching the events. An empty queue throws
    ''' instead of waiting.
    ''' </summary>
    Public Function Peek() As T
        SyncLock mSyncRoot
            If mCount = 0 Then
                Throw New InvalidOperationException("The queue is empty.")
            End If

            Return mBuffer(mHead)
        End SyncLock
    End Function

    Public Function TryPeek(ByRef Item As T) As Boolean
        SyncLock mSyncRoot
            If mCount > 0 Then
                Item = mBuffer(mHead)

                Return True
            Else
                Item = Nothing

                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns to the empty state: producers are released, consumers are blocked, and every slot is
    ''' emptied.
    ''' </summary>
    Public Sub Clear()
        SyncLock mSyncRoot
            mCount = 0
            mHead = 0
            mTail = 0

            ' The queue is now empty: allow enqueue, block dequeue.
            mWaitEnqueue.Set()
            mWaitDequeue.Reset()

            ' Clearing not strictly necessary, but assists
            ' with garbage collection.
            For i As Integer = 0 To mBuffer.Length - 1
                mBuffer(i) = Nothing
            Next
        End SyncLock
    End Sub

    Protected Sub PutObject(ByVal Item As T)
        SyncLock mSyncRoot
            mBuffer(mTail) = Item
            ' The tail wraps modulo Size. With Size 3, a tail of 2 moves to 0.
            mTail = (mTail + 1) Mod mSize

            mCount += 1

            ' Events change only on the edge transitions, from empty to one item and from one
            ' short of full to full. A manual-reset event stays signalled, so every waiting thread
            ' wakes and rechecks its loop.
            If mCount = 1 Then
                mWaitDequeue.Set()
            ElseIf mCount = mSize Then
                mWaitEnqueue.Reset()
            End If

            ' The hook runs while mSyncRoot is held, so Put, Get, Peek and TryPeek on other
            ' threads wait until an override returns.
            OnPutObject(Item)
        End SyncLock
    End Sub

    Protected Function GetObject() As T
        SyncLock mSyncRoot
            GetObject = mBuffer(mHead)
            ' Drops the buffer's reference so a dequeued item can be garbage collected.
            mBuffer(mHead) = Nothing
            mHead = (mHead + 1) Mod mSize
            mCount -= 1

            ' Mirrors PutObject: leaving the full state releases producers, and reaching empty
            ' blocks consumers.
            If mCount = mSize - 1 Then
                mWaitEnqueue.Set()
            ElseIf mCount = 0 Then
                mWaitDequeue.Reset()
            End If

            OnGetObject(GetObject)
        End SyncLock
    End Function

    Protected Overridable Sub OnPutObject(ByVal Item As T)
        ' Override this method for "insert" handling in the derived class
    End Sub

    Protected Overridable Sub OnGetObject(ByVal Item As T)
        ' Override this method for "remove" handling in the derived class
    End Sub

    ''' <summary>
    ''' millisecondsTimeout is ByRef. After a successful wait the elapsed milliseconds are
    ''' subtracted, so the repeated waits in one caller's loop share a single budget. With 1000 ms,
    ''' a wake after 300 ms that loses the slot to another thread leaves 700 ms for the next wait.
    ''' </summary>
    Protected Function WaitOnManualResetEvent(ByVal mre As ManualResetEvent,
                                              ByRef millisecondsTimeout As Integer) As Boolean
        ' Use a new DateTime value instead of a stopwatch here
        ' to ensure that the code can be used with the Compact
        ' Framework. The value will only be used when having to
        ' wait on the global WaitEnqueue or WaitDequeue events.

        If (millisecondsTimeout <> Timeout.Infinite) Then
            ' Any finite timeout of zero or less fails at once without waiting. This also ends a
            ' loop whose budget has been used up.
            If (millisecondsTimeout <= 0) Then
                Return False
            End If
        End If

        Dim dt As DateTime = DateTime.Now

        If mre.WaitOne(millisecondsTimeout, True) = False Then
            Return False
        End If

        If (millisecondsTimeout <> Timeout.Infinite) Then
            millisecondsTimeout -= CType((DateTime.Now.Ticks - dt.Ticks) / TimeSpan.TicksPerMillisecond, Integer)
        End If

        Return True
    End Function
End Class
End Namespace
