' Models vendor custom LLRP parameters, each a subclass of MotoCustomParameter that supplies a
' name, a subtype number and its own custom data layout. Each class reads its fields in
' ParseCustomDataFrom, writes them in the same order in EncodeCustomDataInto and renders them as
' XML in WriteCustomFieldsTo. The BinaryReader constructors pass straight to the inherited
' ParseFrom. Each CustomDataSize reports the bytes its EncodeCustomDataInto writes, so a layout
' change must be made in both places. Classes that carry nested parameters read their fixed fields
' first, then give the bytes left in the custom data to Parameter.ParseParameters.
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

#Region "Power"
''' <summary>
''' Packs a boolean flag and seven reserved bits into a single byte of custom data.
''' </summary>
Public Class MotoRadioPowerState
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoRadioPowerState"
    ''' <summary>
    ''' ParameterSubtype returns this constant, and Protected Friend scope lets code in this
    ''' assembly read it without an instance.
    ''' </summary>
    Protected Friend Const _ParameterSubtype As UInteger = 500

    Public RadioPowerState As Boolean
    Public Reserved As Byte


    Public Sub New()
    End Sub

    Public Sub New(ByVal RadioPowerState As Boolean)
        Me.RadioPowerState = RadioPowerState
    End Sub

    ''' <summary>
    ''' No field is set before ParseFrom, so everything the instance holds comes from the stream.
    ''' </summary>
    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        Dim b As Byte = br.ReadByte

        ' The flag is taken from bit index 0 as Misc.TestBit numbers bits.
        RadioPowerState = Misc.TestBit(b, 0)
        ' The seven bits above bit 0 go into Reserved; for a read byte of &H05, Reserved = (5 >>
        ' 1) And &H7F = 2.
        Reserved = (b >> 1) And &H7F

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim b As Byte = 0

        ' Masking Reserved to seven bits before the shift keeps it out of bit 0; Reserved = 2 with
        ' the flag set rebuilds &H05, while Reserved = 200 keeps only its low seven bits, 72.
        Misc.SetBit(b, 0, RadioPowerState)
        b = b Or ((Reserved And &H7F) << 1)

        bw.Write(b)
    End Sub

    ''' <summary>
    ''' Only the flag goes to XML; Reserved exists only in the binary form.
    ''' </summary>
    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "RadioPowerState", RadioPowerState)
    End Sub

End Class


''' <summary>
''' Two single-byte fields, PercentageComplete then RadioUpdateStatusCode, so the custom data is
''' always two bytes.
''' </summary>
Public Class MotoRadioUpdateStatusInfo
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoRadioUpdateStatusInfo"
    Protected Friend Const _ParameterSubtype As UInteger = 501

    Public PercentageComplete As Byte
    Public RadioUpdateStatusCode As Byte


    Public Sub New()
        PercentageComplete = 0
        RadioUpdateStatusCode = 0
    End Sub

    Public Sub New(ByVal PercentageComplete As Byte, _
                   ByVal RadioUpdateStatusCode As Byte)

        Me.PercentageComplete = PercentageComplete
        Me.RadioUpdateStatusCode = RadioUpdateStatusCode
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' The CustomDataSize argument is not consulted; exactly the two bytes counted by the property
    ''' are read.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        PercentageComplete = br.ReadByte
        RadioUpdateStatusCode = br.ReadByte

    End Sub

    ''' <summary>
    ''' The write order mirrors ParseCustomDataFrom; swapping it would exchange the two values on a
    ''' round trip.
    ''' </summary>
    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)

        bw.Write(PercentageComplete)
        bw.Write(RadioUpdateStatusCode)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "PercentageComplete", PercentageComplete)
        Misc.WriteFieldTo(xw, "RadioUpdateStatusCode", RadioUpdateStatusCode)
    End Sub

End Class


