Imports RenleTro.RFID.Llrp.Binary
Imports System.IO
Imports System.Xml
Imports System.Environment

Namespace LLRP
''' <summary>A base class representing any specific air protocol parameters to be used.</summary>
Partial Public MustInherit Class AirProtocolSpecificEPCMemorySelector
  Inherits TLVParameter

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Protected Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Sub New(ByVal br As BinaryReader)
    ' If ParseFrom reaches an overridable parse step, the derived override runs here, before the
    ' derived constructor's own body.
    ParseFrom(br)
  End Sub
#End Region

End Class

''' <summary>A base class representing any TV tag data parameters.</summary>
Partial Public MustInherit Class AirProtocolTagData
  Inherits TVParameter

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Protected Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream at 
  ''' the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

End Class

''' <summary>A base class representing any singulation details for a given air protocol.</summary>
Partial Public MustInherit Class AirProtocolSingulationDetails
  Inherits TLVParameter

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Protected Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

End Class

''' <summary>A base class representing necessary information about the result of some OpSpec
''' that was executed by the Reader.</summary>
Partial Public MustInherit Class OpSpecResult
  Inherits TLVParameter

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Protected Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

End Class

''' <summary>Specifies the protocol type to which the parameters directly following (i.e.,
''' parameters 351-355) correspond.</summary>
''' <remarks></remarks>
Partial Public Class C1G2EPCMemorySelector
  Inherits AirProtocolSpecificEPCMemorySelector

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2EPCMemorySelector"
  Protected Friend Const _Type As UInt16 = 348
#End Region

#Region "C1G2EPCMemorySelector Parameters"
  ''' <summary>Setting states whether to exclude the Tag's CRC in Report data.</summary>
  ''' <remarks></remarks>
  Public EnableCRC As Boolean

  ''' <summary>Setting states whether to exclude the Tag's PC bits in Report data.</summary>
  ''' <remarks></remarks>
  Public EnablePCBits As Boolean

  ''' <summary>Value shall be set to 0.</summary>
  ''' <remarks></remarks>
  Public Reserved As Byte
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with the specified value(s).</summary>
  ''' <remarks></remarks>
  Public Sub New(ByVal EnableCRC As Boolean, ByVal EnablePCBits As Boolean)
    Me.New()
    ' Reserved is not taken here and keeps its default of 0.
    Me.EnableCRC = EnableCRC
    Me.EnablePCBits = EnablePCBits
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2EPCMemorySelector").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' The whole body is one byte holding both flags. It must match the single byte read and
      ' written below.
      Return 1
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    Dim Octet As Byte = br.ReadByte
    ' Flags are read with the same bit indexes that SetBit uses in EncodeDataInto, so a parsed
    ' selector encodes its flags back to the same positions.
    Me.EnableCRC = Misc.TestBit(Octet, 7)
    Me.EnablePCBits = Misc.TestBit(Octet, 6)
    Me.Reserved = Octet >> 4 And &H3
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    ' Starting from zero means only bits set below can be nonzero in the encoded byte.
    Dim Octet As Byte = 0
    Misc.SetBit(Octet, 7, EnableCRC)
    Misc.SetBit(Octet, 6, EnablePCBits)
    Octet = Octet Or (Me.Reserved And &H3) << 4
    bw.Write(Octet)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' Reserved is left out of the XML; only the two flags appear.
    Misc.WriteFieldTo(xw, "EnableCRC", EnableCRC)
    Misc.WriteFieldTo(xw, "EnablePCBits", EnablePCBits)
  End Sub
#End Region
#End Region

End Class

