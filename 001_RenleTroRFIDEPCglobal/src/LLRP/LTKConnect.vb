' Holds TLV parameter classes for reader triggers, inventory and survey specs, loops and access
' specs. Each class can be built from field values, from binary data, or turned back into bytes
' and XML. Each class reports a name, a numeric type code and a payload byte count from its
' DataSize override. That count must match exactly what EncodeDataInto writes, and ParseDataFrom
' must read the same fields in the same order. The protected BinaryReader constructors pass the
' reader to the inherited ParseFrom, and each ParseDataFrom override receives the payload length.
' Classes with nested parameters read their fixed fields first, then pass the bytes still unread
' to ParameterFactory.ParseAll.
Imports System.IO
Imports RenleTro.Utility

Namespace LLRP

    '''<remarks>
    ''' WARNING - The specification is undefined if a GPI trigger is used as both a 
    ''' start and stop of the same inventory.
    ''' GPI triggers can be used with any of the possible reads including 
    ''' Inventory, PC+EPC, EPC, TID, UserMem or others.
    '''</remarks>
    Public Class GPITriggerValue
        Inherits TLVParameter

        ''' <summary>
        ''' These constants are what the Name and Type overrides return, so the numeric code always
        ''' agrees with the class that reports it.
        ''' </summary>
        Protected Friend Const _Name As String = "GPITriggerValue"
        Protected Friend Const _Type As UInt16 = 181

        Public GPIPortNum As UInt16
        Public GPIEvent As Boolean
        ''' <summary>
        ''' Only three bits of this value take part in encoding: EncodeDataInto masks it with
        ''' &amp;H7, and parsing fills it from bits 4 to 6 of the flag byte.
        ''' </summary>
        Public Reserved As Byte
        Public Timeout As UInt32 ' in milliseconds

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reserved is not a parameter here, so an object built this way encodes a zero reserved
        ''' field.
        ''' </summary>
        Public Sub New(ByVal GPIPortNum As UInt16, ByVal GPIEvent As Boolean, ByVal Timeout As UInt32)
            Me.New()
            Me.GPIPortNum = GPIPortNum
            Me.GPIEvent = GPIEvent
            Me.Timeout = Timeout
        End Sub

        ''' <summary>
        ''' This constructor does not chain to New(), so every field comes from ParseFrom and the
        ''' payload parse that follows it.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Two bytes of port number, one flag byte and four bytes of timeout give the fixed
                ' payload of 7 bytes.
                Return 7
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            GPIPortNum = br.ReadUInt16()
            ' The single byte packs the event flag at bit position 7 as numbered by Misc.TestBit,
            ' with Reserved in bits 4 to 6; the low four bits are read but not kept.
            Dim bits As Byte = br.ReadByte()
            Me.GPIEvent = Misc.TestBit(bits, 7)
            Me.Reserved = CByte((bits >> 4) And &H7)
            Me.Timeout = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(GPIPortNum)
            ' The byte starts at zero, so the low four bits are always written as zero whatever
            ' was parsed earlier.
            Dim bits As Byte = 0
            Misc.SetBit(bits, 7, Me.GPIEvent)
            ' Reserved = 5 shifted left by 4 gives &H50, which is ORed into the byte that already
            ' carries the event flag.
            bits = bits Or CByte((Me.Reserved And &H7) << 4)
            bw.Write(bits)
            bw.Write(Me.Timeout)
        End Sub

        ''' <summary>
        ''' Reserved is left out of the XML output; only the port, event flag and timeout are
        ''' written.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "GPIPortNum", GPIPortNum)
            Misc.WriteFieldTo(xw, "GPIEvent", Me.GPIEvent)
            Misc.WriteFieldTo(xw, "Timeout", Me.Timeout)
        End Sub
    End Class

    Public Class ROSpecStopTrigger
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ROSpecStopTrigger"
        Protected Friend Const _Type As UInt16 = 182

        Public ROSpecStopTriggerType As ROSpecStopTriggerType
        Public DurationTriggerValue As UInt32
        ''' <summary>
        ''' Nested parameters, such as a GPITriggerValue, are written after the five fixed bytes and
        ''' counted in DataSize through Misc.SizeOf.
        ''' </summary>
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal ROSpecStopTriggerType As ROSpecStopTriggerType, ByVal DurationTriggerValue As UInt32)
            Me.New()
            Me.ROSpecStopTriggerType = ROSpecStopTriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub
        ''' <summary>
        ''' Builds a GPI-type stop trigger with a zero duration and adds the given object by
        ''' reference as its only nested parameter.
        ''' </summary>
        Public Sub New(ByVal GPITrigger As GPITriggerValue)
            Me.New(ROSpecStopTriggerType.GPItrigger, 0)
            SubParameters.Add(GPITrigger)
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One byte of trigger type plus four bytes of duration make the 5 fixed bytes; the
                ' nested list's size is added on top.
                Return 5 + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The start position lets the method work out how much of the payload the fixed fields
            ' used and how much belongs to nested parameters.
            Dim StartPos As Long = br.Position
            Me.ROSpecStopTriggerType = CType(br.ReadByte(), ROSpecStopTriggerType)
            Me.DurationTriggerValue = br.ReadUInt32()

            ' With DataSize = 17, the five fixed bytes leave 12 bytes for ParseAll. A DataSize
            ' below 5 cannot give a negative UInt16, so with the default overflow checking the
            ' subtraction throws OverflowException.
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))

            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The trigger type is written as one byte, so only enum values from 0 to 255 can be
            ' encoded; this order must match ParseDataFrom.
            bw.Write(CByte(ROSpecStopTriggerType))
            bw.Write(Me.DurationTriggerValue)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecStopTriggerType", ROSpecStopTriggerType)
            Misc.WriteFieldTo(xw, "DurationTriggerValue", Me.DurationTriggerValue)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class AISpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AISpec"
        Protected Friend Const _Type As UInt16 = 183

        ''' <summary>
        ''' Antenna IDs are read and written as a list through the reader and writer helpers, and
        ''' their encoded size comes from Misc.SizeOf.
        ''' </summary>
        Public AntennaIDs As List(Of UInt16)
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            AntennaIDs = New List(Of UInt16)
            SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' AddRange copies the elements into this object's own list, so later changes to the
        ''' caller's list do not affect it.
        ''' </summary>
        Public Sub New(ByVal AntennaIDs As List(Of UInt16))
            Me.New()
            Me.AntennaIDs.AddRange(AntennaIDs)
        End Sub

        ''' <summary>
        ''' Because New() is not called here, both lists are the ones returned by the parse rather
        ''' than the empty lists made by the parameterless constructor.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' This payload has no fixed-size part: it is the encoded antenna list followed by
                ' the nested parameters.
                Return Misc.SizeOf(AntennaIDs) + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            ' The list helper uses however many bytes the encoded list takes, which is why the
            ' remaining length is measured from the position and not worked out from a constant.
            AntennaIDs = br.ReadListOfUInt16()
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))
            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(AntennaIDs)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "AntennaIDs", AntennaIDs, Nothing)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class AISpecStopTrigger
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AISpecStopTrigger"
        Protected Friend Const _Type As UInt16 = 184

        Public AISpecStopTriggerType As AISpecStopTriggerType
        Public DurationTrigger As UInt32
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal AISpecStopTriggerType As AISpecStopTriggerType, ByVal DurationTrigger As UInt32)
            Me.New()
            Me.AISpecStopTriggerType = AISpecStopTriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One byte of trigger type and four bytes of duration give the 5 fixed bytes
                ' before any nested parameters.
                Return 5 + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            Me.AISpecStopTriggerType = CType(br.ReadByte(), AISpecStopTriggerType)
            Me.DurationTrigger = br.ReadUInt32()
            ' The remaining length is found the same way as in the other spec classes. For
            ' example, DataSize = 5 gives 0 bytes for nested parameters.
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))
            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(Me.AISpecStopTriggerType))
            bw.Write(Me.DurationTrigger)
            bw.Write(Me.SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "AISpecStopTriggerType", Me.AISpecStopTriggerType)
            Misc.WriteFieldTo(xw, "DurationTrigger", Me.DurationTrigger)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class TagObservationTrigger
        Inherits TLVParameter

        Protected Friend Const _Name As String = "TagObservationTrigger"
        Protected Friend Const _Type As UInt16 = 185

        Public TriggerType As TagObservationTriggerType
        Public Reserved As Byte
        Public NumberOfTags As UInt16
        Public NumberOfAttempts As UInt16
        ''' <summary>
        ''' T is kept as a plain 16-bit value; it is read and written in the position between
        ''' NumberOfAttempts and Timeout.
        ''' </summary>
        Public T As UInt16
        Public Timeout As UInt32

        Public Sub New()
        End Sub

        Public Sub New(ByVal TriggerType As TagObservationTriggerType, ByVal NumberOfTags As UInt16, ByVal NumberOfAttempts As UInt16, ByVal T As UInt16, ByVal Timeout As UInt32)
            Me.New()
            Me.TriggerType = TriggerType
            Me.NumberOfTags = NumberOfTags
            Me.NumberOfAttempts = NumberOfAttempts
            Me.T = T
            Me.Timeout = Timeout
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Trigger type byte, reserved byte, three 16-bit counts and a 32-bit timeout add
                ' up to the fixed 12 bytes.
                Return 12
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.TriggerType = CType(br.ReadByte(), TagObservationTriggerType)
            ' Unlike the bit-packed reserved fields elsewhere, this one takes the whole byte and
            ' is written back unchanged.
            Me.Reserved = br.ReadByte()
            Me.NumberOfTags = br.ReadUInt16()
            Me.NumberOfAttempts = br.ReadUInt16()
            Me.T = br.ReadUInt16()
            Me.Timeout = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The trigger type and the reserved byte are written first, matching the order in
            ' which ParseDataFrom reads them.
            bw.Write(CByte(Me.TriggerType)) : bw.Write(Me.Reserved)
            bw.Write(Me.NumberOfTags)
            bw.Write(Me.NumberOfAttempts)
            bw.Write(Me.T)
            bw.Write(Me.Timeout)
        End Sub

        ''' <summary>
        ''' Reserved is not written to XML; only the trigger type, counts, T and timeout appear.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "TriggerType", Me.TriggerType)
            Misc.WriteFieldTo(xw, "NumberOfTags", Me.NumberOfTags)
            Misc.WriteFieldTo(xw, "NumberOfAttempts", Me.NumberOfAttempts)
            Misc.WriteFieldTo(xw, "T", Me.T)
            Misc.WriteFieldTo(xw, "Timeout", Me.Timeout)
        End Sub
    End Class

    Public Class InventoryParameterSpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "InventoryParameterSpec"
        Protected Friend Const _Type As UInt16 = 186

        Public InventoryParameterSpecID As UInt16
        Public ProtocolID As AirProtocols
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal InventoryParameterSpecID As UInt16, ByVal ProtocolID As AirProtocols)
            Me.New()
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' The two-byte ID and one-byte protocol make up the 3 fixed bytes.
                Return 3 + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            InventoryParameterSpecID = br.ReadUInt16()
            Me.ProtocolID = CType(br.ReadByte(), AirProtocols)
            ' For example, a DataSize of 3 leaves 0 bytes, while a DataSize of 20 leaves 17 bytes
            ' to be parsed as nested parameters.
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))
            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(InventoryParameterSpecID)
            bw.Write(CByte(Me.ProtocolID))
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "InventoryParameterSpecID", InventoryParameterSpecID)
            Misc.WriteFieldTo(xw, "ProtocolID", ProtocolID)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class RFSurveySpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "RFSurveySpec"
        Protected Friend Const _Type As UInt16 = 187

        Public AntennaID As UInt16
        Public StartFrequency As UInt32
        Public EndFrequency As UInt32
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal AntennaID As UInt16, ByVal StartFrequency As UInt32, ByVal EndFrequency As UInt32)
            Me.New()
            Me.AntennaID = AntennaID
            Me.StartFrequency = StartFrequency
            Me.EndFrequency = EndFrequency
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One 16-bit antenna ID and two 32-bit frequencies give the 10 fixed bytes.
                Return 10 + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            Me.AntennaID = br.ReadUInt16()
            Me.StartFrequency = br.ReadUInt32()
            Me.EndFrequency = br.ReadUInt32()
            ' Ten bytes are used by the fixed fields, so whatever is left of DataSize goes to
            ' ParameterFactory.ParseAll.
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))
            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.AntennaID)
            bw.Write(Me.StartFrequency)
            bw.Write(Me.EndFrequency)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "AntennaID", Me.AntennaID)
            Misc.WriteFieldTo(xw, "StartFrequency", Me.StartFrequency)
            Misc.WriteFieldTo(xw, "EndFrequency", Me.EndFrequency)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class RFSurveySpecStopTrigger
        Inherits TLVParameter

        Protected Friend Const _Name As String = "RFSurveySpecStopTrigger"
        Protected Friend Const _Type As UInt16 = 188

        Public StopTriggerType As RFSurveySpecStopTriggerType
        Public Duration As UInt32
        Public N As UInt32

        Public Sub New()
        End Sub

        Public Sub New(ByVal StopTriggerType As RFSurveySpecStopTriggerType, ByVal Duration As UInt32, ByVal N As UInt32)
            Me.New()
            Me.StopTriggerType = StopTriggerType
            Me.Duration = Duration
            Me.N = N
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One byte of trigger type plus two four-byte values give the 9 fixed bytes.
                Return 9
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.StopTriggerType = CType(br.ReadByte(), RFSurveySpecStopTriggerType)
            Me.Duration = br.ReadUInt32()
            Me.N = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(Me.StopTriggerType))
            bw.Write(Me.Duration)
            bw.Write(Me.N)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "StopTriggerType", StopTriggerType)
            Misc.WriteFieldTo(xw, "Duration", Me.Duration)
            Misc.WriteFieldTo(xw, "N", Me.N)
        End Sub
    End Class

    Public Class LoopSpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "LoopSpec"
        Protected Friend Const _Type As UInt16 = 355

        Public LoopCount As UInt32

        Public Sub New()
            ' The default is Integer.MaxValue (2,147,483,647), which is converted into the UInt32
            ' field; it is not UInt32.MaxValue.
            LoopCount = Integer.MaxValue
        End Sub

        Public Sub New(ByVal LoopCount As UInt32)
            Me.New()
            Me.LoopCount = LoopCount
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' The payload is only the four-byte LoopCount, with no nested parameters.
                Return 4
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            Me.LoopCount = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.LoopCount)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "LoopCount", Me.LoopCount)
        End Sub
    End Class

    Public Class AccessSpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AccessSpec"
        Protected Friend Const _Type As UInt16 = 207

        Public AccessSpecID As UInt32
        Public AntennaID As UInt16
        Public ProtocolID As AirProtocols ' Air protocol for this spec
        Public CurrentState As AccessSpecState
        ''' <summary>
        ''' Shares one byte with CurrentState: Reserved takes the low seven bits and CurrentState
        ''' the top bit.
        ''' </summary>
        Public Reserved As Byte

        Public ROSpecID As UInt32

        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal AccessSpecID As UInt32, ByVal AntennaID As UInt16, ByVal ProtocolID As AirProtocols, ByVal CurrentState As AccessSpecState, ByVal ROSpecID As UInt32)
            Me.New()
            Me.AccessSpecID = AccessSpecID
            Me.AntennaID = AntennaID
            Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState
            Me.ROSpecID = ROSpecID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' A four-byte spec ID, two-byte antenna ID, protocol byte, state byte and
                ' four-byte ROSpec ID add up to the 12 fixed bytes.
                Return 12 + Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPos As Long = br.Position
            AccessSpecID = br.ReadUInt32()
            AntennaID = br.ReadUInt16()
            ProtocolID = CType(br.ReadByte(), AirProtocols)
            Dim bits As Byte = br.ReadByte()
            ' Shifting right by 7 leaves only the top bit, so a byte of &H81 gives CurrentState 1
            ' and Reserved 1, and &H7F gives CurrentState 0 and Reserved &H7F.
            CurrentState = CType(CByte((bits >> 7) And &H7F), AccessSpecState)
            Reserved = CByte((bits >> 0) And &H7FS)
            ROSpecID = br.ReadUInt32()
            Dim DataSizeRemaining As UInt16 = CUShort(DataSize - CUShort(br.Position - StartPos))
            SubParameters = ParameterFactory.ParseAll(br, DataSizeRemaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.AccessSpecID)
            bw.Write(Me.AntennaID)
            bw.Write(CByte(Me.ProtocolID))
            Dim bits As Byte = &H0
            ' CurrentState 1 becomes &H80 in the shared byte. Reserved is masked to seven bits, so
            ' it cannot change the top bit.
            bits = bits Or CByte((CByte(Me.CurrentState) And &H7FS) << 7)
            bits = bits Or CByte((Me.Reserved And &H7FS) << 0)
            bw.Write(bits)
            bw.Write(Me.ROSpecID)
            bw.Write(Me.SubParameters)
        End Sub

        ''' <summary>
        ''' Reserved is not written to the XML output.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "AccessSpecID", Me.AccessSpecID)
            Misc.WriteFieldTo(xw, "AntennaID", Me.AntennaID)
            Misc.WriteFieldTo(xw, "ProtocolID", Me.ProtocolID)
            Misc.WriteFieldTo(xw, "CurrentState", Me.CurrentState)
            Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    Public Class AccessSpecStopTrigger
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AccessSpecStopTrigger"
        Protected Friend Const _Type As UInt16 = 208

        ''' <summary>
        ''' This field has the same name as its class but holds the trigger type enum, which is
        ''' encoded as a single byte.
        ''' </summary>
        Public AccessSpecStopTrigger As AccessSpecStopTriggerType
        Public OperationCountValue As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ByVal AccessSpecStopTrigger As AccessSpecStopTriggerType, _
                       ByVal OperationCountValue As UInt16)
            Me.New()
            Me.AccessSpecStopTrigger = AccessSpecStopTrigger
            Me.OperationCountValue = OperationCountValue
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One byte of trigger type and two bytes of operation count give the fixed 3
                ' bytes.
                Return 3
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The type byte is cast to the enum as read, with no range check, so bytes outside the
            ' defined enum values are kept as they are.
            AccessSpecStopTrigger = CType(br.ReadByte(), AccessSpecStopTriggerType)
            OperationCountValue = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(AccessSpecStopTrigger))
            bw.Write(OperationCountValue)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "AccessSpecStopTrigger", AccessSpecStopTrigger)
            Misc.WriteFieldTo(xw, "OperationCountValue", OperationCountValue)
        End Sub

    End Class

End Namespace
