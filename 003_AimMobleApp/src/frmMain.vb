' Runs one station's tag workflow. The operator scans or types a routed part number, and the host
' looks up its record, whose FromPart becomes the molded part number. The RFID reader then looks
' for a single tag whose part number matches that molded number. The tag is rewritten with the
' routed part number and process code, and then read back to verify it. Progress is held in
' mRunMode, and SetState runs each mode's entry actions. Reader, host and scanner events can
' arrive on other threads, so their handlers re-post themselves to the UI thread with BeginInvoke
' before touching controls. Host station status combines reader connection, host connection and
' scanner state.
Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports System.ComponentModel
Imports System.Threading
Imports Symbol.Barcode2
Imports RenleTro

Public Class frmMain

    ''' <summary>
    ''' Modes of the workflow. SetState has entry actions for Idle, ScannedBC, LookingForTags,
    ''' CorrectPartRead, WritingTag, TagWritten, WriteFailed, VerifyingTag, TagVerified and
    ''' VerifyTagFailed. The other modes only record the value. Initialize is the first member, so
    ''' it is also the value mRunMode holds before any SetState call.
    ''' </summary>
    Protected Enum RunModes
        Initialize
        Idle
        ReadyToScanBC
        ScannedBC
        LookingForTags
        FoundOneTag
        FoundMultipleTags
        CorrectPartRead
        WritingTag
        TagWritten
        WriteFailed
        VerifyingTag
        TagVerified
        VerifyTagFailed
    End Enum

    Private mCurrentTagID As String = ""
    ''' <summary>
    ''' Reader connection flag. It is set only by mRdrMgr_ConnectionStatusChanged and is one of the
    ''' three inputs to AppReady.
    ''' </summary>
    Private mConnected As Boolean = False
    Private mReaderSerialNbr As String = String.Empty

    Private mRunMode As RunModes
    ''' <summary>
    ''' True only when the reader, the host and the scanner are all ready. It is recomputed by every
    ''' UIUpdateHostStatus call and sent to the host as station status.
    ''' </summary>
    Private AppReady As Boolean = False
    Private mHostCtrl As HostControl

    Private mMoldMstr As PartDetailRecord
    Private MoldMstrReceivedFromHost As Boolean = False
    Private MoldMstrLocalCopyTime As DateTime
    ''' <summary>
    ''' Routed part record from the host lookup. Its FromPart becomes mCurrentMoldPartNbr, and its
    ''' ProcessCode goes onto the tag. When it is Nothing, process code 0 is written.
    ''' </summary>
    Private mRoutedPartMstrRec As PartDetailRecord = Nothing
    ''' <summary>
    ''' Tag content to write. It is built from the tag just read and then edited. After the write it
    ''' becomes the expected value that the read-back tag is compared against, and it is kept for a
    ''' re-verify after a failure.
    ''' </summary>
    Private AIMTagToWrite As AIM128
    ''' <summary>
    ''' Tag read back during verification. It is cleared whenever a new part cycle starts.
    ''' </summary>
    Private AimTagWritten As AIM128
    ''' <summary>
    ''' Count of tags whose read-back matched. This form only ever increments it.
    ''' </summary>
    Private mVerifiedCnt As Integer = 0
    Private mScrapCnt As Integer = 0
    Private lstMoldMstr As List(Of PartDetailRecord)

    Private mBarcode As BarcodeControl
    Private mRdrMgr As LLRPControl
    ''' <summary>
    ''' The form's own record of whether reading was requested. RFID_ReadTags consults it so that
    ''' start and stop are only sent to the reader on a change.
    ''' </summary>
    Private mRdrMgr_IsReading As Boolean = False
    ''' <summary>
    ''' Verification result: 0 while verifying (set on entering VerifyingTag), 1 after a failure, 2
    ''' after success. Only the value 1 is tested: by the Look for Tags button, to offer a
    ''' re-verify, and by the reader Idle status.
    ''' </summary>
    Private mTagVerified As Integer = 0

    Private mCurrentRoutedPartNbr As String = String.Empty
    ''' <summary>
    ''' Empty until a host lookup succeeds. Every path into LookingForTags from part entry requires
    ''' it to be non-empty, and the read handler compares the tag's part number against it.
    ''' </summary>
    Private mCurrentMoldPartNbr As String = String.Empty

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Shuts the reader down first, then the host link, then the scanner. Each step is guarded so
    ''' that a failed startup, where some objects were never created, can still close.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            ' Wait counter. It starts at 1 and the loop exits once it passes 5, so each wait
            ' sleeps at most five times, 5 × 500 ms = 2.5 s.
            Dim Idx As Int16 = 1

            If mRdrMgr IsNot Nothing Then
                If mRdrMgr.IsConnected Then
                    ' Reading is turned off before shutdown, so the reader is not left mid-read
                    ' and the form's reading flag ends up false.
                    RFID_ReadTags(False)
                End If
                If mRdrMgr.IsRunning Then
                    TermReader()
                End If

                'Wait for thread to terminate
                'Or timeout after 2.5 seconds (5 x 500ms)
                While mRdrMgr.IsRunning
                    Thread.Sleep(500)
                    Idx += 1
                    If Idx > 5 Then
                        ' Dropping the reference lets closing go on even though the reader thread
                        ' still reports running.
                        mRdrMgr = Nothing
                        Exit While
                    End If
                End While
            End If

            If mHostCtrl IsNot Nothing Then
                If mHostCtrl.IsRunning Then
                    mHostCtrl.Shutdown()
                    ' The handler is removed once shutdown is requested, so a late connection
                    ' event does not try to update a closing form.
                    RemoveHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
                End If

                Idx = 1
                While mHostCtrl.IsRunning
                    Thread.Sleep(500)
                    Idx += 1
                    If Idx > 5 Then
                        ' Same 2.5 s limit as the reader wait. After that the host object is
                        ' abandoned.
                        mHostCtrl = Nothing
                        Exit While
                    End If
                End While
            End If

            If mBarcode IsNot Nothing Then
                mBarcode.TermBarcode()
            End If

        Catch ex As Exception
            ' Any error during close is only logged. The form still closes.
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "frmMain_Closing", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Startup order matters. The tag factories are registered and the host is started before the
    ''' scanner is checked. The scanner must initialise or the form closes. The reader is started
    ''' last, and then the reset puts the form into Idle, which starts scanning.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            My.Settings.Load()
            ' mRunMode already equals Initialize here, so SetState returns early after its
            ' DoEvents and runs no entry actions.
            SetState(RunModes.Initialize)
            Call AIM128Factory.Register()
            Call AIM96Factory.Register()

            'Instantiate the Host via the Hostcontrol object.
            mHostCtrl = New HostControl(My.Settings.HostIPAdrs, My.Settings.HostPort, My.Settings.HostDBConnectionString)
            AddHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
            mHostCtrl.Start()
            ' The station is reported as not ready, host not connected and reader not connected,
            ' until connection events say otherwise.
            mHostCtrl.SetStationStatus(False, False, False)

            'Most important is the Barcode unit. If it's not communicating
            'Then Shutdown program. The Host is important too, but then less so
            mBarcode = New BarcodeControl
            ' On success the empty branch falls through to wiring up the scanner events.
            If mBarcode.InitBarcode Then
            Else
                'Failed to initialize Barcode
                MessageBox.Show("Failed to Initialize Barcode!", "Barcode Failure...", MessageBoxButtons.OK, _
                                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                ' Exit Sub skips all remaining setup, so no scanner handlers or reader are created
                ' when the scanner fails.
                Me.Close()
                Exit Sub
            End If

            ' Scanner events are attached only after a successful init.
            AddHandler mBarcode.Barcode2.OnScan, AddressOf mBarcode_ScanNotify
            AddHandler mBarcode.Barcode2.OnStatus, AddressOf mBarcode_StatusNotify

            ' The reader is shown as disconnected until its first connection event arrives.
            lblReaderStatus.Text = "Disconnected"
            lblReaderStatus.BackColor = Color.Red
            lblReaderStatus.ForeColor = Color.White

            InitReader()

            UIUpdateHostStatus()
            ' Passing Nothing runs the reset logic directly. Because the mode is still Initialize,
            ' entering Idle runs fully: the scanner starts and the prompt is shown.
            Call btnReset_Click(Nothing, Nothing)

        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "frmMain_Load", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the reader link to the local address only once and reuses it on later calls. Antenna
    ''' 1 is configured with the transmit power from settings.
    ''' </summary>
    Private Sub InitReader()
        Try
            'Initialize the Antenna 
            If mRdrMgr Is Nothing Then
                mRdrMgr = New LLRPControl("127.0.0.1")
            End If

            mRdrMgr.ClearAntennaConfiguration()
            ' The same antenna setup is repeated when entering LookingForTags and VerifyingTag, so
            ' each read starts from the configured power.
            mRdrMgr.SetAntennaConfiguration(1, My.Settings.InitTxPower_dBm, 0)

            'Enable Notification
            AddHandler mRdrMgr.StatusChange, AddressOf mRdrMgr_StatusChange
            ' Handlers are attached before Start, so the first status and connection events reach
            ' the form.
            AddHandler mRdrMgr.ConnectionStatusChanged, AddressOf mRdrMgr_ConnectionStatusChanged
            AddHandler mRdrMgr.RFIDTagsRead, AddressOf mRdrMgr_RFIDReadPerformed
            AddHandler mRdrMgr.WriteDataResponse, AddressOf mRdrMgr_RFIDWritePerformed
            mRdrMgr.Start()

        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "InitReader", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Waits up to 2000 for the reader to shut down, then detaches all four handlers attached in
    ''' InitReader, so no further reader events reach the form.
    ''' </summary>
    Private Sub TermReader()
        If mRdrMgr IsNot Nothing Then
            mRdrMgr.ShutdownWithWait(2000)
            RemoveHandler mRdrMgr.ConnectionStatusChanged, AddressOf mRdrMgr_ConnectionStatusChanged
            RemoveHandler mRdrMgr.RFIDTagsRead, AddressOf mRdrMgr_RFIDReadPerformed
            RemoveHandler mRdrMgr.WriteDataResponse, AddressOf mRdrMgr_RFIDWritePerformed
            RemoveHandler mRdrMgr.StatusChange, AddressOf mRdrMgr_StatusChange
        End If
    End Sub
    ''' <summary>
    ''' Host connection events can come from a background thread. Off the UI thread, the same
    ''' handler is posted with the same arguments and this call returns.
    ''' </summary>
    Private Sub mHostCtrl_ConnectionStatusChanged(ByVal sender As HostControl, ByVal Status As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New HostControl.ConnectionStatusChangedDelegate(AddressOf mHostCtrl_ConnectionStatusChanged), New Object() {sender, Status})
                Exit Sub
            End If

            UIUpdateHostStatus()

        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "mHostCtrl_ConnectionStatusChanged", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Shows host status and recomputes AppReady. For example, with reader connected, host
    ''' connected and scanner enabled, AppReady is True and the station status sent is (True, True,
    ''' True). With the host dropped, it is (False, False, True).
    ''' </summary>
    Private Sub UIUpdateHostStatus()
        Dim Connected As Boolean = False
        Try
            If mHostCtrl IsNot Nothing Then
                Connected = mHostCtrl.IsConnected
            End If

            Dim sStatus = String.Format("{0}", If(Connected, "On-Line", "Off-Line"))

            'Set Capiton and Color
            lblHostStatus.Text = sStatus
            lblHostStatus.ForeColor = If(Connected, Color.Black, Color.White)
            lblHostStatus.BackColor = If(Connected, Color.LimeGreen, Color.Red)

            If mHostCtrl IsNot Nothing Then
                ' VB's And evaluates all three operands. AppReady is True only when every one is
                ' True.
                AppReady = (mConnected And mHostCtrl.IsConnected And mBarcode.Barcode2.IsEnabled)
                ' Station status is sent only when the host object exists.
                mHostCtrl.SetStationStatus(AppReady, mHostCtrl.IsConnected, mConnected)
            End If
        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "UIUpdateHostStatus", ex.ToString)
        End Try
    End Sub