''' <summary>Tag's PC bits.</summary>
Partial Public Class C1G2PC
  Inherits AirProtocolTagData

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2PC"
  Protected Friend Const _Type As UInt16 = 12
#End Region

#Region "C1G2PC Parameters"
  ''' <summary>Tag's PC bits.</summary>
  ''' <remarks>This 16-bit unsigned integer is interpreted as an array of bits defined in the Gen2 specification.</remarks>
  Public PCBits As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2PC").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' TV parameters carry no length on the wire, so this size must stay fixed and equal to the
      ' two bytes read and written below.
      Return 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Read as one UInt16 and kept whole; individual PC bits are not split out here.
    Me.PCBits = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(Me.PCBits)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "PCBits", Me.PCBits)
  End Sub
#End Region
#End Region

End Class

''' <summary>EPC CRC.</summary>
Partial Public Class C1G2CRC
  Inherits AirProtocolTagData

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2CRC"
  Protected Friend Const _Type As UInt16 = 11
#End Region

#Region "C1G2CRC Parameters"
  ''' <summary>Tag's CRC.</summary>
  ''' <remarks>The Gen2 specification defines the proper transmission order.</remarks>
  Public CRC As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2CRC").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' Fixed at two bytes, as in C1G2PC, because this is also a TV parameter with no length
      ' field.
      Return 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' The CRC is stored as received and is not checked against any tag data.
    Me.CRC = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(Me.CRC)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "CRC", Me.CRC)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies details about a singulated Tag.</summary>
Partial Public Class C1G2SingulationDetails
  Inherits AirProtocolSingulationDetails

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2SingulationDetails"
  Protected Friend Const _Type As UInt16 = 18
#End Region

