' Defines LLRP parameter classes that each inherit TLVParameter and expose their fields as public
' members. Every class has a constant name and type number, a DataSize that counts its body bytes,
' and three overrides that share one field order. ParseDataFrom reads the fields from a
' BinaryReader, EncodeDataInto writes them back in the same order, and WriteFieldsTo sends them to
' XML through Misc.WriteFieldTo. The BinaryReader constructor skips the list set-up that New()
' does and passes the reader to the inherited ParseFrom. Classes with nested parameters work out
' how many body bytes are left after their fixed fields and give that span to
' ParameterFactory.ParseAll. Fixed-size classes hard-code DataSize, so it must stay equal to the
' bytes EncodeDataInto writes.
Option Explicit On
Option Strict On

Imports System.Xml
Imports RenleTro.IO
Imports System.IO

Namespace LLRP

#Region "AccessCommand (11.2.10.2)"
    ''' <summary>
    ''' Has no fixed fields of its own: its whole body is its nested parameters, of any parameter
    ''' type.
    ''' </summary>
    Public Class AccessCommand
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "AccessCommand"
        ''' <summary>
        ''' Numeric type code returned by Type. Each class in this group has its own value, so a
        ''' copied class needs a new one.
        ''' </summary>
        Protected Friend Const _Type As UShort = 209
#End Region

#Region "Public Fields"
        ''' <summary>
        ''' New() creates this list empty. The reader constructor leaves it unset until
        ''' ParseDataFrom assigns the list returned by ParseAll.
        ''' </summary>
        Public SubParameters As List(Of Parameter)
#End Region

#Region "Public Methods"

        Public Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' Used when decoding. The body is filled by the inherited ParseFrom, not by the field
        ''' set-up in New().
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' There is no fixed field, so the body size is just what Misc.SizeOf reports for
        ''' SubParameters. It must match what bw.Write(SubParameters) emits.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                Return Misc.SizeOf(Of Parameter)(Me.SubParameters)
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' StartPosition is taken before anything is read, so the subtraction on the next line
            ' is zero and FieldsSize equals DataSize. For example, a 40-byte body gives all 40
            ' bytes to ParseAll.
            Dim StartPosition As Long = br.Position
            Dim FieldsSize As UShort = CType(DataSize - CType(br.Position - StartPosition, UShort), UShort)

            ' ParseAll receives FieldsSize as the byte span to decode and returns a new list,
            ' replacing any earlier one.
            Me.SubParameters = ParameterFactory.ParseAll(br, FieldsSize)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(SubParameters)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)

        End Sub

#End Region

    End Class
#End Region

#Region "ClientRequestOpSpec (11.2.10.3)"
    ''' <summary>
    ''' Body is a single 16-bit OpSpecID with no nested parameters.
    ''' </summary>
    Public Class ClientRequestOpSpec
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "ClientRequestOpSpec"
        Protected Friend Const _Type As UShort = 210
#End Region

#Region "Public Fields"
        Public OpSpecID As UShort
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal OpSpecID As UShort)
            Me.New()
            Me.OpSpecID = OpSpecID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Two bytes, the one UShort that EncodeDataInto writes.
                Return 2
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' DataSize is ignored, because the body always holds exactly one UShort.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.OpSpecID = br.ReadUInt16

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.OpSpecID)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)

        End Sub

#End Region

    End Class
#End Region

#Region "ClientRequestResponse (11.2.10.4)"
    ''' <summary>
    ''' Two 32-bit values followed by any number of nested parameters.
    ''' </summary>
    Public Class ClientRequestResponse
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "ClientRequestResponse"
        Protected Friend Const _Type As UShort = 211
#End Region

#Region "Public Fields"
        Public AccessSpecID As UInt32
        Public EPCDataParameter As UInt32
        Public SubParameters As List(Of Parameter)
#End Region

