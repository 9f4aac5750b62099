' Drives one LLRP RFID reader through a single worker loop, ThreadMain. Public Start and Stop
' methods and the reader's report callback only put CtrlEvent items on mEventQueue. ThreadMain
' connects and initializes the reader, drains that queue through ProcessEvent, and probes the link
' after each idle wakeup interval. Each operation first deletes every spec on the reader, then
' builds and starts one ROSpec under the shared ROSPEC_ID. The operations are a timed read, a
' continuous read with TID, a two-stage write or rewrite, and a kill, some of them with an
' AccessSpec. HandleTagReport interprets each report according to mCurrentState and queues result
' events, which a later ProcessEvent call turns into public events, while stop handlers release
' the AutoResetEvents that the StopXWithWait callers block on.
Imports RenleTro
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility

''' <summary>
''' ThreadManager supplies the thread plumbing; this class overrides ThreadMain and ends it through
''' the inherited ShutdownEvent. Public request methods only enqueue work, and every handler that
''' talks to mLLRPComm runs inside ThreadMain.
''' </summary>
Public Class LLRPControl
    Inherits ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub InventoryTagReadDelegate(ByVal sender As LLRPControl, ByVal Tag As TagActivity)
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As LLRPControl, ByVal TagKilled As EPCEncoding, ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As LLRPControl, ByVal TagList As List(Of TagActivity))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As LLRPControl, ByVal Status As Boolean, ByVal DataWritten As EPCEncoding, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As LLRPControl)
    ''' <summary>
    ''' All of these events are raised from inside ThreadMain, through ProcessEvent, SetState,
    ''' InitEntry or Disconnect, so subscribers run on that loop's thread and not on the thread that
    ''' made the request.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event InventoryTagRead As InventoryTagReadDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate


    ''' <summary>
    ''' Identifiers for items on mEventQueue. Some are requests queued by public methods (ReadTag,
    ''' KillTag, WriteTagStart); others are results queued by HandleTagReport and its helpers
    ''' (TagsRead, TagWritten, TagKillFailed), so that public events are raised from ProcessEvent.
    ''' IDs without a case in ProcessEvent are discarded there.
    ''' </summary>
    Public Enum CtrlEventId
        ReadTag
        CancelReadTag
        TagRead
        FinishRecodeStart
        FinishRecodeStop
        RecodeTagStart
        RecodeTagStop
        TagRecoded
        KillTag
        CancelKillTag
        TagKilled
        TagKillFailed
        ReadTagStart
        ReadTagStop
        TagsRead
        InventoryStart
        InventoryStop
        WriteTagStart
        WriteTagStop
        ReWriteTagStart
        ReWriteTagStop
        TagWritten
        TagWriteFailed
        ProcessTimeout
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' One queued work item. Data carries whatever the matching ProcessEvent case casts back: a
    ''' ReadTagRequest for ReadTag, a List(Of TagReportData) for TagRead, a message String for
    ''' TagWriteFailed, and so on.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        ''' <summary>
        ''' Used for log text, e.g. "TagWriteFailed: No Tag Found", or just the ID name when Data is
        ''' Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String = EventId.ToString()
            If Data IsNot Nothing Then str &= ": " & Data.ToString()
            Return str
        End Function
    End Class ' CtrlEvent


    ''' <summary>
    ''' Current mode of the worker, held in mCurrentState. HandleTagReport decides how to treat each
    ''' report from it, and in Idle it drops reports entirely. The state starts as Stopped and
    ''' returns there when ThreadMain exits.
    ''' </summary>
    Public Enum CtrlState
        Idle
        Initializing
        ReadingTag
        FinishRecodingTag
        RecodingTag
        KillingTag
        WritingTag
        RewritingTag
        Inventory
        GetReaderStatus
        Stopped
        Faulted
    End Enum

    ''' <summary>
    ''' Requested settings for one antenna, stored in mAntennaConfig. The values stay as requested
    ''' and are snapped to the reader's tables only when BuildAntennaConfiguration builds a ROSpec.
    ''' </summary>
    Public Class AntennaConfig
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer

        Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer)
            Me.TxPower_dBm = TxPower_dBm
            RxSensitivity_dBm = RxSens_dBm
        End Sub
    End Class ' AntennaConfig

    ''' <summary>
    ''' One tag seen in a report, as passed to RFIDTagsRead. SerializedTID is filled only when the
    ''' report entry carried a C1G2ReadOpSpecResult, which the continuous read started by
    ''' StartReadTag produces. WriteResult is set only through the five-argument constructor.
    ''' </summary>
    Public Class TagActivity
        Public EPCTag As EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As List(Of UInt16)
        Public IsWriteSuccess As Boolean = False
        Public WriteResult As C1G2WriteOpSpecResult
        Public Sub New(ByVal Tag As EPCEncoding, ByVal Ant As Integer, ByVal RSSI As SByte)
            EPCTag = EPCEncodingFactory.Create(Tag)
            Antenna = Ant
            Me.RSSI = RSSI
        End Sub
        Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
            Me.New(EPCEncodingFactory.Create(Tag), Ant, RSSI)
        End Sub
        Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As List(Of UInt16))
            Me.New(Tag, Ant, RSSI)
            ' A Nothing list leaves SerializedTID Nothing, which SerializedTIDString and ToString
            ' treat as no TID. A given list is copied into a new List, so later changes the caller
            ' makes to its own list do not reach this object.
            If SerializedTID IsNot Nothing Then
                Me.SerializedTID = New List(Of UInt16)
                Me.SerializedTID.AddRange(SerializedTID)
            End If
        End Sub
        Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As List(Of UInt16), ByVal WriteResult As C1G2WriteOpSpecResult)
            Me.New(Tag, Ant, RSSI, SerializedTID)
            Me.WriteResult = WriteResult
        End Sub
        Public ReadOnly Property SerializedTIDString() As String
            Get
                ' Returns Nothing, not an empty string, when no TID words were read. Otherwise
                ' each word is passed with format "X4" and an empty separator to ArrayEx.AsString.
                If SerializedTID Is Nothing OrElse SerializedTID.Count = 0 Then Return Nothing
                Return ArrayEx.AsString(Of UInt16)(SerializedTID.ToArray(), "X4", "")
            End Get
        End Property
        Public Overrides Function ToString() As String
            Dim str As String = ""
            ' Any exception while formatting yields "NULL", the same text as a missing EPC, so
            ' logging a partly filled TagActivity does not throw.
            Try
                If EPCTag IsNot Nothing Then
                    str = String.Format("EPC: {0}; Ant: {1}; RSSI: {2}; ", EPCTag.ToString(), Antenna, RSSI)
                    If SerializedTID IsNot Nothing Then
                        str &= "TID: " & ArrayEx.AsString(Of UInt16)(SerializedTID.ToArray(), "X4", "") & "; "
                    End If
                    If WriteResult IsNot Nothing Then
                        str &= "WriteResult: " & WriteResult.Result.ToString() & ";"
                    End If
                Else
                    str = "NULL"
                End If
            Catch ex As Exception
                str = "NULL"
            End Try
            Return str
        End Function
    End Class ' TagActivity


    ''' <summary>
    ''' Snapshot returned by GetAntennaStatus. Clone and the copy constructor copy the three value
    ''' fields into a new object, so changing the copy leaves the source unchanged.
    ''' </summary>
    Public Class AntennaStatus
        Public Available As Boolean
        Public Active As Boolean
        Public TxPower_dBm As Double

        Public Sub New(ByVal Available As Boolean, ByVal Active As Boolean, ByVal TxPower_dBm As Double)
            Me.Available = Available
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
        End Sub
        Public Sub New(ByVal AntennaStatus As AntennaStatus)
            Available = AntennaStatus.Available
            Active = AntennaStatus.Active
            TxPower_dBm = AntennaStatus.TxPower_dBm
        End Sub

        Public Function Clone() As AntennaStatus
            Return New AntennaStatus(Me)
        End Function
    End Class ' AntennaStatus


    ''' <summary>
    ''' Every ROSpec this class builds uses this one ID, so only one can exist on the reader at a
    ''' time. That is why each operation calls DeleteAllSpecs before adding its ROSpec.
    ''' </summary>
    Protected Const ROSPEC_ID As UInt32 = 14220
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10 * 1000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60 * 1000
    ''' <summary>
    ''' How long ThreadMain idles with no new event before it probes the reader with
    ''' GetSupportedVersion; 60 s by default.
    ''' </summary>
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60 * 1000
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS

    Protected mWasConnected As Boolean = False

    ''' <summary>
    ''' Runs once, before the first use of LLRPControl. It registers the message and parameter
    ''' factories from the library's reader-specific LLRP namespace before any connection exists.
    ''' </summary>
    Shared Sub New()
        RenleTro.RFID.Motorola.LLRP.MessageFactory.Register()
        RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register()
    End Sub

    ''' <summary>
    ''' Only stores the address and creates the queue (capacity 100) and the three unsignalled stop
    ''' events. No connection is made here; ThreadMain connects on its first pass.
    ''' </summary>
    Public Sub New(ByVal IPAddress As String)
        mIPAddress = IPAddress
        mEventQueue = New BlockingQueue(Of CtrlEvent)(100)
        mReadTagStopped = New System.Threading.AutoResetEvent(False)
        mWriteTagStopped = New System.Threading.AutoResetEvent(False)
        mKillTagStopped = New System.Threading.AutoResetEvent(False)
    End Sub
    Protected Const MAX_ANTENNAS As Integer = 4
    ''' <summary>
    ''' A new address is used at the next connect, which InitEntry makes only after the current
    ''' connection has been dropped.
    ''' </summary>
    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal value As String)
            mIPAddress = value
        End Set
    End Property
    ''' <summary>
    ''' True only while an LLRPComm exists and reports itself connected. Disconnect sets mLLRPComm
    ''' to Nothing, so this turns False after any disconnect.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mLLRPComm Is Nothing OrElse mLLRPComm.IsConnected = False Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Created by Connect and set to Nothing by Disconnect, so it is Nothing whenever no connection
    ''' is held.
    ''' </summary>
    Protected mLLRPComm As LLRPComm
    Protected mIPAddress As String
    Protected mPortName As String
    Protected mBaudRate As Integer
    ''' <summary>
    ''' Reader identity text built by GetReaderIdentification; Nothing until the first successful
    ''' initialization.
    ''' </summary>
    Public ReadOnly Property Id() As String
        Get
            Return mId
        End Get
    End Property
    Protected mId As String = Nothing
    Protected mMfrNameCode As UInt32
    Protected mModelNameCode As UInt32
    Protected mFirmwareVersion As String
    Protected mNumAntennas As Integer

    ''' <summary>
    ''' Maps the manufacturer code read in GetReaderCapabilities to a display name. A code of 0
    ''' means capabilities were never read and gives "UNKNOWN"; any unlisted code is returned as its
    ''' decimal text.
    ''' </summary>
    Public ReadOnly Property MfrName() As String
        Get
            Select Case mMfrNameCode
                Case 0
                    Return "UNKNOWN"
                Case 25882
                    Return "Impinj"
                Case 161
                    Return "Motorola"
                Case Else
                    Return mMfrNameCode.ToString()
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Maps the model code from GetReaderCapabilities the same way: 0 gives "UNKNOWN", a listed
    ''' code gives its model text, and any other code gives its decimal text, e.g. 12345 gives
    ''' "12345".
    ''' </summary>
    Public ReadOnly Property ModeName() As String
        Get
            Select Case mModelNameCode
                Case 0
                    Return "UNKNOWN"
                Case 3090
                    Return "Motorola 3090"
                Case 1000000
                    Return "Speedway R1000"
                Case 1005000
                    Return "Speedway R1005"
                Case 2001001
                    Return "Speedway R220"
                Case 2001002
                    Return "Speedway R420"
                Case 2001003
                    Return "Speedway R640"
                Case Else
                    Return mModelNameCode.ToString()
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Null or empty firmware text, as before capabilities are read, gives "UNKNOWN".
    ''' </summary>
    Public ReadOnly Property FirmwareVersion() As String
        Get
            If String.IsNullOrEmpty(mFirmwareVersion) = False Then Return mFirmwareVersion
            Return "UNKNOWN"
        End Get
    End Property

    ''' <summary>
    ''' The reader's antenna count capped at MAX_ANTENNAS. It is 0 until GetReaderCapabilities
    ''' succeeds, and InitDevice fails while it is 0.
    ''' </summary>
    Public ReadOnly Property NumAntennas() As Integer
        Get
            Return mNumAntennas
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ReaderManager"
        End Get
    End Property

    ''' <summary>
    ''' Reads mCurrentState, which only SetState writes, on the worker loop; callers on other
    ''' threads see the state as of the last SetState.
    ''' </summary>
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mCurrentState = CtrlState.Idle
        End Get
    End Property

    Protected mTxPowerList As New TxPowerList
    ''' <summary>
    ''' Transmit power table from the reader's capabilities, keyed by power in hundredths of a dBm,
    ''' with the reader's table index as the value. SortedList keeps the keys ascending, which the
    ''' nearest-match loops depend on. Add throws ArgumentException if two indexes share one power
    ''' value.
    ''' </summary>
    Protected Class TxPowerList
        Protected mTxPowerAndIndex As New SortedList(Of UInt16, UInt16)
        Public ReadOnly Property Count() As Integer
            Get
                Return mTxPowerAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Reverse lookup from table index to power: it searches the values for the index, a linear
        ''' scan. Returns 0 when the index is not in the table.
        ''' </summary>
        Default Public ReadOnly Property TxPower(ByVal Index As UInt16) As UInt16
            Get
                If mTxPowerAndIndex.ContainsValue(Index) = True Then Return mTxPowerAndIndex.Keys(mTxPowerAndIndex.IndexOfValue(Index))
                Return 0
            End Get
        End Property
        Public ReadOnly Property TxPower_dBm(ByVal Index As UInt16) As Double
            Get
                Return Me.TxPower(Index) / 100
            End Get
        End Property
        ''' <summary>
        ''' Converts dBm to rounded hundredths, finds the nearest table power and converts back. For
        ''' example, 17.3 dBm with keys 1000, 1500 and 2000 becomes 1730, which is 230 from 1500 and
        ''' 270 from 2000, so the result is 15.0 dBm. A negative input, or one above 655.35 dBm,
        ''' makes CUShort throw OverflowException.
        ''' </summary>
        Public Function FindClosestTxPower(ByVal LookupTxPower_dBm As Double) As Double
            Dim TxPower As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim TxPowerFound As UInt16 = FindClosestTxPower(TxPower)
            Dim TxPowerFoundInDbm As Double = TxPowerFound / 100
            Return TxPowerFoundInDbm
        End Function
        ''' <summary>
        ''' Walks the keys in ascending order, stops at the first key above the lookup, and returns
        ''' whichever of that key and the one before it is nearer. A tie goes to the higher key
        ''' because the test is strictly less-than. A lookup at or above the largest key returns the
        ''' largest key. Because Previous is seeded with 0, a lookup below half the smallest key
        ''' returns 0: with smallest key 1000, 400 gives 0 but 600 gives 1000. An empty table gives
        ''' 0.
        ''' </summary>
        Public Function FindClosestTxPower(ByVal LookupTxPower As UInt16) As UInt16
            If Me.Count <= 0 Then Return 0

            Dim Previous As UInt16 = 0
            Dim Current As UInt16 = 0

            For Each TxPower As UInt16 In mTxPowerAndIndex.Keys
                If TxPower > LookupTxPower Then
                    If LookupTxPower - Previous < TxPower - LookupTxPower Then
                        Return Previous
                    Else
                        Return TxPower
                    End If
                End If
                Previous = TxPower
            Next

            Return Previous
        End Function

        ''' <summary>
        ''' Uses the same rounding as the function form, then hands back the chosen table index and
        ''' that entry's power converted back to dBm.
        ''' </summary>
        Public Sub FindClosestTxPower(ByVal LookupTxPower_dBm As Double, ByRef TxPowerIndex As Integer, ByRef TxPower_dBm As Double)
            Dim TxPower As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim TxPowerFound As UInt16 = 0
            FindClosestTxPower(TxPower, TxPowerIndex, TxPowerFound)
            TxPower_dBm = TxPowerFound / 100
        End Sub
        ''' <summary>
        ''' Unlike the function form, this only assigns inside the loop. A lookup at or above the
        ''' largest key therefore leaves both outputs at 0, and so does an empty table. Below the
        ''' smallest key, the zero seeds can be picked exactly as in the function form.
        ''' </summary>
        Public Sub FindClosestTxPower(ByVal LookupTxPower As UInt16, ByRef TxPowerIndex As Integer, ByRef TxPower As UInt16)
            TxPowerIndex = 0
            TxPower = 0
            If Me.Count <= 0 Then Exit Sub

            Dim PreviousIndex As UInt16 = 0
            Dim PreviousTxPower As UInt16 = 0
            Dim CurrentIndex As UInt16 = 0
            Dim CurrentTxPower As UInt16 = 0

            For Each Pair As KeyValuePair(Of UInt16, UInt16) In mTxPowerAndIndex
                CurrentIndex = Pair.Value
                CurrentTxPower = Pair.Key
                If CurrentTxPower > LookupTxPower Then
                    If LookupTxPower - PreviousTxPower < CurrentTxPower - LookupTxPower Then
                        TxPowerIndex = PreviousIndex
                        TxPower = PreviousTxPower
                    Else
                        TxPowerIndex = CurrentIndex
                        TxPower = CurrentTxPower
                    End If
                    Exit For
                End If
                PreviousIndex = CurrentIndex
                PreviousTxPower = CurrentTxPower
            Next

        End Sub

        ''' <summary>
        ''' Index of the available power nearest the requested dBm. SetReaderConfiguration and
        ''' BuildAntennaConfiguration send this index in RFTransmitter, not a dBm value. For
        ''' example, 21 dBm with largest key 2000 gives the index stored for 2000.
        ''' </summary>
        Public Function GetTxPowerIndex(ByVal TxPower_dBm As Double) As UInt16
            Dim TxPower As UInt16 = CUShort(Math.Round(TxPower_dBm * 100, 0))
            Dim TxPowerToFind As UInt16 = FindClosestTxPower(TxPower)
            Return GetTxPowerIndex(TxPowerToFind)
        End Function
        ''' <summary>
        ''' Exact-key lookup. Returns 0 for a power not in the table, including the 0 that
        ''' FindClosestTxPower returns for an empty table.
        ''' </summary>
        Public Function GetTxPowerIndex(ByVal TxPower As UInt16) As UInt16
            If mTxPowerAndIndex.ContainsKey(TxPower) = True Then
                Return mTxPowerAndIndex(TxPower)
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Note the argument order: Index comes first, but the power becomes the key.
        ''' </summary>
        Public Sub Add(ByVal Index As UInt16, ByVal TxPower As UInt16)
            mTxPowerAndIndex.Add(TxPower, Index)
        End Sub
        Public Sub Clear()
            mTxPowerAndIndex.Clear()
        End Sub

        Public Sub DebugPrint()
            Dim Index As Integer
            Dim TxPower As UInt16
            Dim TxPowerDBm As Double
            For Each TxPower In mTxPowerAndIndex.Keys
                Index = mTxPowerAndIndex(TxPower)
                TxPowerDBm = TxPower / 100
            Next
        End Sub

    End Class
    ''' <summary>
    ''' Receive sensitivity table, keyed by the reader's sensitivity value with the table index as
    ''' the value. A dBm value maps to a key as its offset above ABSOLUTE_SENSITIVITY: -70 dBm
    ''' becomes key 10, and key 15 reads back as -65 dBm.
    ''' </summary>
    Protected Class RxSensitivityList
        Protected mRxSensitivityAndIndex As New SortedList(Of UInt16, UInt16)
        Protected Const ABSOLUTE_SENSITIVITY As Integer = -80

        Public ReadOnly Property Count() As Integer
            Get
                Return mRxSensitivityAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns 10 rather than 0 for an unknown index. Through RxSensitivity_dBm that reads as
        ''' -70 dBm, the same as the default mRxSensitivity_dBm.
        ''' </summary>
        Default Public ReadOnly Property RxSensitivity(ByVal Index As UInt16) As UInt16
            Get
                If mRxSensitivityAndIndex.ContainsValue(Index) = True Then Return mRxSensitivityAndIndex.Keys(mRxSensitivityAndIndex.IndexOfValue(Index))
                Return 10
            End Get
        End Property
        Public ReadOnly Property RxSensitivity_dBm(ByVal Index As UInt16) As Integer
            Get
                Return ABSOLUTE_SENSITIVITY + Me.RxSensitivity(Index)
            End Get
        End Property

        ''' <summary>
        ''' Converts dBm to an offset, finds the nearest key and converts back. With keys 0, 10 and
        ''' 20, -67 dBm becomes 13, which is nearer 10 than 20, so the result is -70 dBm. A request
        ''' below -80 dBm makes the offset negative, and CUShort throws OverflowException.
        ''' </summary>
        Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Integer) As Integer
            Dim RxSensitivity As UInt16 = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            Dim RxSensitivityFound As UInt16 = FindClosestRxSensitivity(RxSensitivity)
            Dim RxSensitivityFoundInDbm As Integer = ABSOLUTE_SENSITIVITY + RxSensitivityFound
            Return RxSensitivityFoundInDbm
        End Function
        ''' <summary>
        ''' Follows the same rules as FindClosestTxPower(UInt16). The first key above the lookup
        ''' ends the walk, a tie picks the higher key, a lookup past the largest key returns that
        ''' key, and an empty table or a lookup close to the zero seed returns 0.
        ''' </summary>
        Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16) As UInt16
            If Me.Count <= 0 Then Return 0

            Dim Previous As UInt16 = 0
            Dim Current As UInt16 = 0

            For Each RxSensitivity As UInt16 In mRxSensitivityAndIndex.Keys
                If RxSensitivity > LookupRxSensitivity Then
                    If LookupRxSensitivity - Previous < RxSensitivity - LookupRxSensitivity Then
                        Return Previous
                    Else
                        Return RxSensitivity
                    End If
                End If
                Previous = RxSensitivity
            Next

            Return Previous
        End Function

        Public Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Integer, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity_dBm As Integer)
            Dim RxSensitivity As UInt16 = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            Dim RxSensitivityFound As UInt16 = 0
            FindClosestRxSensitivity(RxSensitivity, RxSensitivityIndex, RxSensitivityFound)
            RxSensitivity_dBm = Me.RxSensitivity_dBm(RxSensitivityFound)
        End Sub
        ''' <summary>
        ''' Like the transmit-power ByRef form, this assigns only inside the loop, so a lookup at or
        ''' above the largest key, or an empty table, leaves both outputs at 0.
        ''' </summary>
        Public Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity As UInt16)
            RxSensitivityIndex = 0
            RxSensitivity = 0
            If Me.Count <= 0 Then Exit Sub

            Dim PreviousIndex As UInt16 = 0
            Dim PreviousRxSensitivity As UInt16 = 0
            Dim CurrentIndex As UInt16 = 0
            Dim CurrentRxSensitivity As UInt16 = 0

            For Each Pair As KeyValuePair(Of UInt16, UInt16) In mRxSensitivityAndIndex
                CurrentIndex = Pair.Value
                CurrentRxSensitivity = Pair.Key
                If CurrentRxSensitivity > LookupRxSensitivity Then
                    If LookupRxSensitivity - PreviousRxSensitivity < CurrentRxSensitivity - LookupRxSensitivity Then
                        RxSensitivityIndex = PreviousIndex
                        RxSensitivity = PreviousRxSensitivity
                    Else
                        RxSensitivityIndex = CurrentIndex
                        RxSensitivity = CurrentRxSensitivity
                    End If
                    Exit For
                End If
                PreviousIndex = CurrentIndex
                PreviousRxSensitivity = CurrentRxSensitivity
            Next

        End Sub

        ''' <summary>
        ''' Index of the sensitivity entry nearest the requested dBm. SetReaderConfiguration uses it
        ''' with mRxSensitivity_dBm, and BuildAntennaConfiguration uses it per antenna.
        ''' </summary>
        Public Function GetRxSensitivityIndex(ByVal RxSensitivity_dBm As Integer) As UInt16
            Dim RxSensitivity As UInt16 = CUShort(RxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            Dim RxSensitivityToFind As UInt16 = FindClosestRxSensitivity(RxSensitivity)
            Return GetRxSensitivityIndex(RxSensitivityToFind)
        End Function
        ''' <summary>
        ''' Exact-key lookup; returns 0 for a key not in the table.
        ''' </summary>
        Public Function GetRxSensitivityIndex(ByVal RxSensitivity As UInt16) As UInt16
            If mRxSensitivityAndIndex.ContainsKey(RxSensitivity) = True Then
                Return mRxSensitivityAndIndex(RxSensitivity)
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Same argument order as TxPowerList.Add: the index comes first, but the sensitivity
        ''' becomes the key.
        ''' </summary>
        Public Sub Add(ByVal Index As UInt16, ByVal RxSensitivity As UInt16)
            mRxSensitivityAndIndex.Add(RxSensitivity, Index)
        End Sub
        Public Sub Clear()
            mRxSensitivityAndIndex.Clear()
        End Sub

        Public Sub DebugPrint()
            Dim Index As Integer
            Dim RxSensitivity As UInt16
            Dim RxSensitivityLevel As Integer
            For Each RxSensitivity In mRxSensitivityAndIndex.Keys
                Index = mRxSensitivityAndIndex(RxSensitivity)
                RxSensitivityLevel = Me.RxSensitivity_dBm(RxSensitivity)
            Next
        End Sub
    End Class

    Protected mRxSensitivityList As New RxSensitivityList
    ''' <summary>
    ''' The ROSpec most recently sent. The handlers read its ROSpecID to enable and start it and to
    ''' bind AccessSpecs to it.
    ''' </summary>
    Protected mROSpec As ROSpec
    ''' <summary>
    ''' The single channel between callers, LLRPComm callbacks and the worker loop; only ThreadMain
    ''' dequeues from it.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent)
    ''' <summary>
    ''' Stopped until InitEntry first runs, and written only through SetState.
    ''' </summary>
    Protected mCurrentState As CtrlState = CtrlState.Stopped
    ''' <summary>
    ''' Defaults that SetReaderConfiguration applies to every antenna at once. The per-antenna
    ''' values in mAntennaConfig are applied whenever a ROSpec is built.
    ''' </summary>
    Protected mTxPower_dBm As Double = 21
    Protected mRxSensitivity_dBm As Integer = -70
    ''' <summary>
    ''' Maps antenna ID to requested settings. Every BuildROSpec overload reads it, so a change here
    ''' applies from the next operation. With no entries, the AISpec lists no antennas and carries
    ''' no AntennaConfiguration.
    ''' </summary>
    Protected mAntennaConfig As New SortedList(Of Integer, AntennaConfig)
    ''' <summary>
    ''' AntennaControl objects per antenna, read by GetAntennaStatus; InitDevice clears the list on
    ''' every initialization.
    ''' </summary>
    Protected mAntennaControlList As New SortedList(Of Integer, AntennaControl)
    Public Sub ClearAntennaConfiguration()
        mAntennaConfig.Clear()
    End Sub
    ''' <summary>
    ''' Accepts IDs from 1 through NumAntennas. Before capabilities are read NumAntennas is 0, so
    ''' every ID is rejected. SetAntennaConfiguration does not run this check itself.
    ''' </summary>
    Public Function IsValidAntennaId(ByVal AntennaId As Integer) As Boolean
        If 1 > AntennaId OrElse AntennaId > mNumAntennas Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Updates the existing AntennaConfig in place or adds a new one. Values are stored as
    ''' requested, e.g. 17.3 dBm, and are snapped to the reader's table only when the next ROSpec is
    ''' built.
    ''' </summary>
    Public Sub SetAntennaConfiguration(ByVal AntennaId As Integer, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer)
        If mAntennaConfig.ContainsKey(AntennaId) = True Then
            mAntennaConfig(AntennaId).TxPower_dBm = TxPower_dBm
            mAntennaConfig(AntennaId).RxSensitivity_dBm = RxSensitivity_dBm
        Else
            mAntennaConfig.Add(AntennaId, New AntennaConfig(TxPower_dBm, RxSensitivity_dBm))
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored requested value, not the power the reader was actually given; 0 for an
    ''' antenna with no entry.
    ''' </summary>
    Public Function GetAntennaTxPower(ByVal AntennaId As Integer) As Double
        If mAntennaConfig.ContainsKey(AntennaId) = True Then
            Return mAntennaConfig(AntennaId).TxPower_dBm
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 for an antenna with no entry, so callers cannot tell an unset antenna from one set
    ''' to 0.
    ''' </summary>
    Public Function GetAntennaRxSensitivity(ByVal AntennaId As Integer) As Integer
        If mAntennaConfig.ContainsKey(AntennaId) = True Then
            Return mAntennaConfig(AntennaId).RxSensitivity_dBm
        End If
        Return 0
    End Function

    '--------------------------------------------------------------------------------
    Public Function GetAntennaStatus(ByVal AntennaId As Integer) As AntennaStatus

        ' Returns Nothing for an unknown ID or a Nothing entry. Otherwise it builds a new
        ' AntennaStatus in which Available means the control has an AccessSpec and Active means
        ' its enabled event is set.
        If mAntennaControlList.ContainsKey(AntennaId) = False Then Return Nothing

        Dim ACtrl As AntennaControl = mAntennaControlList(AntennaId)
        If ACtrl Is Nothing Then Return Nothing

        Return New AntennaStatus(ACtrl.IsValid, ACtrl.IsEnabled, ACtrl.TxPower_dBm)
    End Function

    '--------------------------------------------------------------------------------
    Public Sub ReadTag()
        ' Uses a default read window of 500 ms.
        ReadTag(500)
    End Sub
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        ' The timeout becomes the AISpec duration of the ROSpec built in HandleReadTagRequest;
        ' ReadTagRequest widens it from UInt16 to UInt32.
        Dim ReadReq As New ReadTagRequest(Timeout_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, ReadReq))
    End Sub
    '_______________________________________________________________________________
    Protected mReadTagStopped As System.Threading.AutoResetEvent
    '-------------------------------------------------------------------------------
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        ' Queues the cancel, then blocks the caller for up to Timeout_ms until
        ' HandleCancelReadTagRequest sets mReadTagStopped. Because this is an AutoResetEvent, a
        ' signal set after an earlier wait had already timed out stays set and satisfies the next
        ' wait at once. Called from an event handler of this class, the wait blocks the worker
        ' loop itself, so the cancel cannot run and the wait times out.
        Dim CommandSucceeded As Boolean = False
        StopReadTag()

        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            CommandSucceeded = True
        Else
            AppLogger.LogMsgUncond(LogLevel.WARNING, "ReadTagStopped Timeout")
        End If
        Return CommandSucceeded

    End Function
    '-------------------------------------------------------------------------------
    Public Sub StopReadTag()
        ' The cancel is processed in queue order, after any requests already waiting.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.CancelReadTag))
    End Sub
    '_______________________________________________________________________________
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        ' Queues the continuous read that HandleReadTagStart performs.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub
    '-------------------------------------------------------------------------------
    Public Function StopInventoryWithWait(ByVal Timeout_ms As Integer) As Boolean

        ' Waits on mReadTagStopped, the same signal HandleCancelReadTagRequest sets, so a read
        ' cancel also ends this wait.
        Dim CommandSucceeded As Boolean = False
        StopInventory()

        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            CommandSucceeded = True
        Else
            AppLogger.LogMsg(LogLevel.WARNING, "StopInventory Timed Out")
        End If
        Return CommandSucceeded

    End Function
    '-------------------------------------------------------------------------------
    Public Sub StopInventory()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStop))
    End Sub
    '_______________________________________________________________________________
    Protected mWriteTagReq As WriteTagRequest
    Protected mTagToWrite As String
    ''' <summary>
    ''' The word count that HandleWriteTagResponse must see in NumWordsWritten to report success;
    ''' set by HandleWriteTagRequest.
    ''' </summary>
    Protected mCorrectNumWordsToWrite As UInt16
    ''' <summary>
    ''' AccessSpec of the current write or kill; its AccessSpecID is read back to enable it.
    ''' </summary>
    Protected mAccessSpec As AccessSpec
    ''' <summary>
    ''' EPC of the tag the current kill targets.
    ''' </summary>
    Protected mTagToKill As EPCEncoding
    Protected mRecodeCount As Integer
    Protected mSpecManager As AccessSpecManager
    '-------------------------------------------------------------------------------
    Public Sub StartWriteTag(ByVal AntennaId As UInt16, ByVal TimeOut_ms As UInt32, ByVal TagData As EPCEncoding)
        ' ReWrite False selects BuildTagWriteAccessSpec for the second stage, and TimeOut_ms
        ' becomes that stage's AISpec duration.
        Dim WriteReq As New WriteTagRequest(AntennaId, TagData, False, TimeOut_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, WriteReq))
    End Sub
    '-------------------------------------------------------------------------------
    Public Sub StartReWriteTag(ByVal AntennaId As UInt16, ByVal TimeOut_ms As UInt32, ByVal TagData As EPCEncoding)
        ' ReWrite True makes the second stage use BuildTagReWriteAccessSpec and expect 3 words
        ' written.
        Dim WriteReq As New WriteTagRequest(AntennaId, TagData, True, TimeOut_ms)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, WriteReq))
    End Sub
    '_______________________________________________________________________________
    Protected mWriteTagStopped As System.Threading.AutoResetEvent
    '-------------------------------------------------------------------------------
    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        ' The signal comes from HandleRecodeTagStop, which runs for WriteTagStop. ProcessEvent
        ' also queues WriteTagStop after every write result, so the signal can be set without this
        ' method being called, and it stays set for the next wait.
        Dim CommandSucceeded As Boolean = False
        StopWriteTag()
        If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
            CommandSucceeded = True
        Else
            AppLogger.LogMsgUncond(LogLevel.WARNING, "WriteTagStopped Timeout")
        End If
        Return CommandSucceeded
    End Function
    '-------------------------------------------------------------------------------
    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub
    '_______________________________________________________________________________

    Protected Const KILL_PASSWORD As UInt32 = &HDEADC0DEUI
    ''' <summary>
    ''' The same 32-bit constant split into its high and low 16-bit words, high word first.
    ''' BuildKillAccessSpec writes this pair to Reserved memory before C1G2Kill uses the 32-bit
    ''' form.
    ''' </summary>
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY() As UInt16 = {&HDEAD, &HC0DE}
    Protected Shared ReadOnly KILL_PASSWORD_LIST As New List(Of UInt16)(KILL_PASSWORD_ARRAY)

    '_______________________________________________________________________________
    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal AntennaId As UInt16, ByVal TagToKill As EPCEncoding)
        ' KillTagRequest keeps the antenna and the target EPC, which HandleKillTagRequest builds
        ' the AccessSpec from.
        Dim KillReq As New KillTagRequest(AntennaId, TagToKill, KILL_PASSWORD)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTag, KillReq))
    End Sub
    '_______________________________________________________________________________
    Protected mKillTagStopped As System.Threading.AutoResetEvent
    '-------------------------------------------------------------------------------
    Public Function StopKillTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        ' The signal comes from HandleCancelKillTagRequest. HandleKillTagResponse queues
        ' CancelKillTag after each result, so a finished kill also sets it.
        Dim CommandSucceeded As Boolean = False
        StopKillTag()
        If mKillTagStopped.WaitOne(Timeout_ms, False) Then
            CommandSucceeded = True
        Else
            AppLogger.LogMsgUncond(LogLevel.WARNING, "KillTagStopped Timeout")
        End If
        Return CommandSucceeded
    End Function
    '-------------------------------------------------------------------------------
    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.CancelKillTag))
    End Sub
    '_______________________________________________________________________________
    Protected Const ThreadSleep As Integer = 250
    ''' <summary>
    ''' Main worker loop. Each pass checks for shutdown, connects and initializes the reader if
    ''' needed, drains every queued event, then idles in 100 ms polls until shutdown, a new event,
    ''' or the wakeup interval. An exception in any step is logged and the loop goes on, so a failed
    ''' pass is retried rather than ending the thread.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        Dim GetStatusRetries As Integer = 0
        Dim WaitHandles() As System.Threading.WaitHandle = New System.Threading.WaitHandle() {ShutdownEvent, mEventQueue.WaitDequeue}
        Dim pStop As Boolean = False
        Dim PauseThread As Integer = -1
        Dim Timeout As Date
        Dim Expired As Boolean
        Timeout = DateAndTime.Now
        Expired = False
        Do

            Try
                ' The 100 ms wait keeps a disconnected reader from making the loop spin. With
                ' pStop set, Continue Do goes to the Loop While test and leaves the loop.
                If ShutdownEvent.WaitOne(100, False) Then
                    pStop = True
                    Continue Do
                End If
                ' The next pass checks IsConnected again, so connection attempts repeat until one
                ' succeeds. InitEntry sleeps 1 s after a failed connect, which with the 100 ms
                ' wait gives about 1.1 s between attempts.
                If IsConnected = False Then
                    InitEntry()
                    Continue Do
                End If

                ' Handlers can enqueue further events, such as TagsRead, TagWritten or
                ' WriteTagStop, and this same drain loop processes them before idling.
                While mEventQueue.IsEmpty = False
                    ProcessEvent(mEventQueue.Dequeue())
                End While

                Expired = False
                ' Resets the timeout to the wakeup interval
                Timeout = DateAndTime.Now.AddMilliseconds(mWakeupInterval)
                Do

                    ' Checks for shutdown without blocking; the OrElse on the next line then skips
                    ' the 100 ms queue wait once shutdown is seen.
                    Expired = ShutdownEvent.WaitOne(0, False)

                    ' Ends the idle loop when the queue's WaitDequeue handle is signalled, so the
                    ' next outer pass drains the queue.
                    Expired = If(Expired OrElse mEventQueue.WaitDequeue.WaitOne(100, False), True, False)

                    If DateAndTime.Now.CompareTo(Timeout) > 0 Then
                        ' Current time is past the timeout: check that the reader still responds
                        Expired = True
                        ' The probe runs only when the whole interval, 60 s by default, passes
                        ' with no event ending the idle loop. A failed probe sets Faulted and
                        ' disconnects, so the next pass reconnects through InitEntry. A successful
                        ' probe still ends the idle loop, which restarts the interval.
                        If mLLRPComm.GetSupportedVersion(0, 0) = False Then
                            SetState(CtrlState.Faulted)
                            Disconnect()
                        End If
                    End If

                Loop While Expired = False

            Catch ex As Exception
                ' Any exception lands here, including one thrown by a subscriber to this class's
                ' events. The state becomes Faulted but the connection is kept, so the next pass
                ' keeps draining the queue.
                SetState(CtrlState.Faulted)
                AppLogger.LogMsg(LogLevel.ERROR, "LLRPControl: Exception in ThreadMain: {0}: {1}", ex.Message, ex.ToString())

            End Try

        Loop While pStop = False

        ' On shutdown, Disconnect resets the reader and drops the connection before the state goes
        ' to Stopped.
        Disconnect()
        SetState(CtrlState.Stopped)

    End Sub

    ''' <summary>
    ''' Dispatches one queued item on the worker loop. Request IDs set the state first, so that
    ''' HandleTagReport reads the reports that follow in that mode; result IDs raise the public
    ''' events. IDs without a case here fall into Case Else and are discarded.
    ''' </summary>
    Private Sub ProcessEvent(ByVal Ev As CtrlEvent)
        Select Case Ev.EventId
            Case CtrlEventId.ReadTag
                SetState(CtrlState.ReadingTag)
                HandleReadTagRequest(TryCast(Ev.Data, ReadTagRequest))
            ' The state goes to Idle before the specs are deleted, so any report still in the
            ' queue is dropped by HandleTagReport's Idle check.
            Case CtrlEventId.CancelReadTag
                SetState(CtrlState.Idle)
                HandleCancelReadTagRequest(TryCast(Ev.Data, ReadTagRequest))
            Case CtrlEventId.TagRead
                HandleTagReport(TryCast(Ev.Data, List(Of TagReportData)))
            Case CtrlEventId.KillTag
                SetState(CtrlState.KillingTag)
                HandleKillTagRequest(TryCast(Ev.Data, KillTagRequest))
            Case CtrlEventId.CancelKillTag
                SetState(CtrlState.Idle)
                HandleCancelKillTagRequest(TryCast(Ev.Data, KillTagRequest))
            Case CtrlEventId.TagKilled
                ' Data is the EPCEncoding queued by HandleKillTagResponse.
                RaiseEvent KillTagResponse(Me, TryCast(Ev.Data, EPCEncoding), True, Nothing)
            Case CtrlEventId.TagKillFailed
                ' Data here is always a String from HandleKillTagResponse.
                RaiseEvent KillTagResponse(Me, Nothing, False, Ev.Data.ToString())
            Case CtrlEventId.ReadTagStart
                SetState(CtrlState.ReadingTag)
                HandleReadTagStart()

            Case CtrlEventId.TagsRead
                RaiseEvent RFIDTagsRead(Me, TryCast(Ev.Data, List(Of TagActivity)))
            ' Unlike CancelReadTag, this deletes the specs and sets mReadTagStopped before the
            ' state becomes Idle.
            Case CtrlEventId.InventoryStop
                HandleInventoryStop()
                SetState(CtrlState.Idle)
            Case CtrlEventId.WriteTagStart
                SetState(CtrlState.WritingTag)
                ' DirectCast, unlike the TryCast cases, throws InvalidCastException if Data is not
                ' a WriteTagRequest; ThreadMain's handler then sets Faulted.
                HandleWriteTagRequest(DirectCast(Ev.Data, WriteTagRequest))
            Case CtrlEventId.ReWriteTagStart
                SetState(CtrlState.RewritingTag)
                HandleWriteTagRequest(DirectCast(Ev.Data, WriteTagRequest))
            Case CtrlEventId.TagWritten
                ' StopWriteTag only queues WriteTagStop, so WriteDataResponse is raised while the
                ' state is still WritingTag or RewritingTag; the stop runs later in the same drain
                ' loop.
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, True, TryCast(Ev.Data, EPCEncoding), Nothing)
            Case CtrlEventId.TagWriteFailed
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, False, Nothing, Ev.Data.ToString())
            ' All three IDs end a write the same way: the state goes to Idle, the specs are
            ' deleted, and StopWriteTagWithWait is released.
            Case CtrlEventId.RecodeTagStop, CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop
                SetState(CtrlState.Idle)
                HandleRecodeTagStop()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' StatusChange fires only on a real change, and before mCurrentState is updated, so a handler
    ''' that reads IsIdle during the event still sees the previous state.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

    '_______________________________________________________________________________
    Private Sub InitEntry()

        ' Runs on each ThreadMain pass while disconnected: set Initializing, connect, then
        ' InitDevice. The IP address wins when both an IP address and a port name are set; with
        ' neither, ConnectionStatus stays False and the pass counts as a failed connect.
        SetState(CtrlState.Initializing)
        Dim ConnectionStatus As Boolean = False


        If String.IsNullOrEmpty(mIPAddress) = False Then
            ConnectionStatus = Connect(mIPAddress)
        ElseIf String.IsNullOrEmpty(mPortName) = False Then
            ConnectionStatus = Connect(mPortName, mBaudRate)
        End If

        ' Without a connection the device cannot be initialized; retry later
        If ConnectionStatus = False Then
            SetState(CtrlState.Faulted)
            System.Threading.Thread.Sleep(1000)
            Exit Sub
        End If

        ' Only a full InitDevice success reports the connection and moves to Idle. On failure,
        ' Disconnect raises ConnectionStatusChanged(False) and drops the comm object, and the
        ' state stays Initializing until the next pass.
        If InitDevice() = True Then
            mWasConnected = True
            RaiseEvent ConnectionStatusChanged(True)

            SetState(CtrlState.Idle)
        Else
            Disconnect()
        End If

    End Sub
    '_______________________________________________________________________________
    Private Function Connect(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
        ' Handlers are attached only when a new LLRPComm is created, so reusing an existing one
        ' never attaches them twice; an existing connection is closed before reconnecting.
        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If
        Return mLLRPComm.ConnectSerialAndWait(PortName, BaudRate)
    End Function
    '_______________________________________________________________________________
    Private Function Connect(ByVal IPAddress As String) As Boolean
        ' Same steps as the serial overload, but connecting over the network.
        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If
        Return mLLRPComm.ConnectAndWait(IPAddress)
    End Function
    '_______________________________________________________________________________
    Private Sub Disconnect()
        ' This is raised even when the reader was never reported connected, for example after
        ' InitDevice fails.
        RaiseEvent ConnectionStatusChanged(False)
        If mLLRPComm IsNot Nothing Then
            ' Handlers are removed before mLLRPComm is dropped, so callbacks from the old object
            ' no longer reach the queue.
            RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
            ' A reader that is still connected gets ResetDevice first, a factory reset plus
            ' deletion of all specs, so it is left without this class's specs.
            If mLLRPComm.IsConnected Then
                ResetDevice()
                mLLRPComm.Disconnect()
            End If
            mLLRPComm = Nothing
        End If
    End Sub

    '_______________________________________________________________________________
    Protected Function InitDevice() As Boolean

        ' Each step runs only if every step before it succeeded. GetReaderCapabilities must come
        ' before SetReaderConfiguration, which turns the default dBm values into table indexes.
        ' The check on mNumAntennas and the power table stops a reader with no antennas or no
        ' power table from being configured with index 0.
        Dim CommandSucceeded As Boolean
        mNumAntennas = 0
        ' The count and the antenna controls are reset, so values from an earlier connection do
        ' not survive a reconnect.
        mAntennaControlList.Clear()
        CommandSucceeded = ResetDevice()
        If CommandSucceeded = True Then CommandSucceeded = GetReaderIdentification()
        If CommandSucceeded = True Then CommandSucceeded = GetReaderCapabilities()
        If CommandSucceeded = True Then CommandSucceeded = ((mNumAntennas > 0) AndAlso (mTxPowerList.Count > 0))
        If CommandSucceeded = True Then CommandSucceeded = SetReaderConfiguration()
        If CommandSucceeded = True Then CommandSucceeded = mLLRPComm.EnableEventsAndReports()
        Return CommandSucceeded

    End Function

    ''' <summary>
    ''' Runs DeleteAllSpecs only when the factory reset succeeded; the result is that of the last
    ''' step run.
    ''' </summary>
    Protected Function ResetDevice() As Boolean
        Dim CommandSucceeded As Boolean
        CommandSucceeded = mLLRPComm.ResetToFactoryDefaults()
        If CommandSucceeded = True Then CommandSucceeded = DeleteAllSpecs()
        Return CommandSucceeded
    End Function

    Protected Function GetReaderIdentification() As Boolean

        Dim CommandSucceeded As Boolean
        Dim Parameters As List(Of Parameter) = Nothing

        CommandSucceeded = mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification, Parameters, 0, 0, 0)

        If CommandSucceeded = True Then
            Dim Param As Parameter
            Dim ParamType As ParameterType

            Dim Ident As Identification


            ' If several Identification parameters arrive, the last one sets mId. Each branch
            ' formats the ReaderID bytes through ArrayEx.AsString with "X2": a MAC uses "-" as
            ' separator; an EPC gets "raw:" and its bit count (12 bytes give "raw:96.x" followed
            ' by the hex); any other type uses a space.
            For Each Param In Parameters
                ParamType = Param.Type

                Select Case ParamType
                    Case ParameterType.Identification
                        Ident = DirectCast(Param, Identification)
                        Select Case Ident.IDType
                            Case IdentificationType.MAC_Address
                                mId = ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), "X2", "-")
                            Case IdentificationType.EPC
                                mId = String.Format("raw:{0}.x{1}", Ident.ReaderID.Count * 8, ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), "X2", ""))
                            Case Else
                                mId = ArrayEx.AsString(Of Byte)(Ident.ReaderID.ToArray(), "X2", " ")
                        End Select

                End Select
            Next

            ' Returns True whenever the request succeeded, even when no Identification parameter
            ' came back and mId keeps its old value.
            Return True

        Else
            AppLogger.LogMsg(LogLevel.ERROR, "Command Time Out: GetReaderConfig")
        End If

        Return False

    End Function
    Protected Function GetReaderCapabilities() As Boolean
        ' Both tables are cleared first, because SortedList.Add throws on a key that is already
        ' present and every reconnect reads the tables again.
        mTxPowerList.Clear()
        mRxSensitivityList.Clear()
        Dim CommandSucceeded As Boolean
        Dim Caps As List(Of Parameter) = Nothing

        CommandSucceeded = mLLRPComm.GetReaderCapabilities(GetReaderCapabilitiesRequestedData.All, Caps)

        If CommandSucceeded = True Then
            Dim Param As Parameter
            Dim ParamType As ParameterType
            For Each Param In Caps
                ParamType = Param.Type

                Select Case ParamType
                    Case ParameterType.GeneralDeviceCapabilities
                        Dim DevCaps As GeneralDeviceCapabilities = DirectCast(Param, GeneralDeviceCapabilities)
                        mMfrNameCode = DevCaps.DeviceManufacturerName
                        mModelNameCode = DevCaps.ModelName
                        mFirmwareVersion = DevCaps.ReaderFirmwareVersion

                        ' Capped at MAX_ANTENNAS: a reader reporting 8 antennas gives 4, and one
                        ' reporting 2 gives 2.
                        mNumAntennas = Math.Min(DirectCast(Param, GeneralDeviceCapabilities).MaxNumberOfAntennaSupported, MAX_ANTENNAS)

                        ' Receive sensitivity entries sit under GeneralDeviceCapabilities, while
                        ' transmit power entries sit under RegulatoryCapabilities and
                        ' UHFBandCapabilities. Both fill the lookup tables that turn dBm values
                        ' into indexes.
                        For Each P As Parameter In DevCaps.SubParameters
                            If P.Type = ParameterType.ReceiveSensitivityTableEntry Then
                                Dim RSensTblEntry As ReceiveSensitivityTableEntry = DirectCast(P, ReceiveSensitivityTableEntry)
                                mRxSensitivityList.Add(RSensTblEntry.Index, RSensTblEntry.ReceiveSensitivityValue)
                            End If
                        Next

                    Case ParameterType.LLRPCapabilities

                    Case ParameterType.RegulatoryCapabilities
                        Dim R As RegulatoryCapabilities = DirectCast(Param, RegulatoryCapabilities)
                        For Each Param2 As Parameter In R.SubParameters
                            If Param2.Type = ParameterType.UHFBandCapabilities Then
                                Dim U As UHFBandCapabilities = DirectCast(Param2, UHFBandCapabilities)
                                For Each Param3 As Parameter In U.SubParameters
                                    If Param3.Type = ParameterType.TransmitPowerLevelTableEntry Then
                                        Dim TPow As TransmitPowerLevelTableEntry = DirectCast(Param3, TransmitPowerLevelTableEntry)
                                        ' A power value listed twice makes Add throw
                                        ' ArgumentException. It is not caught here and reaches
                                        ' ThreadMain's handler through InitEntry.
                                        mTxPowerList.Add(TPow.Index, TPow.TransmitPowerValue)
                                    End If
                                Next
                            End If
                        Next
                    Case ParameterType.C1G2LLRPCapabilities
                    Case Else
                End Select
            Next

            Return True
        Else
            AppLogger.LogMsg(LogLevel.ERROR, "Command Time Out: GetReaderCapabilities")
        End If

        Return False
    End Function

    Protected Function SetReaderConfiguration() As Boolean
        Dim CommandSucceeded As Boolean

        ' Reader event notifications: ROSpec and AISpec events off; report-buffer warnings, reader
        ' exceptions and antenna events on.
        Dim ReaderEventNotifySpec As New ReaderEventNotificationSpec()
        ReaderEventNotifySpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpec_Event, False))
        ReaderEventNotifySpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Report_Buffer_Fill_Warning, True))
        ReaderEventNotifySpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Reader_Exception_Event, True))
        ReaderEventNotifySpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AISpec_Event, False))
        ReaderEventNotifySpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Antenna_Event, True))

        ' The defaults of 21 dBm and -70 dBm are snapped to the nearest table entries and sent as
        ' table indexes. For example, with largest power key 2000, the 21 dBm request sends the
        ' index stored for 2000.
        Dim IntTxPowerIndex As UInt16 = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
        Dim IntRxSensitivity As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

        Dim AConfig As AntennaConfiguration
        ' Uses AntennaConfiguration ID 0, which in LLRP applies the settings to all antennas.
        AConfig = New AntennaConfiguration(0)


        AConfig.RFReceiver.Add(New RFReceiver(IntRxSensitivity))

        AConfig.RFTransmitter.Add(New RFTransmitter(1, 0, IntTxPowerIndex))

        Dim C1G2InvCmd As New C1G2InventoryCommand(False)
        ' The RF control and singulation arguments here differ from those used in the BuildROSpec
        ' overloads: first arguments 1002 and 1 here, 0 and 0 there.
        C1G2InvCmd.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2InvCmd.SubParameters.Add(New C1G2SingulationControl(1, 36, 0))
        AConfig.AirProtocolInventoryCommandSettings.Add(C1G2InvCmd)

        Dim Setrdrcfg As New SET_READER_CONFIG(0, False) ' MESSAGE_SET_READER_CONFIG
        Setrdrcfg.SubParameters.Add(ReaderEventNotifySpec)
        Setrdrcfg.SubParameters.Add(AConfig)

        Dim ResponseMsg As Message = Nothing
        Dim Resp As SET_READER_CONFIG_RESPONSE
        Dim ErrMsg As ERROR_MESSAGE = Nothing

        mLLRPComm.SendMessage(Of Message)(Setrdrcfg, ResponseMsg, ErrMsg)

        ' There are three outcomes: a SET_READER_CONFIG_RESPONSE, which counts as success only on
        ' M_Success; an ERROR_MESSAGE; or neither, treated as a timeout. A response of any other
        ' type leaves CommandSucceeded at its default False without logging.
        If ResponseMsg IsNot Nothing Then
            Resp = TryCast(ResponseMsg, SET_READER_CONFIG_RESPONSE)
            If Resp IsNot Nothing Then
                If Resp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    CommandSucceeded = True
                Else
                    AppLogger.LogMsg(LogLevel.WARNING, "ReaderManager.SetReaderConfiguration Error: {0}", Resp.LLRPStatus.ToString())
                    CommandSucceeded = False
                End If
            End If
        ElseIf ErrMsg IsNot Nothing Then
            AppLogger.LogMsg(LogLevel.WARNING, "ReaderManager.SetReaderConfiguration - ERROR_MSG: {0}:{1} - {2}", CUShort(ErrMsg.LLRPStatus.StatusCode), ErrMsg.LLRPStatus.StatusCode.ToString(), ErrMsg.LLRPStatus.ErrorDescription)
            CommandSucceeded = False
        Else
            AppLogger.LogMsg(LogLevel.ERROR, "Command Time Out: SetReaderConfiguration")
            CommandSucceeded = False
        End If

        Return CommandSucceeded
    End Function

    '_______________________________________________________________________________
    Protected Function DeleteAllSpecs() As Boolean
        ' In LLRP, ID 0 addresses every AccessSpec and every ROSpec. Each operation calls this
        ' first because all ROSpecs share ROSPEC_ID and the AccessSpecs reuse the fixed IDs 14 and
        ' 42, so the old ones must go before specs with the same IDs are added.
        Dim CommandSucceeded As Boolean = False
        CommandSucceeded = mLLRPComm.DeleteAccessSpec(0)
        CommandSucceeded = mLLRPComm.DeleteROSpec(0)
        Return CommandSucceeded
    End Function
    '_______________________________________________________________________________
    Protected Sub mLLRPComm_OnROAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
        ' Runs on whichever thread LLRPComm raises it from. The report data is only queued;
        ' HandleTagReport processes it later on the worker loop, in queue order with the other
        ' events.
        If ROAccessReport IsNot Nothing Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagRead, ROAccessReport.TagReportData))
        End If

    End Sub
    '_______________________________________________________________________________
    Protected Sub mLLRPComm_OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)

    End Sub
    '_______________________________________________________________________________
    Protected Sub mLLRPComm_OnKeepAlive(ByVal sender As LLRPComm)
    End Sub
    '_______________________________________________________________________________
    Protected Function BuildAntennaConfiguration(ByVal AntennaId As UInt16, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer, ByVal C1G2IC As C1G2InventoryCommand) As AntennaConfiguration

        ' Requested values are snapped to the nearest table entries first, then converted to
        ' indexes. For example, 17.3 dBm with power keys 1500 and 2000 becomes 15.0 dBm, and -67
        ' dBm with sensitivity keys 0, 10 and 20 becomes -70 dBm.
        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)
        Dim AConfig As New AntennaConfiguration(AntennaId)

        AConfig.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
        AConfig.RFTransmitter.Add(New RFTransmitter(1, 0, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
        ' The BuildROSpec loops add the same C1G2InventoryCommand instance to every antenna's
        ' configuration.
        AConfig.AirProtocolInventoryCommandSettings.Add(C1G2IC)

        Return AConfig

    End Function

    '---------------------------------------------------------------------------------------------------
    Protected Function BuildReadAccessSpec(ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec

        ' A Null stop trigger keeps this AccessSpec running until it is deleted. The write and
        ' kill AccessSpecs, by contrast, stop after one operation.
        Dim ASpecStopTrigger As AccessSpecStopTrigger = New AccessSpecStopTrigger(AccessSpecStopTriggerType.Null, 0)

        Dim TagSpec As New C1G2TagSpec()
        ' A zero-length mask with no data, which matches every tag.
        TagSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 0, 0, Nothing, 0, Nothing))


        Dim AccessCmd As New AccessCommand()
        AccessCmd.SubParameters.Add(TagSpec)
        ' Reads 6 words (96 bits) of TID memory from word 0 on each matched tag. The result
        ' arrives as a C1G2ReadOpSpecResult and becomes TagActivity.SerializedTID.
        AccessCmd.SubParameters.Add(New C1G2Read(1, 0, C1G2MemoryBank.TID, 0, 6))

        Dim AReportSpec As AccessReportSpec = New AccessReportSpec(AccessReportTriggerType.End_Of_AccessSpec)
        ' Created Disabled; HandleReadTagStart enables it by ID after adding it. There the
        ' AntennaId passed is 0, which LLRP treats as any antenna.
        Dim TempAccessSpec As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)
        TempAccessSpec.SubParameters.Add(ASpecStopTrigger)
        TempAccessSpec.SubParameters.Add(AccessCmd)
        TempAccessSpec.SubParameters.Add(AReportSpec)


        Return TempAccessSpec

    End Function
    '_______________________________________________________________________________
    Protected Function BuildROSpec(Optional ByVal FilterMotoTag As Boolean = False) As ROSpec

        '======================================================
        '                        ROBoundarySpec
        '                    ROSpecStopTrigger
        '======================================================
        Dim RObndSpec As New ROBoundarySpec()

        ' With an Immediate start trigger, this ROSpec starts as soon as it is enabled, so
        ' HandleReadTagStart only enables it and never calls StartROSpec. The other overloads use
        ' a Null start trigger and are started explicitly.
        RObndSpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RObndSpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        '======================================================
        '                        ROBoundarySpec
        '                    AISpecStopTrigger
        '======================================================
        Dim AIstopTrgr As New AISpecStopTrigger(AISpecStopTriggerType.Duration, 500)

        ' Each AISpec round lasts 500 ms, set by the stop trigger above. With FilterMotoTag True,
        ' a C1G2Filter compares the first 32 bits of TID memory with a fixed byte pattern and
        ' applies Unselect_DoNothing to tags that match.
        Dim C1G2InvCmd As New C1G2InventoryCommand(False)
        If FilterMotoTag = True Then
            Dim C1G2Fltr As New C1G2Filter()
            C1G2Fltr.TruncateAction = C1G2TruncateAction.Do_Not_Truncate

            C1G2Fltr.SubParameters.Add(New C1G2TagInventoryMask(C1G2MemoryBank.TID, 0, 32, New Byte() {&HE2, &H0, &H65, &H75}))
            C1G2Fltr.SubParameters.Add(New C1G2TagInventoryStateUnawareFilterAction(C1G2StateUnawareAction.Unselect_DoNothing))
            C1G2InvCmd.SubParameters.Add(C1G2Fltr)
        End If
        C1G2InvCmd.SubParameters.Add(New C1G2RFControl(0, 0))
        C1G2InvCmd.SubParameters.Add(New C1G2SingulationControl(0, 36, 0))


        ' One InventoryParameterSpec with ID 1 holds one AntennaConfiguration per entry of
        ' mAntennaConfig, each with that antenna's snapped power and sensitivity.
        Dim InvPrmSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Entry As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPrmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Entry.Key), Entry.Value.TxPower_dBm, Entry.Value.RxSensitivity_dBm, C1G2InvCmd))
        Next
        '======================================================
        '                        ROBoundarySpec
        '                       AISpec
        '======================================================
        Dim AisSpec As New AISpec()
        ' The AISpec runs on exactly the antennas in mAntennaConfig, in ascending ID order; an
        ' empty map gives an empty antenna list.
        For Each Id As Integer In mAntennaConfig.Keys
            AisSpec.AntennaIDs.Add(CUShort(Id))
        Next
        AisSpec.SubParameters.Add(AIstopTrgr)
        AisSpec.SubParameters.Add(InvPrmSpec)
        '======================================================
        '                        ROSpec
        '                       RoReportSpec
        '======================================================
        Dim Trc As New TagReportContentSelector
        ' The AccessSpecID in each report lets HandleTagReport tell entries produced by an
        ' AccessSpec (non-zero ResponseSpecId) from plain sightings; antenna ID and peak RSSI fill
        ' TagActivity.
        Trc.EnableAccessSpecID = True
        Trc.EnableAntennaID = True
        Trc.EnableChannelIndex = False
        Trc.EnableFirstSeenTimestamp = False
        Trc.EnableInventoryParameterSpecID = False
        Trc.EnableLastSeenTimestamp = False
        Trc.EnablePeakRSSI = True
        Trc.EnableROSpecID = False
        Trc.EnableSpecIndex = False
        Trc.EnableTagSeenCount = False

        ' In LLRP's field order (CRC, then PC), this asks for the PC word but not the CRC.
        ' HandleTagReport needs the PC bits to build an EPCMemory.
        Dim EpcMem As New C1G2EPCMemorySelector(False, True)
        Trc.SubParameters.Add(EpcMem)
        ' N is 0, so a report is sent at the end of each AISpec rather than after a tag count.
        Dim ROReptSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        ROReptSpec.SubParameters.Add(Trc)
        '======================================================
        '                        ROSpec
        '======================================================

        Dim ROSpc As New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ' Built Disabled under the shared ROSPEC_ID; the callers add it and enable it.
        ROSpc.SubParameters.Add(RObndSpec)
        ROSpc.SubParameters.Add(AisSpec)
        ROSpc.SubParameters.Add(ROReptSpec)

        Return ROSpc
    End Function


    Protected Function BuildROSpec(ByVal DurationTime_ms As UInt32, Optional ByVal FilterMotoTag As Boolean = False) As ROSpec

        '======================================================
        '                        ROBoundarySpec
        '                    ROSpecStopTrigger
        '======================================================
        Dim RObndSpec As New ROBoundarySpec()
        ' With a Null start trigger, callers must call StartROSpec after EnableROSpec. The ROSpec
        ' stop trigger is also Null, so a run is bounded by the AISpec's DurationTime_ms: 500 ms
        ' for the first write stage and 1000 ms for a kill.
        RObndSpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
        RObndSpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        '======================================================
        '                        ROBoundarySpec
        '                    AISpecStopTrigger
        '======================================================
        Dim AIstopTrgr As New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)

        Dim C1G2InvCmd As New C1G2InventoryCommand(False)

        ' Applies the same optional TID filter as the first overload; every caller of this
        ' overload in the class passes True.
        If FilterMotoTag = True Then
            Dim C1G2Fltr As New C1G2Filter()
            C1G2Fltr.TruncateAction = C1G2TruncateAction.Do_Not_Truncate

            C1G2Fltr.SubParameters.Add(New C1G2TagInventoryMask(C1G2MemoryBank.TID, 0, 32, New Byte() {&HE2, &H0, &H65, &H75}))
            C1G2Fltr.SubParameters.Add(New C1G2TagInventoryStateUnawareFilterAction(C1G2StateUnawareAction.Unselect_DoNothing))
            C1G2InvCmd.SubParameters.Add(C1G2Fltr)
        End If
        C1G2InvCmd.SubParameters.Add(New C1G2RFControl(0, 0))
        C1G2InvCmd.SubParameters.Add(New C1G2SingulationControl(0, 36, 0))

        Dim InvPrmSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Entry As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPrmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Entry.Key), Entry.Value.TxPower_dBm, Entry.Value.RxSensitivity_dBm, C1G2InvCmd))
        Next
        '======================================================
        '                        ROBoundarySpec
        '                       AISpec
        '======================================================
        Dim AisSpec As New AISpec()
        For Each Id As Integer In mAntennaConfig.Keys
            AisSpec.AntennaIDs.Add(CUShort(Id))
        Next
        AisSpec.SubParameters.Add(AIstopTrgr)
        AisSpec.SubParameters.Add(InvPrmSpec)
        '======================================================
        '                        ROSpec
        '                       RoReportSpec
        '======================================================
        Dim Trc As New TagReportContentSelector
        Trc.EnableAccessSpecID = True
        Trc.EnableAntennaID = True
        Trc.EnableChannelIndex = False
        Trc.EnableFirstSeenTimestamp = False
        Trc.EnableInventoryParameterSpecID = False
        Trc.EnableLastSeenTimestamp = False
        Trc.EnablePeakRSSI = True
        Trc.EnableROSpecID = False
        Trc.EnableSpecIndex = False
        Trc.EnableTagSeenCount = False

        Dim EpcMem As New C1G2EPCMemorySelector(False, True)
        Trc.SubParameters.Add(EpcMem)

        Dim ROReptSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        ROReptSpec.SubParameters.Add(Trc)
        '======================================================
        '                        ROSpec
        '======================================================

        Dim ROSpc As New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpc.SubParameters.Add(RObndSpec)
        ROSpc.SubParameters.Add(AisSpec)
        ROSpc.SubParameters.Add(ROReptSpec)
        Return ROSpc
    End Function

    Protected Function BuildROSpec(ByVal ROSpecDuration_ms As UInt32, ByVal AISpecDurationTime_ms As UInt32) As ROSpec
        '======================================================
        '                        ROBoundarySpec
        '                    ROSpecStopTrigger
        '======================================================
        Dim RObndSpec As New ROBoundarySpec()
        RObndSpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
        ' Here the ROSpec itself stops after ROSpecDuration_ms, while each AISpec round lasts
        ' AISpecDurationTime_ms; this overload offers no TID filter.
        RObndSpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)
        '======================================================
        '                        ROBoundarySpec
        '                    AISpecStopTrigger
        '======================================================
        Dim AIstopTrgr As New AISpecStopTrigger(AISpecStopTriggerType.Duration, AISpecDurationTime_ms)
        Dim C1G2InvCmd As New C1G2InventoryCommand(False)
        C1G2InvCmd.SubParameters.Add(New C1G2RFControl(0, 0))    ' Optional 
        C1G2InvCmd.SubParameters.Add(New C1G2SingulationControl(0, 36, 0))        ' Optional 
        Dim InvPrmSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Entry As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            InvPrmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Entry.Key), Entry.Value.TxPower_dBm, Entry.Value.RxSensitivity_dBm, C1G2InvCmd))
        Next
        '======================================================
        '                        ROBoundarySpec
        '                       AISpec
        '======================================================
        Dim AisSpec As New AISpec()
        For Each Id As Integer In mAntennaConfig.Keys
            AisSpec.AntennaIDs.Add(CUShort(Id))
        Next
        AisSpec.SubParameters.Add(AIstopTrgr)
        AisSpec.SubParameters.Add(InvPrmSpec)
        '======================================================
        '                        ROSpec
        '                       RoReportSpec
        '======================================================

        Dim Trc As New TagReportContentSelector
        Trc.EnableAccessSpecID = True
        Trc.EnableAntennaID = True
        Trc.EnableChannelIndex = False
        Trc.EnableFirstSeenTimestamp = False
        Trc.EnableInventoryParameterSpecID = False
        Trc.EnableLastSeenTimestamp = False
        Trc.EnablePeakRSSI = True
        Trc.EnableROSpecID = False
        Trc.EnableSpecIndex = False
        Trc.EnableTagSeenCount = False

        Dim EpcMem As New C1G2EPCMemorySelector(False, True)
        Trc.SubParameters.Add(EpcMem)

        Dim ROReptSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        ROReptSpec.SubParameters.Add(Trc)
        '======================================================
        '                        ROSpec
        '======================================================

        Dim ROSpc As New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpc.SubParameters.Add(RObndSpec)
        ROSpc.SubParameters.Add(AisSpec)
        ROSpc.SubParameters.Add(ROReptSpec)

        Return ROSpc
    End Function


    '_______________________________________________________________________________
    Protected Function BuildTagWriteAccessSpec(ByVal TagToEncode As EPCEncoding, ByVal TagDataToWrite As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
        '======================================================
        '                        AccessSpec
        '                    Access Command
        '                    ClientRequestOpSpec
        '======================================================
        Dim numBitsInTag As UInt16 = CUShort(TagToEncode.NumBits + 16)
        Dim tmQ As Integer
        ' The match covers the PC word plus the current EPC. A 96-bit EPC gives numBitsInTag 112
        ' and a 14-byte all-ones mask (upper bound 112 / 8 - 1 = 13), so every PC and EPC bit must
        ' match.
        Dim tagBitArray(CInt(((numBitsInTag / 8) - 1))) As Byte

        For tmQ = 0 To tagBitArray.Length - 1
            tagBitArray(tmQ) = &HFF
        Next
        ' Operation_Count 1 ends the AccessSpec after one execution, so a request writes a tag at
        ' most once.
        Dim AccessSpecStoptrg As New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)
        Dim C1g2TgSpec As New C1G2TagSpec()
        ' Pointer 16 skips the CRC word of EPC memory, so the mask starts at the PC word and is
        ' compared with the full data of TagToEncode, the tag found in the first stage.
        C1g2TgSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, numBitsInTag, tagBitArray, numBitsInTag, TagToEncode.GetFullDataAsBytes()))
        Dim AccessCmd As New AccessCommand()
        AccessCmd.SubParameters.Add(C1g2TgSpec)

        Dim TempList As New List(Of UInt16)(TagDataToWrite.GetFullData())

        ' Opspec 3, with password 0, writes the full word data of TagDataToWrite starting at word
        ' 1, replacing the PC word together with the EPC.
        AccessCmd.SubParameters.Add(New C1G2Write(3, 0, C1G2MemoryBank.EPC, 1, TempList))

        Dim AccesspecrptSpec As New AccessReportSpec(AccessReportTriggerType.End_Of_AccessSpec)
        Dim AcessSpec As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)

        AcessSpec.SubParameters.Add(AccessSpecStoptrg)
        AcessSpec.SubParameters.Add(AccessCmd)
        AcessSpec.SubParameters.Add(AccesspecrptSpec)
        Return AcessSpec

    End Function
    '======================================================
    '                        AccessSpec
    '                    Access Command
    '                    ClientRequestOpSpec
    '======================================================
    '_______________________________________________________________________________
    Protected Function BuildTagReWriteAccessSpec(ByVal TagToEncode As EPCEncoding, ByVal TagDataToWrite As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
        Dim AccessSpecStoptrg As New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)

        Dim C1g2TgSpec As New C1G2TagSpec()
        ' A fixed 112-bit mask for a 96-bit EPC: the PC word and the last three EPC words must
        ' match (FF bytes), while the first three EPC words are ignored (zero bytes). A tag is
        ' therefore found even when its first 48 EPC bits differ from TagToEncode.
        C1g2TgSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, 112, New Byte() {&HFF, &HFF, 0, 0, 0, 0, 0, 0, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}, 112, TagToEncode.GetFullDataAsBytes()))

        Dim AccessCmd As New AccessCommand()
        AccessCmd.SubParameters.Add(C1g2TgSpec)

        ' Only the first three words of the new EPC are written, starting at word 2, the first EPC
        ' word, so just that part of the EPC changes.
        Dim TempList As New List(Of UInt16)(ArrayEx.GetSubset(TagDataToWrite.GetEPCData(), 0, 3))

        AccessCmd.SubParameters.Add(New C1G2Write(4, 0, C1G2MemoryBank.EPC, 2, TempList))

        Dim AccesspecrptSpec As New AccessReportSpec(AccessReportTriggerType.End_Of_AccessSpec)

        Dim AcessSpec As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)

        AcessSpec.SubParameters.Add(AccessSpecStoptrg)
        AcessSpec.SubParameters.Add(AccessCmd)
        AcessSpec.SubParameters.Add(AccesspecrptSpec)
        Return AcessSpec
    End Function
    '_______________________________________________________________________________
    Protected Function BuildKillAccessSpec(ByVal EPCTag As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec

        Dim AccessSpecStoptrg As New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)
        '======================================================
        '                        AccessSpec
        '                    Access Command
        '                    ClientRequestOpSpec
        '======================================================
        Dim C1g2TgSpec As New C1G2TagSpec()
        ' A full 112-bit match on the PC word and a 96-bit EPC, so only the exact tag requested is
        ' addressed.
        C1g2TgSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, 112, New Byte() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}, 112, EPCTag.GetFullDataAsBytes()))
        Dim AccessCmd As New AccessCommand()
        AccessCmd.SubParameters.Add(C1g2TgSpec)
        ' Opspec 1 first writes the two KILL_PASSWORD_LIST words to Reserved memory word 0, where
        ' Gen2 keeps the kill password; opspec 2 then kills with the same 32-bit value.
        ' HandleKillTagResponse requires both results to be Success.
        AccessCmd.SubParameters.Add(New C1G2Write(1, 0, C1G2MemoryBank.Reserved, 0, KILL_PASSWORD_LIST))
        AccessCmd.SubParameters.Add(New C1G2Kill(2, KILL_PASSWORD))
        ' Access results go out with every RO report instead of waiting for the end of the
        ' AccessSpec, so the kill result arrives in the report of the round that ran it.
        Dim AccessRptspc As New AccessReportSpec(AccessReportTriggerType.Whenever_ROReport_Is_Generated)
        Dim AcessSpec As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)

        AcessSpec.SubParameters.Add(AccessSpecStoptrg)
        AcessSpec.SubParameters.Add(AccessCmd)
        AcessSpec.SubParameters.Add(AccessRptspc)

        Return AcessSpec


    End Function


    '_______________________________________________________________________________
    Protected Sub HandleTagReport(ByVal TRDList As List(Of TagReportData))
        ' Turns one report into results according to mCurrentState. It collects TagActivity items
        ' for reads and the first write stage, passes write results to HandleWriteTagResponse and
        ' passes kill results to HandleKillTagResponse. Exceptions are logged and swallowed here,
        ' so a malformed report does not fault the worker loop.
        If TRDList Is Nothing Then
            AppLogger.LogMsg(LogLevel.ERROR, "LLRPControl.HandleTagReport: TRDList is Nothing")
            Exit Sub
        End If

        Try
            Dim AntennaId As UInt16
            Dim PC_Bits As UInt16 = 0
            Dim EPCData() As UInt16 = Nothing
            Dim ResponseSpecId As UInt32 = 0
            Dim PeakRSSI As SByte = Nothing
            Dim WriteOpSpecResult As C1G2WriteOpSpecResult = Nothing
            Dim KillOpSpecResult As C1G2KillOpSpecResult = Nothing
            Dim ReadOpSpecResult As C1G2ReadOpSpecResult = Nothing
            Dim ReadResult As C1G2ReadOpSpecResult = Nothing
            Dim TagList As New List(Of TagActivity)
            ' Set when this report carries a write result, i.e. comes from the second step.
            Dim WriteResultSeen As Boolean = False
            ' An empty report while killing means no tag was seen in the round, reported as "Tag
            ' Not Found". In other states it leaves TagList empty: the write path then reports "No
            ' Tag Found", and a read raises RFIDTagsRead with an empty list.
            If TRDList.Count = 0 Then
                If mCurrentState = CtrlState.KillingTag Then
                    HandleKillTagResponse(Nothing, Nothing, Nothing)
                End If

            End If


            For Each TRD As TagReportData In TRDList
                ' Every value is reset for each TagReportData, so a parameter missing from one
                ' entry never carries over from the previous one.
                AntennaId = 0
                PC_Bits = 0
                EPCData = Nothing
                ResponseSpecId = 0
                ' Nothing assigned to an SByte is 0, so a tag without a PeakRSSI parameter gets
                ' RSSI 0.
                PeakRSSI = Nothing
                WriteOpSpecResult = Nothing
                KillOpSpecResult = Nothing
                ReadOpSpecResult = Nothing
                ReadResult = Nothing

                For Each Param As Parameter In TRD.SubParameters
                    Select Case Param.Type
                        ' Either EPC form gives the EPC as 16-bit words.
                        Case ParameterType.EPC_96
                            EPCData = DirectCast(Param, EPC96).EPCAsWords
                        Case ParameterType.EPCData
                            EPCData = DirectCast(Param, EPCData).EPCAsWords
                        Case ParameterType.ROSpecID
                        Case ParameterType.SpecIndex
                        Case ParameterType.InventoryParameterSpecID
                        Case ParameterType.AntennaID
                            AntennaId = DirectCast(Param, AntennaID).AntennaID
                        Case ParameterType.PeakRSSI
                            PeakRSSI = DirectCast(Param, PeakRSSI).PeakRSSI
                        Case ParameterType.ChannelIndex
                        Case ParameterType.FirstSeenTimestampUTC_Microseconds
                        Case ParameterType.FirstSeenTimestampUptime_Microseconds
                        Case ParameterType.LastSeenTimestampUTC_Microseconds
                        Case ParameterType.LastSeenTimestampUptime_Microseconds
                        Case ParameterType.TagSeenCount
                        Case ParameterType.C1G2PC
                            PC_Bits = DirectCast(Param, C1G2PC).PCBits
                        Case ParameterType.C1G2CRC
                        Case ParameterType.AccessSpecID
                            Dim aId As AccessSpecID = TryCast(Param, AccessSpecID)
                            If aId IsNot Nothing Then
                                ' ResponseSpecId is non-zero only when an AccessSpec produced this
                                ' entry. The kill branch below relies on that to tell an executed
                                ' kill from a plain inventory sighting.
                                ResponseSpecId = aId.AccessSpecID
                            End If

                        Case ParameterType.C1G2ReadOpSpecResult
                            ReadOpSpecResult = DirectCast(Param, C1G2ReadOpSpecResult)
                            ReadResult = DirectCast(Param, C1G2ReadOpSpecResult)

                        Case ParameterType.C1G2WriteOpSpecResult
                            WriteOpSpecResult = TryCast(Param, C1G2WriteOpSpecResult)

                        Case ParameterType.C1G2KillOpSpecResult
                            KillOpSpecResult = TryCast(Param, C1G2KillOpSpecResult)
                        Case ParameterType.ClientRequestOpSpecResult
                        Case Else
                    End Select
                Next


                Dim Tm As EPCMemory = Nothing
                If EPCData IsNot Nothing Then
                    Tm = New EPCMemory(PC_Bits, EPCData)
                End If
                Select Case mCurrentState
                    Case CtrlState.Idle
                        ' Exit Sub ends the whole report, not just this entry: later entries are
                        ' skipped and nothing is dispatched. Reports that arrive after a cancel
                        ' end here.
                        Exit Sub
                    Case CtrlState.KillingTag
                        Dim EPCTag As EPCEncoding = Nothing
                        ' An entry without an AccessSpecID passes EPCTag Nothing, which
                        ' HandleKillTagResponse reports as "Tag Not Found". Each entry of a
                        ' killing report produces its own result and its own CancelKillTag.
                        If ResponseSpecId <> 0 Then
                            EPCTag = EPCEncodingFactory.Create(Tm)
                        End If
                        HandleKillTagResponse(EPCTag, WriteOpSpecResult, KillOpSpecResult)
                    Case CtrlState.ReadingTag, CtrlState.Inventory
                        ' Timed reads and inventory collect EPC, antenna and RSSI; entries from
                        ' the continuous read also carry the TID words read by AccessSpec 14.
                        If ReadResult Is Nothing Then
                            TagList.Add(New TagActivity(EPCEncodingFactory.Create(Tm), AntennaId, PeakRSSI))
                        Else
                            TagList.Add(New TagActivity(EPCEncodingFactory.Create(Tm), AntennaId, PeakRSSI, ReadResult.ReadData))

                        End If
                    Case CtrlState.WritingTag, CtrlState.RewritingTag
                        ' Entries without a write result are sightings from the first stage; an
                        ' entry with a result means the second stage has run.
                        If WriteOpSpecResult Is Nothing Then

                            TagList.Add(New TagActivity(Tm, AntennaId, PeakRSSI))
                        Else
                            HandleWriteTagResponse(EPCEncodingFactory.Create(Tm), WriteOpSpecResult)
                            WriteResultSeen = True
                        End If

                End Select
            Next

            ' Dispatch happens once per report. Tags collected in the Inventory state are not
            ' forwarded anywhere, and a report carrying the write result starts no new write.
            Select Case mCurrentState
                Case CtrlState.WritingTag, CtrlState.RewritingTag
                    If Not WriteResultSeen Then HandleWriteTagRead(TagList)
                Case CtrlState.ReadingTag
                    ' TagsRead is queued rather than raised here, so RFIDTagsRead fires later in
                    ' the same drain loop.
                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagsRead, TagList))
                Case CtrlState.KillingTag, CtrlState.Inventory, CtrlState.FinishRecodingTag, CtrlState.RecodingTag

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Exception in LLRPControl.HandleTagReport: {0}", ex)
        End Try
    End Sub

    '_______________________________________________________________________________
    Protected Sub HandleWriteTagRead(ByVal TagList As List(Of TagActivity))

        ' The second write stage needs exactly one tag. None or several end the request with
        ' TagWriteFailed, and no AccessSpec is sent; ProcessEvent then queues WriteTagStop, which
        ' returns the state to Idle.
        If TagList.Count = 0 Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "No Tag Found"))
        ElseIf TagList.Count > 1 Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "More Than 1 Tag in the Field"))
        Else

            ' Removes the first-stage ROSpec so the second stage can reuse ROSPEC_ID.
            DeleteAllSpecs()

            Dim TagToWriteTo As EPCEncoding = TagList(0).EPCTag

            ' The second stage inventories for the request's Timeout_ms with the same TID filter.
            mROSpec = BuildROSpec(mWriteTagReq.Timeout_ms, True)

            If mWriteTagReq.ReWrite = True Then
                ' Both builders get AccessSpec ID 42 and match on the tag just found, so only that
                ' tag is written.
                mAccessSpec = BuildTagReWriteAccessSpec(TagToWriteTo, mWriteTagReq.TagData, 42, mWriteTagReq.AntennaId, mROSpec.ROSpecID)
            Else
                mAccessSpec = BuildTagWriteAccessSpec(TagToWriteTo, mWriteTagReq.TagData, 42, mWriteTagReq.AntennaId, mROSpec.ROSpecID)
            End If
            ' The AccessSpec refers to mROSpec.ROSpecID, so the ROSpec is added first. The
            ' AccessSpec is enabled before the ROSpec starts, so it applies from the first round.
            mLLRPComm.AddROSpec(mROSpec)
            mLLRPComm.AddAccessSpec(mAccessSpec)
            mLLRPComm.EnableAccessSpec(mAccessSpec.AccessSpecID)
            mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            mLLRPComm.StartROSpec(mROSpec.ROSpecID)
        End If
    End Sub
    '_______________________________________________________________________________
    Protected Sub HandleWriteTagResponse(ByVal EPCTag As EPCEncoding, ByVal WriteResult As C1G2WriteOpSpecResult)
        ' Success needs both a Success result and NumWordsWritten equal to
        ' mCorrectNumWordsToWrite. On a count mismatch only a log line is written; neither
        ' TagWritten nor TagWriteFailed is queued, so the state stays in its write mode.
        If WriteResult.Result = C1G2WriteResultType.Success Then
            Dim TagDataWritten As EPCEncoding = Nothing
            ' The EPC reported back is the one requested, not one read back from the tag.
            TagDataWritten = mWriteTagReq.TagData
            If WriteResult.NumWordsWritten = mCorrectNumWordsToWrite Then
                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, TagDataWritten))
            Else
                AppLogger.LogMsg(LogLevel.ERROR, "Write Success Failure: NumWordsWritten {0}, Result {1}", WriteResult.NumWordsWritten, WriteResult.Result.ToString())
            End If
        Else
            AppLogger.LogMsg(LogLevel.DEBUG, "Write Failure: {0}", WriteResult.Result.ToString())
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, WriteResult.Result.ToString()))
        End If
    End Sub

    '_______________________________________________________________________________
    Protected Function HandleWriteTagRequest(ByVal WTR As WriteTagRequest) As Boolean
        ' First write stage: clear leftovers, keep a private copy of the request for the second
        ' stage, then run a 500 ms filtered inventory whose report HandleTagReport passes to
        ' HandleWriteTagRead. The specs are deleted before the Nothing check, so even a Nothing
        ' request clears the reader.
        DeleteAllSpecs()
        If WTR Is Nothing Then Return False
        ' HandleWriteTagRead and HandleWriteTagResponse read mWriteTagReq later; each new request
        ' replaces it.
        mWriteTagReq = New WriteTagRequest(WTR)

        ' Expected word count, e.g. NumWords 6 gives 7, because the write starts at word pointer
        ' 1, one word ahead of the EPC; a rewrite writes 3 EPC words from word pointer 2.
        mCorrectNumWordsToWrite = CUShort(If(WTR.ReWrite, 3, WTR.TagData.NumWords + 1))
        mROSpec = BuildROSpec(500, True)
        mLLRPComm.AddROSpec(mROSpec)
        mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)

    End Function
    '_______________________________________________________________________________
    Protected Function HandleReadTagStart() As Boolean
        ' Continuous read: a ROSpec with 500 ms AISpec rounds and an immediate start trigger, plus
        ' AccessSpec 14 reading TID from every tag, so enabling the ROSpec starts it. Errors are
        ' logged and give False.
        Dim Result As Boolean = False
        Try
            DeleteAllSpecs()
            mROSpec = BuildROSpec(False)
            mLLRPComm.AddROSpec(mROSpec)
            Dim accessSpec As AccessSpec = BuildReadAccessSpec(14, 0, mROSpec.ROSpecID)
            mLLRPComm.AddAccessSpec(accessSpec)
            ' Enabled by its fixed ID 14, the same ID passed to BuildReadAccessSpec above.
            mLLRPComm.EnableAccessSpec(14)
            Result = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "LLRPControl: HandleReadTagStart: {0}: {1}", ex.Message, ex.ToString)
        End Try
        Return Result
    End Function

    Protected Function HandleReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean
        ' Timed read: one filtered ROSpec whose AISpec lasts the requested duration, 500 ms when
        ' called through ReadTag(). ReadTag always queues a request, so ReadTagReq is not checked
        ' for Nothing. The state stays ReadingTag after the run until a cancel or another request
        ' changes it.
        DeleteAllSpecs()
        mROSpec = BuildROSpec(ReadTagReq.DurationTime_ms, True)
        mLLRPComm.AddROSpec(mROSpec)
        mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)
    End Function
    '_______________________________________________________________________________
    Protected Function HandleCancelReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean
        ' Deleting the specs stops a running read; the signal then releases StopReadTagWithWait.
        DeleteAllSpecs()
        mReadTagStopped.Set()

        Return True
    End Function
    '_______________________________________________________________________________
    Protected Sub HandleFinishRecodeStart()
        ' Only clears the reader's specs.
        DeleteAllSpecs()
    End Sub

    Protected Sub HandleRecodeTagStop()
        ' Runs for every write-stop ID and releases StopWriteTagWithWait.
        DeleteAllSpecs()
        mWriteTagStopped.Set()
    End Sub
    '_______________________________________________________________________________
    Protected Function HandleInventoryStop() As Boolean
        DeleteAllSpecs()
        mReadTagStopped.Set()
        Return True
    End Function
    '_______________________________________________________________________________
    Protected Function HandleKillTagRequest(ByVal KillTagReq As KillTagRequest) As Boolean
        ' A Nothing request returns False with the reader untouched, while the state stays
        ' KillingTag as set by ProcessEvent. Otherwise the kill runs as a filtered ROSpec with a
        ' 1000 ms AISpec plus AccessSpec 42 bound to it, enabled before the start so the first
        ' round can run the write and the kill.
        If KillTagReq Is Nothing Then Return False
        mTagToKill = KillTagReq.TagToKill
        DeleteAllSpecs()
        mROSpec = BuildROSpec(1000, True)
        mLLRPComm.AddROSpec(mROSpec)
        mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
        mAccessSpec = BuildKillAccessSpec(mTagToKill, 42, KillTagReq.AntennaId, mROSpec.ROSpecID)
        mLLRPComm.AddAccessSpec(mAccessSpec)

        mLLRPComm.EnableAccessSpec(42)
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)

    End Function
    '_______________________________________________________________________________
    Protected Sub HandleKillTagResponse(ByVal EPCTag As EPCEncoding, ByVal WriteOpSpecResult As C1G2WriteOpSpecResult, ByVal KillOpSpecResult As C1G2KillOpSpecResult)
        ' Outcomes are checked in order: no tag, both steps succeeded, write failed, kill failed;
        ' a failure's text is the failing result's name. CancelKillTag is queued after every
        ' outcome, so each kill attempt ends in Idle with mKillTagStopped set.
        If EPCTag Is Nothing Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, "Tag Not Found"))
        ElseIf WriteOpSpecResult.Result = C1G2WriteResultType.Success AndAlso KillOpSpecResult.Result = C1G2KillResultType.Success Then

            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, EPCTag))

        ElseIf WriteOpSpecResult.Result <> C1G2WriteResultType.Success Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, WriteOpSpecResult.Result.ToString()))
        ElseIf KillOpSpecResult.Result <> C1G2KillResultType.Success Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, KillOpSpecResult.Result.ToString()))
        End If
        StopKillTag()

    End Sub

    ''' <summary>
    ''' Clears the reader's specs, then signals StopKillTagWithWait.
    ''' </summary>
    Protected Function HandleCancelKillTagRequest(ByVal KillTagReq As KillTagRequest) As Boolean
        DeleteAllSpecs()
        Me.mKillTagStopped.Set()
        Return True
    End Function
    '_______________________________________________________________________________
    Protected Class AntennaControl

        ''' <summary>
        ''' State for one antenna as shown by GetAntennaStatus. IsValid means an AccessSpec is
        ''' attached; IsEnabled reads a ManualResetEvent, so it stays True until Disable is called.
        ''' </summary>
        Protected mAntennaId As Integer
        Protected mTxPowerIndex As Integer
        Protected mTxPower_dBm As Double
        Protected mAccessSpec As AccessSpec
        Protected mEnabledEvent As System.Threading.ManualResetEvent
        Protected mReadTagRequest As ReadTagRequest
        Protected mStartReadTime As Date
        Protected mTotalElapsedTimes As Double = 0
        Protected mNumReads As Integer = 0
        Public Sub New(ByVal AntennaId As Integer, ByVal TxPowerIndex As Integer, ByVal TxPower_dBm As Double)

            mAntennaId = AntennaId
            mTxPowerIndex = TxPowerIndex
            mTxPower_dBm = TxPower_dBm
            mAccessSpec = Nothing
            mEnabledEvent = New System.Threading.ManualResetEvent(False)
            mReadTagRequest = Nothing
        End Sub
        Public ReadOnly Property AntennaId() As Integer
            Get
                Return mAntennaId
            End Get
        End Property
        Public ReadOnly Property TxPowerIndex() As Integer
            Get
                Return mTxPowerIndex
            End Get
        End Property
        Public ReadOnly Property TxPower_dBm() As Double
            Get
                Return mTxPower_dBm
            End Get
        End Property
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return (Me.AccessSpec Is Nothing) = False
            End Get
        End Property
        Public Property AccessSpec() As AccessSpec
            Get
                Return mAccessSpec
            End Get
            Set(ByVal value As AccessSpec)
                mAccessSpec = value
            End Set
        End Property
        Public ReadOnly Property IsEnabled() As Boolean
            Get
                Return mEnabledEvent.WaitOne(0, False)
            End Get
        End Property
        ''' <summary>
        ''' Stores the request that SetTagData completes and records the start time, then sets the
        ''' enabled event.
        ''' </summary>
        Public Sub Enable(ByVal ReadTagReq As ReadTagRequest)
            mReadTagRequest = ReadTagReq
            mStartReadTime = DateTime.Now
            mEnabledEvent.Set()
        End Sub
        Public Sub Disable()
            mEnabledEvent.Reset()
        End Sub

        Public Sub SetTagData(ByVal TagData As EPCMemory)
            ' Only the first tag seen while enabled is recorded: Disable runs before the tag is
            ' added, so further calls do nothing until Enable is called again. This relies on
            ' Enable having set mReadTagRequest.
            If Me.IsEnabled = True Then
                Me.Disable()
                mReadTagRequest.TagDataList.Add(TagData)
                mReadTagRequest.SetComplete()
            End If

        End Sub
    End Class
    '_______________________________________________________________________________
    Protected Class WriteTagRequest
        ''' <summary>
        ''' Request carried by WriteTagStart and ReWriteTagStart. ReWrite picks the rewrite
        ''' AccessSpec and the 3-word expected count; Timeout_ms sets the second stage's AISpec
        ''' duration.
        ''' </summary>
        Public AntennaId As UInt16
        Public ReWrite As Boolean
        Public TagData As EPCEncoding
        Public Timeout_ms As UInt32
        Public Sub New(ByVal AntennaId As UInt16, ByVal TagData As EPCEncoding, ByVal ReWrite As Boolean, ByVal Timeout_ms As UInt32)
            Me.AntennaId = AntennaId
            Me.TagData = EPCEncodingFactory.Create(TagData)
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms
        End Sub
        ''' <summary>
        ''' Copy constructor used by HandleWriteTagRequest for mWriteTagReq; TagData goes through
        ''' EPCEncodingFactory.Create as in the first constructor.
        ''' </summary>
        Public Sub New(ByVal NewValue As WriteTagRequest)
            Me.AntennaId = NewValue.AntennaId
            Me.TagData = EPCEncodingFactory.Create(NewValue.TagData)
            Me.ReWrite = NewValue.ReWrite
            Me.Timeout_ms = NewValue.Timeout_ms
        End Sub
    End Class
    '_______________________________________________________________________________
    Protected Class ReadTagRequest
        ''' <summary>
        ''' Request carried by ReadTag. DurationTime_ms always comes from the constructor, which
        ''' overwrites the 1000 initializer. AntennaControl.SetTagData uses TagDataList and the
        ''' completion event.
        ''' </summary>
        Public AntennaId As Integer
        Public TagDataList As List(Of EPCMemory)
        Public DurationTime_ms As UInt32 = 1000
        Protected mReadCompleteEvent As System.Threading.ManualResetEvent
        Public Sub New(ByVal DurationTime_ms As UInt32)
            Me.DurationTime_ms = DurationTime_ms
            TagDataList = New List(Of EPCMemory)
            mReadCompleteEvent = New System.Threading.ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' Manual-reset: once SetComplete runs, IsComplete and WaitForComplete stay True.
        ''' </summary>
        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return mReadCompleteEvent.WaitOne(0, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
            Get
                Return mReadCompleteEvent
            End Get
        End Property
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mReadCompleteEvent.WaitOne(Timeout_ms, False)
        End Function
        Public Sub SetComplete()
            mReadCompleteEvent.Set()
        End Sub
    End Class
    '_______________________________________________________________________________
    Protected Class KillTagRequest
        ''' <summary>
        ''' Carried by KillTag events; HandleKillTagRequest reads AntennaId and TagToKill from it.
        ''' </summary>
        Public AntennaId As UInt16
        Public TagToKill As EPCEncoding
        Public KillPassword As UInt32
        Public TagDataList As List(Of EPCMemory)

        Protected mKillCompleteEvent As System.Threading.ManualResetEvent
        Public Sub New(ByVal AntennaId As UInt16, ByVal TagToKill As EPCEncoding, ByVal KillPassword As UInt32)
            Me.AntennaId = AntennaId
            Me.TagToKill = EPCEncodingFactory.Create(TagToKill)
            Me.KillPassword = KillPassword
            mKillCompleteEvent = New System.Threading.ManualResetEvent(False)
        End Sub

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return mKillCompleteEvent.WaitOne(0, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
            Get
                Return mKillCompleteEvent
            End Get
        End Property
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mKillCompleteEvent.WaitOne(Timeout_ms, False)
        End Function
        Public Sub SetComplete()
            mKillCompleteEvent.Set()
        End Sub

    End Class
    '_______________________________________________________________________________
    Protected Class FinishSpec
        ''' <summary>
        ''' An AccessSpec plus a response counter that IncrementResponse raises by one, stored in
        ''' AccessSpecManager.
        ''' </summary>
        Public ASpec As AccessSpec = Nothing
        Public NumResponses As Integer = 0

        Public Sub New(ByVal ASpec As AccessSpec)
            Me.ASpec = ASpec
            Me.NumResponses = 0
        End Sub
        Public Sub IncrementResponse()
            Me.NumResponses += 1
        End Sub
    End Class
    '_______________________________________________________________________________
    Protected Class AccessSpecManager
        Inherits SortedList(Of UInt32, FinishSpec)

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Keys the entry by the spec's AccessSpecID through the base SortedList.Add, which throws
        ''' ArgumentException for an ID already present.
        ''' </summary>
        Public Overloads Sub Add(ByVal Spec As AccessSpec)
            Me.Add(Spec.AccessSpecID, New FinishSpec(Spec))
        End Sub
        Public Sub RemoveAccessSpec(ByVal Spec As AccessSpec)
            ' Removing a spec whose ID is not present does nothing.
            If ContainsKey(Spec.AccessSpecID) Then
                Remove(Spec.AccessSpecID)
            End If
        End Sub

        Private mLastSpecId As UInt32 = 0
        ''' <summary>
        ''' Returns 1, 2, 3 and so on, and after UInt32.MaxValue starts again at 1, never 0, which
        ''' LLRP uses to mean all specs. It does not check whether an ID is still in use.
        ''' </summary>
        Public Function NexAvailableAccessSpecId() As UInt32
            If mLastSpecId = UInt32.MaxValue Then mLastSpecId = 0
            mLastSpecId += 1UI
            Return mLastSpecId
        End Function

    End Class

    '------------------------

    Protected Shared Sub DebugPrintReaderCapabilities(ByVal Caps As List(Of Parameter))
        ' Writes the maximum antenna count to debug output. If Caps holds no
        ' GeneralDeviceCapabilities, GeneralDevCaps stays Nothing and the last line throws
        ' NullReferenceException.
        Dim Param As Parameter
        Dim GeneralDevCaps As GeneralDeviceCapabilities = Nothing
        Dim RegCapabilities As RegulatoryCapabilities
        Dim Param2 As Parameter
        Dim UHFCapabilities As UHFBandCapabilities
        Dim LLRPCapabilities As C1G2LLRPCapabilities
        Dim ParamType As ParameterType

        For Each Param In Caps
            ParamType = Param.Type
            Select Case ParamType
                Case ParameterType.GeneralDeviceCapabilities
                    GeneralDevCaps = DirectCast(Param, GeneralDeviceCapabilities)

                Case ParameterType.LLRPCapabilities

                Case ParameterType.RegulatoryCapabilities
                    RegCapabilities = DirectCast(Param, RegulatoryCapabilities)
                    For Each Param2 In RegCapabilities.SubParameters
                        If Param2.Type = ParameterType.UHFBandCapabilities Then
                            UHFCapabilities = DirectCast(Param2, UHFBandCapabilities)
                        End If
                    Next
                Case ParameterType.C1G2LLRPCapabilities
                    LLRPCapabilities = DirectCast(Param, C1G2LLRPCapabilities)

                Case Else
            End Select
        Next

        System.Diagnostics.Debug.WriteLine("Max Number of Antenna: " & GeneralDevCaps.MaxNumberOfAntennaSupported)

    End Sub
End Class 'ReaderManager
