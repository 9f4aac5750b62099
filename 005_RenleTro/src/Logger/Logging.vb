' Defines an abstract logger with level filtering, message formatting and a fallback to a second
' logger, plus two concrete sinks: one appends to daily files in a directory and the other shows
' rows in a Windows Forms ListView. Callers use LogMsg or LogMsgUncond on the base class. That
' stamps the current time and calls the subclass's LogMessage. A False result from that call sends
' the same message to the alternate logger. The file sink serializes purging and writing under one
' lock object. The list-view sink moves each message onto the control's UI thread before touching
' it.
Namespace Logger

'Custom Logger
Public Class FileLogger
    Inherits Logger

    Protected mLogFileDir As String = Nothing
    Protected mLogFileNamePrefix As String = Nothing
    ''' <summary>
    ''' Starts as the default Date, which never equals today, so the first PurgeOldLogs call always
    ''' scans. After that it holds the date of the last scan, so scanning happens at most once per
    ''' calendar day.
    ''' </summary>
    Protected mLogFileLastPurgeDate As Date = Nothing
    Protected mAutoPurgeLogFileDirectory As Boolean = True

    ''' <summary>
    ''' Every write on this instance goes through this lock, so purging, naming and appending from
    ''' several threads in one process don't interleave.
    ''' </summary>
    Protected mLogFileLockObj As New Object

    ' Constructor.
    Public Sub New(ByVal LogLevel As LogLevel, _
                   ByVal LogFileDir As String, _
                   ByVal LogFileNamePrefix As String)

        MyBase.New(LogLevel)

        ' A directory that cannot be resolved or created raises an exception here.
        SetLogFileDirectory(LogFileDir)
        mLogFileNamePrefix = LogFileNamePrefix

        ' Runs outside the write lock and clears files older than a month as soon as the logger is
        ' built.
        PurgeOldLogs()
    End Sub

    Public Property LogFilePath() As String
        Get
            Return mLogFileDir
        End Get
        Set(ByVal value As String)
            SetLogFileDirectory(value)
        End Set
    End Property

    Public ReadOnly Property LogFileNamePrefix() As String
        Get
            Return mLogFileNamePrefix
        End Get
    End Property

    Public ReadOnly Property CurrentLogFileName() As String
        Get
            Return BuildLogFileName(Date.Now)
        End Get
    End Property

    Public Sub SetLogFileDirectory(ByVal Dir As String)
        ' Resolves a relative path against the process's current directory, so the stored value is
        ' absolute and a later change of current directory doesn't move the logs.
        Dir = System.IO.Path.GetFullPath(Dir)

        If Not System.IO.Directory.Exists(Dir) Then
            Dim di As IO.DirectoryInfo = System.IO.Directory.CreateDirectory(Dir)
        End If

        mLogFileDir = Dir
    End Sub

    ' Logger Function Implementations.
    Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            ' If Fmt doesn't fit Params, String.Format throws here and the method returns False,
            ' so the message goes to the alternate logger if one is set.
            Dim msg As String = String.Format(Fmt, Params)

            Return LogMessageToFile(Timestamp, FormatMessage(Timestamp, Level, Fmt, Params))
        Catch ex As Exception
        End Try

        Return False
    End Function

    Protected Function BuildLogFileName(ByVal dt As Date) As String
        ' With prefix app, the name is app.log., then eight digits of year, month and day, then
        ' .log. A new file starts at each local midnight because only the timestamp's date is
        ' used. PurgeOldLogs finds these files with a matching wildcard.
        Return System.IO.Path.Combine(mLogFileDir, _
                                      mLogFileNamePrefix & ".log." & dt.ToString("yyyyMMdd") & ".log")
    End Function

    Protected Function LogMessageToFile(ByVal Timestamp As Date, ByVal Message As String) As Boolean
        Try
            ' Recreates the directory if it was removed after construction; a failure here is
            ' caught and reported as False.
            If Not System.IO.Directory.Exists(mLogFileDir) Then
                Dim di As IO.DirectoryInfo = System.IO.Directory.CreateDirectory(mLogFileDir)
            End If

            SyncLock mLogFileLockObj
                PurgeOldLogs()

                Dim fn As String = BuildLogFileName(Timestamp)

                ' Opens in append mode and closes after one line, so each message is flushed and
                ' the file is not held open between messages.
                Using sw As New IO.StreamWriter(fn, True, Text.Encoding.UTF8)
                    sw.WriteLine(Message)
                End Using
            End SyncLock

            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    Protected Sub PurgeOldLogs()
        If Not mAutoPurgeLogFileDirectory Then
            Exit Sub
        End If

        ' Compares against today's date only, so repeated calls on the same day return at once.
        If (mLogFileLastPurgeDate.CompareTo(Date.Now.Date) = 0) Then
            Exit Sub
        End If

        Dim di As New IO.DirectoryInfo(mLogFileDir)
        Dim fia As IO.FileInfo() = di.GetFiles(mLogFileNamePrefix & ".log.*.log")
        Dim fi As IO.FileInfo

        For Each fi In fia
            ' Age comes from the file's creation time, not the date in its name. A file created
            ' more than one calendar month before now is deleted.
            If fi.CreationTime < Date.Now.AddMonths(-1) Then
                Try
                    ' A file that can't be deleted, such as one still open elsewhere, is skipped
                    ' and the loop goes on with the rest.
                    fi.Delete()
                Catch ex As Exception
                End Try
            End If
        Next

        ' Stamped even when some deletions failed; those files are tried again on the next day's
        ' first scan.
        mLogFileLastPurgeDate = Date.Now.Date
    End Sub
End Class

''' <summary>
''' Shows log entries as rows in a caller-supplied ListView and replaces that control's columns with
''' timestamp, level and message.
''' </summary>
Public Class GUILogger
    Inherits Logger

    Private Const DefaultMessageLimit As Integer = 200

    Private mLogView As ListView
    Private mAutoScroll As Boolean = True

    Public Sub New(ByVal LogLevel As LogLevel, _
                   ByVal LogListView As ListView)

        MyBase.New(LogLevel)

        Dim strColumns As String() = New String() {"Timestamp", "Level", "Message"}
        Dim strColumnWidth As Integer() = New Integer() {300, 60, 800}
        Dim i As Integer

        mLogView = LogListView

        mLogView.Columns.Clear()

        For i = 0 To strColumns.Length - 1
            Dim cw As ColumnHeader = mLogView.Columns.Add(strColumns(i), strColumnWidth(i), HorizontalAlignment.Left)
        Next

        mLogView.FullRowSelect = True
        mLogView.View = View.Details

    End Sub

    Public Sub Clear()
        mLogView.Items.Clear()
    End Sub

    Public Property AutoScroll() As Boolean
        Get
            Return mAutoScroll
        End Get
        Set(ByVal value As Boolean)
            mAutoScroll = value
        End Set
    End Property

    ' Logger Function Implementations
    Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            ' If Fmt doesn't fit Params, String.Format throws before anything is shown and the
            ' method returns False.
            Dim msg As String = String.Format(Fmt, Params)

            HandleLogMessage(Timestamp, Level, msg)

            ' True only means the entry was handed on. From a worker thread it is queued with
            ' BeginInvoke and added to the view later.
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    Protected Friend Sub HandleLogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Message As String)
        Try
            ' From a non-UI thread it reposts itself to the control's thread and returns without
            ' waiting. The reposted call runs this same method with InvokeRequired False.
            If (mLogView.InvokeRequired) Then
                mLogView.BeginInvoke(New LogMessageDelegate(AddressOf HandleLogMessage), Timestamp, Level, Message)
                Exit Sub
            End If

            mLogView.SuspendLayout()

            ' Removes the oldest rows until at most 200 remain, then adds one, so the view holds
            ' at most 201 rows. With 201 present, one is removed and the new row brings the count
            ' back to 201.
            While mLogView.Items.Count > 200
                mLogView.Items.RemoveAt(0)
            End While

            Dim ItemBackColor As Color
            ' Fatal and Error share pink, and any level not listed falls back to white like Info.
            Select Case Level
                Case LogLevel.Fatal
                    ItemBackColor = Color.LightPink

                Case LogLevel.Error
                    ItemBackColor = Color.LightPink

                Case LogLevel.Warn
                    ItemBackColor = Color.LightGoldenrodYellow

                Case LogLevel.Info
                    ItemBackColor = Color.White

                Case LogLevel.Debug
                    ItemBackColor = Color.Gainsboro
                Case Else
                    ItemBackColor = Color.White
            End Select

            Dim NewItem As New ListViewItem(New String() {Timestamp.ToString("yyyy-MM-dd HH:mm:ss"), Level.ToString, Message})
            NewItem.BackColor = ItemBackColor

            Dim NewItemRef As ListViewItem = mLogView.Items.Add(NewItem)

            mLogView.ResumeLayout()

        Catch ex As Exception
        End Try

    End Sub

    Protected Delegate Sub LogMessageDelegate(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Message As String)
End Class

'Logger Interface
Public MustInherit Class Logger
    ''' <summary>
    ''' Default kept by the two constructors that take no level.
    ''' </summary>
    Protected mCurrentLogLevel As LogLevel = LogLevel.Info
    ''' <summary>
    ''' Gets a message only when this logger's own LogMessage returns False.
    ''' </summary>
    Protected mAltLogger As Logger = Nothing
    Protected mTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"

    Public Sub New()
        mCurrentLogLevel = LogLevel.Info
        mAltLogger = Nothing
    End Sub

    Public Sub New(ByVal AltLogger As Logger)
        mCurrentLogLevel = LogLevel.Info
        mAltLogger = AltLogger
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        CurrentLogLevel = LogLevel
        mAltLogger = Nothing
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel, ByVal AltLogger As Logger)
        CurrentLogLevel = LogLevel
        mAltLogger = AltLogger
    End Sub

    Public Property CurrentLogLevel() As LogLevel
        Get
            Return mCurrentLogLevel
        End Get
        Set(ByVal value As LogLevel)
            mCurrentLogLevel = value
        End Set
    End Property

    Public Property TimestampFormat() As String
        Get
            Return mTimestampFormat
        End Get
        Set(ByVal value As String)
            mTimestampFormat = value
        End Set
    End Property

    Public Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        ' A message passes when its level value is at or below the current level's value, so the
        ' member order of LogLevel decides which levels are shown.
        If Level <= mCurrentLogLevel Then
            LogMsgUncond(Level, Fmt, Params)
        End If
    End Sub

    Public Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        Try
            ' The time is taken here, before any queuing or fallback, so the primary and alternate
            ' loggers record the same timestamp.
            LogTheMessage(Date.Now, Level, Fmt, Params)
        Catch ex As Exception
        End Try
    End Sub

    ' Internal Functions.
    Protected Sub LogTheMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        ' If LogMessage throws, the assignment never happens and this keeps True. Only a returned
        ' False reaches the alternate logger.
        Dim bResult As Boolean = True

        Try
            bResult = LogMessage(Timestamp, Level, Fmt, Params)
        Catch ex As Exception
        End Try

        If Not bResult Then
            If Not (mAltLogger Is Nothing) Then
                ' Calls the alternate's LogMessage directly, which skips its level filter and its
                ' own alternate. The fallback is therefore one step deep, and its result is
                ' ignored.
                Dim bRes As Boolean = mAltLogger.LogMessage(Timestamp, Level, Fmt, Params)
            End If

        End If

    End Sub

    Protected Function FormatMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As String
        Dim FormattedMessage As String = "None"

        Try
            FormattedMessage = String.Format(Fmt, Params)
        Catch ex As Exception
            ' A format that doesn't fit Params, such as {1} with one argument, gives the level and
            ' the raw Fmt instead of throwing.
            FormattedMessage = String.Format("ExceptionFormattingMessage: {0}, {1}", Level, Fmt)
        End Try

        ' Builds timestamp; level; text. For example, a Warn entry with Fmt x={0} and argument 5
        ' gives the stamp in mTimestampFormat followed by ; Warn; x=5.
        Return String.Format("{0}; {1}; {2}", Timestamp.ToString(mTimestampFormat), Level, FormattedMessage)
    End Function

    ' Logger Functions

    ' Real implementations are to be done in the child classes.
    Protected Friend MustOverride Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean

End Class

End Namespace