#Region "Public Methods"

        Public Sub New()
            Me.SubParameters = New List(Of Parameter)
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 8 covers AccessSpecID and EPCDataParameter at 4 bytes each, and the nested list
                ' follows them.
                Return 8US + Misc.SizeOf(Of Parameter)(Me.SubParameters)
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' The position is captured before the two fixed fields, so the next subtraction
            ' removes the bytes they use from DataSize.
            Dim StartPosition As Long = br.Position

            Me.AccessSpecID = br.ReadUInt32
            Me.EPCDataParameter = br.ReadUInt32

            ' For example, a 30-byte body leaves 30 - 8 = 22 bytes for nested parameters. A
            ' DataSize below 8 makes the unsigned subtraction go negative, which raises
            ' OverflowException when integer overflow checks are on.
            Dim FieldsSize As UShort = CType(DataSize - CType(br.Position - StartPosition, UShort), UShort)

            Me.SubParameters = ParameterFactory.ParseAll(br, FieldsSize)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            ' Write order must match ParseDataFrom: AccessSpecID, then EPCDataParameter, then the
            ' nested list. Swapping them breaks the round trip.
            bw.Write(Me.AccessSpecID)
            bw.Write(Me.EPCDataParameter)
            bw.Write(Me.SubParameters)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "AccessSpecID", Me.AccessSpecID)
            Misc.WriteFieldTo(xw, "EPCDataParameter", Me.EPCDataParameter)
            Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)

        End Sub

#End Region

    End Class
#End Region

#Region "LLRPConfigurationStateValue (11.2.10.5)"
    ''' <summary>
    ''' Body is one 32-bit configuration state value.
    ''' </summary>
    Public Class LLRPConfigurationStateValue
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "LLRPConfigurationStateValue"
        Protected Friend Const _Type As UShort = 217
#End Region

#Region "Public Fields"
        Public LLRPConfigurationState As UInt32
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Four bytes for the single UInt32.
                Return 4
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.LLRPConfigurationState = br.ReadUInt32

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.LLRPConfigurationState)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            ' The XML element takes the parameter's name rather than the field's name.
            Misc.WriteFieldTo(xw, "LLRPConfigurationStateValue", Me.LLRPConfigurationState)

        End Sub

#End Region

    End Class
#End Region

#Region "Identification (11.2.10.6)"
    ''' <summary>
    ''' Body is one IDType byte followed by a byte list of variable length.
    ''' </summary>
    Public Class Identification
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "Identification"
        Protected Friend Const _Type As UShort = 218
#End Region

#Region "Public Fields"
        ''' <summary>
        ''' Stored as a single byte on the wire. CType on read accepts any byte, including values
        ''' IdentificationType does not name.
        ''' </summary>
        Public IDType As IdentificationType
        Public ReaderID As List(Of Byte)
#End Region

#Region "Public Methods"

        Public Sub New()
            Me.ReaderID = New List(Of Byte)
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 1 byte for IDType plus Misc.SizeOf of ReaderID. That size must count the same
                ' bytes bw.Write(ReaderID) emits, including any framing it adds around the list.
                Return 1US + Misc.SizeOf(Me.ReaderID)
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' DataSize is not consulted here. The length of ReaderID is decided by br.ReadListOfByte,
        ''' so its framing must agree with what the writer produces.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.IDType = CType(br.ReadByte, IdentificationType)
            Me.ReaderID = br.ReadListOfByte

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(CType(Me.IDType, Byte))
            bw.Write(Me.ReaderID)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "IDType", Me.IDType)
            ' The list is converted to a Byte array before being handed to the XML writer.
            Misc.WriteFieldTo(xw, "ReaderID", Me.ReaderID.ToArray)

        End Sub

#End Region

    End Class
#End Region

#Region "GPOWriteData (11.2.10.7)"
    ''' <summary>
    ''' Body is a 16-bit port number and one byte whose top bit is the output value and whose low
    ''' seven bits are Reserved.
    ''' </summary>
    Public Class GPOWriteData
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "GPOWriteData"
        Protected Friend Const _Type As UShort = 219
#End Region

#Region "Public Fields"
        Public GPOPortNumber As UShort
        Public GPOData As Boolean
        ''' <summary>
        ''' Holds the low seven bits of the flag byte. It is carried through parse and encode but
        ''' left out of the XML.
        ''' </summary>
        Public Reserved As Byte
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal GPOPortNumber As UShort, ByVal GPOData As Boolean)
            Me.New()
            Me.GPOPortNumber = GPOPortNumber
            Me.GPOData = GPOData
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 2 bytes for GPOPortNumber plus the one shared flag byte.
                Return 3
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.GPOPortNumber = br.ReadUInt16

            ' For example, byte &H85 gives Reserved = &H85 And &H7F = 5. GPOData comes from bit 7,
            ' the one bit the mask drops, so the two fields never overlap.
            Dim ReadByte As Byte = br.ReadByte
            Me.GPOData = Misc.TestBit(ReadByte, 7)
            Me.Reserved = CType(ReadByte >> 0 And &H7F, Byte)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.GPOPortNumber)

            ' The byte starts at zero, bit 7 is set from GPOData, and Reserved is masked to seven
            ' bits before the OR. A Reserved of &HFF is therefore written as &H7F and cannot
            ' change the flag.
            Dim WriteByte As Byte = &H0
            Misc.SetBit(WriteByte, 7, Me.GPOData)
            WriteByte = CType(WriteByte Or CType(Me.Reserved And &H7F, Byte) << 0, Byte)
            bw.Write(WriteByte)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "GPOPortNumber", Me.GPOPortNumber)
            Misc.WriteFieldTo(xw, "GPOData", Me.GPOData)

        End Sub

#End Region

    End Class
#End Region

#Region "KeepaliveSpec (11.2.10.8)"
    ''' <summary>
    ''' Body is a one-byte trigger type followed by a 32-bit interval.
    ''' </summary>
    Public Class KeepaliveSpec
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "KeepaliveSpec"
        Protected Friend Const _Type As UShort = 220
