' Inventories AIM-encoded part tags through an LLRP RFID reader, counting unique tags per part
' number in a list view; in ship mode it also records each newly counted tag as a shipping
' observation through a host connection. Load registers the AIM factories, starts the host link
' (ship mode only) and the reader, then resets the tag manager and part list through the Clear
' handler. Reader and host events can arrive off the UI thread and are re-posted with BeginInvoke
' before they touch controls or shared fields. The Scan button drives SetState, which switches tag
' reading on and off; each batch of reads goes through RFIDTagManager, AIM decoding and per-part
' de-duplication before Update_lvParts redraws the counts. Closing stops reading and shuts down
' the reader and host, each with a bounded wait.
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports System.ComponentModel
Imports RenleTro.GalaxyTRACK
Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro.RFID.Motorola
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS

Public Class frmScanCart

    'Common Objects
    Private mHostCtrl As HostControl
    Private mPartDtlRec As PartDetailRecord
    ''' <summary>
    ''' Reader controller, created once in InitReader and reused; its three event handlers are
    ''' attached there and detached in TermReader.
    ''' </summary>
    Private mRdrMgr As LLRPControl
    ''' <summary>
    ''' True once StartReadTag has been issued and not yet stopped; RFID_ReadTags uses it so start
    ''' and stop requests are never sent twice in a row.
    ''' </summary>
    Private mRdrMgr_IsReading As Boolean = False
    ''' <summary>
    ''' Reader connection flag, written only by mRdrMgr_ConnectionStatusChanged and read by
    ''' UIUpdateHostStatus to work out readiness.
    ''' </summary>
    Private mConnected As Boolean = False

    ''' <summary>
    ''' True only while both the reader and the host are connected; reported to the host through
    ''' SetStationStatus.
    ''' </summary>
    Private AppReady As Boolean = False

    ''' <summary>
    ''' Only Idle, LookingForTags and StopScanning cause any action in SetState; every other value
    ''' is just stored as the current mode.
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
        StopScanning
    End Enum
    ''' <summary>
    ''' Starts at the enum default Initialize, so the first SetState call to any other mode is never
    ''' skipped as a repeat.
    ''' </summary>
    Private mRunMode As RunModes

    ''' <summary>
    ''' Scratch slot for the tag being handled inside mRdrMgr_RFIDReadPerformed; it is reset to
    ''' Nothing after each tag.
    ''' </summary>
    Private mAIMTag As RenleTro.GalaxyTRACK.AIM.AIM128

    ''' <summary>
    ''' One entry per distinct part number seen since the last Clear; each entry holds the unique
    ''' tag ids counted for that part.
    ''' </summary>
    Private mlstAimParts As List(Of clsAIMParts)
    ''' <summary>
    ''' Sum of unique tag counts over all parts, rebuilt from zero on every Update_lvParts call.
    ''' </summary>
    Private mTotalCount As Integer = 0
    ''' <summary>
    ''' Filters repeated TID reads; replaced by a fresh instance on every Clear so earlier tags can
    ''' be counted again.
    ''' </summary>
    Private mTagMgr As RFIDTagManager = Nothing

    ''' <summary>
    ''' Set by the caller before the form loads; "CART" and "SHIP" select the form title, whether
    ''' the host link is created and whether observations are logged.
    ''' </summary>
    Private mScanType As String = String.Empty
    ''' <summary>
    ''' Timeout handed to each new RFIDTagManager.
    ''' </summary>
    Private TM_Timeout As Integer = 86400000
    Public Property ScanType() As String
        Get
            Return mScanType
        End Get
        Set(ByVal value As String)
            mScanType = value
        End Set
    End Property
    ''' <summary>
    ''' Reading is stopped first, while the reader is still connected, and only then is the reader
    ''' shut down; the host is shut down after the reader.
    ''' </summary>
    Private Sub frmScanCart_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim lRetry As Int16
        Try
            lRetry = 1

            If mRdrMgr IsNot Nothing Then
                If mRdrMgr.IsConnected Then
                    RFID_ReadTags(False)
                End If

                If mRdrMgr.IsRunning Then
                    Call TermReader()
                    ' Polls every 500 ms: lRetry goes 1 to 6 over five sleeps, so after about 2.5
                    ' s the reader reference is dropped and closing goes on.
                    Do While mRdrMgr.IsRunning
                        Call System.Threading.Thread.Sleep(500)
                        lRetry = lRetry + 1
                        If lRetry > 5 Then
                            mRdrMgr = Nothing
                            Exit Do
                        End If
                    Loop
                End If
            End If

            If mHostCtrl IsNot Nothing Then
                If mHostCtrl.IsRunning Then
                    mHostCtrl.Shutdown()
                    ' The host handler is detached only when the host was still running; the wait
                    ' loop below still runs either way.
                    RemoveHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
                End If

                lRetry = 1

                ' Same bounded wait as for the reader: five 500 ms sleeps at most before the host
                ' reference is dropped.
                Do While mHostCtrl.IsRunning
                    Call System.Threading.Thread.Sleep(500)
                    lRetry = lRetry + 1
                    If lRetry > 5 Then
                        mHostCtrl = Nothing
                        Exit Do
                    End If
                Loop
            End If


        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
             "Error in {0}.{1}() = {2}", Me.Name, "frmScanCart_Closing", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Startup order matters: the factories are registered and the host started before the reader,
    ''' and mlstAimParts must exist before btnClear_Click runs, since that handler calls Clear on
    ''' the list.
    ''' </summary>
    Private Sub frmScanCart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            My.Settings.Load()

            ' Exact, case-sensitive match on "CART"; any other value, including an empty one, gets
            ' the shipping title and a visible host status label.
            If Me.ScanType = "CART" Then
                Me.Text = "Cart / Pallet Scan"
                lblHostStatus.Visible = False
            Else
                Me.Text = "Scan Pallet for Shipping"
                lblHostStatus.Visible = True
                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, "ScanType = {0}", ScanType)
            End If

            ''Register the AIM Factories
            AIM128Factory.Register()
            AIM96Factory.Register()

            ' Unlike the title check, this compare ignores case; mHostCtrl stays Nothing for every
            ' other scan type, and all later host calls are guarded or sit in SHIP-only branches.
            If Me.ScanType.ToUpper = "SHIP" Then
                mHostCtrl = New HostControl(My.Settings.HostIPAdrs, _
                                            My.Settings.HostPort, _
                                            My.Settings.HostDBConnectionString)

                AddHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
                mHostCtrl.Start()
                ' Reports not-ready until connection events arrive and UIUpdateHostStatus sends
                ' the real status.
                mHostCtrl.SetStationStatus(False, False, False)
            End If

           

            ' Paints the host label Off-Line here, since mHostCtrl is either Nothing or not yet
            ' connected.
            UIUpdateHostStatus()

            ' The reader label starts red and turns green only when the reader raises
            ' ConnectionStatusChanged with True.
            lblReaderStatus.BackColor = Color.Red
            lblReaderStatus.ForeColor = Color.White

            InitReader()

            mTagMgr = New RFIDTagManager(TM_Timeout)

            mlstAimParts = New List(Of clsAIMParts)

            Call btnClear_Click(Nothing, Nothing)

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
             "Error in {0}.{1}() = {2}", Me.Name, "frmScanCart_Load", ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' The reader is addressed at the local host; antenna 1 is set to the initial transmit power
    ''' here, and SetState raises it to the inventory power when scanning starts. Connection is
    ''' reported later through the ConnectionStatusChanged event, not by Start.
    ''' </summary>
    Private Sub InitReader()
        Const AntennaNo As Int16 = 1
        Try
            If mRdrMgr Is Nothing Then
                mRdrMgr = New LLRPControl("127.0.0.1")
            End If

            ' The old antenna set is cleared first so only antenna 1 stays configured.
            mRdrMgr.ClearAntennaConfiguration()
            mRdrMgr.SetAntennaConfiguration(AntennaNo, My.Settings.InitTxPower_dBm, 0)
            AddHandler mRdrMgr.StatusChange, AddressOf mRdrMgr_StatusChange
            AddHandler mRdrMgr.ConnectionStatusChanged, AddressOf mRdrMgr_ConnectionStatusChanged
            AddHandler mRdrMgr.RFIDTagsRead, AddressOf mRdrMgr_RFIDReadPerformed

            mRdrMgr.Start()

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
            "Error in {0}.{1}() = {2}", Me.Name, "InitReader", ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Handlers are removed after the bounded shutdown so no callbacks reach the form while it
    ''' closes.
    ''' </summary>
    Private Sub TermReader()
        If mRdrMgr IsNot Nothing Then
            mRdrMgr.ShutdownWithWait(2000)
            RemoveHandler mRdrMgr.ConnectionStatusChanged, AddressOf mRdrMgr_ConnectionStatusChanged
            RemoveHandler mRdrMgr.RFIDTagsRead, AddressOf mRdrMgr_RFIDReadPerformed
            RemoveHandler mRdrMgr.StatusChange, AddressOf mRdrMgr_StatusChange
        End If

    End Sub
    ''' <summary>
    ''' Re-posts itself to the UI thread with the same arguments, then refreshes the host label and
    ''' readiness there.
    ''' </summary>
    Private Sub mHostCtrl_ConnectionStatusChanged(ByVal sender As HostControl, ByVal Status As Boolean)
        Try
            If InvokeRequired Then
                BeginInvoke(New HostControl.ConnectionStatusChangedDelegate(AddressOf mHostCtrl_ConnectionStatusChanged), sender, Status)
            Else
                UIUpdateHostStatus()
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
           "Error in {0}.{1}() = {2}", Me.Name, "mHostCtrl_ConnectionStatusChanged", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Works out readiness from both links: for example reader connected and host connected gives
    ''' SetStationStatus(True, True, True), while reader connected and host offline gives (False,
    ''' False, True). In cart mode only the label changes.
    ''' </summary>
    Private Sub UIUpdateHostStatus()

        Dim IsOnline As Boolean = False
        Try
            If mHostCtrl IsNot Nothing Then
                IsOnline = mHostCtrl.IsConnected
            End If


            Dim statusText As String = String.Format("{0}", If(IsOnline, "On-Line", "Off-Line"))

            lblHostStatus.Text = statusText
            lblHostStatus.ForeColor = If(IsOnline, Color.Black, Color.White)
            lblHostStatus.BackColor = If(IsOnline, Color.LimeGreen, Color.Red)

            If mHostCtrl IsNot Nothing Then
                If mConnected And mHostCtrl.IsConnected Then
                    AppReady = True
                Else
                    AppReady = False
                End If
                mHostCtrl.SetStationStatus(AppReady, mHostCtrl.IsConnected, mConnected)
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
             "Error in {0}.{1}() = {2}", Me.Name, "UIUpdateHostStatus", ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Runs on the UI thread after marshalling, so mConnected is only written there; every change
    ''' is passed on to the host through UIUpdateHostStatus.
    ''' </summary>
    Private Sub mRdrMgr_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New LLRPControl.ConnectionStatusChangedDelegate(AddressOf mRdrMgr_ConnectionStatusChanged), IsConnected)
            Else
                If IsConnected = True Then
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

                Call UIUpdateHostStatus()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, _
            "Exception: mRdrMgr_ConnectionStatusChanged: {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The flashing timer runs only while the reader is reading or writing tags; every other state,
    ''' including unknown ones, switches it off.
    ''' </summary>
    Private Sub mRdrMgr_StatusChange(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
        Try
            If Me.InvokeRequired Then
                BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf mRdrMgr_StatusChange), sender, Status)
            Else
                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, "mRdrMgr_StatusChange: " + Status.ToString)

                Select Case Status
                    Case LLRPControl.CtrlState.Idle
                        tmrFlash.Enabled = False
    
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
            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, _
            "Exception: mRdrMgr_StatusChanged: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly with the same value because of the mRdrMgr_IsReading guard; if the
    ''' reader call throws, the flag is left unchanged.
    ''' </summary>
    Private Sub RFID_ReadTags(ByVal pTurnOn As Boolean)
        '
        '  turn on or off the reading of tags.
        '
        '  parameters:   pTurnOn     (input) true to turn on reading   
        '                            (input) false to turn off reading
        '
        Try
            ' start the reader. it will call back each time a tag is read, until it's turned off.
            '
            If pTurnOn And Not mRdrMgr_IsReading Then
                mRdrMgr.StartReadTag(-1)
            End If
            '
            '  stop the reader. it will no longer call back when a new tag is read.
            '
            If Not pTurnOn And mRdrMgr_IsReading Then
                mRdrMgr.StopReadTag()
            End If
            '
            mRdrMgr_IsReading = pTurnOn
            '
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, _
            "Exception: RFID_ReadTags: {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each batch is handled on the UI thread: every tag goes through the tag manager, is decoded
    ''' to AIM128, then matched against mlstAimParts by part number; counts are redrawn once per
    ''' batch.
    ''' </summary>
    Private Sub mRdrMgr_RFIDReadPerformed(ByVal sender As LLRPControl, ByVal TagList As List(Of LLRPControl.TagActivity))

        Try
            If Me.InvokeRequired Then
                BeginInvoke(New LLRPControl.RFIDTagsReadDelegate(AddressOf mRdrMgr_RFIDReadPerformed), sender, TagList)
            Else

                If TagList IsNot Nothing Then
                    If TagList.Count > 0 Then
                        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                        "mRdrMgr_RFIDReadPerformed: Tag Read: {0}", TagList(0).ToString)
                    End If
                End If

                If TagList.Count > 0 Then
                    Dim lTagRslt As Integer
                    For Each TA As LLRPControl.TagActivity In TagList
                        ' 99 is the no-manager or empty-TID value; only a negative result from
                        ' UpsertTag lets a tag through to decoding and counting.
                        lTagRslt = 99
                        If mTagMgr IsNot Nothing Then
                            If Not String.IsNullOrEmpty(TA.SerializedTIDString) Then
                                lTagRslt = mTagMgr.UpsertTag(TA.SerializedTIDString)
                            End If
                        End If
                        If lTagRslt < 0 Then
                            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                             "mRdrMgr_RFIDReadPerformed-TamMgrRslt<0: TA.SerializedTIDString: {0}", _
                                             TA.SerializedTIDString)

                            Dim ltmpAimTagData As AIM96
                            ltmpAimTagData = Nothing
                            ' Tags whose EPC data decode as AIM96 are rebuilt as an AIM128 item
                            ' with the same fields, so the rest of the code only deals with
                            ' AIM128.
                            ltmpAimTagData = AIM96.TryConvertTagDataToAIM96(CType(TA.EPCTag, EPCMemory).ProtocolControl, CType(TA.EPCTag, EPCMemory).GetEPCData)
                            If ltmpAimTagData IsNot Nothing Then
                                mAIMTag = New AIM128(AIM128.FilterValues.Item, CByte(ltmpAimTagData.ProcCode), ltmpAimTagData.PaintCount, ltmpAimTagData.PartNumber.ToString(), ltmpAimTagData.PlantCode, ltmpAimTagData.StationId, ltmpAimTagData.MfrDate, ltmpAimTagData.SerialNumber)
                            Else
                                ' Otherwise the tag is used directly if it already is an AIM128;
                                ' any other tag type yields Nothing and is skipped.
                                mAIMTag = TryCast(TA.EPCTag, AIM128)
                            End If
                            Dim m_FoundPart As Boolean = False
                            Dim AimPartClass As clsAIMParts = Nothing
                            If mAIMTag IsNot Nothing Then
                                ' With an empty list the tag starts the first part entry directly,
                                ' skipping the search.
                                If mlstAimParts.Count = 0 Then
                                    AimPartClass = New clsAIMParts(mAIMTag)
                                Else
                                    ' Every entry is checked; a matching part is counted only when
                                    ' TryToAddUnique accepts the tag's UniqueId, and only then is
                                    ' a SHIP observation logged, so a repeated unique id adds
                                    ' neither count nor observation.
                                    For Each aimParts As clsAIMParts In mlstAimParts
                                        If aimParts.AimPartNbr = mAIMTag.PartNumber Then
                                            m_FoundPart = True
                                            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                                             "mRdrMgr_RFIDReadPerformed-Check - Update Part Count: {0}", mAIMTag.PartNumber)
                                            If aimParts.TryToAddUnique(mAIMTag.UniqueId) Then
                                                If Me.ScanType = "SHIP" Then
                                                    Dim obs As New TagObservation(Now, _
                                                                                   mAIMTag.GetHexStringFull, _
                                                                                   My.Settings.StationId.ToString(), _
                                                                                   1, 1, TagObservation.ObservationType.Ship)

                                                    If Not mHostCtrl.LogTagObservation(obs) Then
                                                        MessageBox.Show("Error Inserting Tag Observation in Database", "DB Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                                    Else
                                                        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                                                         "Tag Observation successful:  Part:{0}  SN:{1}  Date:{2}", _
                                                                         Me.mAIMTag.PartNumber(), Me.mAIMTag.SerialNumber(), Me.mAIMTag.MfrDate.ToShortDateString())
                                                    End If


                                                End If

                                            End If
                                        End If

                                    Next
                                    If m_FoundPart = False Then
                                        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                       "mRdrMgr_RFIDReadPerformed-Found New Part: {0}", mAIMTag.PartNumber)
                                        ' The Ship observation for a new part number is logged
                                        ' once, where the part is added below.
                                        AimPartClass = New clsAIMParts(mAIMTag)
                                    End If

                                End If
                                ' Covers both the empty-list case and a part number not found in
                                ' the search: the new entry is appended, and in ship mode one
                                ' observation is logged for this tag.
                                If m_FoundPart = False Then
                                    AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                                     "mRdrMgr_RFIDReadPerformed-Adding to Part Nbr lists: {0}", mAIMTag.PartNumber)
                                    mlstAimParts.Add(AimPartClass)

                                    If Me.ScanType = "SHIP" Then
                                        Dim obs As New TagObservation(Now, _
                                                                       mAIMTag.GetHexStringFull, _
                                                                      My.Settings.StationId.ToString(), _
                                                                        1, 1, TagObservation.ObservationType.Ship)

                                        If Not mHostCtrl.LogTagObservation(obs) Then
                                            MessageBox.Show("Error Inserting Tag Observation in Database", "DB Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                                        Else
                                            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                                             "Tag Observation successful:  Part:{0}  SN:{1}  Date:{2}", _
                                                             Me.mAIMTag.PartNumber(), Me.mAIMTag.SerialNumber, Me.mAIMTag.MfrDate.ToShortDateString())

                                        End If

                                    End If
                                End If

                            End If
                            ' Clearing the scratch tag keeps one tag's data from leaking into the
                            ' next tag in the batch.
                            m_FoundPart = False
                            mAIMTag = Nothing
                        End If
                    Next
                End If
                ' Runs even when nothing in the batch was counted, so the list view and total
                ' always match mlstAimParts.
                Call Update_lvParts()

            End If
        Catch ex As Exception
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, _
          "Exception: mRdrMgr_RFIDTagsRead: {0}", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rows are matched to parts by trimmed part number in the first column; a match gets its count
    ''' updated, otherwise a row is added. Rows are never removed here, only by Clear. Example: part
    ''' A with 3 tags and part B with 2 give rows A=3 and B=2 and a total of 5.
    ''' </summary>
    Private Sub Update_lvParts()
        Try

            Dim m_PartExists As Boolean = False
            mTotalCount = 0
            For Each p As clsAIMParts In mlstAimParts
                For Each itm As ListViewItem In lvParts.Items
                    If itm.SubItems(0).Text.Trim() = p.AimPartNbr.Trim() Then
                        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                         "In {0}.{1} - Updating Existing listview Part Count {2}={3}.", _
                                         Me.Name, "Update_lvParts", p.AimPartNbr, p.lstAimUniqueTag.Count.ToString)
                        itm.SubItems(1).Text = p.lstAimUniqueTag.Count.ToString()
                        ' Once a part has a duplicate serial its row turns red and the warning
                        ' label shows; nothing here resets them, only Clear hides the label by
                        ' emptying the list.
                        If p.Duplicate_SerialNbr = True Then
                            itm.BackColor = Color.Red
                            lblDupSN.Visible = True
                        End If
                        m_PartExists = True
                        Exit For

                    End If
                Next

                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                 "In {0}.{1} - Looped through the listview items.", _
                                 Me.Name, "Update_lvParts")

                If m_PartExists = False Then
                    AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                          "In {0}.{1} - Adding New Part To LstView Part Count {2}", _
                                          Me.Name, "Update_lvParts", p.AimPartNbr)

                    Dim itmText() As String = New String(1) {p.AimPartNbr, p.lstAimUniqueTag.Count.ToString()}
                    Dim lvItem As New ListViewItem(itmText)

                    lvParts.Items.Add(lvItem)
                End If
                m_PartExists = False
                mTotalCount = mTotalCount + p.lstAimUniqueTag.Count
            Next

            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                                        "In {0}.{1} - Looped through the mlstAimParts.", _
                                        Me.Name, "Update_lvParts")

            ' The label's Tag holds the format string, with the total filling its {0}.
            lblTotalQty.Text = String.Format(lblTotalQty.Tag.ToString(), mTotalCount.ToString())

            Application.DoEvents()

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
             "Error in {0}.{1}() = {2}", Me.Name, "Update_lvParts", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Resets everything counted: list view, part list, warning label and tag manager. It also runs
    ''' at load to set the first empty state and a zero total.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            lblDupSN.Visible = False
            lvParts.Items.Clear()
            mAIMTag = Nothing
            mlstAimParts.Clear()

            If mTagMgr IsNot Nothing Then
                mTagMgr = Nothing
            End If

            ' A new manager forgets every TID seen so far, so tags read again after Clear are
            ' counted afresh.
            mTagMgr = New RFIDTagManager(TM_Timeout)
            Call Update_lvParts()

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
             "Error in {0}.{1}() = {2}", Me.Name, "btnClear_Click", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The button caption holds the toggle state: "Start Scanning" begins inventory, any other
    ''' caption stops it.
    ''' </summary>
    Private Sub btnScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScan.Click
        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, "btnScan_Click")
        If btnScan.Text = "Start Scanning" Then
            SetState(RunModes.LookingForTags)
            btnScan.Text = "Stop Scanning"
        Else
            SetState(RunModes.StopScanning)
            btnScan.Text = "Start Scanning"
        End If
    End Sub
    ''' <summary>
    ''' Repeated requests for the current mode return at once, so reading is not restarted and the
    ''' antenna not set up again.
    ''' </summary>
    Private Sub SetState(ByVal NewState As RunModes)
        Try
            Application.DoEvents()

            If mRunMode = NewState Then
                Exit Sub
            End If

            ' log the state change
            AppLogger.LogMsg(RenleTro.Logger.LogLevel.Diagnostic, _
                "SetState(RunModes): CurrentState= {0}; NewState={1}", _
                mRunMode.ToString, NewState.ToString)

            ' update
            mRunMode = NewState

            Select Case mRunMode
                Case RunModes.Idle
                    Call RFID_ReadTags(False)
                Case RunModes.LookingForTags
                    ' Antenna 1 is set up again at the inventory transmit power before reading
                    ' starts, replacing the power set in InitReader.
                    mRdrMgr.ClearAntennaConfiguration()
                    mRdrMgr.SetAntennaConfiguration(1, My.Settings.InventoryTxPower_dBm, 0)
                    Call RFID_ReadTags(True)

                Case RunModes.CorrectPartRead

                Case RunModes.StopScanning
                    Call RFID_ReadTags(False)

            End Select

            Application.DoEvents()

        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, _
                 "Error in {0}.{1}() = {2}", Me.Name, "SetState", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closing the form runs frmScanCart_Closing, which stops reading and shuts down the reader and
    ''' host.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        Me.Close()
    End Sub

End Class