Public Class MotoRadioDutyCycle
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoRadioDutyCycle"
    Protected Friend Const _ParameterSubtype As UInteger = 502

    ''' <summary>
    ''' Stored and sent as a single byte, with no range check on either side.
    ''' </summary>
    Public DutyCycleIndex As Byte

    Public Sub New()
        DutyCycleIndex = 0
    End Sub

    Public Sub New(ByVal DutyCycleIndex As Byte)
        Me.DutyCycleIndex = DutyCycleIndex
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Reads the one byte that CustomDataSize counts and ignores the size argument.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        DutyCycleIndex = br.ReadByte()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(DutyCycleIndex)
    End Sub


    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "DutyCycleIndex", DutyCycleIndex)
    End Sub

End Class

''' <summary>
''' Variable-length list of UInt16 values whose size and wire form come from Misc.SizeOf and the
''' reader and writer list helpers.
''' </summary>
Public Class MotoRadioDutyCycleTable
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoRadioDutyCycleTable"
    Protected Friend Const _ParameterSubtype As UInteger = 503

    Public DutyCyclePercentage As List(Of UInt16)

    ''' <summary>
    ''' The empty list lets CustomDataSize and EncodeCustomDataInto run on a newly built instance
    ''' without meeting Nothing.
    ''' </summary>
    Public Sub New()
        DutyCyclePercentage = New List(Of UInt16)
    End Sub

    ''' <summary>
    ''' No list is created here; ParseCustomDataFrom assigns the one read from the stream.
    ''' </summary>
    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' Size is whatever Misc.SizeOf reports for the list, so it has to agree with the bytes
            ' bw.Write emits for the same list.
            Return Misc.SizeOf(DutyCyclePercentage)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        Me.DutyCyclePercentage = New List(Of UInt16)
        ' The number of values read is decided by ReadListOfUInt16, not by the CustomDataSize
        ' argument.
        Me.DutyCyclePercentage = br.ReadListOfUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(DutyCyclePercentage)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "DutyCyclePercentage", DutyCyclePercentage, Nothing)
    End Sub

End Class

#End Region

