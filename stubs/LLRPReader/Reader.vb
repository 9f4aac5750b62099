' Stand-in for the handheld's RFID reader, which can't be had here: an LLRP server on 127.0.0.1 that
' parses what it receives and encodes what it sends with the program's own LLRP classes.
'   mono LLRPReader.exe TAGFILE [PORT]     (port 5084 by default)
' The tags in its field are TAGFILE's lines (see TagField). Enabled ROSpecs inventory them and send
' RO_ACCESS_REPORTs; enabled AccessSpecs whose target tag matches read the TID, write tag memory
' (and TAGFILE) and kill tags.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ReaderServer
    Implements IDisposable

    Private ReadOnly mListener As TcpListener
    Private ReadOnly mField As TagField
    Private mSession As ReaderSession

    Public Sub New(ByVal TagFile As String, ByVal Port As Integer)
        mField = New TagField(TagFile)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Dim Acceptor As New Thread(AddressOf Accept) With {.IsBackground = True, .Name = "LLRP listener"}
        Acceptor.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim Client As TcpClient = mListener.AcceptTcpClient()
                ' Every new client is accepted and greeted with a successful
                ' ConnectionAttemptEvent while earlier sessions keep running, and only the latest
                ' one is closed on Dispose. An LLRP reader keeps a single client connection and
                ' reports a refused attempt through ConnectionAttemptEvent.
                mSession = New ReaderSession(Client, mField)
                Dim Worker As New Thread(AddressOf mSession.Serve) With {.IsBackground = True, .Name = "LLRP session"}
                Worker.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Stops listening and drops the client, as a reader that goes away.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
        If mSession IsNot Nothing Then mSession.Close()
    End Sub
End Class