#End Region

#Region "Public Fields"
        Public KeepaliveTriggerType As KeepaliveTriggerType
        Public TimeInterval As UInt32
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal KeepaliveTriggerType As KeepaliveTriggerType, ByVal TimeInterval As UInt32)
            Me.New()
            Me.KeepaliveTriggerType = KeepaliveTriggerType
            Me.TimeInterval = TimeInterval
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 1 byte for the trigger type plus 4 bytes for TimeInterval.
                Return 5
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' The byte is cast to the enum without a range check, so unnamed trigger values pass
            ' through as-is.
            Me.KeepaliveTriggerType = CType(br.ReadByte, KeepaliveTriggerType)
            Me.TimeInterval = br.ReadUInt32

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(CType(Me.KeepaliveTriggerType, Byte))
            bw.Write(Me.TimeInterval)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "KeepaliveTriggerType", Me.KeepaliveTriggerType)
            Misc.WriteFieldTo(xw, "TimeInterval", Me.TimeInterval)

        End Sub

#End Region

    End Class
#End Region

#Region "AntennaProperties (11.2.10.9)"
    ''' <summary>
    ''' Body is a flag byte (connected bit plus seven Reserved bits), then AntennaID and
    ''' AntennaGain.
    ''' </summary>
    Public Class AntennaProperties
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "AntennaProperties"
        Protected Friend Const _Type As UShort = 221
#End Region

#Region "Public Fields"
        Public AntennaConnected As Boolean
        ''' <summary>
        ''' Low seven bits of the first byte. It round-trips through parse and encode but is not
        ''' written to XML.
        ''' </summary>
        Public Reserved As Byte
        Public AntennaID As UShort
        Public AntennaGain As UShort
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 1 flag byte plus two UShorts.
                Return 5
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' For example, &H80 gives AntennaConnected from bit 7 and Reserved = &H80 And &H7F =
            ' 0. The flag byte comes first here, unlike the GPIO classes, where the port number
            ' leads.
            Dim ReadByte As Byte = br.ReadByte
            Me.AntennaConnected = Misc.TestBit(ReadByte, 7)
            Me.Reserved = CType(ReadByte >> 0 And &H7F, Byte)

            Me.AntennaID = br.ReadUInt16
            Me.AntennaGain = br.ReadUInt16

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            ' Built the same way as in parsing, but in reverse: bit 7 comes from AntennaConnected
            ' and the masked Reserved fills the low seven bits.
            Dim WriteByte As Byte = &H0
            Misc.SetBit(WriteByte, 7, Me.AntennaConnected)
            WriteByte = CType(WriteByte Or CType(Me.Reserved And &H7F, Byte) << 0, Byte)
            bw.Write(WriteByte)

            bw.Write(Me.AntennaID)
            bw.Write(Me.AntennaGain)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "AntennaConnected", Me.AntennaConnected)
            Misc.WriteFieldTo(xw, "AntennaID", Me.AntennaID)
            Misc.WriteFieldTo(xw, "AntennaGain", Me.AntennaGain)

        End Sub

