' Wraps one worker thread whose body a subclass supplies, with cooperative shutdown through a
' ManualResetEvent. Start creates the event and the thread together. Shutdown sets the event and
' calls an overridable hook, ThreadMain sees the request through ShutdownEvent, and
' WaitForShutdown joins the thread. When ThreadMain ends, normally or by exception, the event
' reference is cleared so Start can launch a new thread. Exceptions and join timeouts are reported
' through AppLogger at Error level.
Imports System.Threading

Imports RenleTro.Logger

Namespace Threading

Public MustInherit Class ThreadManager
    Protected mThread As System.Threading.Thread
    Private mShutdownEvent As System.Threading.ManualResetEvent

    Public MustOverride ReadOnly Property Name() As String

    Protected MustOverride Sub ThreadMain()

    Protected Sub New()
    End Sub

    Public ReadOnly Property IsRunning() As Boolean
        Get
            ' False again once ThreadMain has ended.
            Return (mThread Is Nothing = False) AndAlso mThread.IsAlive
        End Get
    End Property

    Public Sub Start()
        Start_Internal()
    End Sub

    Public Sub Shutdown()
        Shutdown_Internal()
    End Sub

    Public Sub Abort()
        Abort_Internal()
    End Sub

    Public Function ShutdownWithWait(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        Shutdown_Internal()

        Return WaitForShutdown_Internal(millisecondsTimeout)
    End Function

    Public Function WaitForShutdown(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        Return WaitForShutdown_Internal(millisecondsTimeout)
    End Function

    Public Sub Sleep(ByVal Timeout_ms As Integer)
        ' Thread.Sleep is shared, so this pauses whichever thread calls it, not necessarily the
        ' managed thread.
        System.Threading.Thread.Sleep(Timeout_ms)
    End Sub

    Public Shared Sub ShutdownThreads(ByVal millisecondsTimeout As Integer, ByVal ParamArray Threads() As ThreadManager)
        Dim Thread As ThreadManager

        ' Signals every thread before waiting on any, so they wind down in parallel. The timeout
        ' applies to each join, so three threads at 1000 ms can wait up to 3000 ms in total.
        For Each Thread In Threads
            If (Thread Is Nothing) Then
                Continue For
            End If

            Thread.Shutdown()
        Next

        For Each Thread In Threads
            If (Thread Is Nothing) Then
                Continue For
            End If

            Thread.WaitForShutdown(millisecondsTimeout)
        Next
    End Sub

    Protected ReadOnly Property ShutdownEvent() As System.Threading.ManualResetEvent
        Get
            Return mShutdownEvent
        End Get
    End Property

    ' Override these.
    Protected Overridable Sub OnShutdownEventSet()
    End Sub

    ' Internal Methods.
    Private Sub Start_Internal()
        ' A non-Nothing event marks a run in progress, so calling Start again while the thread is
        ' running does nothing.
        If (mShutdownEvent Is Nothing) Then
            mShutdownEvent = New System.Threading.ManualResetEvent(False)
            mThread = New System.Threading.Thread(AddressOf ThreadMain_Internal)

            ' Gives the thread the subclass's Name, which the error messages in this class print.
            mThread.Name = Name
            mThread.Start()
        End If
    End Sub

    Private Sub Shutdown_Internal()
        ' Copied to a local because the worker clears the field when it finishes. The copy keeps
        ' Set from meeting Nothing between the check and the call.
        Dim shutdownEvt As System.Threading.ManualResetEvent = mShutdownEvent
        If (shutdownEvt Is Nothing = False) Then
            Dim bResult As Boolean = shutdownEvt.Set

            OnShutdownEventSet()
        End If
    End Sub

    Private Sub Abort_Internal()
        If (mThread Is Nothing = False) Then
            mThread.Abort()
        End If
    End Sub

    Private Function WaitForShutdown_Internal(ByVal millisecondsTimeout As Integer) As Boolean
        Dim bResult As Boolean = False

        ' A manager that was never started counts as already shut down.
        If (mThread Is Nothing) Then
            Return True
        End If

        ' A timeout of -1 waits with no limit, and False means the thread was still alive when the
        ' timeout ran out.
        If mThread.Join(millisecondsTimeout) Then
            bResult = True
        Else
            AppLogger.LogMsg(LogLevel.Error, "ThreadName: {0}; Shutdown Failed.", mThread.Name)
        End If

        Return bResult
    End Function

    Private Sub ThreadMain_Internal()
        Try
            ThreadMain()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "ThreadName: {0}; ThreadMain Exception: {1}", mThread.Name, ex)
        Finally
            ' Clearing the event lets Start run again, and ShutdownEvent returns Nothing from here
            ' on.
            mShutdownEvent = Nothing
        End Try
    End Sub
End Class

End Namespace
