Imports RenleTro.RFID.EPCglobal.LLRP
Imports Moto = RenleTro.RFID.Motorola.LLRP

''' <summary>004: Motorola's custom messages and parameters parse through 001's factories once registered.</summary>
Public Class MotorolaLLRPTests

    Public Sub New()
        Moto.MessageFactory.Register()
        Moto.ParameterFactory.Register()
    End Sub

    <Fact>
    Public Sub MotorolaMessageAndParameterComeBackAsTheirClasses()
        Dim Purge As New Moto.MOTO_PURGE_TAGS(42, True)
        Dim Back As Message = MessageFactory.Parse(Purge.Encode())
        Assert.IsType(Of Moto.MOTO_PURGE_TAGS)(Back)
        Assert.True(DirectCast(Back, Moto.MOTO_PURGE_TAGS).PurgeEventListOnly)
        Assert.Equal(Purge.Encode(), Back.Encode())

        Dim Caps As New Moto.MotoGeneralCapabilities(3, False, True, False)
        Dim Param As Parameter = ParameterFactory.ParseOne(New BinaryReader(Caps.Encode()))
        Dim CapsBack As Moto.MotoGeneralCapabilities = Assert.IsType(Of Moto.MotoGeneralCapabilities)(Param)
        Assert.Equal(3UI, CapsBack.Version)
        Assert.Equal(Caps.Encode(), CapsBack.Encode())
    End Sub

    <Fact>
    Public Sub OtherVendorsCustomMessageStaysUnknown()
        Dim Other As New UNKNOWN_CUSTOM_MESSAGE(7) With {.EncodedVendorIdentifier = 99, .EncodedMessageSubtype = 3, .Payload = New Byte() {1, 2}}
        Dim Back As Message = MessageFactory.Parse(Other.Encode())
        Assert.IsType(Of UNKNOWN_CUSTOM_MESSAGE)(Back)
        Assert.Equal(Other.Encode(), Back.Encode())
    End Sub

    <Fact>
    Public Sub GeneralCapabilitiesFlagsRoundTripIndependently()
        For Each Flags In {({True, False, False}), ({False, True, False}), ({False, False, True})}
            Dim Caps As New Moto.MotoGeneralCapabilities(1, Flags(0), Flags(1), Flags(2))
            Dim Bytes As Byte() = Caps.Encode()
            Assert.Equal(CByte(If(Flags(0), &H80, 0) Or If(Flags(1), &H40, 0) Or If(Flags(2), &H20, 0)), Bytes(Bytes.Length - 1))
            Dim Back = DirectCast(ParameterFactory.ParseOne(New BinaryReader(Bytes)), Moto.MotoGeneralCapabilities)
            Assert.Equal(Flags, {Back.CanReportGeneralCustomParameter, Back.CanReportReaderHardwarePartNumber, Back.CanReportRadioVersion})
        Next
    End Sub
End Class
