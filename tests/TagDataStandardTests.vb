Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>001 TDS: tag URIs encode to the standard's words and decode back through the factories.</summary>
Public Class TagDataStandardTests

    ''' <summary>
    ''' Splits hex into 16-bit words, four digits at a time. For example, 24 digits give six words,
    ''' the first of 3074257B... being &amp;H3074, and any trailing partial group is dropped.
    ''' </summary>
    Private Shared Function Words(ByVal Hex As String) As UShort()
        Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(I) Convert.ToUInt16(Hex.Substring(I * 4, 4), 16)).ToArray()
    End Function

    <Theory>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.812345.6789", "3074257BF7194E4000001A85", GetType(SGTIN96))>
    <InlineData("urn:epc:tag:sscc-96:3.0614141.1234567890", "3174257BF4499602D2000000", GetType(SSCC96))>
    <InlineData("urn:epc:tag:sgln-96:3.0614141.12345.400", "3274257BF460720000000190", GetType(SGLN96))>
    <InlineData("urn:epc:tag:grai-96:3.0614141.12345.400", "3374257BF40C0E4000000190", GetType(GRAI96))>
    <InlineData("urn:epc:tag:giai-96:3.0614141.5678", "3474257BF40000000000162E", GetType(GIAI96))>
    <InlineData("urn:epc:tag:gid-96:31415.271828.1414", "350007AB70425D4000000586", GetType(GID96))>
    Public Sub TagUriEncodesToTheStandardsWordsAndDecodesBack(ByVal Uri As String, ByVal Hex As String, ByVal Scheme As Type)
        ' Each case goes from URI to tag, from tag to words, and from words back to a tag through
        ' a second factory. The scheme, URI and full data must all survive the round trip.
        Dim Tag As EPCTag = EPCTagFactory.ParseUri(Uri)
        Assert.IsType(Scheme, Tag)
        Assert.Equal(Hex, String.Concat(Tag.GetEPCData().Select(Function(W) W.ToString("X4"))))
        ' All six schemes are 96 bits, which is six words, so each gets the same protocol control
        ' word &H3000.
        Assert.Equal(CUShort(&H3000), Tag.ProtocolControl)
        Dim Back As EPCEncoding = EPCEncodingFactory.Create(Tag.ProtocolControl, Tag.GetEPCData())
        Assert.IsType(Scheme, Back)
        Assert.Equal(Uri, Back.GetTagUriString())
        Assert.Equal(Tag.GetFullData(), Back.GetFullData())
        ' LLRP sends the words big-endian.
        Assert.Equal(New Byte() {&H30, 0, CByte(Tag.GetEPCData()(0) >> 8)}, Back.GetFullDataAsBytes().Take(3).ToArray())
    End Sub

    ''' <summary>
    ''' Claims only PCs carrying AFI &amp;H42 and keeps the tag it built, so the test can check that
    ''' the factory's exact object was returned. It parses no URIs.
    ''' </summary>
    Private Class CountingSubFactory
        Inherits NonEPCTagSubFactory
        Public Claimed As NonEPCTag
        Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
            ' The overload without a bit count passes -1, which the other overload ignores because
            ' it always builds a 96-bit tag.
            Return Create(-1, Gen2PC, EPCData)
        End Function
        Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
            If Functions.GetAFIFromPC(Gen2PC) <> &H42 Then Return Nothing
            Claimed = New NonEPCTag(96, Gen2PC, EPCData)
            Return Claimed
        End Function
        Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            Return Nothing
        End Function
        Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
            Return AFI = &H42
        End Function
        Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub NonEpcPcGoesToARegisteredSubFactoryElseToNonEPCTag()
        ' The PC packs the length in words into its top five bits, the toggle into bit 8 and the
        ' AFI into the low byte. Six words give &H3000, the toggle &H100 and AFI 8, which together
        ' make &H3108.
        Assert.Equal(CUShort(&H3108), Functions.EncodeProtocolControl(6, True, 8))
        Assert.Equal(CByte(8), Functions.GetAFIFromPC(&H3108))
        Assert.True(Functions.GetNSIToggleBitFromPC(&H3108))
        ' &H3400 has bit 8 clear, so its toggle reads False.
        Assert.False(Functions.GetNSIToggleBitFromPC(&H3400))
        Dim Factory As New CountingSubFactory()
        ' The registration is process-wide, so the Finally unregisters it even when an assertion
        ' fails, keeping it out of other tests.
        NonEPCTagFactory.Register(Factory)
        Try
            ' AFI &H42 goes to the test factory. AFI 7, which no factory claims, falls back to a
            ' plain NonEPCTag of six words, 96 bits.
            Dim Claimed = EPCEncodingFactory.Create(&H3142US, Words("0102030405060708090A0B0C"))
            Assert.Same(Factory.Claimed, Claimed)
            Dim Unclaimed = EPCEncodingFactory.Create(&H3107US, Words("0102030405060708090A0B0C"))
            Assert.IsType(Of NonEPCTag)(Unclaimed)
            Assert.Equal(96, Unclaimed.NumBits)
            Assert.Equal(CByte(7), Unclaimed.AFI)
        Finally
            NonEPCTagFactory.UnregisterNonEPCTagFactory(Factory)
        End Try
    End Sub

    <Fact>
    Public Sub HexAndRawUriParseBack()
        ' The PC.EPC hex form parses to SGTIN96 and formats back unchanged. A raw URI carries the
        ' bit count and the hex, and a non-EPC one also carries the AFI, here x07, so both rebuild
        ' the same full data.
        Dim Sgtin As EPCEncoding = EPCEncodingFactory.Parse("3000.3074257BF7194E4000001A85")
        Assert.IsType(Of SGTIN96)(Sgtin)
        Assert.Equal(6789UL, CType(Sgtin, SGTIN96).SerialNumber)
        Assert.Equal("3000.3074257BF7194E4000001A85", Sgtin.GetHexStringFull())
        Assert.IsType(Of SGTIN96)(EPCEncodingFactory.TryConvertTagDataToEPCEncoding(&H3000, Words("3074257BF7194E4000001A85")))
        Dim Raw As String = Sgtin.GetRawUriString()
        Assert.Equal("urn:epc:raw:96.x3074257BF7194E4000001A85", Raw)
        Assert.IsType(Of SGTIN96)(EPCEncodingFactory.ParseRawUri(Raw))
        Dim NonEpc = EPCEncodingFactory.Create(&H3107US, Words("0102030405060708090A0B0C"))
        Dim NonEpcRaw As String = NonEpc.GetRawUriString()
        Assert.Equal("urn:epc:raw:96.x07.x0102030405060708090A0B0C", NonEpcRaw)
        Assert.Equal(NonEpc.GetFullData(), EPCEncodingFactory.ParseRawUri(NonEpcRaw).GetFullData())
        ' EPCBitSet keeps the width it was given: five hex digits give 20 set bits, which Flip
        ' clears and Set restores.
        Assert.Equal(New EPCBitSet(New UShort() {&HFFFF, &HFFFF}).Count, 32)
        Dim Twenty As EPCBitSet = EPCBitSet.ParseHex("FFFFF")
        Assert.Equal(20, Twenty.Count)
        Twenty.Flip()
        Assert.Equal(0, Twenty.Count)
        Twenty.Set()
        Assert.Equal(20, Twenty.Count)
        ' CompareTo orders by value, so 10000 exceeds 0FFFF. Shifting 20 set bits right by 4
        ' leaves 16 set bits, equal to 0FFFF.
        Assert.True(EPCBitSet.ParseHex("10000").CompareTo(EPCBitSet.ParseHex("0FFFF")) > 0)
        Assert.Equal(0, (Twenty >> 4).CompareTo(EPCBitSet.ParseHex("0FFFF")))
        Dim Shrunk As EPCBitSet = EPCBitSet.ParseHex("FFFFFFFF")
        ' Resizing 32 set bits to 20 leaves 20 set bits, equal to Twenty.
        Shrunk.Resize(20)
        Assert.Equal(0, Shrunk.CompareTo(Twenty))
        ' A shift of 48 on a 20-bit set clears every bit, in either direction.
        Twenty.LeftShift(48)
        Assert.False(Twenty.Any)
        Shrunk.RightShift(48)
        Assert.False(Shrunk.Any)
        ' PC &H800 declares a one-word EPC, so the single word 1234 still converts to an encoding.
        Assert.NotNull(EPCEncodingFactory.TryConvertTagDataToEPCEncoding(&H800, Words("1234")))
    End Sub

    <Fact>
    Public Sub MalformedOutOfRangeAndUnknownTagsAreRefused()
        ' A URI missing the dash before the bit count, and an unknown scheme, are refused with
        ' ArgumentException. Out-of-range field values below may fail with any exception type.
        Assert.Throws(Of ArgumentException)(Function() EPCTagFactory.ParseUri("urn:epc:tag:sgtin96"))
        Assert.Throws(Of ArgumentException)(Function() EPCTagFactory.ParseUri("urn:epc:tag:xyz-96:1.2.3"))
        ' A filter value of 8 does not fit the three-bit filter field. 274877906944 is 2 to the
        ' 38th, one past the largest 38-bit serial.
        Assert.ThrowsAny(Of Exception)(Function() EPCTagFactory.ParseUri("urn:epc:tag:sgtin-96:8.0614141.812345.6789"))
        Assert.ThrowsAny(Of Exception)(Function() New SGTIN96(1, 5, 0UL, 0UL, 274877906944UL))
        ' Bad words do not throw. An unknown header gives UndefinedEPCTag, while a recognised
        ' header with a body the decoder rejects gives InvalidEPCTag.
        Dim Unknown = EPCEncodingFactory.Create(&H3000US, Words("FF0000000000000000000000"))
        Assert.IsType(Of UndefinedEPCTag)(Unknown)
        Dim Bad = EPCEncodingFactory.Create(&H3000US, Words("30FF00000000000000000000"))
        Assert.IsType(Of InvalidEPCTag)(Bad)
        ' TryParse reports unparsable text by returning False instead of throwing.
        Assert.False(EPCEncodingFactory.TryParse("not a tag", Nothing))
    End Sub
End Class