#Region "C1G2SingulationDetails Parameters"
  ''' <summary>Specifies the number of slots in which a Reader detected a collision during inventory of the Tag
  ''' population processed by this operation.</summary>
  ''' <remarks></remarks>
  Public CollisionSlots As List(Of UInt16)
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
    ' Empty list so a default instance has something to size and encode.
    CollisionSlots = New List(Of UInt16)
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ' Skips the default constructor, so CollisionSlots holds only what ParseDataFrom assigns.
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2SingulationDetails").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' There are no fixed fields, so the body size is entirely the list's encoded size.
      Return Misc.SizeOf(CollisionSlots)
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Replaces any existing list rather than appending to it.
    CollisionSlots = br.ReadListOfUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(CollisionSlots)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' The typed Nothing makes the call bind to the overload whose last parameter is a String.
    Misc.WriteFieldTo(xw, "CollisionSlots", CollisionSlots, CType(Nothing, String))
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access ReadData conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2ReadOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2ReadOpSpecResult"
  Protected Friend Const _Type As UInt16 = 349
#End Region

#Region "C1G2ReadOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access ReadData conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2ReadResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16

  ''' <summary>Data read from the read operation.</summary>
  ''' <remarks></remarks>
  Public ReadData As List(Of UInt16)

  ''' <summary>Gets a hex-encoded string containing the <see cref="ReadData"/> data.</summary>
  ''' <remarks></remarks>
  Public ReadOnly Property ReadDataHexString As String
    Get
      ' Throws NullReferenceException if ReadData has been set to Nothing.
      Return ReadData.ToArray.AsString("X4", "")
    End Get
  End Property
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
    ' Empty list so a default instance can be sized, encoded and turned into a hex string.
    ReadData = New List(Of UInt16)
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2ReadOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' 1 byte for Result and 2 for OpSpecID give a fixed part of 3 bytes, followed by the list's
      ' encoded size.
      Return 1 + 2 + Misc.SizeOf(ReadData)
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Result comes before OpSpecID in every result parameter here, unlike C1G2BlockWrite, where
    ' OpSpecID leads. CType does not check the byte, so an undefined value is kept as an unnamed
    ' enum value.
    Me.Result = CType(br.ReadByte, C1G2ReadResultType)
    Me.OpSpecID = br.ReadUInt16()
    ReadData = br.ReadListOfUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    ' Result is written as a single byte to match the ReadByte in ParseDataFrom, so its numeric
    ' value must fit in 0 to 255.
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
    bw.Write(ReadData)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' OpSpecID goes out as AccessSpecID, the same element name the other classes use.
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
    Misc.WriteFieldTo(xw, "ReadData", ReadData, EMTYSTR)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access Write conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2WriteOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2WriteOpSpecResult"
  Protected Friend Const _Type As UInt16 = 350
#End Region

#Region "C1G2WriteOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access Write conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2WriteResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16

  ''' <summary>Number of words actually written by a Write operation.</summary>
  ''' <remarks>This is always expressed in words.</remarks>
  Public NumWordsWritten As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2WriteOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' Fixed 5 bytes: Result 1, OpSpecID 2 and NumWordsWritten 2.
      Return 1 + 2 + 2
    End Get
  End Property

  ''' <summary>Get a formatted string with useful information about this parameter.</summary>
  ''' <remarks>Use this method for debugging purposes only. Its content may change in future versions.</remarks>
  Public Overrides Function ToString() As String
    ' The debug text labels OpSpecID as AccessSpecID, matching the XML element name.
    Return MyBase.ToString & String.Format(" Result={0}; AccessSpecID={1}; NumWordsWritten={2}", Result, OpSpecID, NumWordsWritten)
  End Function

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Any byte value is accepted; undefined values stay as unnamed enum values.
    Me.Result = CType(br.ReadByte, C1G2WriteResultType)
    Me.OpSpecID = br.ReadUInt16()
    Me.NumWordsWritten = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    Dim ByteField As Byte = 0
    ' Field order must mirror ParseDataFrom: Result, OpSpecID, NumWordsWritten.
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
    bw.Write(Me.NumWordsWritten)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
    Misc.WriteFieldTo(xw, "NumWordsWritten", Me.NumWordsWritten)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access Kill conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2KillOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2KillOpSpecResult"
  Protected Friend Const _Type As UInt16 = 351
#End Region

#Region "C1G2KillOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access Kill conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2KillResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2KillOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' 3 bytes: Result 1 and OpSpecID 2, with no data after them.
      Return 1 + 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Same order as the other results: the Result byte first, then OpSpecID. The byte is not
    ' checked against the enum.
    Me.Result = CType(br.ReadByte, C1G2KillResultType)
    Me.OpSpecID = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    ' Result must fit in one byte to match the single byte read back.
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access Lock conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2LockOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2LockOpSpecResult"
  Protected Friend Const _Type As UInt16 = 352
#End Region

#Region "C1G2LockOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access Lock conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2LockResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2LockOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' 3 bytes: Result 1 and OpSpecID 2.
      Return 1 + 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Result byte first, then OpSpecID. Any byte value is stored as-is in the enum.
    Me.Result = CType(br.ReadByte, C1G2LockResultType)
    Me.OpSpecID = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access BlockErase conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2BlockEraseOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2BlockEraseOpSpecResult"
  Protected Friend Const _Type As UInt16 = 353
#End Region

#Region "C1G2BlockEraseOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access BlockErase conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2BlockEraseResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2BlockEraseOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' 3 bytes: Result 1 and OpSpecID 2.
      Return 1 + 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Result byte first, then OpSpecID. Any byte value is stored as-is in the enum.
    Me.Result = CType(br.ReadByte, C1G2BlockEraseResultType)
    Me.OpSpecID = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
  End Sub
#End Region
#End Region

End Class

''' <summary>Specifies the result of an Access BlockWrite conducted by the Reader on a particular Tag.</summary>
Partial Public Class C1G2BlockWriteOpSpecResult
  Inherits OpSpecResult

#Region "Information about this Class"
  Protected Friend Const _Name As String = "C1G2BlockWriteOpSpecResult"
  Protected Friend Const _Type As UInt16 = 354
#End Region

