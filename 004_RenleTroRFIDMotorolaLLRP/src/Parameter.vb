' Decodes, encodes and names Motorola vendor-specific LLRP custom parameters.
' ParameterFactory.Register hands ParseCustomParameter to the library's parameter factory. That
' function peeks the vendor and subtype without consuming bytes, then builds the matching class
' from the reader. Every concrete class inherits MotoCustomParameter, whose ParseDataFrom consumes
' and checks the vendor and subtype before passing the remaining byte count to the class's own
' ParseCustomDataFrom. Each class also reports a fixed CustomDataSize, writes the same bytes back
' in EncodeCustomDataInto and lists its fields to XML.
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP


Public NotInheritable Class ParameterFactory

    ''' <summary>
    ''' Registers ParseCustomParameter as a callback with the library's factory of the same name,
    ''' which is why the call spells out the full namespace instead of resolving to this class.
    ''' </summary>
    Public Shared Sub Register()
        Call RenleTro.RFID.EPCglobal.LLRP.ParameterFactory.RegisterCustomParameters(AddressOf ParseCustomParameter)
    End Sub


    ''' <summary>
    ''' Returns a parsed parameter when the next parameter has vendor 161 and its subtype matches
    ''' one of the classes below, otherwise Nothing. Only the chosen constructor consumes bytes, so
    ''' the reader moves only when an object is returned.
    ''' </summary>
    Public Shared Function ParseCustomParameter(ByVal br As BinaryReader) As CustomParameter

        Dim ParameterType, ParameterSubtype As UInteger
        Call CustomParameter.PeekParameterInfo(br, ParameterType, ParameterSubtype)

        ' PeekParameterInfo hands back the vendor identifier here. Only Motorola's custom
        ' parameters are handled; anything else yields Nothing before any byte is read.
        If ParameterType <> MotoCustomParameter._VendorIdentifier Then Return Nothing

        ' we've peeked at it, but stream is in the same state

        Select Case ParameterSubtype

            ' Each case compares against the class's own _ParameterSubtype constant, so a subtype
            ' value is defined in one place. For example, a peeked subtype of 50 selects
            ' MotoGeneralRequestCapabilities and 1 selects MotoGeneralCapabilities. A new
            ' parameter class needs a case here and in LookupCustomTypeName.
            Case MotoGeneralRequestCapabilities._ParameterSubtype
                Return New MotoGeneralRequestCapabilities(br)

            Case MotoGeneralCapabilities._ParameterSubtype
                Return New MotoGeneralCapabilities(br)

            Case MotoAutonomousCapabilities._ParameterSubtype
                Return New MotoAutonomousCapabilities(br)

            Case MotoTagEventsGenerationCapabilities._ParameterSubtype
                Return New MotoTagEventsGenerationCapabilities(br)

            Case MotoLocationCapabilities._ParameterSubtype
                Return New MotoLocationCapabilities(br)

            Case MotoFilterCapabilities._ParameterSubtype
                Return New MotoFilterCapabilities(br)

            Case MotoPersistenceCapabilities._ParameterSubtype
                Return New MotoPersistenceCapabilities(br)

            Case MotoGeneralGetParams._ParameterSubtype
                Return New MotoGeneralGetParams(br)

            Case MotoRadioPowerState._ParameterSubtype
                Return New MotoRadioPowerState(br)

            Case MotoRadioUpdateStatusInfo._ParameterSubtype
                Return New MotoRadioUpdateStatusInfo(br)

            Case MotoRadioDutyCycle._ParameterSubtype
                Return New MotoRadioDutyCycle(br)

            Case MotoRadioDutyCycleTable._ParameterSubtype
                Return New MotoRadioDutyCycleTable(br)

            Case MotoVersion._ParameterSubtype
                Return New MotoVersion(br)

            Case MotoVersionList._ParameterSubtype
                Return New MotoVersionList(br)

            Case MotoFilterRule._ParameterSubtype
                Return New MotoFilterRule(br)

            Case MotoFilterTimeOfDay._ParameterSubtype
                Return New MotoFilterTimeOfDay(br)

            Case MotoFilterTimeRange._ParameterSubtype
                Return New MotoFilterTimeRange(br)

            Case MotoUTCTimestamp._ParameterSubtype
                Return New MotoUTCTimestamp(br)

            Case MotoFilterRSSIRange._ParameterSubtype
                Return New MotoFilterRSSIRange(br)

            Case MotoFindItem._ParameterSubtype
                Return New MotoFindItem(br)

            Case MotoLocationResult._ParameterSubtype
                Return New MotoLocationResult(br)

            Case MotoAutonomousState._ParameterSubtype
                Return New MotoAutonomousState(br)

            Case MotoTagEventSelector._ParameterSubtype
                Return New MotoTagEventSelector(br)

            Case MotoTagReportMode._ParameterSubtype
                Return New MotoTagReportMode(br)

            Case MotoFilterList._ParameterSubtype
                Return New MotoFilterList(br)

            Case MotoPersistenceSaveParams._ParameterSubtype
                Return New MotoPersistenceSaveParams(br)

            Case MotoDefaultSpec._ParameterSubtype
                Return New MotoDefaultSpec(br)

            Case MotoTagEventList._ParameterSubtype
                Return New MotoTagEventList(br)

            Case MotoTagEventEntry._ParameterSubtype
                Return New MotoTagEventEntry(br)

            Case MotoC1G2LLRPCapabilities._ParameterSubtype
                Return New MotoC1G2LLRPCapabilities(br)

            Case MotoC1G2ExtendedPC._ParameterSubtype
                Return New MotoC1G2ExtendedPC(br)

            Case MotoC1G2Recommission._ParameterSubtype
                Return New MotoC1G2Recommission(br)

            Case MotoC1G2RecommissionOpSpecResult._ParameterSubtype
                Return New MotoC1G2RecommissionOpSpecResult(br)

            Case MotoC1G2BlockPermalock._ParameterSubtype
                Return New MotoC1G2BlockPermalock(br)

            Case MotoC1G2BlockPermalockOpSpecResult._ParameterSubtype
                Return New MotoC1G2BlockPermalockOpSpecResult(br)


        End Select

        ' A Motorola parameter with an unrecognised subtype ends up here and gets Nothing, with
        ' the stream still at the parameter's start.
        Return Nothing

    End Function


    ''' <summary>
    ''' Maps a subtype to its class's _Name. The vendor is not checked here, so the subtype is only
    ''' meaningful when the caller already knows the parameter is Motorola's. The cases mirror
    ''' ParseCustomParameter.
    ''' </summary>
    Public Shared Function LookupCustomTypeName(ByVal ParameterSubtype As UInteger) As String

        Select Case ParameterSubtype

            Case MotoGeneralRequestCapabilities._ParameterSubtype
                Return MotoGeneralRequestCapabilities._Name

            Case MotoGeneralCapabilities._ParameterSubtype
                Return MotoGeneralCapabilities._Name

            Case MotoAutonomousCapabilities._ParameterSubtype
                Return MotoAutonomousCapabilities._Name

            Case MotoTagEventsGenerationCapabilities._ParameterSubtype
                Return MotoTagEventsGenerationCapabilities._Name

            Case MotoLocationCapabilities._ParameterSubtype
                Return MotoLocationCapabilities._Name

            Case MotoFilterCapabilities._ParameterSubtype
                Return MotoFilterCapabilities._Name

            Case MotoPersistenceCapabilities._ParameterSubtype
                Return MotoPersistenceCapabilities._Name

            Case MotoGeneralGetParams._ParameterSubtype
                Return MotoGeneralGetParams._Name

            Case MotoRadioPowerState._ParameterSubtype
                Return MotoRadioPowerState._Name

            Case MotoRadioUpdateStatusInfo._ParameterSubtype
                Return MotoRadioUpdateStatusInfo._Name

            Case MotoRadioDutyCycle._ParameterSubtype
                Return MotoRadioDutyCycle._Name

            Case MotoRadioDutyCycleTable._ParameterSubtype
                Return MotoRadioDutyCycleTable._Name

            Case MotoVersion._ParameterSubtype
                Return MotoVersion._Name

            Case MotoVersionList._ParameterSubtype
                Return MotoVersionList._Name

            Case MotoFilterRule._ParameterSubtype
                Return MotoFilterRule._Name

            Case MotoFilterTimeOfDay._ParameterSubtype
                Return MotoFilterTimeOfDay._Name

            Case MotoFilterTimeRange._ParameterSubtype
                Return MotoFilterTimeRange._Name

            Case MotoUTCTimestamp._ParameterSubtype
                Return MotoUTCTimestamp._Name

            Case MotoFilterRSSIRange._ParameterSubtype
                Return MotoFilterRSSIRange._Name

            Case MotoFindItem._ParameterSubtype
                Return MotoFindItem._Name

            Case MotoLocationResult._ParameterSubtype
                Return MotoLocationResult._Name

            Case MotoAutonomousState._ParameterSubtype
                Return MotoAutonomousState._Name

            Case MotoTagEventSelector._ParameterSubtype
                Return MotoTagEventSelector._Name

            Case MotoTagReportMode._ParameterSubtype
                Return MotoTagReportMode._Name

            Case MotoFilterList._ParameterSubtype
                Return MotoFilterList._Name

            Case MotoPersistenceSaveParams._ParameterSubtype
                Return MotoPersistenceSaveParams._Name

            Case MotoDefaultSpec._ParameterSubtype
                Return MotoDefaultSpec._Name

            Case MotoTagEventList._ParameterSubtype
                Return MotoTagEventList._Name

            Case MotoTagEventEntry._ParameterSubtype
                Return MotoTagEventEntry._Name

            Case MotoC1G2LLRPCapabilities._ParameterSubtype
                Return MotoC1G2LLRPCapabilities._Name

            Case MotoC1G2ExtendedPC._ParameterSubtype
                Return MotoC1G2ExtendedPC._Name

            Case MotoC1G2Recommission._ParameterSubtype
                Return MotoC1G2Recommission._Name

            Case MotoC1G2RecommissionOpSpecResult._ParameterSubtype
                Return MotoC1G2RecommissionOpSpecResult._Name

            Case MotoC1G2BlockPermalock._ParameterSubtype
                Return MotoC1G2BlockPermalock._Name

            Case MotoC1G2BlockPermalockOpSpecResult._ParameterSubtype
                Return MotoC1G2BlockPermalockOpSpecResult._Name


        End Select

        ' An unknown subtype gives Nothing rather than a placeholder name.
        Return Nothing

    End Function