#End Region

    End Class
#End Region

#Region "AntennaConfiguration (11.2.10.10)"
    ''' <summary>
    ''' A 16-bit AntennaID followed by up to one RFReceiver, up to one RFTransmitter and any number
    ''' of inventory command settings, in that order.
    ''' </summary>
    Public Class AntennaConfiguration
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "AntennaConfiguration"
        Protected Friend Const _Type As UShort = 222
#End Region

#Region "Public Fields"
        Public AntennaID As UShort
        Public RFReceiver As List(Of RFReceiver)
        Public RFTransmitter As List(Of RFTransmitter)
        Public AirProtocolInventoryCommandSettings As List(Of AirProtocolInventoryCommandSettings)
#End Region

#Region "Public Methods"

        Public Sub New()
            ' The reader constructor skips these, so the three lists exist on decoded objects only
            ' because ParseDataFrom assigns them.
            Me.RFReceiver = New List(Of RFReceiver)
            Me.RFTransmitter = New List(Of RFTransmitter)
            Me.AirProtocolInventoryCommandSettings = New List(Of AirProtocolInventoryCommandSettings)
        End Sub

        Public Sub New(ByVal AntennaID As UShort)
            Me.New()
            Me.AntennaID = AntennaID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 2 bytes for AntennaID plus the sizes of the three lists. It must equal what the
                ' four writes in EncodeDataInto produce.
                Return 2US + Misc.SizeOf(Of RFReceiver)(Me.RFReceiver) + Misc.SizeOf(Of RFTransmitter)(Me.RFTransmitter) + Misc.SizeOf(Of AirProtocolInventoryCommandSettings)(Me.AirProtocolInventoryCommandSettings)
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Dim StartPosition As Long = br.Position

            Me.AntennaID = br.ReadUInt16

            ' For example, a 26-byte body leaves 26 - 2 = 24 bytes of nested parameters after
            ' AntennaID.
            Dim FieldsSize As UShort = CType(DataSize - CType(br.Position - StartPosition, UShort), UShort)

            ' All nested parameters are first parsed into one mixed list, which is then split by
            ' type and position below.
            Dim SubParameters As List(Of Parameter) = ParameterFactory.ParseAll(br, FieldsSize)

            ' i marks how far into the mixed list the split has got. Each call is given a minimum
            ' of 0 and a maximum count, 1 for the receiver and transmitter and Integer.MaxValue
            ' for the settings.
            Dim i As Integer = 0
            Me.RFReceiver = Misc.AddParameters(Of RFReceiver)(SubParameters, i, 0, 1)
            ' Advancing i by the number of items taken makes the transmitter search start right
            ' after any receiver. Without this step the same entries would be looked at again.
            i += Me.RFReceiver.Count
            Me.RFTransmitter = Misc.AddParameters(Of RFTransmitter)(SubParameters, i, 0, 1)
            i += Me.RFTransmitter.Count
            ' The settings take the remainder of the list, starting after any receiver and
            ' transmitter.
            Me.AirProtocolInventoryCommandSettings = Misc.AddParameters(Of AirProtocolInventoryCommandSettings)(SubParameters, i, 0, Integer.MaxValue)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            ' Same order as parsing: the ID, then the receiver, transmitter and settings lists. A
            ' different order would not split back into the same lists.
            bw.Write(Me.AntennaID)
            bw.Write(Me.RFReceiver)
            bw.Write(Me.RFTransmitter)
            bw.Write(Me.AirProtocolInventoryCommandSettings)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "AntennaID", Me.AntennaID)
            Misc.WriteFieldTo(xw, "RFReceiver", Me.RFReceiver)
            Misc.WriteFieldTo(xw, "RFTransmitter", Me.RFTransmitter)
            Misc.WriteFieldTo(xw, "AirProtocolInventoryCommandSettings", Me.AirProtocolInventoryCommandSettings)

        End Sub

#End Region

    End Class
#End Region