Public Class ReaderSession
    Private Const MaxAntennas As UShort = 1

    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mField As TagField
    Private ReadOnly mLock As New Object()
    Private ReadOnly mROSpecs As New Dictionary(Of UInteger, ROSpecRun)
    Private ReadOnly mAccessSpecs As New Dictionary(Of UInteger, AccessSpecRun)
    Private mReportId As Integer = 1000

    Private Class ROSpecRun
        Public Spec As ROSpec
        Public Enabled As Boolean
        Public Running As Boolean
        Public Stopped As New ManualResetEvent(False)
    End Class

    Private Class AccessSpecRun
        Public Spec As AccessSpec
        Public Enabled As Boolean
        Public Executions As Integer
    End Class

    Public Sub New(ByVal Client As TcpClient, ByVal Field As TagField)
        mClient = Client
        mStream = Client.GetStream()
        mField = Field
    End Sub

    Public Sub Close()
        StopAll()
        mClient.Close()
    End Sub

    Public Sub Serve()
        Try
            Dim Hello As New READER_EVENT_NOTIFICATION(0)
            Hello.ReaderEventNotificationData = New ReaderEventNotificationData() With {.Timestamp = Now()}
            Hello.ReaderEventNotificationData.SubParameters.Add(New ConnectionAttemptEvent() With {.Status = ConnectionAttemptStatusType.Success})
            Send(Hello)
            Do
                Dim Request As Message = Receive()
                If Request Is Nothing Then Exit Do
                If Not Handle(Request) Then Exit Do
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        StopAll()
        mClient.Close()
    End Sub

    Private Shared Function Now() As UTCTimestamp
        Return New UTCTimestamp() With {.Microseconds = CULng((Date.UtcNow - New Date(1970, 1, 1)).Ticks \ 10)}
    End Function

    ''' <summary>One message, framed by the length in its header; Nothing when the client has gone.</summary>
    Private Function Receive() As Message
        Dim Header As Byte() = ReadExactly(10)
        If Header Is Nothing Then Return Nothing
        Dim Length As Integer = (CInt(Header(2)) << 24) Or (CInt(Header(3)) << 16) Or (CInt(Header(4)) << 8) Or Header(5)
        Dim Body As Byte() = ReadExactly(Length - 10)
        If Body Is Nothing Then Return Nothing
        Return MessageFactory.Parse(Header.Concat(Body).ToArray())
    End Function

    Private Function ReadExactly(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Got As Integer = 0
        While Got < Count
            Dim N As Integer = mStream.Read(Buffer, Got, Count - Got)
            If N = 0 Then Return Nothing
            Got += N
        End While
        Return Buffer
    End Function

    Private Sub Send(ByVal Msg As Message)
        Dim Bytes As Byte() = Msg.Encode()
        SyncLock mStream
            mStream.Write(Bytes, 0, Bytes.Length)
        End SyncLock
    End Sub

    ''' <summary>The request type's _RESPONSE message, with the request's ID and the given status.</summary>
    Private Shared Function Response(ByVal Request As Message, Optional ByVal Code As StatusCode = StatusCode.M_Success) As Message
        Dim Reply As Message = DirectCast(Activator.CreateInstance(Request.GetType().Assembly.GetType(Request.GetType().FullName & "_RESPONSE"), Request.MessageID), Message)
        Reply.GetType().GetField("LLRPStatus").SetValue(Reply, New LLRPStatus() With {.StatusCode = Code, .ErrorDescription = If(Code = StatusCode.M_Success, "", Code.ToString())})
        Return Reply
    End Function

    ''' <summary>Answers one request; False when the connection is to close.</summary>
    Private Function Handle(ByVal Request As Message) As Boolean
        Select Case True
            Case TypeOf Request Is SET_READER_CONFIG
                ' Only ResetToFactoryDefault is acted on. Every other setting in the request, such
                ' as keepalive, event or antenna configuration, is answered with success and
                ' ignored, where an LLRP reader applies it.
                If DirectCast(Request, SET_READER_CONFIG).ResetToFactoryDefault Then DeleteSpecs(0, 0)
                Send(Response(Request))
            Case TypeOf Request Is GET_READER_CONFIG
                Dim Reply As GET_READER_CONFIG_RESPONSE = DirectCast(Response(Request), GET_READER_CONFIG_RESPONSE)
                ' This fixed Identification is the only thing returned, whatever the request's
                ' RequestedData asks for, where an LLRP reader returns the configuration
                ' parameters that were requested.
                Reply.SubParameters.Add(New Identification() With {.IDType = IdentificationType.MAC_Address, .ReaderID = New List(Of Byte) From {&H0, &H23, &H68, &H12, &H34, &H56}})
                Send(Reply)
            Case TypeOf Request Is GET_READER_CAPABILITIES
                ' The same fixed set of capabilities is returned whatever the request's
                ' RequestedData names, where an LLRP reader answers with the capabilities that
                ' were asked for.
                Send(Capabilities(DirectCast(Response(Request), GET_READER_CAPABILITIES_RESPONSE)))
            Case TypeOf Request Is GET_SUPPORTED_VERSION
                Dim Reply As GET_SUPPORTED_VERSION_RESPONSE = DirectCast(Response(Request), GET_SUPPORTED_VERSION_RESPONSE)
                Reply.CurrentVersion = 1
                Reply.SupportedVersion = 1
                Send(Reply)
            Case TypeOf Request Is ENABLE_EVENTS_AND_REPORTS, TypeOf Request Is KEEPALIVE_ACK
                ' No reply.
            Case TypeOf Request Is ADD_ROSPEC
                Dim Spec As ROSpec = DirectCast(Request, ADD_ROSPEC).ROSpec
                SyncLock mLock
                    mROSpecs(Spec.ROSpecID) = New ROSpecRun() With {.Spec = Spec}
                End SyncLock
                Send(Response(Request))
            Case TypeOf Request Is DELETE_ROSPEC
                DeleteSpecs(DirectCast(Request, DELETE_ROSPEC).ROSpecID, Nothing)
                Send(Response(Request))
            Case TypeOf Request Is ENABLE_ROSPEC
                Dim Run As ROSpecRun = FindROSpec(DirectCast(Request, ENABLE_ROSPEC).ROSpecID)
                Send(Response(Request, If(Run Is Nothing, StatusCode.A_Invalid, StatusCode.M_Success)))
                If Run IsNot Nothing Then
                    Run.Enabled = True
                    ' Only an Immediate start trigger starts a ROSpec on enable. A Periodic or GPI
                    ' start trigger never fires here, so such a ROSpec runs only on START_ROSPEC,
                    ' where an LLRP reader would start it on its period or GPI event.
                    If Boundary(Run.Spec).ROSpecStartTrigger.ROSpecStartTriggerType = ROSpecStartTriggerType.Immediate Then StartRun(Run)
                End If
            Case TypeOf Request Is START_ROSPEC
                Dim Run As ROSpecRun = FindROSpec(DirectCast(Request, START_ROSPEC).ROSpecID)
                Dim Startable As Boolean = Run IsNot Nothing AndAlso Run.Enabled
                Send(Response(Request, If(Startable, StatusCode.M_Success, StatusCode.A_Invalid)))
                If Startable Then StartRun(Run)
            Case TypeOf Request Is STOP_ROSPEC, TypeOf Request Is DISABLE_ROSPEC
                Dim Id As UInteger = If(TypeOf Request Is STOP_ROSPEC, DirectCast(Request, STOP_ROSPEC).ROSpecID, DirectCast(Request, DISABLE_ROSPEC).ROSpecID)
                Dim Run As ROSpecRun = FindROSpec(Id)
                If Run IsNot Nothing Then
                    Run.Stopped.Set()
                    If TypeOf Request Is DISABLE_ROSPEC Then Run.Enabled = False
                End If
                Send(Response(Request, If(Run Is Nothing, StatusCode.A_Invalid, StatusCode.M_Success)))
            Case TypeOf Request Is ADD_ACCESSSPEC
                Dim Spec As AccessSpec = DirectCast(Request, ADD_ACCESSSPEC).AccessSpec
                SyncLock mLock
                    mAccessSpecs(Spec.AccessSpecID) = New AccessSpecRun() With {.Spec = Spec}
                End SyncLock
                Send(Response(Request))
            Case TypeOf Request Is ENABLE_ACCESSSPEC, TypeOf Request Is DISABLE_ACCESSSPEC
                Dim Id As UInteger = If(TypeOf Request Is ENABLE_ACCESSSPEC, DirectCast(Request, ENABLE_ACCESSSPEC).AccessSpecID, DirectCast(Request, DISABLE_ACCESSSPEC).AccessSpecID)
                Dim Known As Boolean
                SyncLock mLock
                    Known = mAccessSpecs.ContainsKey(Id)
                    If Known Then mAccessSpecs(Id).Enabled = TypeOf Request Is ENABLE_ACCESSSPEC
                End SyncLock
                Send(Response(Request, If(Known, StatusCode.M_Success, StatusCode.A_Invalid)))
            Case TypeOf Request Is DELETE_ACCESSSPEC
                DeleteSpecs(Nothing, DirectCast(Request, DELETE_ACCESSSPEC).AccessSpecID)
                Send(Response(Request))
            Case TypeOf Request Is GET_REPORT
                ' Each inventory's report goes out as it ends, so no report data is held: the reply is empty.
                Send(New RO_ACCESS_REPORT(Request.MessageID))
            Case TypeOf Request Is CLOSE_CONNECTION
                Send(Response(Request))
                Return False
            Case Else
                ' Messages an LLRP reader does support but this session does not handle, such as
                ' GET_ROSPECS and GET_ACCESSSPECS, also end up here and are answered as
                ' unsupported.
                Dim Unsupported As New ERROR_MESSAGE(Request.MessageID)
                Unsupported.LLRPStatus = New LLRPStatus() With {.StatusCode = StatusCode.M_UnsupportedMessage, .ErrorDescription = Request.Name}
                Send(Unsupported)
        End Select
        Return True
    End Function

    Private Shared Function Capabilities(ByVal Reply As GET_READER_CAPABILITIES_RESPONSE) As Message
        Dim General As New GeneralDeviceCapabilities() With {.MaxNumberOfAntennaSupported = MaxAntennas, .DeviceManufacturerName = 161, .ModelName = 3090, .ReaderFirmwareVersion = "LLRPReader stand-in"}
        For i As UShort = 1 To 3
            General.SubParameters.Add(New ReceiveSensitivityTableEntry() With {.Index = i, .ReceiveSensitivityValue = CUShort((i - 1) * 10)})
        Next
        General.SubParameters.Add(New PerAntennaAirProtocol() With {.AntennaID = 1, .Protocols = New List(Of AirProtocols) From {AirProtocols.EPCGlobalClass1Gen2}})
        General.SubParameters.Add(New GPIOCapabilities())
        Reply.SubParameters.Add(General)
        Dim Band As New UHFBandCapabilities()
        For i As UShort = 1 To 21
            Band.SubParameters.Add(New TransmitPowerLevelTableEntry() With {.Index = i, .TransmitPowerValue = CUShort(900 + i * 100)})
        Next
        Dim Regulatory As New RegulatoryCapabilities() With {.CountryCode = 840, .CommunicationsStandard = CommunicationsStandard.US_FCC_Part_15}
        Regulatory.SubParameters.Add(Band)
        Reply.SubParameters.Add(Regulatory)
        Return Reply
    End Function

    Private Function FindROSpec(ByVal Id As UInteger) As ROSpecRun
        SyncLock mLock
            Return If(mROSpecs.ContainsKey(Id), mROSpecs(Id), Nothing)
        End SyncLock
    End Function

    ''' <summary>Deletes one ROSpec and/or AccessSpec by ID, or all of a kind for ID 0; Nothing leaves that kind.</summary>
    Private Sub DeleteSpecs(ByVal ROSpecId As UInteger?, ByVal AccessSpecId As UInteger?)
        SyncLock mLock
            If ROSpecId.HasValue Then
                For Each Id As UInteger In mROSpecs.Keys.Where(Function(k) ROSpecId.Value = 0 OrElse k = ROSpecId.Value).ToList()
                    mROSpecs(Id).Stopped.Set()
                    mROSpecs.Remove(Id)
                Next
            End If
            If AccessSpecId.HasValue Then
                For Each Id As UInteger In mAccessSpecs.Keys.Where(Function(k) AccessSpecId.Value = 0 OrElse k = AccessSpecId.Value).ToList()
                    mAccessSpecs.Remove(Id)
                Next
            End If
        End SyncLock
    End Sub

    Private Sub StopAll()
        DeleteSpecs(0, 0)
    End Sub

    Private Shared Function Boundary(ByVal Spec As ROSpec) As ROBoundarySpec
        Return Spec.SubParameters.OfType(Of ROBoundarySpec)().Single()
    End Function

    Private Sub StartRun(ByVal Run As ROSpecRun)
        SyncLock mLock
            If Run.Running Then Return
            Run.Running = True
            Run.Stopped.Reset()
        End SyncLock
        Dim Worker As New Thread(Sub() RunROSpec(Run)) With {.IsBackground = True, .Name = "ROSpec " & Run.Spec.ROSpecID}
        Worker.Start()
    End Sub

    ''' <summary>
    ''' Runs the ROSpec's AISpec over the field and reports at its end: once, again while a Duration
    ''' stop trigger has time left, and for ever when it starts Immediately, until stopped or deleted.
    ''' </summary>
    Private Sub RunROSpec(ByVal Run As ROSpecRun)
        Try
            Dim Bounds As ROBoundarySpec = Boundary(Run.Spec)
            Dim AI As AISpec = Run.Spec.SubParameters.OfType(Of AISpec)().First()
            Dim AIStop As AISpecStopTrigger = AI.SubParameters.OfType(Of AISpecStopTrigger)().FirstOrDefault()
            ' Any AISpec stop trigger other than Duration, including a tag-observation trigger or
            ' none at all, is treated as a 200 ms inventory, where an LLRP reader would end the
            ' AISpec on that trigger's own condition.
            Dim Duration As Integer = If(AIStop IsNot Nothing AndAlso AIStop.AISpecStopTriggerType = AISpecStopTriggerType.Duration, CInt(AIStop.DurationTrigger), 200)
            Dim Started As Date = Date.Now
            Do
                If Run.Stopped.WaitOne(Duration) Then Exit Do
                Dim Report As New RO_ACCESS_REPORT(CUInt(Threading.Interlocked.Increment(mReportId)))
                Report.TagReportData.AddRange(Inventory(Run.Spec, AI))
                If Run.Stopped.WaitOne(0) Then Exit Do
                ' One report goes out at the end of each inventory round, whatever the
                ' ROReportSpec's trigger says, where an LLRP reader sends reports when that
                ' trigger fires.
                Send(Report)
                Dim Immediate As Boolean = Bounds.ROSpecStartTrigger.ROSpecStartTriggerType = ROSpecStartTriggerType.Immediate
                Dim TimeLeft As Boolean = Bounds.ROSpecStopTrigger.ROSpecStopTriggerType = ROSpecStopTriggerType.Duration AndAlso (Date.Now - Started).TotalMilliseconds < Bounds.ROSpecStopTrigger.DurationTriggerValue
                If Not (Immediate OrElse TimeLeft) Then Exit Do
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            SyncLock mLock
                Run.Running = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>The tags the AISpec's filters select, each with the accesses that match it performed.</summary>
    Private Function Inventory(ByVal Spec As ROSpec, ByVal AI As AISpec) As List(Of TagReportData)
        Dim Reports As New List(Of TagReportData)
        Dim Filters As List(Of C1G2Filter) = AI.SubParameters.OfType(Of InventoryParameterSpec)().SelectMany(Function(p) p.SubParameters.OfType(Of AntennaConfiguration)()) _
            .SelectMany(Function(a) a.AirProtocolInventoryCommandSettings.OfType(Of C1G2InventoryCommand)()).Take(1) _
            .SelectMany(Function(c) c.SubParameters.OfType(Of C1G2Filter)()).ToList()
        Dim ReportSpec As ROReportSpec = Spec.SubParameters.OfType(Of ROReportSpec)().FirstOrDefault()
        Dim Selector As TagReportContentSelector = If(ReportSpec Is Nothing, New TagReportContentSelector(), ReportSpec.SubParameters.OfType(Of TagReportContentSelector)().FirstOrDefault())
        Dim Memory As C1G2EPCMemorySelector = Selector.SubParameters.OfType(Of C1G2EPCMemorySelector)().FirstOrDefault()
        mField.Update(
            Function(Tags)
                Dim Changed As Boolean = False
                ' Each selected tag is reported once per round, with fixed values in place of
                ' measured ones: antenna 1, channel 1, a peak RSSI of -50 and a seen count of 1.
                For Each Tag As TagField.Tag In Tags.Where(Function(t) Selected(t, Filters)).ToList()
                    Dim Results As New List(Of Parameter)
                    Dim AccessId As UInteger = Access(Spec.ROSpecID, Tag, Tags, Results, Changed)
                    Dim Entry As New TagReportData()
                    Entry.SubParameters.Add(If(Tag.EPC.Length = 6, CType(New EPC96(Tag.EPC), Parameter), New EPCData(Tag.EPC)))
                    If Selector.EnableROSpecID Then Entry.SubParameters.Add(New ROSpecID(Spec.ROSpecID))
                    If Selector.EnableSpecIndex Then Entry.SubParameters.Add(New SpecIndex(1))
                    If Selector.EnableInventoryParameterSpecID Then Entry.SubParameters.Add(New InventoryParameterSpecID(1))
                    If Selector.EnableAntennaID Then Entry.SubParameters.Add(New AntennaID(1))
                    If Selector.EnablePeakRSSI Then Entry.SubParameters.Add(New PeakRSSI(-50))
                    If Selector.EnableChannelIndex Then Entry.SubParameters.Add(New ChannelIndex(1))
                    If Selector.EnableFirstSeenTimestamp Then Entry.SubParameters.Add(New FirstSeenTimestampUTC() With {.Microseconds = Now().Microseconds})
                    If Selector.EnableLastSeenTimestamp Then Entry.SubParameters.Add(New LastSeenTimestampUTC() With {.Microseconds = Now().Microseconds})
                    If Selector.EnableTagSeenCount Then Entry.SubParameters.Add(New TagSeenCount() With {.TagCount = 1})
                    If Memory IsNot Nothing AndAlso Memory.EnablePCBits Then Entry.SubParameters.Add(New C1G2PC() With {.PCBits = Tag.PC})
                    If Memory IsNot Nothing AndAlso Memory.EnableCRC Then Entry.SubParameters.Add(New C1G2CRC())
                    If Selector.EnableAccessSpecID Then Entry.SubParameters.Add(New AccessSpecID() With {.AccessSpecID = AccessId})
                    Entry.SubParameters.AddRange(Results)
                    Reports.Add(Entry)
                Next
                Return Changed
            End Function)
        Return Reports
    End Function

    ''' <summary>Gen2 Select: every filter's action applied in turn to whether its mask matches.</summary>
    Private Shared Function Selected(ByVal Tag As TagField.Tag, ByVal Filters As List(Of C1G2Filter)) As Boolean
        Dim Actions = Filters.Select(Function(f) f.SubParameters.OfType(Of C1G2TagInventoryStateUnawareFilterAction)().Select(Function(a) a.Action).FirstOrDefault()).ToList()
        ' Tags start selected unless a filter exists only to select some of them.
        Dim IsSelected As Boolean = Not Actions.Any(Function(a) a = C1G2StateUnawareAction.Select_Unselect OrElse a = C1G2StateUnawareAction.Select_DoNothing)
        For i As Integer = 0 To Filters.Count - 1
            Dim Mask As C1G2TagInventoryMask = Filters(i).SubParameters.OfType(Of C1G2TagInventoryMask)().Single()
            Dim Matches As Boolean = BitsEqual(Bank(Tag, Mask.MemoryBank), Mask.Pointer, Nothing, Mask.TagMask)
            Select Case Actions(i)
                Case C1G2StateUnawareAction.Select_Unselect : IsSelected = Matches
                Case C1G2StateUnawareAction.Select_DoNothing : If Matches Then IsSelected = True
                Case C1G2StateUnawareAction.DoNothing_Unselect : If Not Matches Then IsSelected = False
                Case C1G2StateUnawareAction.Unselect_DoNothing : If Matches Then IsSelected = False
                Case C1G2StateUnawareAction.Unselect_Select : IsSelected = Not Matches
                Case C1G2StateUnawareAction.DoNothing_Select : If Not Matches Then IsSelected = True
            End Select
        Next
        Return IsSelected
    End Function

    Private Shared Function Bank(ByVal Tag As TagField.Tag, ByVal MemoryBank As C1G2MemoryBank) As UShort()
        Select Case MemoryBank
            Case C1G2MemoryBank.Reserved : Return Tag.Reserved
            Case C1G2MemoryBank.EPC : Return Tag.EpcBank()
            Case C1G2MemoryBank.TID : Return Tag.TID
        End Select
        Return New UShort() {}
    End Function

    ''' <summary>
    ''' Whether the bank's bits from Pointer on equal Data's (or, without Data, the pattern itself)
    ''' wherever Mask has a 1.
    ''' </summary>
    Private Shared Function BitsEqual(ByVal Words As UShort(), ByVal Pointer As Integer, ByVal Mask As BitVector, ByVal Data As BitVector) As Boolean
        Dim Count As Integer = If(Mask Is Nothing, Data.BitCount, Mask.BitCount)
        For i As Integer = 0 To Count - 1
            Dim Bit As Integer = Pointer + i
            If Bit \ 16 >= Words.Length Then Return False
            Dim Have As Integer = (Words(Bit \ 16) >> (15 - Bit Mod 16)) And 1
            Dim Want As Integer = (Data.Data(i \ 8) >> (7 - i Mod 8)) And 1
            Dim Care As Integer = If(Mask Is Nothing, 1, (Mask.Data(i \ 8) >> (7 - i Mod 8)) And 1)
            If Care = 1 AndAlso Have <> Want Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs the first enabled AccessSpec of this ROSpec whose target tag matches, adding its OpSpec
    ''' results; returns its ID (0 when none ran). A killed tag leaves the field.
    ''' </summary>
    Private Function Access(ByVal ROSpecId As UInteger, ByVal Tag As TagField.Tag, ByVal Tags As List(Of TagField.Tag), ByVal Results As List(Of Parameter), ByRef Changed As Boolean) As UInteger
        Dim Runs As List(Of AccessSpecRun)
        SyncLock mLock
            Runs = mAccessSpecs.Values.Where(Function(a) a.Enabled AndAlso (a.Spec.ROSpecID = 0 OrElse a.Spec.ROSpecID = ROSpecId)).ToList()
        End SyncLock
        For Each Run As AccessSpecRun In Runs
            Dim Command As AccessCommand = Run.Spec.SubParameters.OfType(Of AccessCommand)().Single()
            Dim Targets = Command.SubParameters.OfType(Of C1G2TagSpec)().Single().SubParameters.OfType(Of C1G2TargetTag)()
            If Not Targets.All(Function(t) t.Match = BitsEqual(Bank(Tag, t.MemoryBank), t.Pointer, t.TagMask, t.TagData)) Then Continue For
            For Each Op As Parameter In Command.SubParameters
                If TypeOf Op Is C1G2Read Then
                    Dim Read As C1G2Read = DirectCast(Op, C1G2Read)
                    Dim Words As UShort() = Bank(Tag, Read.MemoryBank)
                    Dim Count As Integer = If(Read.WordCount = 0, Words.Length - Read.WordPointer, Read.WordCount)
                    Dim Fits As Boolean = Read.WordPointer + Count <= Words.Length
                    Results.Add(New C1G2ReadOpSpecResult() With {.OpSpecID = Read.OpSpecID, .Result = If(Fits, C1G2ReadResultType.Success, C1G2ReadResultType.Nonspecific_Tag_Error),
                                                              .ReadData = New List(Of UShort)(If(Fits, Words.Skip(Read.WordPointer).Take(Count), Enumerable.Empty(Of UShort)()))})
                ElseIf TypeOf Op Is C1G2Write Then
                    Dim Write As C1G2Write = DirectCast(Op, C1G2Write)
                    Dim Result As C1G2WriteResultType = WriteWords(Tag, Write.MemoryBank, Write.WordPointer, Write.WriteData)
                    Changed = Changed OrElse Result = C1G2WriteResultType.Success
                    Results.Add(New C1G2WriteOpSpecResult() With {.OpSpecID = Write.OpSpecID, .Result = Result, .NumWordsWritten = CUShort(If(Result = C1G2WriteResultType.Success, Write.WriteData.Count, 0))})
                ElseIf TypeOf Op Is C1G2Kill Then
                    Dim Kill As C1G2Kill = DirectCast(Op, C1G2Kill)
                    Dim Password As UInteger = (CUInt(Tag.Reserved(0)) << 16) Or Tag.Reserved(1)
                    Dim Result As C1G2KillResultType = If(Kill.KillPassword = 0 OrElse Password = 0, C1G2KillResultType.Zero_Kill_Password_Error,
                                                          If(Kill.KillPassword = Password, C1G2KillResultType.Success, C1G2KillResultType.No_Response_From_Tag))
                    If Result = C1G2KillResultType.Success Then
                        Tags.Remove(Tag)
                        Changed = True
                    End If
                    Results.Add(New C1G2KillOpSpecResult() With {.OpSpecID = Kill.OpSpecID, .Result = Result})
                End If
            Next
            Dim StopTrigger As AccessSpecStopTrigger = Run.Spec.SubParameters.OfType(Of AccessSpecStopTrigger)().FirstOrDefault()
            Run.Executions += 1
            If StopTrigger IsNot Nothing AndAlso StopTrigger.AccessSpecStopTrigger = AccessSpecStopTriggerType.Operation_Count AndAlso Run.Executions >= StopTrigger.OperationCountValue Then
                DeleteSpecs(Nothing, Run.Spec.AccessSpecID)
            End If
            Return Run.Spec.AccessSpecID
        Next
        Return 0
    End Function

    ''' <summary>Writes words into a bank; the EPC bank's word 1 is the PC, whose length field sizes the EPC.</summary>
    Private Shared Function WriteWords(ByVal Tag As TagField.Tag, ByVal MemoryBank As C1G2MemoryBank, ByVal Pointer As Integer, ByVal Data As List(Of UShort)) As C1G2WriteResultType
        Select Case MemoryBank
            Case C1G2MemoryBank.Reserved
                If Pointer + Data.Count > Tag.Reserved.Length Then Return C1G2WriteResultType.Tag_Memory_Overrun_Error
                Data.CopyTo(Tag.Reserved, Pointer)
            Case C1G2MemoryBank.EPC
                If Pointer < 1 OrElse Pointer + Data.Count > 2 + 31 Then Return C1G2WriteResultType.Tag_Memory_Overrun_Error
                Dim Words As UShort() = Tag.EpcBank()
                If Words.Length < Pointer + Data.Count Then ReDim Preserve Words(Pointer + Data.Count - 1)
                Data.CopyTo(Words, Pointer)
                Tag.PC = Words(1)
                Dim Length As Integer = Tag.PC >> 11
                ReDim Preserve Words(Math.Max(Length + 1, 1))
                Tag.EPC = Words.Skip(2).Take(Length).ToArray()
            Case Else
                Return C1G2WriteResultType.Tag_Memory_Locked_Error
        End Select
        Return C1G2WriteResultType.Success
    End Function
End Class

Public Module Program
    Public Function Main(ByVal Args As String()) As Integer
        If Args.Length < 1 Then
            Console.Error.WriteLine("usage: LLRPReader.exe TAGFILE [PORT]")
            Return 2
        End If
        Dim Port As Integer = If(Args.Length > 1, Integer.Parse(Args(1)), LLRPComm.DefaultPort)
        Using New ReaderServer(Args(0), Port)
            Console.Error.WriteLine("LLRP reader stand-in on 127.0.0.1:{0}, tags from {1}", Port, Args(0))
            Thread.Sleep(Timeout.Infinite)
        End Using
        Return 0
    End Function
End Module
