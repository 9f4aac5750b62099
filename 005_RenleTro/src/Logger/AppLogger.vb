' Sends each log message to a shared, lock-guarded list of Logger objects that starts with a
' DebugLogger at Debug level. Add, Remove and Clear change the list, while LogMsg and LogMsgUncond
' pass the level, format and arguments to every logger under the same lock, so changes to the list
' wait until a dispatch ends.
Namespace Logger
    Public NotInheritable Class AppLogger

        Private Shared mLoggerList As New List(Of Logger)

        Shared Sub New()
            mLoggerList.Add(New DebugLogger(LogLevel.Debug))
        End Sub

#Region " Public properties and methods. "

        ''' <summary>
        ''' This also removes the default DebugLogger.
        ''' </summary>
        Public Shared Sub Clear()
            SyncLock mLoggerList
                mLoggerList.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Add(ByVal Logger As Logger)
            SyncLock mLoggerList
                ' Contains uses Equals, so a logger already in the list is not added a second
                ' time.
                If (Not mLoggerList.Contains(Logger)) Then
                    mLoggerList.Add(Logger)
                End If
            End SyncLock
        End Sub

        Public Shared Sub Remove(ByVal Logger As Logger)
            SyncLock mLoggerList
                If (mLoggerList.Contains(Logger)) Then
                    Dim Ret As Boolean = mLoggerList.Remove(Logger)
                End If
            End SyncLock
        End Sub

        Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            SyncLock mLoggerList
                For Each Item As Logger In mLoggerList
                    Try
                        Item.LogMsg(Level, Fmt, Params)
                    Catch ex As Exception
                        'do not let exceptions get thrown here.
                    End Try
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike LogMsg, this catches nothing, so one throwing logger skips the rest and the
        ''' exception reaches the caller.
        ''' </summary>
        Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            SyncLock mLoggerList
                For Each Item As Logger In mLoggerList
                    Item.LogMsgUncond(Level, Fmt, Params)
                Next
            End SyncLock
        End Sub

#End Region

    End Class
End Namespace
