' Connects a station to its host web service and keeps tag observations from being lost while the
' link is down. HostComm makes each service call through a new client, records whether the last
' call succeeded, and corrects the device clock from host replies. HostControl runs a worker loop
' that logs on, retries after a pause when disconnected, sends station status on change and on a
' timer, and forwards observations. Callers queue observations in memory; the loop sends them
' directly only while connected with an empty local store, otherwise it moves them into the store,
' which is drained oldest first. The store is opened when the loop starts and closed after it
' ends.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Collections.Generic
Imports System.Threading
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Threading
Imports RenleTro.Logger
Imports RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient

''' <summary>
''' Makes single service calls and remembers whether the most recent one succeeded. That flag is the
''' only connection state HostControl has.
''' </summary>
Friend Class HostComm

#Region " Member Data "
   Private mRemoteUri As Uri
   Private mRemoteEP As ServiceModel.EndpointAddress
   Private mLastTxSuccess As Boolean = False
   ''' <summary>
   ''' Built once and shared by the client that each method creates, so every call uses the same
   ''' binding and endpoint.
   ''' </summary>
   Private mBinding As ServiceModel.Channels.Binding
#End Region

#Region " Definitions "
#End Region

#Region " Public Interface "

   Public Sub New(ByVal HostUri As Uri)
      mRemoteUri = HostUri
      mRemoteEP = New ServiceModel.EndpointAddress(mRemoteUri)
      mBinding = GalaxyTRACKDataClient.CreateDefaultBinding()
      mLastTxSuccess = False
   End Sub

   ''' <summary>
   ''' Reports the result of the last call of any kind, not a live check of the link, so it stays
   ''' True until a call fails.
   ''' </summary>
   Public ReadOnly Property IsConnected() As Boolean
      Get
         Return mLastTxSuccess
      End Get
   End Property

   Public Function GetVersion(ByRef Version As String) As Boolean
      Dim IsSuccess As Boolean = False
      ' Each call gets a new client, which is dropped afterwards; failures surface as exceptions
      ' and are turned into a False result.
      Dim w As New GalaxyTRACKDataClient(mBinding, mRemoteEP)

      Try
         Version = w.GetVersion()
         IsSuccess = True

      Catch ex As Exception
         ' When the call fails, callers still get a version string rather than whatever they
         ' passed in.
         Version = "0.0.0.0"
         IsSuccess = False
      End Try

      w = Nothing

      mLastTxSuccess = IsSuccess
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Counts as success whenever the host call returns, whatever the reply holds; only an exception
   ''' makes it False. The clock is corrected with the default 30-second threshold.
   ''' </summary>
   Public Function SendStationStatus(ByVal UpTime As TimeSpan, _
                                     ByVal IsEnabled As Boolean, _
                                     ByVal IsRunning As Boolean, _
                                     ByVal ReaderOnLine As Boolean) As Boolean
      Dim IsSuccess As Boolean = False
      Dim w As New GalaxyTRACKDataClient(mBinding, mRemoteEP)

      Try
         ' Send UpTime (days/hours/minutes/Seconds.Milliseconds)
         Dim UpTimeStr As String = "P" & UpTime.Days.ToString & "DT" & UpTime.Hours.ToString & _
                                   "H" & UpTime.Minutes.ToString & "M" & UpTime.Seconds & _
                                   "." & UpTime.Milliseconds.ToString("D3") & "S"
         ' An uptime of 1 d 2 h 3 min 4 s 5 ms is sent as P1DT2H3M4.005S. The reply time is
         ' applied only when the host sent one.
         Dim sr As StationReply = w.SetStationStatus(UpTimeStr, IsEnabled, IsRunning, ReaderOnLine)
         If sr.CurrentTimeSpecified Then UpdateClock(sr.CurrentTime)
         IsSuccess = True

      Catch ex As Exception
         IsSuccess = False
      End Try

      w = Nothing

      mLastTxSuccess = IsSuccess

      Return IsSuccess
   End Function

   ''' <summary>
   ''' Sends a TagObservation to the host (Raw Mode)
   ''' </summary>
   ''' <returns>True if successful, else False</returns>
   Public Function SendTagObservation(ByVal TagObs As TagObservation) As Boolean
      Dim IsSuccess As Boolean = False
      Dim w As New GalaxyTRACKDataClient(mBinding, mRemoteEP)

      Try
         Dim sr As StationReply = w.LogTagObservation(TagObs)
         ' A reply flagged as an error counts as a failure and marks the link down. A Nothing
         ' reply throws and is caught, so it also gives False.
         IsSuccess = sr.IsError = False

      Catch ex As Exception
         IsSuccess = False
      End Try

      w = Nothing

      mLastTxSuccess = IsSuccess
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Returns the raw reply so callers can inspect it; it is Nothing when the call threw. The clock
   ''' is corrected here with a tighter 10-second threshold.
   ''' </summary>
   Public Function StationLogOn() As StationReply
      Dim IsSuccess As Boolean = False
      Dim w As New GalaxyTRACKDataClient(mBinding, mRemoteEP)
      Dim sr As StationReply = Nothing

      Try
         sr = w.StationLogOn()
         If sr.CurrentTimeSpecified Then
            UpdateClock(sr.CurrentTime, 10)
         End If

         If sr.IsError = False Then

         End If
         ' A reply with IsError set is still returned, but the connection flag becomes False.
         IsSuccess = sr.IsError = False

      Catch ex As Exception
         IsSuccess = False
      End Try

      w = Nothing

      mLastTxSuccess = IsSuccess
      Return sr
   End Function

   Public Function StationLogOff() As StationReply
      Dim IsSuccess As Boolean = False
      Dim w As New GalaxyTRACKDataClient(mBinding, mRemoteEP)
      Dim sr As StationReply = Nothing

      Try
         sr = w.StationLogOff()
         If sr.CurrentTimeSpecified Then
            UpdateClock(sr.CurrentTime, 10)
         End If

         If sr.IsError = False Then

         End If
         IsSuccess = sr.IsError = False

      Catch ex As Exception
         IsSuccess = False
      End Try

      w = Nothing

      mLastTxSuccess = IsSuccess
      Return sr
   End Function

   ''' <summary>
   ''' Sets the device clock to the host time only when they differ by more than TimeDrift_sec. With
   ''' the default of 30, a host 45 s ahead gives a ClockDiff of 45 and the clock is set; at 20 s it
   ''' is left alone.
   ''' </summary>
   Public Shared Sub UpdateClock(ByVal CurrentDateTime As Date, Optional ByVal TimeDrift_sec As Integer = 30)
      Dim ClockDiff As Double = CurrentDateTime.Subtract(Date.Now).TotalSeconds
      If Math.Abs(ClockDiff) > TimeDrift_sec Then
         DateTimeHelper.LocalTime = CurrentDateTime
      End If
   End Sub

#End Region

End Class


''' <summary>
''' Background worker that owns the link to the host, the in-memory observation queue, the on-disk
''' store and the optional host table lookup. Its events are raised from ThreadMain.
''' </summary>
<CLSCompliant(False)> _
Public Class HostControl
   Inherits RenleTro.Threading.ThreadManager

#Region " Member Data "
   Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
   Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
   Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)

   Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
   Public Event TagObservationSent As TagObservationSentDelegate
   Public Event TagObservationStored As TagObservationStoredDelegate
   ''' <summary>
   ''' Caps the memory queue; once full, LogTagObservation refuses new items instead of blocking.
   ''' </summary>
   Const TAGQUEUE_MAXSIZE As Integer = 1000
   ''' <summary>
   ''' Minimum pause between failed log-on attempts while disconnected.
   ''' </summary>
   Private CONNECT_RETRY_TIME_MS As Integer = 5000

   Private mLocalDbPath As String

   Private mTagObsQueue As RenleTro.Utility.BlockingQueue(Of TagObservation)
   Private mHostComm As HostComm     ' Sends Observations to Host
   Private mStartUpTime As Date
   Private mLastConnectAttempt As Date
   ''' <summary>
   ''' Signals that status must be sent, and is also the lock that keeps the three status flags
   ''' consistent with each other.
   ''' </summary>
   Private mStationStatusEvent As New ManualResetEvent(False)
   Private mStationIsEnabled As Boolean = False
   Private mStationIsRunning As Boolean = False
   Private mStationReaderIsOnLine As Boolean = False

   Private mTagObservationStore As TagObservationStore
   Private mDatabaseLookup As DatabaseLookup
#End Region

#Region " Constructor "

   Public Shared Function GetCommonAppDataPath() As String
      ' Worked out on the first call and reused after that.
      Static StaticDirPath As String = Nothing
      If StaticDirPath Is Nothing Then
         StaticDirPath = My.Application.PersistentAppDataDirectory
      End If

      Return StaticDirPath
   End Function

   ''' <summary>
   ''' Create Host URI
   ''' </summary>
   ''' <returns>HostUri string.</returns>
   Private Shared Function CreateHostUriStr(ByVal HostIPAddress As String, ByVal HostPort As Integer) As String
      ' Builds an http URI from the host and port, followed by the fixed service path.
      Return "http://" & HostIPAddress & ":" & HostPort.ToString & "/GalaxyTRACK/GalaxyTRACKData_mobile"
   End Function

   ''' <summary>
   ''' Constructor for legacy support of HostComm object
   ''' </summary>
   Public Sub New(ByVal Host As String, ByVal Port As Integer)
      Me.New(New Uri(CreateHostUriStr(Host, Port)))
   End Sub


   ''' <summary>
   ''' Constructor for legacy support of HostComm object
   ''' </summary>
   Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal HostDbConnectionString As String)
      Me.New(New Uri(CreateHostUriStr(Host, Port)), HostDbConnectionString)
   End Sub

   ''' <summary>
   ''' Constructor without a connection to the Host DB Server
   ''' </summary>
   Public Sub New(ByVal HostUri As Uri)
      Me.New(HostUri, Nothing)
   End Sub

   ''' <summary>
   ''' Constructor 
   ''' </summary>
   ''' <param name="HostDbConnectionString">Database connection string to the Host DB Server</param>
   ''' <remarks>Connection string is stored for use by the database object when used.</remarks>
   Public Sub New(ByVal HostUri As Uri, ByVal HostDbConnectionString As String)
      ' The memory queue and HostComm are always created; the lookup exists only when a connection
      ' string is given.
      mTagObsQueue = New RenleTro.Utility.BlockingQueue(Of TagObservation)(TAGQUEUE_MAXSIZE)
      mHostComm = New HostComm(HostUri)
      ' The store and the lookup share this folder, so it is created before either is built.
      mLocalDbPath = Path.GetFullPath(Path.Combine(GetCommonAppDataPath, "Data"))

      If Not Directory.Exists(mLocalDbPath) Then
         Directory.CreateDirectory(mLocalDbPath)
      End If

      mTagObservationStore = New TagObservationStore(mLocalDbPath)

      ' With no connection string, the part, color and process lookups return False and the table
      ' copy step in ThreadMain is skipped.
      If Not HostDbConnectionString Is Nothing Then
         mDatabaseLookup = New DatabaseLookup(HostDbConnectionString, mLocalDbPath)
      Else
         mDatabaseLookup = Nothing
      End If
   End Sub

#End Region

#Region " Public Properties "
   ''' <summary>
   ''' True only when HostComm exists and its last call succeeded.
   ''' </summary>
   Public ReadOnly Property IsConnected() As Boolean
      Get
         If Not mHostComm Is Nothing Then
            If mHostComm.IsConnected = False Then
               Return False
            End If
         Else
            Return False
         End If
         Return True
      End Get
   End Property


   ''' <summary>
   ''' Counts observations in the on-disk store only, not those still in the memory queue.
   ''' </summary>
   Public ReadOnly Property TagObservationCount() As Integer
      Get
         Return mTagObservationStore.TagObservationCount
      End Get
   End Property

   Public ReadOnly Property UpTime() As TimeSpan
      Get
         Return Date.Now - mStartUpTime
      End Get
   End Property
#End Region

#Region " ThreadManager Overrides "
   Public Overrides ReadOnly Property Name() As String
      Get
         Return "HostControl"
      End Get
   End Property
#End Region

#Region " Public Interface "


   ''' <summary>
   ''' Passes the call to the lookup; when there is none it returns False and leaves the ByRef
   ''' outputs untouched. The next three methods follow the same pattern.
   ''' </summary>
   Public Function GetPartDetailRecordsByFromPart(ByVal FromPart As String, ByRef PartDetailList As List(Of PartDetailRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim IsSuccess As Boolean = False
      If Not mDatabaseLookup Is Nothing Then
         IsSuccess = mDatabaseLookup.GetPartDetailRecordsByFromPart(FromPart, PartDetailList, RetrievedFromHost, LocalCopyTimestamp)
      End If
      Return IsSuccess
   End Function

   Public Function GetPartDetailRecordByToPart(ByVal ToPart As String, ByRef PartDetailRec As PartDetailRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim IsSuccess As Boolean = False
      If Not mDatabaseLookup Is Nothing Then
         IsSuccess = mDatabaseLookup.GetPartDetailRecordByToPart(ToPart, PartDetailRec, RetrievedFromHost, LocalCopyTimestamp)
      End If
      Return IsSuccess
   End Function

   Public Function GetColorsFromMasterTable(ByRef ColorsList As List(Of ColorsRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim IsSuccess As Boolean = False
      If Not mDatabaseLookup Is Nothing Then
         IsSuccess = mDatabaseLookup.GetColorsList(ColorsList, RetrievedFromHost, LocalCopyTimestamp)
      End If
      Return IsSuccess
   End Function

   Public Function GetProcessCodesFromMasterTable(ByRef ProcessCodeList As List(Of ProcessCodesRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim IsSuccess As Boolean = False
      If Not mDatabaseLookup Is Nothing Then
         IsSuccess = mDatabaseLookup.GetProcessCodeList(ProcessCodeList, RetrievedFromHost, LocalCopyTimestamp)
      End If
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Holding the event's lock while changing the flags stops ThreadMain from sending a status that
   ''' mixes old and new values. Set wakes the worker so the change goes out on its next pass.
   ''' </summary>
   Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
      SyncLock mStationStatusEvent
         mStationIsEnabled = IsEnabled
         mStationIsRunning = IsRunning
         mStationReaderIsOnLine = ReaderOnLine
         mStationStatusEvent.Set()
      End SyncLock
   End Sub

   ''' <summary>
   ''' Queues up a Tag Observation for transmittal
   ''' </summary>
   ''' <param name="TagObs">Tag Observation to be queued and sent.</param>
   ''' <returns>True if the observation was queued, False if the queue is full.</returns>
   Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
      ' The clone is queued, not the caller's object. A full queue is logged and reported to the
      ' caller, and the observation is not kept.
      If mTagObsQueue.IsFull = False Then
         mTagObsQueue.Enqueue(TagObs.Clone())
         Return True
      Else
         AppLogger.LogMsgUncond(LogLevel.Verbose, "TagObsQueue is FULL! - " & mTagObsQueue.Count.ToString)
         Return False
      End If
   End Function