#Region "System Information"
''' <summary>
''' Two strings in fixed order, ModuleName then ModuleVersion, with no other fields.
''' </summary>
Public Class MotoVersion
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoVersion"
    Protected Friend Const _ParameterSubtype As UInteger = 256

    Public ModuleName As String
    Public ModuleVersion As String

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' The size is the sum of each string's encoded size from Misc.SizeOf, so it must match
            ' how bw.Write lays out a string.
            Return Misc.SizeOf(ModuleName) + Misc.SizeOf(ModuleVersion)
        End Get
    End Property


    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        ' Strings are read in the order they are written; the reader decides each string's length,
        ' and CustomDataSize is not used.
        ModuleName = br.ReadString()
        ModuleVersion = br.ReadString()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(ModuleName)
        bw.Write(ModuleVersion)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "ModuleName", ModuleName)
        Misc.WriteFieldTo(xw, "ModuleVersion", ModuleVersion)
    End Sub

End Class

''' <summary>
''' Its entire custom data is a run of nested parameters with no fixed fields ahead of them.
''' </summary>
Public Class MotoVersionList
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoVersionList"
    Protected Friend Const _ParameterSubtype As UInteger = 504

    Public SubParameters As List(Of Parameter)

    Public Sub New()
        SubParameters = New List(Of Parameter)
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' No fixed header, so the size is just the nested parameters' total as Misc.SizeOf
            ' computes it.
            Return Misc.SizeOf(Of Parameter)(SubParameters)
        End Get
    End Property


    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        ' With nothing read before the list, the whole custom data size is the byte budget handed
        ' to ParseParameters.
        Dim remaining As UInt16 = CustomDataSize

        SubParameters = Parameter.ParseParameters(br, remaining)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Of Parameter)(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
    End Sub

End Class

#End Region

#Region "Read/Write Filters"
''' <summary>
''' A one-byte RuleType followed by nested parameters that fill the rest of the custom data.
''' </summary>
Public Class MotoFilterRule
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoFilterRule"
    Protected Friend Const _ParameterSubtype As UInteger = 254

    Public RuleType As MotoFilterRuleType
    Public SubParameters As List(Of Parameter)

    Public Sub New()
        SubParameters = New List(Of Parameter)
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' The 1 counts the RuleType byte; it must grow if fixed fields are added before
            ' SubParameters.
            Return 1 + Misc.SizeOf(Of Parameter)(SubParameters)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        ' The start position is recorded so the bytes used by the fixed fields are measured rather
        ' than assumed.
        Dim pos As Long = br.Position

        RuleType = CType(br.ReadByte, MotoFilterRuleType)

        ' With CustomDataSize = 13, reading RuleType advances Position by 1, leaving remaining =
        ' 12 bytes for the sub-parameters.
        Dim remaining As UInt16 = CustomDataSize - CType(br.Position - pos, UInt16)

        SubParameters = Parameter.ParseParameters(br, remaining)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' The enum is narrowed to one byte to match the single ReadByte on the parse side.
        bw.Write(CType(RuleType, Byte))
        bw.Write(Of Parameter)(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "RuleType", RuleType)
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
    End Sub

End Class


''' <summary>
''' Holds a single UInt64, Microseconds, so the custom data is a fixed eight bytes.
''' </summary>
Public Class MotoFilterTimeOfDay
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoFilterTimeOfDay"
    Protected Friend Const _ParameterSubtype As UInteger = 251

    Public Microseconds As UInt64

    ''' <summary>
    ''' Microseconds starts at 0 until it is set or parsed.
    ''' </summary>
    Public Sub New()

    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return 8
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        ' Reads the eight bytes counted by CustomDataSize, in the byte order of the reader's
        ' ReadUInt64, which the writer's Write(UInt64) must share.
        Microseconds = br.ReadUInt64()

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)

        bw.Write(Microseconds)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "Microseconds", Microseconds)
    End Sub

End Class

''' <summary>
''' TimeFormat and Match bytes, then nested parameters that fill the rest of the custom data.
''' </summary>
Public Class MotoFilterTimeRange
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoFilterTimeRange "
    Protected Friend Const _ParameterSubtype As UInteger = 252

    Public TimeFormat As MotoTimeFormat
    Public Match As MotoMatch
    Public SubParameters As List(Of Parameter)

    Public Sub New()
        SubParameters = New List(Of Parameter)
    End Sub

    ''' <summary>
    ''' Calls New() first so SubParameters exists before the two enum fields are set.
    ''' </summary>
    Public Sub New(ByVal TimeFormat As MotoTimeFormat, ByVal Match As MotoMatch)
        Me.New()

        Me.TimeFormat = TimeFormat
        Me.Match = Match
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' The 2 covers the TimeFormat and Match bytes ahead of the nested parameters.
            Return 2 + Misc.SizeOf(Of Parameter)(SubParameters)
        End Get
    End Property


    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        Dim pos As Long = br.Position

        TimeFormat = CType(br.ReadByte, MotoTimeFormat)
        Match = CType(br.ReadByte, MotoMatch)

        ' With CustomDataSize = 18, the two ReadByte calls move Position by 2 and remaining
        ' becomes 16.
        Dim remaining As UInt16 = CustomDataSize - CType(br.Position - pos, UInt16)

        SubParameters = Parameter.ParseParameters(br, remaining)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)

        ' TimeFormat, then Match, then the parameters, which is the order ParseCustomDataFrom
        ' reads them.
        bw.Write(CType(TimeFormat, Byte))
        bw.Write(CType(Match, Byte))
        bw.Write(Of Parameter)(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "TimeFormat", TimeFormat)
        Misc.WriteFieldTo(xw, "Match", Match)
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
    End Sub

End Class

''' <summary>
''' One UInt64 Microseconds field in eight fixed bytes; the layout is the same as
''' MotoFilterTimeOfDay but the subtype is 250, not 251.
''' </summary>
Public Class MotoUTCTimestamp
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoUTCTimestamp"
    Protected Friend Const _ParameterSubtype As UInteger = 250

    Public Microseconds As UInt64

    Public Sub New()
    End Sub

    Public Sub New(ByVal Microseconds As UInt64)
        Me.Microseconds = Microseconds
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return 8
        End Get
    End Property


    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        ' Reads exactly the eight bytes that CustomDataSize reports.
        Microseconds = br.ReadUInt64()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Microseconds)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "Microseconds", Microseconds)
    End Sub

End Class

''' <summary>
''' A Match byte and a Reserved byte, then nested parameters that fill the rest of the custom data.
''' </summary>
Public Class MotoFilterRSSIRange
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoFilterRSSIRange"
    Protected Friend Const _ParameterSubtype As UInteger = 253

    Public Match As MotoMatch
    Public Reserved As Byte
    Public SubParameters As List(Of Parameter)

    Public Sub New()
        SubParameters = New List(Of Parameter)
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' The 2 counts the Match and Reserved bytes.
            Return 2 + Misc.SizeOf(Of Parameter)(SubParameters)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)

        Dim pos As Long = br.Position

        Match = CType(br.ReadByte, MotoMatch)
        ' Reserved is read so the nested parameters start at the right offset, and it is kept so
        ' encoding writes it back unchanged.
        Reserved = br.ReadByte()

        ' Here remaining is CustomDataSize minus 2; 10 bytes of custom data leave 8 for the
        ' sub-parameters.
        Dim remaining As UInt16 = CustomDataSize - CType(br.Position - pos, UInt16)

        SubParameters = Parameter.ParseParameters(br, remaining)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)

        bw.Write(CType(Match, Byte))
        bw.Write(Reserved)

        bw.Write(Of Parameter)(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        ' Reserved is left out of the XML, just as in MotoRadioPowerState.
        Misc.WriteFieldTo(xw, "Match", Match)
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
    End Sub

End Class

#End Region

#Region "Find Item"
''' <summary>
''' Two UInt16 fields, Mode and ModeParam, then a list of antenna IDs.
''' </summary>
Public Class MotoFindItem
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoFindItem"
    Protected Friend Const _ParameterSubtype As UInteger = 270

    Public Mode As UInt16
    Public ModeParam As UInt16
    Public AntennaIds As List(Of UInt16)

    Public Sub New()
        Mode = 0
        ModeParam = 0
        AntennaIds = New List(Of UInt16)
    End Sub

    ''' <summary>
    ''' Calls New() so AntennaIds exists before the single ID is added; Mode and ModeParam stay 0.
    ''' </summary>
    Public Sub New(ByVal AntennaId As UInt16)
        Me.New()

        AntennaIds.Add(AntennaId)
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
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


    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            ' The 4 counts Mode and ModeParam at two bytes each; Misc.SizeOf adds the antenna
            ' list's size.
            Return 4 + Misc.SizeOf(AntennaIds)
        End Get
    End Property

    ''' <summary>
    ''' Fields come in wire order Mode, ModeParam, AntennaIds; the list's length is left to
    ''' ReadListOfUInt16, not the CustomDataSize argument.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        Mode = br.ReadUInt16()
        ModeParam = br.ReadUInt16()
        AntennaIds = br.ReadListOfUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Mode)
        bw.Write(ModeParam)
        ' The list goes through the same writer overload that MotoRadioDutyCycleTable uses, so
        ' both share one list encoding.
        bw.Write(AntennaIds)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "Mode", Mode)
        Misc.WriteFieldTo(xw, "ModeParam", ModeParam)
        Misc.WriteFieldTo(xw, "AntennaIds", Me.AntennaIds, Nothing)
    End Sub

End Class

#End Region
