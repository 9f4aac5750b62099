Public Class RFIDTagManager

    Private Const CLEANUP_INTERVAL_MS As Integer = 60000 ' Time between cleanups

    ' Milliseconds before a previously seen tag will be considered new again 
    Private mTagTimeout_ms As Integer
    Public Property TagTimeout_ms As Integer
        Get
            Return mTagTimeout_ms
        End Get
        Set(value As Integer)
            mTagTimeout_ms = value
        End Set
    End Property

    Private Sub ExpireTimer_Elapsed(state As Object)
        Try

            ' Identify expired tags in a background thread.  If an
            ' expire timer triggers while the previous one is still
            ' running the second one will block until the first
            ' completes.  
            SyncLock mLockObj    ' Only one thread can manipulate the tag list at a time

                ' Go through the main tag list and identify the expired tags
                For Each oKVP As KeyValuePair(Of String, TagRecord) In mTagList
                    ' Keys are collected first and removed afterwards, because removing from
                    ' mTagList while enumerating it would invalidate the enumerator.
                    If oKVP.Value.IsExpired(TagTimeout_ms) Then
                        ' Add the expired tag to the list of tags to remove
                        mExpiredTagList.Add(oKVP.Key)
                    End If
                Next

                ' Remove the expired tags from the main tag list
                For Each sTagId As String In mExpiredTagList
                    ' Once a tag is purged, its next read returns -1 (new) rather than 0,
                    ' depending on whether a cleanup ran first.
                    mTagList.Remove(sTagId)
                Next

                ' Clear the expired tag list
                mExpiredTagList.Clear()
            End SyncLock

        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.non_critical_error, "Error in RFIDTagManager.ExpireTimer_Elapsed: {0}", ex.ToString)
        End Try
    End Sub

    Public Sub New(TagTimeout_ms As Integer)

        Me.TagTimeout_ms = TagTimeout_ms
        mTagList = New SortedList(Of String, TagRecord)
        mExpiredTagList = New List(Of String)
        ' The timer is created after both lists, so its first callback, 60 s later, finds them
        ' built. It is held in a field so it is not collected.
        mExpireTimer = New Threading.Timer(AddressOf ExpireTimer_Elapsed, Nothing, CLEANUP_INTERVAL_MS, CLEANUP_INTERVAL_MS)
    End Sub
    Public Function Remove(TagId As String) As Boolean
        Dim fnReturn As Boolean = False
        Try
            SyncLock mLockObj
                fnReturn = mTagList.Remove(TagId)
            End SyncLock
        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.non_critical_error, "Error in RFIDTagManager.Remove: {0}", ex.ToString)
        End Try
        Return fnReturn
    End Function

    Public Function UpsertTag(TagId As String) As Integer
        ' Record the tag.  If it has never been seen before, add it to the tag list.
        ' If it's already in the tag list but hasn't been seen recently, update its time stamp.
        ' If it's in the list and hasn't entered the timeout period yet then leave it alone.
        '
        ' Returns one of the following values to indicate the current status of the tag:
        '  0 The tag has expired or an error occurred
        '  1 The tag exists in the list and hasn't expired
        ' -1 This is the first time we've seen this tag
        '
        Dim fnReturn As Integer
        Try
            fnReturn = 1 ' Default to "tag is not expired and we've seen it before"
            SyncLock mLockObj
                If mTagList.ContainsKey(TagId) Then
                    If mTagList(TagId).IsExpired(TagTimeout_ms) Then
                        fnReturn = 0   ' Tag was previously seen but it was expired
                        ' Only an expired tag gets its time stamp refreshed, so the timeout runs
                        ' from the start of the current period, not from the latest read. With a
                        ' 5000 ms timeout, reads at 0, 3000 and 6000 ms return -1, 1 and 0.
                        mTagList(TagId).Update()
                    Else
                        fnReturn = 1   ' Tag was previously seen and is not expired
                    End If
                Else
                    mTagList.Add(TagId, New TagRecord(TagId))   ' First time seeing this tag
                    fnReturn = -1
                End If
            End SyncLock
            Return fnReturn
        Catch ex As Exception
            ' No value is assigned here, so the function returns Integer's default of 0, the same
            ' as an expired tag.
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.non_critical_error, "Error in RFIDTagManager.UpsertTag: {0}", ex.ToString)
        End Try
    End Function
    Private mTagList As SortedList(Of String, TagRecord)
    Private mExpiredTagList As List(Of String)
    Private mExpireTimer As Threading.Timer
    ''' <summary>
    ''' Guards both mTagList and mExpiredTagList across the timer thread and callers.
    ''' </summary>
    Private mLockObj As New Object
End Class
Public Class TagRecord

    Public Sub New(TagId As String)
        mTagId = TagId
        mFirstSeen = Now
        mLastSeen = Now
    End Sub
    Public Sub Update()
        mLastSeen = Now
    End Sub
    Public Function IsExpired(Timeout_ms As Integer) As Boolean
        ' Uses strict greater-than, so a tag exactly Timeout_ms old is still recent.
        Return (Now.Subtract(mLastSeen).TotalMilliseconds > Timeout_ms)
    End Function

    Public ReadOnly Property FirstSeen As DateTime
        Get
            Return mFirstSeen
        End Get
    End Property

    Public Property LastSeen As DateTime
        Get
            Return mLastSeen
        End Get
        Set(value As DateTime)
            mLastSeen = value
        End Set
    End Property

    Public ReadOnly Property TagId As String
        Get
            Return mTagId
        End Get
    End Property

    Private mTagId As String
    Private mFirstSeen As DateTime
    Private mLastSeen As DateTime
End Class