#Region " Barcode Event Support "
    ' This function is boilerplate more than anything for now. The event just lets you know when to look for new data
    Private Sub mBarcode_ScanNotify(ByVal scanDataCollection As ScanDataCollection)
        Dim scanData As ScanData = scanDataCollection.GetFirst
        Dim text As String

        Select Case scanData.Result
            Case Results.SUCCESS
                ' Entering ScannedBC stops the scanner, so a second label is not read while this
                ' one is handled.
                SetState(RunModes.ScannedBC)

                LogMsg(LogLevel.CodeTrace, "Barcode Scanned: {0}", scanData.Text)
                mCurrentRoutedPartNbr = scanData.Text
                ' Setting the box raises TextChanged, which stores the trimmed text. For nine or
                ' more characters, TextChanged also runs the host lookup itself.
                txtRoutingPartNbr.Text = mCurrentRoutedPartNbr

                ' Shorter scans are looked up here instead. For example, an 8-character scan is
                ' looked up once here, and a 10-character scan is looked up once by TextChanged.
                ' Either way, each scan gets a single lookup.
                If txtRoutingPartNbr.Text.Length < 9 Then
                    GetRoutingPartMstrRec(mCurrentRoutedPartNbr)
                    If mCurrentMoldPartNbr <> String.Empty Then
                        SetState(RunModes.LookingForTags)
                    End If
                End If
            Case Is = Results.E_SCN_READTIMEOUT
                ' A timeout is not an error. Scanning resumes.
                mBarcode.StartScan(False) ' The read timed out, so just start scanning again
            Case Is = Results.CANCELED
            ' After a device failure, scanning is stopped and restarted.
            Case Is = Symbol.Barcode2.Results.E_SCN_DEVICEFAILURE
                mBarcode.StopScan()
                mBarcode.StartScan(False)
            Case Else
                text = "Read Failed" & vbLf & "Result = " & scanData.Result.ToString()
                ' An incompatible-read result closes the application. Other failure results leave
                ' the scanner as it is.
                If scanData.Result = Symbol.Barcode2.Results.E_SCN_READINCOMPATIBLE Then
                    MessageBox.Show("App Exit Msg", "Failure")
                    Me.Close()
                    Exit Sub
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Scanner state is one input to AppReady, so any scanner status change re-sends the station
    ''' status.
    ''' </summary>
    Private Sub mBarcode_StatusNotify(ByVal statusData As StatusData)
        UIUpdateHostStatus()
    End Sub

