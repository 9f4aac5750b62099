Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.RFID.EPCglobal.LLRP

''' <summary>001 LLRP: the messages LLRPControl exchanges encode, parse back and re-encode byte for byte.</summary>
Public Class LLRPTests

    ''' <summary>
    ''' Every response in the list carries this status, so the status parameter is encoded and
    ''' parsed in each of them.
    ''' </summary>
    Private Shared Function Ok() As LLRPStatus
        Return New LLRPStatus() With {.StatusCode = StatusCode.M_Success, .ErrorDescription = "fine"}
    End Function

    ''' <summary>
    ''' The spec's one target compares 112 bits of EPC memory, starting at bit 16, against MatchData
    ''' under an all-ones mask. 112 bits is 14 bytes × 8, matching the 14-byte mask, so MatchData
    ''' must also be 14 bytes long.
    ''' </summary>
    Private Shared Function TargetTag(ByVal MatchData As Byte()) As C1G2TagSpec
        Dim Spec As New C1G2TagSpec()
        Spec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, 112, Enumerable.Repeat(CByte(&HFF), 14).ToArray(), 112, MatchData))
        Return Spec
    End Function

    ''' <summary>The messages as LLRPControl builds and reads them.</summary>
    Public Shared Function Messages() As List(Of Message)
        ' Message IDs rise from 1 to 17, and each response shares its request's ID, as LLRP pairs
        ' them.
        Dim List As New List(Of Message)
        Dim Notify As New ReaderEventNotificationSpec()
        ' Two states of different event types, only the second switched on, so the notification
        ' flag is encoded both clear and set.
        Notify.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpec_Event, False))
        Notify.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Antenna_Event, True))
        Dim Antenna As New AntennaConfiguration(0)
        ' Antenna configuration 0 holds a receiver, a transmitter and an inventory command with RF
        ' and singulation control, giving three levels of nested parameters.
        Antenna.RFReceiver.Add(New RFReceiver(10))
        Antenna.RFTransmitter.Add(New RFTransmitter(1, 0, 20))
        Dim Inventory As New C1G2InventoryCommand(False)
        Inventory.SubParameters.Add(New C1G2RFControl(1002, 0))
        Inventory.SubParameters.Add(New C1G2SingulationControl(1, 36, 0))
        Antenna.AirProtocolInventoryCommandSettings.Add(Inventory)
        Dim SetConfig As New SET_READER_CONFIG(1, False)
        SetConfig.SubParameters.Add(Notify)
        SetConfig.SubParameters.Add(Antenna)
        List.Add(SetConfig)
        List.Add(New SET_READER_CONFIG_RESPONSE(1) With {.LLRPStatus = Ok()})
        List.Add(New DELETE_ROSPEC(2, 0))
        List.Add(New DELETE_ACCESSSPEC(3, 0))
        ' The request asks only for identification. Its response, with the same ID 4, carries a
        ' four-byte reader ID.
        List.Add(New GET_READER_CONFIG(4) With {.RequestedData = GetReaderConfigRequestedData.Identification})
        Dim ConfigRsp As New GET_READER_CONFIG_RESPONSE(4) With {.LLRPStatus = Ok()}
        ConfigRsp.SubParameters.Add(New Identification() With {.IDType = IdentificationType.EPC, .ReaderID = New List(Of Byte) From {1, 2, 3, 4}})
        List.Add(ConfigRsp)
        List.Add(New GET_READER_CAPABILITIES(5, GetReaderCapabilitiesRequestedData.All))
        Dim Caps As New GET_READER_CAPABILITIES_RESPONSE(5) With {.LLRPStatus = Ok()}
        ' The firmware version holds a non-ASCII character, so the string must be written and read
        ' back with the same encoding and byte length.
        Dim General As New GeneralDeviceCapabilities() With {.MaxNumberOfAntennaSupported = 1, .DeviceManufacturerName = 161, .ModelName = 7, .ReaderFirmwareVersion = "1.0 ü"}
        General.SubParameters.Add(New ReceiveSensitivityTableEntry() With {.Index = 1, .ReceiveSensitivityValue = 0})
        General.SubParameters.Add(New PerAntennaAirProtocol() With {.AntennaID = 1, .Protocols = New List(Of AirProtocols) From {AirProtocols.EPCGlobalClass1Gen2}})
        General.SubParameters.Add(New GPIOCapabilities())
        Caps.SubParameters.Add(General)
        Dim Band As New UHFBandCapabilities()
        Band.SubParameters.Add(New TransmitPowerLevelTableEntry() With {.Index = 1, .TransmitPowerValue = 1000})
        Band.SubParameters.Add(New TransmitPowerLevelTableEntry() With {.Index = 2, .TransmitPowerValue = 2100})
        ' The regulatory capabilities nest the band capabilities, which hold two transmit power
        ' levels.
        Dim Regulatory As New RegulatoryCapabilities() With {.CountryCode = 840, .CommunicationsStandard = CommunicationsStandard.US_FCC_Part_15}
        Regulatory.SubParameters.Add(Band)
        Caps.SubParameters.Add(Regulatory)
        List.Add(Caps)

        ' The ROSpec starts at once and has no stop trigger. Its AISpec inventories antenna 1 and
        ' stops on a 500 duration. Its report enables access spec ID, antenna ID, peak RSSI and
        ' the EPC memory selector.
        Dim Boundary As New ROBoundarySpec()
        Boundary.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        Boundary.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        Dim AI As New AISpec()
        AI.AntennaIDs.Add(1)
        AI.SubParameters.Add(New AISpecStopTrigger(AISpecStopTriggerType.Duration, 500))
        AI.SubParameters.Add(New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2))
        Dim Selector As New TagReportContentSelector() With {.EnableAccessSpecID = True, .EnableAntennaID = True, .EnablePeakRSSI = True}
        Selector.SubParameters.Add(New C1G2EPCMemorySelector(False, True))
        Dim Report As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec, 0)
        Report.SubParameters.Add(Selector)
        Dim RO As New ROSpec(1, 0, ROSpecState.Disabled)
        RO.SubParameters.Add(Boundary)
        RO.SubParameters.Add(AI)
        RO.SubParameters.Add(Report)
        ' ADD, ENABLE, START and STOP take IDs 6 to 9, and all four name ROSpec 1.
        List.Add(New ADD_ROSPEC(6, RO))
        List.Add(New ENABLE_ROSPEC(7, 1))
        List.Add(New START_ROSPEC(8, 1))
        List.Add(New STOP_ROSPEC(9, 1))

        ' One access command combines a target match, a 6-word TID read, a 2-word EPC write at
        ' word 1 and a kill, so each op-spec type is encoded. Their OpSpec IDs 1, 3 and 2 match
        ' the results in the tag report below.
        Dim Command As New AccessCommand()
        Command.SubParameters.Add(TargetTag(New Byte() {&H30, 0, &H30, &H74, &H25, &H7B, &HF7, &H19, &H4E, &H40, 0, 0, &H1A, &H85}))
        Command.SubParameters.Add(New C1G2Read(1, 0, C1G2MemoryBank.TID, 0, 6))
        Command.SubParameters.Add(New C1G2Write(3, 0, C1G2MemoryBank.EPC, 1, New List(Of UShort) From {&H3000, &H3074}))
        Command.SubParameters.Add(New C1G2Kill(2, &H12345678UI))
        ' The access spec stops after one operation and reports at its end.
        Dim Access As New AccessSpec(1, 1, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, 1)
        Access.SubParameters.Add(New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1))
        Access.SubParameters.Add(Command)
        Access.SubParameters.Add(New AccessReportSpec(AccessReportTriggerType.End_Of_AccessSpec))
        List.Add(New ADD_ACCESSSPEC(10, Access))
        List.Add(New ENABLE_ACCESSSPEC(11, 1))

        ' The first tag report holds a 96-bit EPC, each optional field and one result per op spec.
        ' The second holds an eight-word EPCData, exercising the variable-length form.
        Dim Tag96 As New TagReportData()
        Tag96.SubParameters.Add(New EPC96(New UShort() {&H3074, &H257B, &HF719, &H4E40, 0, &H1A85}))
        Tag96.SubParameters.Add(New AntennaID(1))
        ' -52 is negative, so the signed byte must survive encoding and parsing.
        Tag96.SubParameters.Add(New PeakRSSI(-52))
        Tag96.SubParameters.Add(New C1G2PC() With {.PCBits = &H3000})
        Tag96.SubParameters.Add(New AccessSpecID() With {.AccessSpecID = 1})
        Tag96.SubParameters.Add(New C1G2ReadOpSpecResult() With {.OpSpecID = 1, .ReadData = New List(Of UShort) From {&HE280, &H1100, 1, 2, 3, 4}})
        Tag96.SubParameters.Add(New C1G2WriteOpSpecResult() With {.OpSpecID = 3, .NumWordsWritten = 2})
        Tag96.SubParameters.Add(New C1G2KillOpSpecResult() With {.OpSpecID = 2})
        Dim Tag128 As New TagReportData()
        Tag128.SubParameters.Add(New EPCData(New UShort() {1, 2, 3, 4, 5, 6, 7, 8}))
        Tag128.SubParameters.Add(New C1G2PC() With {.PCBits = &H4108})
        Dim Reports As New RO_ACCESS_REPORT(12)
        Reports.TagReportData.Add(Tag96)
        Reports.TagReportData.Add(Tag128)
        List.Add(Reports)

        Dim Event1 As New READER_EVENT_NOTIFICATION(13)
        Event1.ReaderEventNotificationData = New ReaderEventNotificationData() With {.Timestamp = New UTCTimestamp() With {.Microseconds = 1234567UL}}
        Event1.ReaderEventNotificationData.SubParameters.Add(New ConnectionAttemptEvent() With {.Status = ConnectionAttemptStatusType.Success})
        List.Add(Event1)
        ' KEEPALIVE and its ACK share ID 14, as GET_SUPPORTED_VERSION and its response share 16.
        List.Add(New KEEPALIVE(14))
        List.Add(New KEEPALIVE_ACK(14))
        List.Add(New ENABLE_EVENTS_AND_REPORTS(15))
        List.Add(New GET_SUPPORTED_VERSION(16))
        List.Add(New GET_SUPPORTED_VERSION_RESPONSE(16) With {.CurrentVersion = 1, .SupportedVersion = 1, .LLRPStatus = Ok()})
        List.Add(New CLOSE_CONNECTION(17))
        Return List
    End Function

    <Fact>
    Public Sub EveryMessageParsesBackAndReencodesToTheSameBytes()
        For Each Msg As Message In Messages()
            Dim Bytes As Byte() = Msg.Encode()
            ' Length must equal the number of bytes Encode produced, because the length field in
            ' the header is what splits messages on the stream.
            Assert.True(Msg.Length = Bytes.Length, Msg.Name & " claims " & Msg.Length & " bytes and sends " & Bytes.Length)
            Dim Back As Message = MessageFactory.Parse(Bytes)
            ' Parse must pick the same concrete message type from the header alone.
            Assert.IsType(Msg.GetType(), Back)
            Assert.Equal(Msg.MessageID, Back.MessageID)
            ' Byte equality after a second encode catches any field that parsing drops, reorders
            ' or alters.
            Assert.True(Bytes.SequenceEqual(Back.Encode()), Msg.Name)
        Next
    End Sub

    <Fact>
    Public Sub HeadersAndFieldsSitWhereLLRPPutsThem()
        ' Reserved 15-13, version 12-10 (1), type 9-0; then length and message ID.
        Assert.Equal(New Byte() {&H4, &HE, 0, 0, 0, 10, 0, 0, 0, 17}, New CLOSE_CONNECTION(17).Encode())
        ' The report is taken from the list, encoded and re-parsed, so its fields below are
        ' checked as a receiver would see them.
        Dim Report As RO_ACCESS_REPORT = DirectCast(MessageFactory.Parse(Messages().OfType(Of RO_ACCESS_REPORT)().Single().Encode()), RO_ACCESS_REPORT)
        Assert.Equal(2, Report.TagReportData.Count)
        Dim First = Report.TagReportData(0).SubParameters
        Assert.Equal(New UShort() {&H3074, &H257B, &HF719, &H4E40, 0, &H1A85}, First.OfType(Of EPC96)().Single().EPCAsWords)
        ' Compared as a signed byte, so -52 must not come back as 204.
        Assert.Equal(CSByte(-52), First.OfType(Of PeakRSSI)().Single().PeakRSSI)
        ' Each word is written as four uppercase hex digits in order: &HE280, &H1100, 1, 2, 3, 4
        ' become E280 1100 0001 0002 0003 0004.
        Assert.Equal("E28011000001000200030004", First.OfType(Of C1G2ReadOpSpecResult)().Single().ReadDataHexString)
        Assert.Equal(New UShort() {1, 2, 3, 4, 5, 6, 7, 8}, Report.TagReportData(1).SubParameters.OfType(Of EPCData)().Single().EPCAsWords)
        ' The notification flag is bit 7 of its byte; TID in a memory bank field is 0x80.
        Dim Flags As Byte() = New EventNotificationState(NotificationEventType.Antenna_Event, True).Encode()
        ' The bytes are read as type &H00F5 in two bytes, length 7, event type 8 in two bytes,
        ' then &H80. That last value is the true state in bit 7, with the other seven bits zero.
        Assert.Equal(New Byte() {0, &HF5, 0, 7, 0, 8, &H80}, Flags)
        ' Byte 4 is the first byte after the 4-byte parameter header, and the memory bank fills
        ' its top two bits; TID is bank 2, so 2 << 6 = &H80.
        Assert.Equal(CByte(&H80), New C1G2TagInventoryMask(C1G2MemoryBank.TID, 0, 0, New Byte() {}).Encode()(4))
        Dim Event1 As READER_EVENT_NOTIFICATION = DirectCast(MessageFactory.Parse(Messages().OfType(Of READER_EVENT_NOTIFICATION)().Single().Encode()), READER_EVENT_NOTIFICATION)
        Assert.Equal(ConnectionAttemptStatusType.Success, Event1.ReaderEventNotificationData.SubParameters.OfType(Of ConnectionAttemptEvent)().Single().Status)
        ' Re-parsing must keep both notification states in order, with the second still True.
        Dim Config As SET_READER_CONFIG = DirectCast(MessageFactory.Parse(Messages().OfType(Of SET_READER_CONFIG)().Single().Encode()), SET_READER_CONFIG)
        Dim Notify As ReaderEventNotificationSpec = Config.SubParameters.OfType(Of ReaderEventNotificationSpec)().Single()
        Assert.Equal(2, Notify.EventNotificationState.Count)
        Assert.True(Notify.EventNotificationState(1).NotificationState)
    End Sub

    <Fact>
    Public Sub FlagsClearedAfterParsingGoOutCleared()
        ' A parsed flag must not come back through Reserved once it is cleared; byte 10 follows
        ' the message header and byte 4 the parameter header.
        Dim Config As SET_READER_CONFIG = DirectCast(MessageFactory.Parse(New SET_READER_CONFIG(1, True).Encode()), SET_READER_CONFIG)
        ' A flag parsed as True is cleared before encoding. Byte 10, just after the 10-byte
        ' message header, must then be 0.
        Config.ResetToFactoryDefault = False
        Assert.Equal(CByte(0), Config.Encode()(10))
        ' The EPC bank is 1, so 1 << 6 = &H40 in byte 4. Once Match is cleared, the next bit
        ' (&H20) must be gone and only &H40 may remain.
        Dim Target As New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, 16, New Byte() {&HFF, &HFF}, 16, New Byte() {&H30, 0})
        Target = DirectCast(ParameterFactory.ParseOne(New BinaryReader(Target.Encode())), C1G2TargetTag)
        Target.Match = False
        Assert.Equal(CByte(&H40), Target.Encode()(4))
        ' Built with both flags set, the byte starts at &HC0. Clearing EnableCRC (bit 7) must
        ' leave only bit 6, which is &H40.
        Dim Selector As C1G2EPCMemorySelector = DirectCast(ParameterFactory.ParseOne(New BinaryReader(New C1G2EPCMemorySelector(True, True).Encode())), C1G2EPCMemorySelector)
        Selector.EnableCRC = False
        Assert.Equal(CByte(&H40), Selector.Encode()(4))
    End Sub

    <Fact>
    Public Sub UnknownCustomParametersAndTruncatedMessagesAreHandled()
        ' A custom parameter whose vendor and subtype no factory knows must parse into
        ' UnknownCustomParameter and re-encode to the same bytes.
        Dim Custom As New UnknownCustomParameter() With {.EncodedVendorIdentifier = 99, .EncodedParameterSubtype = 5, .Payload = New Byte() {1, 2, 3}}
        Dim Back As Parameter = ParameterFactory.ParseOne(New BinaryReader(Custom.Encode()))
        Assert.IsType(Of UnknownCustomParameter)(Back)
        Assert.Equal(Custom.Encode(), Back.Encode())
        ' The header holds type &H03E7 = 999 and length 6, followed by two payload bytes. An
        ' unrecognized type must be kept with its raw bytes.
        Dim Tlv As Byte() = {&H3, &HE7, 0, 6, 1, 2}
        Dim UnknownTlv As Parameter = ParameterFactory.ParseOne(New BinaryReader(Tlv))
        Assert.Equal(999US, UnknownTlv.Type)
        Assert.Equal(Tlv, UnknownTlv.Encode())
        Dim Bytes As Byte() = New START_ROSPEC(3, 1).Encode()
        ' Dropping the last byte leaves the header's length claiming more bytes than are given, so
        ' Parse must throw.
        Assert.ThrowsAny(Of Exception)(Function() MessageFactory.Parse(Bytes.Take(Bytes.Length - 1).ToArray()))
    End Sub

    <Fact>
    Public Sub LLRPCommTalksToAReaderOnLoopback()
        ' Port 0 lets the system choose a port, which is then read back from LocalEndpoint.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Seen As New List(Of Message)
        ' The thread plays the reader. It announces the connection, answers the version request
        ' with a stale response first and the real one second, then sends a keepalive and records
        ' the reply.
        Dim Reader As New System.Threading.Thread(
            Sub()
                Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                    Dim Hello As New READER_EVENT_NOTIFICATION(1)
                    Hello.ReaderEventNotificationData = New ReaderEventNotificationData() With {.Timestamp = New UTCTimestamp()}
                    Hello.ReaderEventNotificationData.SubParameters.Add(New ConnectionAttemptEvent() With {.Status = ConnectionAttemptStatusType.Success})
                    ' The connection-attempt notification goes out before anything is read, as the
                    ' client waits for it on connect.
                    Send(Stream, Hello)
                    Dim Request As Message = ReadMessage(Stream)
                    Seen.Add(Request)
                    ' A response to an earlier command that gave up waiting comes first.
                    Send(Stream, New GET_SUPPORTED_VERSION_RESPONSE(Request.MessageID + 100UI) With {.CurrentVersion = 1, .SupportedVersion = 2, .LLRPStatus = Ok()})
                    ' Only this response carries the request's ID. Its SupportedVersion of 1,
                    ' against the stale response's 2, shows which reply the client used.
                    Send(Stream, New GET_SUPPORTED_VERSION_RESPONSE(Request.MessageID) With {.CurrentVersion = 1, .SupportedVersion = 1, .LLRPStatus = Ok()})
                    ' The client must acknowledge this keepalive with the same ID 77, which the
                    ' test checks as Seen(1).
                    Send(Stream, New KEEPALIVE(77))
                    Seen.Add(ReadMessage(Stream))
                End Using
            End Sub)
        Reader.Start()
        Dim Comm As New LLRPComm()
        Assert.True(Comm.ConnectAndWait("127.0.0.1", Port))
        Dim Current, Supported As UShort
        ' Supported being 1 proves the client matched the reply by message ID and skipped the one
        ' with ID + 100.
        Assert.True(Comm.GetSupportedVersion(Current, Supported))
        Assert.Equal(1US, Supported)
        ' The thread finishing within 5 seconds means it received the keepalive acknowledgement.
        Assert.True(Reader.Join(5000))
        Assert.IsType(Of GET_SUPPORTED_VERSION)(Seen(0))
        Assert.IsType(Of KEEPALIVE_ACK)(Seen(1))
        Assert.Equal(77UI, Seen(1).MessageID)
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub LLRPCommTellsTheLinkStatusAndGoesOnAfterAReport()
        Dim Port As Integer = GalaxyTRACKAIMTests.FreePort()
        Dim TagFile As String = IO.Path.GetTempFileName()
        Using New LLRPReader.ReaderServer(TagFile, Port)
            Dim Comm As New LLRPComm()
            Dim Changes As New List(Of Boolean)
            AddHandler Comm.ConnectionStatusChanged, Sub(s, IsConnected) Changes.Add(IsConnected)
            Assert.True(Comm.ConnectAndWait("127.0.0.1", Port))
            ' GetReport must succeed and leave the link usable for the version request that
            ' follows.
            Assert.True(Comm.GetReport())
            Dim Current, Supported As UShort
            Assert.True(Comm.GetSupportedVersion(Current, Supported))
            Comm.Disconnect()
            ' Exactly one True on connect and one False on disconnect; a repeated event would fail
            ' the comparison.
            Assert.Equal({True, False}, Changes)
        End Using
    End Sub

    Private Shared Sub Send(ByVal Stream As NetworkStream, ByVal Msg As Message)
        Dim Bytes As Byte() = Msg.Encode()
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Shared Function ReadMessage(ByVal Stream As NetworkStream) As Message
        Dim Header As Byte() = ReadExactly(Stream, 10)
        ' Bytes 2 to 5 hold the big-endian total length, header included. For example, 00 00 00 0A
        ' gives 10, so a message with no body reads 0 further bytes.
        Dim Length As Integer = (CInt(Header(2)) << 24) Or (CInt(Header(3)) << 16) Or (CInt(Header(4)) << 8) Or Header(5)
        ' Header and body are joined, so Parse sees the whole message.
        Return MessageFactory.Parse(Header.Concat(ReadExactly(Stream, Length - 10)).ToArray())
    End Function

    ''' <summary>
    ''' Loops because Read may return fewer bytes than asked for. A return of 0 means the peer
    ''' closed, which throws rather than handing back a short buffer.
    ''' </summary>
    Private Shared Function ReadExactly(ByVal Stream As NetworkStream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Got As Integer = 0
        While Got < Count
            Dim N As Integer = Stream.Read(Buffer, Got, Count - Got)
            If N = 0 Then Throw New IO.EndOfStreamException()
            Got += N
        End While
        Return Buffer
    End Function
End Class