End Class



''' <summary>
''' Base for every Motorola parameter. It supplies the vendor identifier, vendor name and namespace,
''' and handles the eight header bytes (vendor and subtype) that all of them share, so subclasses
''' parse only their own payload.
''' </summary>
Public MustInherit Class MotoCustomParameter
    Inherits CustomParameter

    ''' <summary>
    ''' Compared against the peeked vendor in ParseCustomParameter and against the first UInt32 read
    ''' in ParseDataFrom.
    ''' </summary>
    Protected Friend Const _VendorIdentifier As UInteger = 161 ' (0xA1)
    Protected Friend Const _VendorName As String = "Motorola"
    Protected Friend Const _Namespace As String = "Motorola"

    Public Overrides ReadOnly Property VendorIdentifier() As UInteger
        Get
            Return _VendorIdentifier
        End Get
    End Property

    Public Overrides ReadOnly Property VendorName() As String
        Get
            Return _VendorName
        End Get
    End Property

    Public Overrides ReadOnly Property [Namespace]() As String
        Get
            Return _Namespace
        End Get
    End Property

    ''' <summary>
    ''' DataSize counts the vendor and subtype fields as well as the payload. Both fields are
    ''' consumed and checked here, and only the remainder is handed to ParseCustomDataFrom.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

        Dim StartPosition As Long = br.Position

        Dim VendorID As UInteger = br.ReadUInt32
        ' A mismatch throws, because the bytes that follow would otherwise be read with another
        ' vendor's layout.
        If VendorID <> VendorIdentifier Then Throw New Exception(String.Format("Wrong Vendor ID in custom parameter (found: {0}, expected: {1})", VendorID, VendorIdentifier))

        Dim Subtype As UInteger = br.ReadUInt32
        ' ParameterSubtype is the overriding class's value. So building MotoGeneralCapabilities
        ' from a stream whose subtype is 50 throws here.
        If Subtype <> ParameterSubtype Then Throw New Exception(String.Format("Wrong Subtype in custom parameter (found: {0}, expected: {1})", Subtype, ParameterSubtype))

        ' Subtracts the bytes actually read, measured from the reader's position, rather than a
        ' fixed 8. For example, a DataSize of 13 leaves 5, the payload size of
        ' MotoGeneralCapabilities.
        Dim NewDataSize As UShort = CUShort(DataSize - (br.Position - StartPosition))

        Call ParseCustomDataFrom(br, NewDataSize)

    End Sub


