Imports RenleTro.RFID.EPCglobal.LLRP
Imports Moto = RenleTro.RFID.Motorola.LLRP

''' <summary>004: Motorola's custom messages and parameters parse through 001's factories once registered.</summary>
Public Class MotorolaLLRPTests

    ''' <summary>
    ''' Each test parses through the generic MessageFactory and ParameterFactory, so the Moto types
    ''' are registered with them first. xUnit builds a new instance for every test, so this runs
    ''' before each one.
    ''' </summary>
    Public Sub New()
        Moto.MessageFactory.Register()
        Moto.ParameterFactory.Register()
    End Sub

    <Fact>
    Public Sub MotorolaMessageAndParameterComeBackAsTheirClasses()
        Dim Purge As New Moto.MOTO_PURGE_TAGS(42, True)
        ' The round trip must give back the Moto class itself with its flag intact, and
        ' re-encoding must reproduce the same bytes, so no field is lost on the way.
        Dim Back As Message = MessageFactory.Parse(Purge.Encode())
        Assert.IsType(Of Moto.MOTO_PURGE_TAGS)(Back)
        Assert.True(DirectCast(Back, Moto.MOTO_PURGE_TAGS).PurgeEventListOnly)
        Assert.Equal(Purge.Encode(), Back.Encode())

        Dim Caps As New Moto.MotoGeneralCapabilities(3, False, True, False)
        ' ParseOne reads one parameter from the stream. The result is checked for its type, for
        ' the version passed to the constructor, and for byte-identical re-encoding.
        Dim Param As Parameter = ParameterFactory.ParseOne(New BinaryReader(Caps.Encode()))
        Dim CapsBack As Moto.MotoGeneralCapabilities = Assert.IsType(Of Moto.MotoGeneralCapabilities)(Param)
        Assert.Equal(3UI, CapsBack.Version)
        Assert.Equal(Caps.Encode(), CapsBack.Encode())
    End Sub

    <Fact>
    Public Sub EachMessageAndParameterParsesTheBytesItEncodes()
        Dim Notify As New Moto.MOTO_TAG_EVENT_NOTIFY(9)
        Dim NotifyBytes As Byte() = Notify.Encode()
        ' The Length the message reports must equal the encoded byte count, because the LLRP
        ' header length tells a parser where the message ends.
        Assert.Equal(CInt(Notify.Length), NotifyBytes.Length)
        Assert.Equal(NotifyBytes, MessageFactory.Parse(NotifyBytes).Encode())
        Dim TimeRange As New Moto.MotoFilterTimeRange(Moto.MotoTimeFormat.UTC_Timestamp, Moto.MotoMatch.Within_Range)
        TimeRange.SubParameters.Add(New Moto.MotoUTCTimestamp(1UL))
        TimeRange.SubParameters.Add(New Moto.MotoUTCTimestamp(2UL))
        Dim RSSIRange As New Moto.MotoFilterRSSIRange() With {.Reserved = 5}
        RSSIRange.SubParameters.Add(New Moto.MotoUTCTimestamp(3UL))
        Dim Permalock As New Moto.MotoC1G2BlockPermalockOpSpecResult() With {.OpSpecID = 4, .Status = New List(Of UShort) From {&HFF00}}
        Dim AccessPassword As UInteger = &H12345678UI
        ' The list mixes plain fields, word lists and nested sub-parameters (two timestamps in
        ' TimeRange, one in RSSIRange), so each encoding path is round-tripped.
        For Each Param As Parameter In {New Moto.MotoC1G2LLRPCapabilities(True, False, True, False, True) With {.Version = 2}, Permalock, TimeRange, RSSIRange, New Moto.MotoFindItem(2) With {.Mode = 1, .ModeParam = 3},
                                          New Moto.MotoC1G2BlockPermalock(5, AccessPassword, C1G2MemoryBank.UserMemory, True, 0, 1, New List(Of UShort) From {&HFFFF})}
            Dim Bytes As Byte() = Param.Encode()
            ' A sentinel byte &HAA is appended after each encoding. Reading it back right after
            ' ParseOne proves the parser consumed exactly the parameter's own bytes, no more and
            ' no less.
            Dim Reader As New BinaryReader(Bytes.Concat({CByte(&HAA)}).ToArray())
            Dim Back As Parameter = ParameterFactory.ParseOne(Reader)
            Assert.IsType(Param.GetType(), Back)
            Assert.Equal(Bytes, Back.Encode())
            Assert.Equal(CByte(&HAA), Reader.ReadByte())
        Next
    End Sub

    <Fact>
    Public Sub OtherVendorsCustomMessageStaysUnknown()
        ' Vendor identifier 99 has no registration, so parsing keeps the generic
        ' UNKNOWN_CUSTOM_MESSAGE, and its subtype and payload must survive byte for byte.
        Dim Other As New UNKNOWN_CUSTOM_MESSAGE(7) With {.EncodedVendorIdentifier = 99, .EncodedMessageSubtype = 3, .Payload = New Byte() {1, 2}}
        Dim Back As Message = MessageFactory.Parse(Other.Encode())
        Assert.IsType(Of UNKNOWN_CUSTOM_MESSAGE)(Back)
        Assert.Equal(Other.Encode(), Back.Encode())
    End Sub

    <Fact>
    Public Sub GeneralCapabilitiesFlagsRoundTripIndependently()
        ' One flag is set per pass so a swapped bit would show. The flags sit in the top three
        ' bits of the last byte, so False, True, False must give &H40.
        For Each Flags In {({True, False, False}), ({False, True, False}), ({False, False, True})}
            Dim Caps As New Moto.MotoGeneralCapabilities(1, Flags(0), Flags(1), Flags(2))
            Dim Bytes As Byte() = Caps.Encode()
            Assert.Equal(CByte(If(Flags(0), &H80, 0) Or If(Flags(1), &H40, 0) Or If(Flags(2), &H20, 0)), Bytes(Bytes.Length - 1))
            Dim Back = DirectCast(ParameterFactory.ParseOne(New BinaryReader(Bytes)), Moto.MotoGeneralCapabilities)
            Assert.Equal(Flags, {Back.CanReportGeneralCustomParameter, Back.CanReportReaderHardwarePartNumber, Back.CanReportRadioVersion})
        Next
    End Sub
End Class
