' Models a set of LLRP TLV parameters as plain objects. Each object can be read from a
' BinaryReader, written to a BinaryWriter, sized, and dumped to XML. Parsing goes through a
' Protected Friend constructor that passes the reader to the inherited ParseFrom, and each class
' supplies ParseDataFrom to read its own payload. EncodeDataInto writes the same fields in the
' same order, and DataSize must equal the number of bytes it writes. Where a fixed header is
' followed by a variable list of nested parameters, the bytes already consumed are subtracted from
' DataSize, and the remainder is handed to ParameterFactory.ParseAll.
#Region " Imports "
Imports System.IO
Imports RenleTro.RFID.EPCglobal.LLRP
Imports System.Xml
#End Region

Namespace LLRP


    '''<summary>Field-oriented representation of LLRP Capabilities TLV Parameter</summary>
    Public Class LLRPCapabilities
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' All fields stay at their defaults (False and zero), so code that builds a capabilities
        ''' parameter to send must fill in the limits itself.
        ''' </summary>
        Sub New()
        End Sub 'New
        ''' <summary>
        ''' Parsing path: ParseFrom drives the read, and the payload bytes are consumed by
        ''' ParseDataFrom in declaration order.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        ''' <summary>
        ''' Constant returned by Name; being Protected Friend, other code in the assembly can use it
        ''' without an instance.
        ''' </summary>
        Protected Friend Const _Name As String = "LLRPCapabilities"
        ''' <summary>
        ''' Wire type code returned by Type; each class in this file declares a different code.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 142
        Public CanDoRFSurvey As Boolean
        Public CanReportBufferFillWarning As Boolean
        Public SupportsClientRequestOpSpec As Boolean
        Public CanDoTagInventoryStateAwareSingulation As Boolean
        Public SupportsEventAndReportHolding As Boolean
        ''' <summary>
        ''' Holds only the low three bits of the first payload byte; parse and encode both mask it
        ''' to that width.
        ''' </summary>
        Public Reserved As Byte
        Public MaxNumPriority As Byte
        Public ClientRequestOpSpecTimeout As UInt16
        Public MaxNumROSpecs As UInt32
        Public MaxNumSpecsPerROSpec As UInt32
        Public MaxNumInventoryParameterSpecsPerAISpec As UInt32
        Public MaxNumAccessSpecs As UInt32
        Public MaxNumOpSpecsPerAccessSpec As UInt32
        Public Overrides ReadOnly Property Name() As String
            Get
                Return LLRPCapabilities._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return LLRPCapabilities._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' Fixed payload length: 1 flag byte + 1 MaxNumPriority byte + 2 bytes of timeout + 5
        ''' UInt32 limits (20 bytes) = 24. If a field is added or resized, this must change together
        ''' with EncodeDataInto.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 24
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' The layout has a fixed length, so the DataSize argument is not consulted; fields are
        ''' read strictly in wire order.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' byte: CanDoRFSurvey, CanReportBufferFillWarning, SupportsClientRequestOpSpec, CanDoTagInventoryStateAwareSingulation, SupportsEventAndReportHolding, Reserved
            Dim b As Byte = br.ReadByte()
            ' The five flags come from bit positions 7 down to 3 of the first byte, the same
            ' positions SetBit uses in EncodeDataInto, so a parse followed by an encode returns
            ' the same flag bits.
            Me.CanDoRFSurvey = Misc.TestBit(b, 7)
            Me.CanReportBufferFillWarning = Misc.TestBit(b, 6)
            Me.SupportsClientRequestOpSpec = Misc.TestBit(b, 5)
            Me.CanDoTagInventoryStateAwareSingulation = Misc.TestBit(b, 4)
            Me.SupportsEventAndReportHolding = Misc.TestBit(b, 3)
            ' The shift by zero changes nothing; the &H7 mask keeps bits 2..0. Example: a first
            ' byte of &HAD (1010 1101) gives CanDoRFSurvey True, CanReportBufferFillWarning False,
            ' SupportsClientRequestOpSpec True, CanDoTagInventoryStateAwareSingulation False,
            ' SupportsEventAndReportHolding True and Reserved 5.
            Me.Reserved = CType(b >> 0, Byte) And &H7

            ' byte: MaxNumPriority
            Me.MaxNumPriority = br.ReadByte()

            ' UInt16: ClientRequestOpSpecTimeout
            Me.ClientRequestOpSpecTimeout = br.ReadUInt16()

            ' UInt32: MaxNumROSpecs
            Me.MaxNumROSpecs = br.ReadUInt32()

            ' UInt32: MaxNumSpecsPerROSpec
            Me.MaxNumSpecsPerROSpec = br.ReadUInt32()

            ' UInt32: MaxNumInventoryParameterSpecsPerAISpec
            Me.MaxNumInventoryParameterSpecsPerAISpec = br.ReadUInt32()

            ' UInt32: MaxNumAccessSpecs
            Me.MaxNumAccessSpecs = br.ReadUInt32()

            ' UInt32: MaxNumOpSpecsPerAccessSpec
            Me.MaxNumOpSpecsPerAccessSpec = br.ReadUInt32()

        End Sub 'ParseDataFrom
        ''' <summary>
        ''' Writes fields in exactly the order ParseDataFrom reads them; changing the order on only
        ''' one side breaks round-tripping.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' byte: CanDoRFSurvey, CanReportBufferFillWarning, SupportsClientRequestOpSpec, CanDoTagInventoryStateAwareSingulation, SupportsEventAndReportHolding, Reserved
            Dim b As Byte = &H0
            ' The flag byte is assembled from zero, with each flag placed at the same bit position
            ' ParseDataFrom tests.
            Misc.SetBit(b, 7, Me.CanDoRFSurvey)
            Misc.SetBit(b, 6, Me.CanReportBufferFillWarning)
            Misc.SetBit(b, 5, Me.SupportsClientRequestOpSpec)
            Misc.SetBit(b, 4, Me.CanDoTagInventoryStateAwareSingulation)
            Misc.SetBit(b, 3, Me.SupportsEventAndReportHolding)
            ' Reserved is masked to three bits before the OR, so larger values cannot reach the
            ' flag bits. For example, Reserved = 13 (1101) contributes only 101.
            b = b Or CType(Me.Reserved And &H7, Byte) << 0
            bw.Write(b)

            ' byte: MaxNumPriority
            bw.Write(Me.MaxNumPriority)

            ' UInt16: ClientRequestOpSpecTimeout
            bw.Write(Me.ClientRequestOpSpecTimeout)

            ' UInt32: MaxNumROSpecs
            bw.Write(Me.MaxNumROSpecs)

            ' UInt32: MaxNumSpecsPerROSpec
            bw.Write(Me.MaxNumSpecsPerROSpec)

            ' UInt32: MaxNumInventoryParameterSpecsPerAISpec
            bw.Write(Me.MaxNumInventoryParameterSpecsPerAISpec)

            ' UInt32: MaxNumAccessSpecs
            bw.Write(Me.MaxNumAccessSpecs)

            ' UInt32: MaxNumOpSpecsPerAccessSpec
            bw.Write(Me.MaxNumOpSpecsPerAccessSpec)

        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Emits every field except Reserved, in wire order.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "CanDoRFSurvey", Me.CanDoRFSurvey)
            Misc.WriteFieldTo(xw, "CanReportBufferFillWarning", Me.CanReportBufferFillWarning)
            Misc.WriteFieldTo(xw, "SupportsClientRequestOpSpec", Me.SupportsClientRequestOpSpec)
            Misc.WriteFieldTo(xw, "CanDoTagInventoryStateAwareSingulation", Me.CanDoTagInventoryStateAwareSingulation)
            Misc.WriteFieldTo(xw, "SupportsEventAndReportHolding", Me.SupportsEventAndReportHolding)
            Misc.WriteFieldTo(xw, "MaxNumPriority", Me.MaxNumPriority)
            Misc.WriteFieldTo(xw, "ClientRequestOpSpecTimeout", Me.ClientRequestOpSpecTimeout)
            Misc.WriteFieldTo(xw, "MaxNumROSpecs", Me.MaxNumROSpecs)
            Misc.WriteFieldTo(xw, "MaxNumSpecsPerROSpec", Me.MaxNumSpecsPerROSpec)
            Misc.WriteFieldTo(xw, "MaxNumInventoryParameterSpecsPerAISpec", Me.MaxNumInventoryParameterSpecsPerAISpec)
            Misc.WriteFieldTo(xw, "MaxNumAccessSpecs", Me.MaxNumAccessSpecs)
            Misc.WriteFieldTo(xw, "MaxNumOpSpecsPerAccessSpec", Me.MaxNumOpSpecsPerAccessSpec)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'LLRPCapabilities


    '''<summary>Field-oriented representation of Regulatory Capabilities TLV Parameter</summary>
    Public Class RegulatoryCapabilities
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Starts with an empty list, so DataSize and EncodeDataInto have a list to work over when
        ''' the parameter is built in code rather than parsed.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Parsing path; SubParameters is not preallocated here and is assigned only when
        ''' ParseDataFrom runs.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "RegulatoryCapabilities"
        Protected Friend Const _Type As UInt16 = 143
        Public CountryCode As UInt16
        Public CommunicationsStandard As CommunicationsStandard
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return RegulatoryCapabilities._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return RegulatoryCapabilities._Type
            End Get
        End Property 'Type
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' 2 bytes for CountryCode + 2 bytes for CommunicationsStandard + the total that
                ' Misc.SizeOf reports for the nested parameters, narrowed to UInt16.
                Return CType(2 + 2 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' Mixed layout: two fixed UInt16 fields, then a list of nested parameters that fills the
        ''' rest of the payload.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Records where the payload begins, so the bytes taken by the fixed fields can be
            ' subtracted from DataSize.
            Dim datastart As Long = br.Position

            ' UInt16: CountryCode
            Me.CountryCode = br.ReadUInt16()

            ' UInt16: CommunicationsStandard
            Me.CommunicationsStandard = CType(br.ReadUInt16(), CommunicationsStandard)

            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize - (br.Position - datastart), UInt16)
            ' k is what DataSize leaves after the 4 fixed bytes. For example, DataSize 20 gives k
            ' = 16 bytes for ParseAll to split into nested parameters.
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        ''' <summary>
        ''' The enum is written as a UInt16, matching the two-byte read in ParseDataFrom.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' UInt16: CountryCode
            bw.Write(Me.CountryCode)

            ' UInt16: CommunicationsStandard
            bw.Write(CType(Me.CommunicationsStandard, UInt16))

            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Writes the scalar fields first, then the nested parameters through the generic list
        ''' overload.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "CountryCode", Me.CountryCode)
            Misc.WriteFieldTo(xw, "CommunicationsStandard", Me.CommunicationsStandard)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'RegulatoryCapabilities


    '''<summary>Field-oriented representation of UHF Band Capabilities TLV Parameter</summary>
    Public Class UHFBandCapabilities
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Empty list for code-built instances, the same pattern as RegulatoryCapabilities.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Parsing path; SubParameters is assigned only by ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "UHFBandCapabilities"
        Protected Friend Const _Type As UInt16 = 144
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return UHFBandCapabilities._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return UHFBandCapabilities._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' There are no fixed fields, so the payload size is just the size of the nested
        ''' parameters.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Parameter[]: SubParameters
                Return Misc.SizeOf(Of Parameter)(Me.SubParameters)
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' Nothing precedes the list, so the whole DataSize goes to ParseAll and no start position
        ''' needs to be recorded.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize, UInt16)
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'UHFBandCapabilities


    '''<summary>Field-oriented representation of Transmit Power Level Table Entry TLV Parameter</summary>
    Public Class TransmitPowerLevelTableEntry
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Index and TransmitPowerValue start at zero.
        ''' </summary>
        Sub New()
        End Sub 'New
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "TransmitPowerLevelTableEntry"
        Protected Friend Const _Type As UInt16 = 145
        Public Index As UInt16
        Public TransmitPowerValue As UInt16
        Public Overrides ReadOnly Property Name() As String
            Get
                Return TransmitPowerLevelTableEntry._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return TransmitPowerLevelTableEntry._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' Two UInt16 fields: 2 + 2 = 4 bytes.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 4
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' Fixed four-byte layout, so DataSize is not used here.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' UInt16: Index
            Me.Index = br.ReadUInt16()

            ' UInt16: TransmitPowerValue
            Me.TransmitPowerValue = br.ReadUInt16()

        End Sub 'ParseDataFrom
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' UInt16: Index
            bw.Write(Me.Index)

            ' UInt16: TransmitPowerValue
            bw.Write(Me.TransmitPowerValue)

        End Sub 'EncodeDataInto
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Index", Me.Index)
            Misc.WriteFieldTo(xw, "TransmitPowerValue", Me.TransmitPowerValue)
        End Sub 'WriteFieldsTo
        ''' <summary>
        ''' Appends both fields to the base text. For example, Index 1 and TransmitPowerValue 3000
        ''' give "&lt;base&gt;, Index: 1, TransmitPowerValue: 3000".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}, Index: {1}, TransmitPowerValue: {2}", MyBase.ToString(), Me.Index, Me.TransmitPowerValue)
        End Function 'ToString
#End Region

    End Class 'TransmitPowerLevelTableEntry


    '''<summary>Field-oriented representation of Frequency Information TLV Parameter</summary>
    Public Class FrequencyInformation
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Empty list for code-built instances.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Parsing path; SubParameters comes from ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "FrequencyInformation"
        Protected Friend Const _Type As UInt16 = 146
        Public Hopping As Boolean
        ''' <summary>
        ''' Holds the low seven bits of the first payload byte, which it shares with Hopping.
        ''' </summary>
        Public Reserved As Byte
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return FrequencyInformation._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return FrequencyInformation._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' 1 byte holding Hopping and Reserved, plus the nested parameters.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Parameter[]: SubParameters
                Return CType(1 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property 'DataSize
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Start of the payload, used to work out how many bytes the flag byte consumed.
            Dim datastart As Long = br.Position

            ' byte: Hopping, Reserved
            Dim b As Byte = br.ReadByte()
            Me.Hopping = Misc.TestBit(b, 7)
            ' The &H7F mask keeps bits 6..0. For example, a first byte of &H85 gives Hopping True
            ' and Reserved 5.
            Me.Reserved = CType(b >> 0, Byte) And &H7F

            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize - (br.Position - datastart), UInt16)
            ' After the single flag byte, k = DataSize - 1. For example, DataSize 13 leaves 12
            ' bytes for the nested parameters.
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' byte: Hopping, Reserved
            Dim b As Byte = &H0
            Misc.SetBit(b, 7, Me.Hopping)
            ' Reserved is masked to seven bits, so it cannot disturb the Hopping bit at position
            ' 7.
            b = b Or CType(Me.Reserved And &H7F, Byte) << 0
            bw.Write(b)

            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Hopping and the nested parameters are written to XML; Reserved is not.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Hopping", Me.Hopping)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
        ''' <summary>
        ''' Adds the Hopping flag to the base text; nested parameters are not included.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}, Hopping: {1}", MyBase.ToString(), Me.Hopping)
        End Function 'ToString
#End Region

    End Class 'FrequencyInformation


    '''<summary>Field-oriented representation of Frequency Hop Table TLV Parameter</summary>
    Public Class FrequencyHopTable
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Starts with an empty frequency list, so sizing and encoding work on a code-built
        ''' instance.
        ''' </summary>
        Sub New()
            Me.Frequencies = New List(Of UInt32)
        End Sub 'New
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "FrequencyHopTable"
        Protected Friend Const _Type As UInt16 = 147
        Public HopTableID As Byte
        Public Reserved As Byte
        Public Frequencies As List(Of UInt32)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return FrequencyHopTable._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return FrequencyHopTable._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' 1 byte for HopTableID + 1 byte for Reserved + whatever Misc.SizeOf reports for the
        ''' frequency list.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(1 + 1 + Misc.SizeOf(Me.Frequencies), UInt16)
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' Unlike the classes with nested parameters, this ignores DataSize. How many frequencies
        ''' are read is decided by ReadListOfUInt32, so its format must match what bw.Write produces
        ''' for a List(Of UInt32) and what Misc.SizeOf counts.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' byte: HopTableID
            Me.HopTableID = br.ReadByte()

            ' byte: Reserved
            Me.Reserved = br.ReadByte()

            ' UInt32[]: Frequencies
            Me.Frequencies = br.ReadListOfUInt32()

        End Sub 'ParseDataFrom
        ''' <summary>
        ''' Same field order as ParseDataFrom: table ID, reserved byte, then the frequency list.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' byte: HopTableID
            bw.Write(Me.HopTableID)

            ' byte: Reserved
            bw.Write(Me.Reserved)

            ' UInt32[]: Frequencies
            bw.Write(Me.Frequencies)

        End Sub 'EncodeDataInto
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "HopTableID", Me.HopTableID)

            ' Reserved is left out of the XML; the frequency list is written through the overload
            ' that takes a third argument, given Nothing here.
            Misc.WriteFieldTo(xw, "Frequencies", Me.Frequencies, Nothing)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'FrequencyHopTable


    '''<summary>Field-oriented representation of Fixed Frequency Table TLV Parameter</summary>
    Public Class FixedFrequencyTable
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Empty frequency list for code-built instances.
        ''' </summary>
        Sub New()
            Me.Frequencies = New List(Of UInt32)
        End Sub 'New
        ''' <summary>
        ''' Parsing path; Frequencies is filled by ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "FixedFrequencyTable"
        Protected Friend Const _Type As UInt16 = 148
        Public Frequencies As List(Of UInt32)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return FixedFrequencyTable._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return FixedFrequencyTable._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' The payload is only the frequency list, so its size is exactly what Misc.SizeOf reports
        ''' for it.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return Misc.SizeOf(Me.Frequencies)
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' As in FrequencyHopTable, the list reader decides how much to read, and DataSize is not
        ''' consulted.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' UInt32[]: Frequencies
            Me.Frequencies = br.ReadListOfUInt32()

        End Sub 'ParseDataFrom
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' UInt32[]: Frequencies
            bw.Write(Me.Frequencies)

        End Sub 'EncodeDataInto
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Frequencies", Me.Frequencies, Nothing)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'FixedFrequencyTable

#Region " Spec "
    '''<summary>Field-oriented representation of RO Spec TLV Parameter.</summary>
    Public Class ROSpec
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Creates the nested-parameter list that callers append boundary, AI and report specs to.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Chains to New() first, so SubParameters exists before any caller adds to it.
        ''' </summary>
        Sub New(ByVal ROSpecID As UInt32, ByVal Priority As Byte, ByVal CurrentState As ROSpecState)
            Me.New()
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub 'New
        ''' <summary>
        ''' Parsing path; the ID, priority, state and nested list all come from ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "ROSpec"
        Protected Friend Const _Type As UInt16 = 177
        Public ROSpecID As UInt32
        Public Priority As Byte
        Public CurrentState As ROSpecState
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return ROSpec._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return ROSpec._Type
            End Get
        End Property 'Type
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' 4 bytes ROSpecID + 1 byte Priority + 1 byte CurrentState = 6 fixed bytes, plus
                ' the nested parameters.
                Return CType(4 + 1 + 1 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property 'DataSize
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Start of the payload, needed to measure the 6 fixed bytes.
            Dim datastart As Long = br.Position

            ' UInt32: ROSpecID
            Me.ROSpecID = br.ReadUInt32()

            ' byte: Priority
            Me.Priority = br.ReadByte()

            ' byte: CurrentState
            Me.CurrentState = CType(br.ReadByte(), ROSpecState)

            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize - (br.Position - datastart), UInt16)
            ' For example, DataSize 30 with 6 fixed bytes read gives k = 24 bytes for the nested
            ' parameters.
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        ''' <summary>
        ''' CurrentState is written as one byte, matching the single-byte read when parsing.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' UInt32: ROSpecID
            bw.Write(Me.ROSpecID)

            ' byte: Priority
            bw.Write(Me.Priority)

            ' byte: CurrentState
            bw.Write(CType(Me.CurrentState, Byte))

            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Writes the three scalars in wire order, then the nested parameters.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
            Misc.WriteFieldTo(xw, "Priority", Me.Priority)
            Misc.WriteFieldTo(xw, "CurrentState", Me.CurrentState)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'ROSpec


    '''<summary>Field-oriented representation of ROBoundary Spec TLV Parameter</summary>
    Public Class ROBoundarySpec
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Both triggers are left as Nothing; set them, or use the two-argument constructor, before
        ''' sizing or encoding.
        ''' </summary>
        Sub New()
        End Sub 'New
        ''' <summary>
        ''' Chains to New(), then stores the two triggers that make up the whole payload.
        ''' </summary>
        Sub New(ByVal ROSpecStartTrigger As ROSpecStartTrigger, ByVal ROSpecStopTrigger As ROSpecStopTrigger)
            Me.New()
            Me.ROSpecStartTrigger = ROSpecStartTrigger
            Me.ROSpecStopTrigger = ROSpecStopTrigger
        End Sub 'New
        ''' <summary>
        ''' Parsing path; both triggers are built by ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "ROBoundarySpec"
        Protected Friend Const _Type As UInt16 = 178
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger
        Public Overrides ReadOnly Property Name() As String
            Get
                Return ROBoundarySpec._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return ROBoundarySpec._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' The payload is exactly two nested parameters, so its size is the sum of what Misc.SizeOf
        ''' reports for the start and stop triggers.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(Misc.SizeOf(Me.ROSpecStartTrigger) + Misc.SizeOf(Me.ROSpecStopTrigger), UInt16)
            End Get
        End Property 'DataSize
        ''' <summary>
        ''' There is no list here: a start trigger is read and then a stop trigger, each constructor
        ''' consuming its own parameter from br. The wire order must therefore be start then stop,
        ''' and DataSize is unused.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' ROSpecStartTrigger
            Me.ROSpecStartTrigger = New ROSpecStartTrigger(br)

            ' ROSpecStopTrigger
            Me.ROSpecStopTrigger = New ROSpecStopTrigger(br)

        End Sub 'ParseDataFrom
        ''' <summary>
        ''' Writes start before stop, the same order ParseDataFrom expects.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' ROSpecStartTrigger
            bw.Write(Me.ROSpecStartTrigger)

            ' ROSpecStopTrigger
            bw.Write(Me.ROSpecStopTrigger)

        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Each trigger is written under its own field name through the typed overload.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(Of ROSpecStartTrigger)(xw, "ROSpecStartTrigger", Me.ROSpecStartTrigger)
            Misc.WriteFieldTo(Of ROSpecStopTrigger)(xw, "ROSpecStopTrigger", Me.ROSpecStopTrigger)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'ROBoundarySpec


    '''<summary>Field-oriented representation of ROSpecStartTrigger TLV Parameter</summary>
    Public Class ROSpecStartTrigger
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Empty list, so the typed constructors below can Add to it.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Sets only the trigger type; any nested parameter that type needs must be added by the
        ''' caller.
        ''' </summary>
        Sub New(ByVal ROSpecStartTriggerType As ROSpecStartTriggerType)
            Me.New()
            Me.ROSpecStartTriggerType = ROSpecStartTriggerType
        End Sub 'New
        ''' <summary>
        ''' The chain New(type) → New() allocates SubParameters before Add runs. For example,
        ''' New(gpiValue) yields type GPI with exactly one nested parameter.
        ''' </summary>
        Sub New(ByVal GPITrigger As GPITriggerValue)
            Me.New(ROSpecStartTriggerType.GPI)
            Me.SubParameters.Add(GPITrigger)
        End Sub 'New
        ''' <summary>
        ''' Same chain as the GPI form; yields type Periodic with the periodic value as its only
        ''' nested parameter.
        ''' </summary>
        Sub New(ByVal PeriodicTrigger As PeriodicTriggerValue)
            Me.New(ROSpecStartTriggerType.Periodic)
            Me.SubParameters.Add(PeriodicTrigger)
        End Sub 'New
        ''' <summary>
        ''' Parsing path; the trigger type and nested parameters come from ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "ROSpecStartTrigger"
        Protected Friend Const _Type As UInt16 = 179
        Public ROSpecStartTriggerType As ROSpecStartTriggerType
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return ROSpecStartTrigger._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return ROSpecStartTrigger._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' 1 byte for the trigger type plus the nested parameters.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Parameter[]: SubParameters
                Return CType(1 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property 'DataSize
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Start of the payload, used to subtract the one type byte from DataSize.
            Dim datastart As Long = br.Position

            ' byte: ROSpecStartTriggerType
            Me.ROSpecStartTriggerType = CType(br.ReadByte(), ROSpecStartTriggerType)

            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize - (br.Position - datastart), UInt16)
            ' k = DataSize - 1. For example, DataSize 13 leaves 12 bytes of nested parameters
            ' after the type byte.
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        ''' <summary>
        ''' The type is written as a single byte to match the one-byte read.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' byte: ROSpecStartTriggerType
            bw.Write(CType(Me.ROSpecStartTriggerType, Byte))

            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecStartTriggerType", Me.ROSpecStartTriggerType)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'ROSpecStartTrigger


    '''<summary>Field-oriented representation of PeriodicTriggerValue TLV Parameter</summary>
    Public Class PeriodicTriggerValue
        Inherits TLVParameter