#Region "C1G2BlockWriteOpSpecResult Parameters"
  ''' <summary>Specifies the result of an Access BlockWrite conducted by the Reader on a particular Tag.</summary>
  ''' <remarks></remarks>
  Public Result As C1G2BlockWriteResultType

  ''' <summary>Tag-vendor unique identifier for a custom, standard, or standard-defined Access operation.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16

  ''' <summary>Number of words actually written by a BlockWrite operation.</summary>
  ''' <remarks>This is always expressed in words.</remarks>
  Public NumWordsWritten As UInt16
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2BlockWriteOpSpecResult").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      Return _Type
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' Fixed 5 bytes: Result 1, OpSpecID 2 and NumWordsWritten 2.
      Return 1 + 2 + 2
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Any byte value is accepted into the enum, and the order must mirror EncodeDataInto.
    Me.Result = CType(br.ReadByte, C1G2BlockWriteResultType)
    Me.OpSpecID = br.ReadUInt16()
    Me.NumWordsWritten = br.ReadUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    Dim ByteField As Byte = 0
    ' Order must mirror ParseDataFrom: Result, OpSpecID, NumWordsWritten.
    bw.Write(CByte(Me.Result))
    bw.Write(Me.OpSpecID)
    bw.Write(Me.NumWordsWritten)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", Me.Result)
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
    Misc.WriteFieldTo(xw, "NumWordsWritten", Me.NumWordsWritten)
  End Sub
#End Region
#End Region

End Class

''' <summary>Represents a <see cref="TLVParameter">TLV parameter</see> that is not recognized by the MelbeNo.LLRP library.</summary>
Partial Public Class UnknownTLVParameter
  Inherits TLVParameter

#Region "Information about this Class"
  ''' <summary>
  ''' Every unknown TLV shares this name whatever its encoded type, so only the type code tells them
  ''' apart.
  ''' </summary>
  Protected Friend Const _Name As String = "UnknownTLV"
#End Region

#Region "UnknownTLVParameter Properties"
  ''' <summary>Gets the parameter type.</summary>
  ''' <value>The parameter type ranges from 0 to 65535. A value of 1023 is reserved to identify a 
  ''' <see cref="CustomParameter">Custom Parameter</see>. The valid values for this parameter are 
  ''' the responsibility of the implementer.</value>
  ''' <remarks></remarks>
  Protected ReadOnly EncodedType As UInt16

  ''' <summary>Gets or sets the ParameterData.</summary>
  ''' <value>The value of the ParameterData. This member is variable-length, and its length is determined 
  ''' by the ParameterLength field.</value>
  ''' <remarks>This member is variable-length, and its length is determined by the ParameterLength field.</remarks>
  Public Data() As Byte
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
    ' Empty array so a default instance encodes as an empty body.
    Data = New Byte() {}
  End Sub

  ''' <summary>Create a new instance of this parameter with the specified encoded type.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Sub New(ByVal EncodedType As UInt16)
    ' EncodedType is ReadOnly, so it can only be set while constructing; the parameterless
    ' constructor leaves it 0.
    Me.EncodedType = EncodedType
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ' The type is taken from the header first, because parsing checks it against Type.
    EncodedType = PeekParameterType(br)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("UnknownTLV").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the type of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property Type() As UInt16
    Get
      ' Returns the type code stored at construction instead of a class constant, because one
      ' class stands for many unrecognised types.
      Return EncodedType
    End Get
  End Property

  ''' <summary>Get the encoded size of this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property DataSize() As UInt16
    Get
      ' The body size is just the raw byte count of Data.
      Return Misc.SizeOf(Data)
    End Get
  End Property

  ''' <summary>Get a formatted string with useful information about this parameter.</summary>
  ''' <remarks>Use this method for debugging purposes only. Its content may change in future versions.</remarks>
  Public Overrides Function ToString() As String
    Return MyBase.ToString & String.Format(" ParameterLength={0}", Length)
  End Function

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' DataSize is the only guide here because the body has no known structure. All of it is kept
    ' so the parameter can be encoded back byte for byte.
    Data = br.ReadByteArray(DataSize)
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    ' BinaryWriter.Write(Byte()) writes the bytes with no length prefix and throws
    ' ArgumentNullException if Data is Nothing.
    bw.Write(Data)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' The raw bytes appear under the Data element, with no interpretation.
    Misc.WriteFieldTo(xw, "Data", Data)
  End Sub
#End Region
#End Region

End Class
End Namespace