End Class


''' <summary>
''' Subtype 50, whose one-byte payload names the capabilities being requested.
''' </summary>
Public Class MotoGeneralRequestCapabilities
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoGeneralRequestCapabilities"
    Protected Friend Const _ParameterSubtype As UInteger = 50 ' (0x32)

    Public RequestedData As MotoRequestedCapabilities

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal RequestedData As MotoRequestedCapabilities)
        MyBase.New()
        Me.RequestedData = RequestedData
    End Sub

    ''' <summary>
    ''' Used by ParseCustomParameter. ParseFrom is inherited and fills RequestedData from the
    ''' stream.
    ''' </summary>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        Call ParseFrom(br)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return _ParameterSubtype
        End Get
    End Property

    ''' <summary>
    ''' Must equal the bytes EncodeCustomDataInto writes: the single RequestedData byte.
    ''' </summary>
    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        ' The whole payload is one byte, converted to MotoRequestedCapabilities.
        ' EncodeCustomDataInto turns it back with CByte, so the value round-trips.
        RequestedData = CType(br.ReadByte(), MotoRequestedCapabilities)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(CByte(RequestedData))
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Call Misc.WriteFieldTo(xw, "RequestedData", RequestedData)
    End Sub

End Class


''' <summary>
''' Subtype 1: a 32-bit version followed by one flags byte, five bytes in all.
''' </summary>
Public Class MotoGeneralCapabilities
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoGeneralCapabilities"
    Protected Friend Const _ParameterSubtype As UInteger = 1 ' (0x1)

    Public Version As UInteger
    Public CanReportGeneralCustomParameter As Boolean
    Public CanReportReaderHardwarePartNumber As Boolean
    Public CanReportRadioVersion As Boolean
    ''' <summary>
    ''' Holds the five low bits of the flags byte that carry no named flag. Keeping them lets a
    ''' parsed value encode back to the same byte.
    ''' </summary>
    Public Reserved As Byte

    Public Sub New()
        MyBase.New()
        Version = 0
        CanReportGeneralCustomParameter = False
        CanReportReaderHardwarePartNumber = False
        CanReportRadioVersion = False
        Reserved = 0
    End Sub

    ''' <summary>
    ''' Reserved is not a parameter here and stays at its default of 0.
    ''' </summary>
    Public Sub New(ByVal Version As UInteger, ByVal CanReportGeneralCustomParameter As Boolean, ByVal CanReportReaderHardwarePartNumber As Boolean, ByVal CanReportRadioVersion As Boolean)
        MyBase.New()
        Me.Version = Version
        Me.CanReportGeneralCustomParameter = CanReportGeneralCustomParameter
        Me.CanReportReaderHardwarePartNumber = CanReportReaderHardwarePartNumber
        Me.CanReportRadioVersion = CanReportRadioVersion

    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        Call ParseFrom(br)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return _ParameterSubtype
        End Get
    End Property

    ''' <summary>
    ''' Four bytes of Version plus the one flags byte. This must match what EncodeCustomDataInto
    ''' writes.
    ''' </summary>
    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Reads the version, then splits the flags byte. The three flags come from bit positions 7, 6
    ''' and 5 as Misc numbers them, and the rest is masked into Reserved.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)

        Version = br.ReadUInt32

        Dim b As Byte = br.ReadByte()
        CanReportGeneralCustomParameter = Misc.TestBit(b, 7)
        CanReportReaderHardwarePartNumber = Misc.TestBit(b, 6)
        CanReportRadioVersion = Misc.TestBit(b, 5)
        ' &H1F keeps the low five bits. A flags byte of &HA3 gives Reserved = &H03.
        Reserved = CByte(b And &H1F)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' Written first to match the read order in ParseCustomDataFrom.
        bw.Write(Version)

        ' Starts from zero so that only the three flags and the masked Reserved bits end up set.
        Dim b As Byte = 0
        Misc.SetBit(b, 7, CanReportGeneralCustomParameter)
        Misc.SetBit(b, 6, CanReportReaderHardwarePartNumber)
        Misc.SetBit(b, 5, CanReportRadioVersion)
        ' Masking again stops a Reserved value above &H1F from overwriting the flag bits. For
        ' example, Reserved = &HFF contributes only &H1F.
        b = b Or CByte(Reserved And &H1F)
        bw.Write(b)
    End Sub

    ''' <summary>
    ''' Reserved is not written to the XML; only the version and the three named flags appear.
    ''' </summary>
    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)

        Call Misc.WriteFieldTo(xw, "Version", Version)
        Call Misc.WriteFieldTo(xw, "CanReportGeneralCustomParameter", CanReportGeneralCustomParameter)
        Call Misc.WriteFieldTo(xw, "CanReportReaderHardwarePartNumber", CanReportReaderHardwarePartNumber)
        Call Misc.WriteFieldTo(xw, "CanReportRadioVersion", CanReportRadioVersion)
    End Sub

End Class