#Region " Constructors "
        ''' <summary>
        ''' Empty list for code-built instances.
        ''' </summary>
        Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub 'New
        ''' <summary>
        ''' Chains to New() so the list exists, then stores the two timing values.
        ''' </summary>
        Sub New(ByVal Offset As UInt32, ByVal Period As UInt32)
            Me.New()
            Me.Offset = Offset
            Me.Period = Period
        End Sub 'New
        ''' <summary>
        ''' Parsing path; Offset, Period and the nested parameters come from ParseDataFrom.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub 'New
#End Region

#Region " Properties "
        Protected Friend Const _Name As String = "PeriodicTriggerValue"
        Protected Friend Const _Type As UInt16 = 180
        Public Offset As UInt32
        Public Period As UInt32
        Public SubParameters As List(Of Parameter)
        Public Overrides ReadOnly Property Name() As String
            Get
                Return PeriodicTriggerValue._Name
            End Get
        End Property 'Name
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return PeriodicTriggerValue._Type
            End Get
        End Property 'Type
        ''' <summary>
        ''' 4 bytes Offset + 4 bytes Period = 8 fixed bytes, plus the nested parameters.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Parameter[]: SubParameters
                Return CType(4 + 4 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property 'DataSize
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Start of the payload, used to measure the 8 fixed bytes.
            Dim datastart As Long = br.Position

            ' UInt32: Offset
            Me.Offset = br.ReadUInt32()

            ' UInt32: Period
            Me.Period = br.ReadUInt32()

            ' Parameter[]: SubParameters
            Dim k As UInt16 = CType(DataSize - (br.Position - datastart), UInt16)
            ' For example, DataSize 8 with no nested parameters gives k = 0, so ParseAll is called
            ' with zero bytes to read.
            Me.SubParameters = ParameterFactory.ParseAll(br, k)
        End Sub 'ParseDataFrom
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' UInt32: Offset
            bw.Write(Me.Offset)

            ' UInt32: Period
            bw.Write(Me.Period)

            ' Parameter[]: SubParameters
            bw.Write(Me.SubParameters)
        End Sub 'EncodeDataInto
        ''' <summary>
        ''' Writes Offset and Period before the nested parameters, in wire order.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Offset", Me.Offset)
            Misc.WriteFieldTo(xw, "Period", Me.Period)

            Misc.WriteFieldTo(Of Parameter)(xw, "", Me.SubParameters)
        End Sub 'WriteFieldsTo
#End Region

    End Class 'PeriodicTriggerValue

#End Region

End Namespace 'RenleTro.RFID.EPCglobal.LLRP