#Region "RFReceiver (11.2.10.11)"
    ''' <summary>
    ''' Body is one 16-bit receiver sensitivity value.
    ''' </summary>
    Public Class RFReceiver
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "RFReceiver"
        Protected Friend Const _Type As UShort = 223
#End Region

#Region "Public Fields"
        Public ReceiverSensitivity As UShort
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal ReceiverSensitivity As UShort)
            Me.New()
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Two bytes for the single UShort.
                Return 2
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.ReceiverSensitivity = br.ReadUInt16

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.ReceiverSensitivity)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "ReceiverSensitivity", Me.ReceiverSensitivity)

        End Sub

#End Region

    End Class
#End Region

#Region "RFTransmitter (11.2.10.12)"
    ''' <summary>
    ''' Body is three 16-bit values.
    ''' </summary>
    Public Class RFTransmitter
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "RFTransmitter"
        Protected Friend Const _Type As UShort = 224
#End Region

#Region "Public Fields"
        Public HopTableID As UShort
        Public ChannelIndex As UShort
        Public TransmitPower As UShort
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal HopTableID As UShort, ByVal ChannelIndex As UShort, ByVal TransmitPower As UShort)
            Me.New()
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.TransmitPower = TransmitPower
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Three UShorts at 2 bytes each. Their order (HopTableID, ChannelIndex,
                ' TransmitPower) must be identical in ParseDataFrom and EncodeDataInto.
                Return 6
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.HopTableID = br.ReadUInt16
            Me.ChannelIndex = br.ReadUInt16
            Me.TransmitPower = br.ReadUInt16

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.HopTableID)
            bw.Write(Me.ChannelIndex)
            bw.Write(Me.TransmitPower)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "HopTableID", Me.HopTableID)
            Misc.WriteFieldTo(xw, "ChannelIndex", Me.ChannelIndex)
            Misc.WriteFieldTo(xw, "TransmitPower", Me.TransmitPower)

        End Sub

#End Region

    End Class
#End Region

#Region "GPIPortCurrentState (11.2.10.13)"
    ''' <summary>
    ''' Body is a 16-bit port number, a flag byte (config bit plus seven Reserved bits) and a state
    ''' byte.
    ''' </summary>
    Public Class GPIPortCurrentState
        Inherits TLVParameter

#Region "Constants"
        Protected Friend Const _Name As String = "GPIPortCurrentState"
        Protected Friend Const _Type As UShort = 225
#End Region

#Region "Public Fields"
        Public GPIPortNum As UShort
        Public GPIConfig As Boolean
        ''' <summary>
        ''' Low seven bits of the flag byte. It round-trips in binary but is omitted from XML.
        ''' </summary>
        Public Reserved As Byte
        Public GPIState As GPIPortState
#End Region

#Region "Public Methods"

        Public Sub New()
        End Sub

        Public Sub New(ByVal GPIPortNum As UShort, ByVal GPIConfig As Boolean, ByVal GPIState As GPIPortState)
            Me.New()
            Me.GPIPortNum = GPIPortNum
            Me.GPIConfig = GPIConfig
            Me.GPIState = GPIState
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            Me.ParseFrom(br)
        End Sub

#End Region

#Region "Public Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 2 bytes for the port number, 1 for the flag byte and 1 for the state.
                Return 4
            End Get
        End Property

#End Region

#Region "Private Methods"

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Me.GPIPortNum = br.ReadUInt16

            ' For example, &HC0 gives GPIConfig from bit 7 and Reserved = &HC0 And &H7F = &H40.
            Dim ReadByte As Byte = br.ReadByte
            Me.GPIConfig = Misc.TestBit(ReadByte, 7)
            Me.Reserved = CType(ReadByte >> 0 And &H7F, Byte)

            ' The state byte is cast to GPIPortState without a range check.
            Me.GPIState = CType(br.ReadByte, GPIPortState)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.GPIPortNum)

            ' The flag byte is rebuilt from GPIConfig and the masked Reserved. Reserved can never
            ' set bit 7, so it cannot override the config flag.
            Dim WriteByte As Byte = &H0
            Misc.SetBit(WriteByte, 7, Me.GPIConfig)
            WriteByte = CType(WriteByte Or CType(Me.Reserved And &H7F, Byte) << 0, Byte)
            bw.Write(WriteByte)

            bw.Write(CType(Me.GPIState, Byte))

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "GPIPortNum", Me.GPIPortNum)
            Misc.WriteFieldTo(xw, "GPIConfig", Me.GPIConfig)
            Misc.WriteFieldTo(xw, "GPIState", Me.GPIState)

        End Sub

#End Region

    End Class
#End Region

End Namespace