#End Region

#Region " Private Methods "

   ''' <summary>
   ''' Main Thread
   ''' </summary>
   Protected Overrides Sub ThreadMain()
      ' UpTime is measured from here, so status sent to the host counts from when the worker
      ' started.
      mStartUpTime = Date.Now

      mLastConnectAttempt = Date.Now.Subtract(New TimeSpan(0, 0, 10))
      ' Opened on the worker's own thread and closed only after the loop exits.
      mTagObservationStore.Open()

      ' Three handles: a status change, queue activity and shutdown. Any of them ends the wait at
      ' the bottom of the loop.
      Dim waitObjects(2) As WaitHandle
      waitObjects(0) = mStationStatusEvent
      waitObjects(1) = mTagObsQueue.WaitDequeue
      waitObjects(2) = ShutdownEvent
      Dim MgmtLoopCount As Integer = 0

      Dim IsExiting As Boolean = False
      Dim CurrentlyConnected As Boolean = False
      Dim LastConnectionState As Boolean = False

      Dim ConnectionRetryTimer As Stopwatch = New Stopwatch ' Measures Connection Retry Time
      ' True at start, so the first pass logs on at once without waiting for the retry timer.
      Dim PerformLogOn As Boolean = True
      Dim HostStatusMessageRefreshTime As Date = Date.Now
      Dim LogOnRec As StationReply = Nothing
      Dim StationStatusRefreshTime As Date = Now
      Dim TimedOut As Boolean = False

#Region " Thread Processing Loop "
      Do
         Try
            ' See if Transmitter is currently connected
            CurrentlyConnected = mHostComm.IsConnected
            If Not CurrentlyConnected Then
               ' Retry pacing: after a failed log-on the stopwatch restarts, and passes before
               ' 5000 ms only keep it running. Once it passes 5000 ms it is reset to zero and
               ' stopped, and that same pass tries again.
               If (ConnectionRetryTimer.ElapsedMilliseconds > CONNECT_RETRY_TIME_MS) Then
                  ConnectionRetryTimer.Reset()
                  PerformLogOn = True
               End If

               If PerformLogOn Then
                  LogOnRec = mHostComm.StationLogOn()
                  CurrentlyConnected = mHostComm.IsConnected
                  If Not CurrentlyConnected Then
                     ConnectionRetryTimer.Reset()
                     ConnectionRetryTimer.Start()
                  End If
                  PerformLogOn = False
               Else
                  ConnectionRetryTimer.Start()
               End If
            End If

            ' See if Transmitter connection status has changed
            If CurrentlyConnected <> LastConnectionState Then
               ' On reconnect the status event is set so the host gets the current status right
               ' away. On disconnect the retry timer starts counting from zero.
               If CurrentlyConnected Then
                  ' When link comes back up, send Station status
                  mStationStatusEvent.Set()         ' Flag for Station Status TX 
               Else
                  ConnectionRetryTimer.Reset()
                  ConnectionRetryTimer.Start()
               End If
               RaiseEvent ConnectionStatusChanged(Me, CurrentlyConnected)
               LastConnectionState = CurrentlyConnected
            End If

            ' *** First, check Ready status and if so, Clear STatus Change Event and see if there is a response
            If mStationStatusEvent.WaitOne(0, False) Then
               ' A status change noticed while disconnected is dropped, because reconnecting sets
               ' the event again.
               If mHostComm.IsConnected() Then
                  SyncLock mStationStatusEvent
                     ' Sent under the lock so SetStationStatus cannot change the flags between
                     ' reading and resetting.
                     mHostComm.SendStationStatus(UpTime, mStationIsEnabled, _
                                                 mStationIsRunning, mStationReaderIsOnLine)
                     mStationStatusEvent.Reset()
                  End SyncLock
               Else
                  mStationStatusEvent.Reset()
               End If
            End If


#Region " Process TagObs messages to host "
            ' *** Service Transmit Queue by sending to the Transmitter (or storing in LocalDB)
            ' Periodically check to see if there are any observations stored in the local database
            ' If Local TX Queue Store is empty AND Transmitter has a Read Queue AND Transmitter is ready then
            '    Send Observations from Transmitter Local DB until caught up.
            '    Delete Observations from Local Store as they are sent.
            '    If Sending fails, set Transmitter not ready.
            If (mHostComm.IsConnected) And _
               (Not mTagObservationStore.IsEmpty) Then
               ' *** Service LOCAL Database Queue by sending to the Transmitter
               Dim tlSeqNum As Integer = 0
               ' One stored observation is sent per pass, oldest first. It is deleted only after
               ' the host accepts it, so a failed send leaves it for the next pass.
               Dim tlTagObs As TagObservation = Nothing
               If mTagObservationStore.GetOldest(tlSeqNum, tlTagObs) Then
                  If mHostComm.SendTagObservation(tlTagObs) Then
                     mTagObservationStore.DeleteTagObservation(tlSeqNum)
                     RaiseEvent TagObservationSent(Me, mTagObservationStore.TagObservationCount)
                  End If
               End If
            End If

            ' *** Service memory Queue based on current status of transmitter's Read Queue
            If (mHostComm.IsConnected) And _
               (mTagObservationStore.IsEmpty) Then
               ' *** Service MEMORY Database Queue by sending to the transmitter while it is ready
               Dim SendFailure As Boolean = False
               ' The memory queue goes straight to the host only when the store is empty, so older
               ' stored observations always go first. Peek before Dequeue keeps a rejected item at
               ' the front, and the first failure stops the loop.
               While (mTagObsQueue.IsEmpty = False) AndAlso (SendFailure = False)
                  If mHostComm.SendTagObservation(mTagObsQueue.Peek()) Then
                     mTagObsQueue.Dequeue()
                     RaiseEvent TagObservationSent(Me, mTagObservationStore.TagObservationCount)
                  Else
                     SendFailure = True
                  End If
               End While
            ElseIf mTagObsQueue.IsEmpty = False Then
               ' *** SEND overflow to LOCAL Database Queue 
               mTagObservationStore.Append(mTagObsQueue.Dequeue())
               ' When disconnected, or while the store still has a backlog, one memory item is
               ' moved to disk per pass. This keeps memory items behind the stored ones in order.
               RaiseEvent TagObservationStored(Me, mTagObservationStore.TagObservationCount)
            End If
#End Region

            ' *** Service local Database Sync (if Necessary)

            If (mDatabaseLookup IsNot Nothing) And (Date.Now > HostStatusMessageRefreshTime) Then
               ' The first check runs on the first pass, because the refresh time starts at the
               ' loop's start time.
               If mDatabaseLookup.CopyHostTable() Then
                  ' If refresh was successful, try again in 1 hour.
                  HostStatusMessageRefreshTime = Date.Now.AddHours(1)
               Else
                  ' Try again in 5 minutes
                  HostStatusMessageRefreshTime = Date.Now.AddMinutes(5)
               End If
            End If


            ' Check Exit Thread Signal
            If ShutdownEvent.WaitOne(0, False) Then
               ' Continue Do goes straight to the Loop Until test, which now ends the loop without
               ' waiting again.
               IsExiting = True
               Continue Do
            End If


#Region " Wait for a state change event to occur "
            ' Current Wait Time is up to ~30 seconds.
            Dim WaitTimeStatusRefresh As Integer
            ' How long to wait: 30 s when idle and connected, 10 ms while a stored backlog is
            ' draining, or the time left before the next log-on retry. For example, 3200 ms into
            ' the retry pause gives 1800 ms, and never less than 10.
            If mHostComm.IsConnected Then
               If mTagObservationStore.IsEmpty Then
                  WaitTimeStatusRefresh = 30000
               Else
                  WaitTimeStatusRefresh = 10
               End If
            Else
               ' Determine how much time until next connection retry
               WaitTimeStatusRefresh = CInt(CONNECT_RETRY_TIME_MS - ConnectionRetryTimer.ElapsedMilliseconds)
               If WaitTimeStatusRefresh <= 0 Then
                  WaitTimeStatusRefresh = 10
               End If
            End If
            TimedOut = False
            ' Deadline for the periodic status send. Reaching it also ends the wait.
            StationStatusRefreshTime = Now.AddMilliseconds(WaitTimeStatusRefresh)
            Do
               ' Waits up to 100 ms on each handle in turn, and a signaled one ends the wait.
               ' After that the AndAlso skips further waits, so a pass with no signals takes about
               ' 300 ms.
               For WaitListCounter = 0 To waitObjects.Count - 1
                  If TimedOut = False AndAlso _
                     waitObjects(WaitListCounter).WaitOne(100, False) = False _
                     Then
                     TimedOut = False
                  Else
                     TimedOut = True
                  End If
               Next

               ' Past the deadline, status is re-sent as a heartbeat. A failed send clears
               ' HostComm's connection flag, which the next outer pass acts on.
               If Now.CompareTo(StationStatusRefreshTime) > 0 Then
                  TimedOut = True
                  If mHostComm.IsConnected = True Then
                     If mHostComm.SendStationStatus(UpTime, _
                                                    mStationIsEnabled, _
                                                    mStationIsRunning, _
                                                    mStationReaderIsOnLine) Then
                        ' Successfully sent AVAIL to AIM Host
                     Else
                        ' Could not connect to AIM Host
                        CurrentlyConnected = False
                     End If
                  End If
               End If

               ' If TimedOut is TRUE, then one of the objects expired or became signaled.
               ' Loop again to process thing
            Loop Until TimedOut = True
#End Region

         Catch ex As Exception
            ' Logs the error and keeps looping, so one failure in a pass does not stop the worker.
            AppLogger.LogMsg(LogLevel.Error, "StationControl: Exception in ThreadMain: {0}", ex)
         End Try

      Loop Until IsExiting = True

#End Region

      ' Logs off only if the last call succeeded; the store is closed either way.
      If mHostComm.IsConnected Then
         mHostComm.StationLogOff()
      End If
      mTagObservationStore.Close()
   End Sub

#End Region

End Class