#End Region

#Region " LLRP Event Support "

    ''' <summary>
    ''' Off the UI thread, the handler is re-posted. On it, the handler records the connection,
    ''' recolours the reader label and re-sends the station status.
    ''' </summary>
    Private Sub mRdrMgr_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf mRdrMgr_ConnectionStatusChanged), New Object() {IsConnected})
                Exit Sub
            End If

            If IsConnected Then
                mConnected = True
                lblReaderStatus.Text = "Connected"
                lblReaderStatus.BackColor = Color.DarkGreen
                lblReaderStatus.ForeColor = Color.LightGreen
            Else
                mConnected = False
                lblReaderStatus.Text = "Disconnected"
                lblReaderStatus.BackColor = Color.Red
                lblReaderStatus.ForeColor = Color.White
            End If

            UIUpdateHostStatus()

        Catch ex As Exception
            LogMsg(LogLevel.Warning, "Exception: mRdrMgr_ConnectionStatusChanged: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns reading on or off. A start or stop is sent only when the requested state differs from
    ''' mRdrMgr_IsReading. For example, two calls with True issue one start, and a False call while
    ''' not reading sends nothing.
    ''' </summary>
    Private Sub RFID_ReadTags(ByVal pTurnOn As Boolean)
        Try
            If pTurnOn And Not mRdrMgr_IsReading Then
                'Start Reading
                If mRunMode = RunModes.VerifyingTag Then
                    LogMsg(LogLevel.CodeTrace, "RFID_ReadTags.ReadTag(5000)")
                    mRdrMgr.ReadTag(5000)
                Else
                    LogMsg(LogLevel.CodeTrace, "RFID_ReadTags.StartReadTag(-1)")
                    mRdrMgr.StartReadTag(-1)
                End If
            End If

            If Not pTurnOn And mRdrMgr_IsReading Then
                'Turn off read 
                mRdrMgr.StopReadTag()
            End If

            ' The flag is reached only if the start or stop call did not throw. A failing reader
            ' call therefore leaves the flag unchanged.
            mRdrMgr_IsReading = pTurnOn

        Catch ex As Exception
            LogMsg(LogLevel.Warning, "Exception: RFID_ReadTags: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handle RFID TAG read Event From LLRP
    ''' </summary>
    ''' <param name="sender">Instance of LLRPControl initiating the event</param>
    ''' <param name="TagList">List of TagActivity object(s) just read</param>
    ''' <remarks></remarks>
    Private Sub mRdrMgr_RFIDReadPerformed(ByVal sender As LLRPControl, ByVal TagList As List(Of LLRPControl.TagActivity))
        Try
            ' Reader events can come from a background thread. Off the UI thread, the same handler
            ' is re-posted with the same tag list and this call returns.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf mRdrMgr_RFIDReadPerformed), New Object() {sender, TagList})
                Exit Sub
            End If

            If TagList IsNot Nothing Then
                If TagList.Count > 0 Then
                    LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed: Tag Read: {0}", TagList.Item(0).ToString)
                End If
            End If

            ' Reading is stopped while the message box is open, so more events do not pile up.
            ' After it is closed, reading is restarted; the flag is now off, so a fresh start is
            ' actually sent.
            If TagList.Count > 1 Then
                RFID_ReadTags(False)
                MsgBox("Multiple Tags Found, Remove extra tags from Reader's Field", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "RFID Error")
                RFID_ReadTags(True)
            ElseIf TagList.Count = 1 Then
                LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed: TagCount=1: {0}", TagList.Item(0).ToString)
                ' Reading stops before the single tag is processed. It stays off unless a branch
                ' below restarts it.
                RFID_ReadTags(False)
                If mRunMode = RunModes.LookingForTags Then
                    LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed: Stopped Read-RunMode Looking: {0}", TagList.Item(0).ToString)
                    For Each Tag As LLRPControl.TagActivity In TagList
                        Try
                            ' Cleared for each tag, so a failure below leaves no stale content for
                            ' the write button.
                            AIMTagToWrite = Nothing

                            'Convert the AIM96(Non EPCGlobal) Tag into an AIM128 LlRP Tag 
                            'NOTE: We are converting this into the LLRP Tag type to be able
                            'to use the Reader object and class in both of our projects.
                            'NOTE 2:We are temporarily supporting both TagTypes. When We 
                            'No longer enter AIM 96 tags, we can comment out the following lines.

                            Dim AIM96Tag As AIM96 = Nothing

                            'First assume this is an AIM96 tag
                            'and attempt to read it 
                            AIM96Tag = AIM96.TryConvertTagDataToAIM96(Tag.EPCTag.ProtocolControl, Tag.EPCTag.GetEPCData())

                            ' AIM96 tags are logged to the host and rebuilt as AIM128 with filter
                            ' value Other. If logging fails, Continue For skips the tag, leaving
                            ' AIMTagToWrite Nothing and reading off.
                            If AIM96Tag IsNot Nothing Then
                                'Insert the Tag read into the Observation Table, then
                                'use this value until the tag is succesfully writtein over....
                                Dim tagObservation As New TagObservation(Now, AIM96Tag.GetHexStringFull, My.Settings.StationId, _
                                                                         1, 1, TagObservation.ObservationType.ReadUntaggedDataTag)

                                If Not mHostCtrl.LogTagObservation(tagObservation) Then
                                    MessageBox.Show("Error Inserting Tag Read in Database", "DB Error", _
                                                     MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                    Continue For
                                End If
                                LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed:  Found Old Style Tag: {0}", TagList.Item(0).ToString)
                                ' CByte throws an overflow for a process code above 255. The inner
                                ' Catch then reports the tag.
                                AIMTagToWrite = New AIM128(AIM128.FilterValues.Other, _
                                                           CByte(AIM96Tag.ProcCode), _
                                                           AIM96Tag.PaintCount, _
                                                           AIM96Tag.PartNumber.ToString, _
                                                           AIM96Tag.PlantCode, _
                                                           AIM96Tag.StationId, _
                                                           AIM96Tag.MfrDate, _
                                                           AIM96Tag.SerialNumber)
                            Else
                                'Convert the read tag into an AIM128 for easier processing later!
                                AIMTagToWrite = TryCast(Tag.EPCTag, AIM128)

                                'Insert the Tag read into the Observation Table, then
                                'use this value until the tag is succesfully writtein over....
                                ' A tag that is not an AIM128 is logged nowhere; the check below
                                ' reports it.
                                If AIMTagToWrite IsNot Nothing Then
                                    Dim tagObservation As New TagObservation(Now, AIMTagToWrite.GetHexStringFull, _
                                                                             My.Settings.StationId.ToString, _
                                                                             1, 1, TagObservation.ObservationType.ReadUntaggedDataTag)
                                    If Not mHostCtrl.LogTagObservation(tagObservation) Then
                                        MessageBox.Show("Error Inserting Tag Read in Database", "DB Error", _
                                                         MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                    End If
                                End If
                            End If
                            'End of temporary conversion code!

                            If AIMTagToWrite IsNot Nothing Then
                                LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed: AIMTagToWrite isnot nothing: {0}", TagList.Item(0).ToString)
                                ' The part number currently on the tag is shown before it is
                                ' checked.
                                txtMoldedPartNbr.Text = AIMTagToWrite.PartNumber

                                LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed: Not DEBUG; FromPN-scanned={0}; FromPN-onTag={1}", _
                                                                            mCurrentMoldPartNbr.ToString, _
                                                                            AIMTagToWrite.PartNumber.ToString)
                                ' Example: routed part R1 has FromPart M1. A tag holding M1
                                ' matches, and it is then set to R1 with R1's process code. A tag
                                ' holding M2 is rejected.
                                If mCurrentMoldPartNbr = AIMTagToWrite.PartNumber Then
                                    'Starting with AimR6 we read the Tag first (and the MoldedPN on the Tag, 
                                    'We then compare our ROUTED Part number to make sure the Molded PN matches
                                    'then we copy the Routing PN back to the tag, Even though they Should be 
                                    'The same we set them for validation
                                    AIMTagToWrite.PartNumber = txtRoutingPartNbr.Text
                                    If mRoutedPartMstrRec IsNot Nothing Then
                                        ' CByte throws if the record's process code is outside
                                        ' 0–255.
                                        AIMTagToWrite.ProcessCode = CByte(mRoutedPartMstrRec.ProcessCode)
                                    Else
                                        AIMTagToWrite.ProcessCode = CByte(0)
                                    End If
                                    ' Write is enabled only once the tag holds the operation part
                                    ' number; a number the tag refuses throws before this.
                                    LogMsg(LogLevel.CodeTrace, "mRdrMgr_RFIDReadPerformed.SetState to Correctpart")
                                    SetState(RunModes.CorrectPartRead)
                                Else
                                    MsgBox("The Molded part number does not conform to " & _
                                           "the Routing Part Scanned", _
                                           MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
                                           "Part Error")

                                    ' A rejected tag leaves nothing to write. Reading restarts for
                                    ' the next tag.
                                    AIMTagToWrite = Nothing
                                    txtMoldedPartNbr.Text = String.Empty

                                    RFID_ReadTags(True)
                                    Exit For
                                End If
                            Else
                                ' Neither tag format matched. The operator is told, and reading
                                ' restarts.
                                MessageBox.Show("This Tag is not configured as an AIM tag.", _
                                    "Tag Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

                                RFID_ReadTags(True)
                            End If
                        Catch ex As Exception
                            ' A tag that can't be handled, such as one that can't hold the routed
                            ' part number, is reported. Reading stays off until the operator
                            ' presses Look for Tags.
                            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "mRdrMgr_RFIDReadPerformed", ex.ToString)
                            MessageBox.Show(ex.Message, "Tag Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                        End Try
                    Next

                ElseIf mRunMode = RunModes.VerifyingTag Then
                    ' Verification compares the read-back tag with the expected content. A match
                    ' counts the tag, shows it and logs a Verified observation, and a mismatch
                    ' fails. A tag that is not an AIM128 leaves the mode unchanged.
                    For Each Tag As LLRPControl.TagActivity In TagList
                        AimTagWritten = Nothing
                        AimTagWritten = TryCast(Tag.EPCTag, AIM128)
                        If AimTagWritten IsNot Nothing Then
                            ' CompareTo returning 0 is the only outcome treated as a match.
                            If AIMTagToWrite.CompareTo(AimTagWritten) = 0 Then
                                mVerifiedCnt += 1
                                lblMessage.Text = AimTagWritten.GetDisplayString
                                SetState(RunModes.TagVerified)

                                ' A failed database log is reported but does not undo the verified
                                ' state.
                                Try
                                    Dim tagObservation As New TagObservation(Now, AimTagWritten.GetHexStringFull, _
                                        My.Settings.StationId.ToString, 1, 1, TagObservation.ObservationType.Verified)
                                    If Not mHostCtrl.LogTagObservation(tagObservation) Then
                                        MessageBox.Show("Error Inserting Tag Write in Database", "DB Error", _
                                                         MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

                                    End If
                                Catch ex As Exception
                                    LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "mRdrMgr_RFIDReadPerformed", ex.ToString)
                                End Try
                            Else
                                SetState(RunModes.VerifyTagFailed)
                            End If
                        End If
                    Next
                End If
            ElseIf mRunMode = RunModes.LookingForTags Then
                ' With no tags while looking, a new start is sent only if the reading flag is off.
                ' While the flag is on, the reader is left as it is.
                RFID_ReadTags(True)
            ElseIf mRunMode = RunModes.VerifyingTag Then
                ' The timed verification read ended with no tag, so reading is off and the
                ' verification failed.
                RFID_ReadTags(False)
                SetState(RunModes.VerifyTagFailed)
            End If

        Catch ex As Exception
            LogMsg(LogLevel.Warning, "Exception: mRdrMgr_RFIDTagsRead: {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Drives the flashing message timer: on while reading or writing, off otherwise. Stopped also
    ''' relabels the reader status.
    ''' </summary>
    Private Sub mRdrMgr_StatusChange(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf mRdrMgr_StatusChange), New Object() {sender, Status})
                Exit Sub
            End If

            LogMsg(LogLevel.CodeTrace, "mRdrMgr_StatusChange: " & Status.ToString)
            Select Case Status
                Case LLRPControl.CtrlState.Idle
                    tmrFlash.Enabled = False
                    ' On Idle, a failure is reported only when all of these hold: the mode is
                    ' VerifyingTag, mTagVerified is 1, expected content exists and nothing was
                    ' read back.
                    If mRunMode = RunModes.VerifyingTag And mTagVerified = 1 Then
                        'If a Tag Verify was failed then 
                        '      2) If the RFID reader timed-out finish Write/Erasure(Or Erase), then set State to Write failed
                        If AIMTagToWrite IsNot Nothing Then
                            If AimTagWritten Is Nothing Then
                                SetState(RunModes.VerifyTagFailed)
                            End If
                        End If
                    End If
                Case LLRPControl.CtrlState.Faulted
                    tmrFlash.Enabled = False
                Case LLRPControl.CtrlState.Stopped
                    tmrFlash.Enabled = False
                    lblReaderStatus.Text = "Stopped"
                Case LLRPControl.CtrlState.ReadingTag
                    tmrFlash.Enabled = True
                Case LLRPControl.CtrlState.WritingTag
                    tmrFlash.Enabled = True
                Case Else
                    tmrFlash.Enabled = False
            End Select

        Catch ex As Exception
            LogMsg(LogLevel.Warning, "Exception: mRdrMgr_StatusChanged: {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Write results are handled only in WritingTag, so a response arriving in any other mode is
    ''' ignored. Success passes through TagWritten and goes straight into VerifyingTag, which starts
    ''' a timed read of the tag.
    ''' </summary>
    Private Sub mRdrMgr_RFIDWritePerformed(ByVal sender As LLRPControl, ByVal Status As Boolean, ByVal DataWritten As RenleTro.RFID.EPCglobal.TDS.EPCEncoding, ByVal FailedMsg As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New LLRPControl.WriteDataResponseDelegate(AddressOf mRdrMgr_RFIDWritePerformed), New Object() {sender, Status, DataWritten, FailedMsg})
        Else
            If mRunMode <> RunModes.WritingTag Then Exit Sub

            ' The write operation is stopped before the state changes, whether the write passed or
            ' failed.
            mRdrMgr.StopWriteTag()
            If Status Then
                SetState(RunModes.TagWritten)
                LogMsg(LogLevel.CodeTrace, "Write Successful!")

                SetState(RunModes.VerifyingTag)
            Else
                ' WritingTag does not disable the write button, which CorrectPartRead enabled.
                ' After a failure, the button can resend the same AIMTagToWrite.
                SetState(RunModes.WriteFailed)
                lblMessage.Text = "Fail: " & FailedMsg
                LogMsg(LogLevel.CodeTrace, "Tag Write Failed: {0}", FailedMsg)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Writes whatever the read handler last prepared. The button is enabled only on entering
    ''' CorrectPartRead.
    ''' </summary>
    Private Sub btnWriteTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteTag.Click
        Call WriteTag(AIMTagToWrite)
    End Sub
    ''' <summary>
    ''' The mode is set to WritingTag before the write starts, so the write response passes the mode
    ''' check in mRdrMgr_RFIDWritePerformed. The arguments 1 and 5000 go to the reader unchanged.
    ''' </summary>
    Private Sub WriteTag(ByVal pTagToWrite As AIM128)
        Try
            SetState(RunModes.WritingTag)
            mRdrMgr.StartWriteTag(1, 5000, pTagToWrite)
        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "WriteTag", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Switches mode and runs the new mode's entry actions only. Asking for the current mode does
    ''' nothing, so re-entering LookingForTags does not restart reading. DoEvents runs queued
    ''' messages, including handlers posted with BeginInvoke, both before and after the switch.
    ''' </summary>
    Private Sub SetState(ByVal NewState As RunModes)
        Try
            Application.DoEvents()
            If mRunMode = NewState Then Exit Sub

            'Actions performed leaving the current state
            LogMsg(LogLevel.CodeTrace, "SetState(RunModes): CurrentState= {0}; NewState={1}", mRunMode.ToString, NewState.ToString)
            mRunMode = NewState

            'Actions performed entering the new state
            Select Case mRunMode
                ' Idle starts the scanner, stops reading and disables writing, ready for the next
                ' routed part.
                Case RunModes.Idle
                    lblMessage.BackColor = Color.Wheat
                    lblMessage.ForeColor = Color.Black
                    lblMessage.Text = "Scan Operation PN"
                    mBarcode.StartScan(False)
                    RFID_ReadTags(False)
                    btnWriteTag.Enabled = False
                    txtRoutingPartNbr.Focus()
                    txtRoutingPartNbr.SelectAll()

                Case RunModes.ScannedBC
                    'Disable Barcode scanner so we don't keep looping tags
                    'and start searching for RFID tags 
                    mBarcode.StopScan()

                ' Stops scanning, resets the antenna to the configured power and starts continuous
                ' reading, since the mode is not VerifyingTag.
                Case RunModes.LookingForTags
                    mBarcode.StopScan()
                    lblMessage.Text = "Looking for Tags"
                    lblMessage.BackColor = Color.LightGreen
                    lblMessage.ForeColor = Color.Black
                    btnWriteTag.Enabled = False

                    mRdrMgr.ClearAntennaConfiguration()
                    mRdrMgr.SetAntennaConfiguration(1, My.Settings.InitTxPower_dBm, 0)

                    RFID_ReadTags(True)

                ' Reached only after the tag's molded part matched and the tag was updated with
                ' the routed part number.
                Case RunModes.CorrectPartRead
                    btnWriteTag.Enabled = True
                    lblMessage.Text = "Ready to Write Tag"

                ' Scanning is stopped so that no new part can be scanned during the write.
                Case RunModes.WritingTag
                    mBarcode.StopScan()
                    lblMessage.Text = "Writing Tag"

                Case RunModes.TagWritten
                    lblMessage.Text = "Tag Written"

                Case RunModes.WriteFailed
                    lblMessage.Text = "Tag Write Failed"

                ' Clears the verify result to 0, resets the antenna, and starts a timed read,
                ' because RFID_ReadTags checks for this mode.
                Case RunModes.VerifyingTag
                    lblMessage.Text = "Verifying Tag"
                    lblMessage.BackColor = Color.LightGreen
                    lblMessage.ForeColor = Color.Black
                    btnWriteTag.Enabled = False
                    mTagVerified = 0

                    mRdrMgr.ClearAntennaConfiguration()
                    mRdrMgr.SetAntennaConfiguration(1, My.Settings.InitTxPower_dBm, 0)
                    RFID_ReadTags(True)

                Case RunModes.TagVerified
                    lblMessage.BackColor = Color.DarkGreen
                    lblMessage.ForeColor = Color.White
                    lblMessage.Text = "Tag Verified"
                    ' 2 marks a verified tag, so the Look for Tags button starts a fresh cycle
                    ' without asking.
                    mTagVerified = 2

                Case RunModes.VerifyTagFailed
                    ' 1 makes the Look for Tags button offer a re-verify of the same expected
                    ' content.
                    mTagVerified = 1
                    lblMessage.BackColor = Color.Red
                    lblMessage.ForeColor = Color.White
                    lblMessage.Text = "Tag Verify Failed"
            End Select

            Application.DoEvents()
        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "SetState", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Enter forces a lookup of whatever routed number has been typed, whatever its length. For
    ''' nine or more characters, TextChanged has already run one, so Enter repeats it.
    ''' </summary>
    Private Sub txtRoutingPartNbr_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtRoutingPartNbr.KeyUp

        If e.KeyCode = Keys.Enter Then
            GetRoutingPartMstrRec(mCurrentRoutedPartNbr)
            If mCurrentMoldPartNbr <> String.Empty Then
                SetState(RunModes.LookingForTags)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each change stores the trimmed text. From nine characters on, every change runs a host
    ''' lookup: typing ten characters looks up the 9-character prefix and then the full number. A
    ''' failed lookup shows an error and resets the form.
    ''' </summary>
    Private Sub txtRoutingPartNbr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRoutingPartNbr.TextChanged
        mCurrentRoutedPartNbr = txtRoutingPartNbr.Text.Trim
        If txtRoutingPartNbr.Text.Length >= 9 Then
            GetRoutingPartMstrRec(mCurrentRoutedPartNbr)
            If mCurrentMoldPartNbr <> String.Empty Then
                SetState(RunModes.LookingForTags)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Clears the molded part number first, so a failed lookup or an exception leaves it empty and
    ''' callers stay out of LookingForTags. A failed lookup also shows an error and resets to Idle.
    ''' </summary>
    Private Sub GetRoutingPartMstrRec(ByVal pRoutingPartNbr As String)
        Try
            Dim SearchPn As String = pRoutingPartNbr
            Dim UseSimPart As Boolean = False
            Dim RevDate As DateTime
            mCurrentMoldPartNbr = String.Empty
            If Not mHostCtrl.GetPartDetailRecordByToPart(pRoutingPartNbr, mRoutedPartMstrRec, UseSimPart, RevDate) Then

                MsgBox("Invalid Routed Part Nbr(" & pRoutingPartNbr & ")", _
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Part Error")
                btnReset_Click(Nothing, Nothing)
            Else
                ' FromPart of the routed record is the molded part number the tag must carry.
                mCurrentMoldPartNbr = mRoutedPartMstrRec.FromPart
                LogMsg(LogLevel.CodeTrace, "In GetRoutingPartMstrRec: Found FromPartNbr={0}", mCurrentMoldPartNbr)

            End If

        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "GetRoutingPartMstrRec", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Alternates the message colours on each tick while the reader is reading or writing, for
    ''' example LightGreen → DarkGreen → LightGreen while looking. Other modes are left unchanged.
    ''' </summary>
    Private Sub tmrFlash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrFlash.Tick
        Try
            If mRunMode = RunModes.LookingForTags Then
                If lblMessage.BackColor = Color.LightGreen Then
                    lblMessage.BackColor = Color.DarkGreen
                    lblMessage.ForeColor = Color.White
                Else
                    lblMessage.BackColor = Color.LightGreen
                    lblMessage.ForeColor = Color.Black
                End If
            ElseIf mRunMode = RunModes.WritingTag Then
                If lblMessage.BackColor = Color.Yellow Then
                    lblMessage.BackColor = Color.LightGoldenrodYellow
                    lblMessage.ForeColor = Color.Black
                Else
                    lblMessage.BackColor = Color.Yellow
                    lblMessage.ForeColor = Color.Black
                End If
            ElseIf mRunMode = RunModes.VerifyingTag Then
                If lblMessage.BackColor = Color.YellowGreen Then
                    lblMessage.BackColor = Color.Yellow
                    lblMessage.ForeColor = Color.Black
                Else
                    lblMessage.BackColor = Color.YellowGreen
                    lblMessage.ForeColor = Color.Black
                End If
            End If
        Catch ex As Exception
            LogMsgUncond(LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "tmrFlash_Tick", ex.ToString)
        End Try
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Closing raises frmMain_Closing, which shuts down the reader, the host and the scanner.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears the boxes, part numbers and tag content, then enters Idle. If the form is already
    ''' Idle, SetState skips the entry actions, so only the clearing happens.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        'We are going to grab a new set of information, so clear out everything
        txtRoutingPartNbr.Text = String.Empty
        txtMoldedPartNbr.Text = String.Empty
        mCurrentMoldPartNbr = String.Empty
        mCurrentRoutedPartNbr = String.Empty
        AIMTagToWrite = Nothing
        AimTagWritten = Nothing

        SetState(RunModes.Idle)
    End Sub

    Private Sub btnStartRFID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartRFID.Click
        'We are going to grab a new set of information, so clear out the old mold part
        txtMoldedPartNbr.Text = String.Empty
        LogMsg(LogLevel.CodeTrace, "btnStartRFID_Click.mTagerified={0}", mTagVerified.ToString)
        ' After a failed verify, Yes re-enters VerifyingTag with AIMTagToWrite still set as the
        ' expected content. No discards it and starts looking again.
        If mTagVerified = 1 Then
            If MsgBox("The last Tag was not verified. Do you want to Verify the last tag?", _
                      MsgBoxStyle.YesNo, "Tag Verification") = MsgBoxResult.Yes Then
                SetState(RunModes.VerifyingTag)
            Else
                AIMTagToWrite = Nothing
                AimTagWritten = Nothing
                SetState(RunModes.LookingForTags)
            End If
        Else
            AIMTagToWrite = Nothing
            AimTagWritten = Nothing
            ' Entering LookingForTags when already in that state does nothing, so reading that
            ' was stopped in that state is started here.
            SetState(RunModes.LookingForTags)
            RFID_ReadTags(True)
        End If
    End Sub
End Class
