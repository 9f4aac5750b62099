Imports RenleTro.RFID.Llrp.Binary
Imports System.IO
Imports System.Xml
Imports System.Environment

Namespace LLRP
''' <summary>A base class representing other vendor's defined parameters.</summary>
Partial Public Class UnknownCustomParameter
  Inherits CustomParameter

#Region "Information about this Class"
  Protected Const _Name As String = "Unknown"
  Protected Const _VendorName As String = "Unknown"
  ''' <summary>
  ''' Every unrecognised custom parameter reports these same strings, so VendorIdentifier and
  ''' ParameterSubtype are what tell them apart.
  ''' </summary>
  Protected Const _Namespace As String = "Unknown"
#End Region

#Region "UnknownCustomParameter Properties"
  ''' <summary>Gets or sets the VendorPEN.</summary>
  ''' <value>32-bit unsigned integer in transmission byte order that uniquely identifies the 
  ''' custom extension parameter owner.</value>
  ''' <remarks>The VendorPEN is used to interpret the Subtype. Current values can be found at: 
  ''' http://www.iana.org/assignments/enterprise-numbers .</remarks>
  Public EncodedVendorIdentifier As UInt32

  ''' <summary>Gets or sets the Subtype.</summary>
  ''' <value>32-bit unsigned integer in transmission byte order that identifies a specific 
  ''' subtype of parameter. An organization decides the subtypes that are valid. This value 
  ''' is not checked at the LLRP level.</value>
  ''' <remarks></remarks>
  Public EncodedParameterSubtype As UInt32

  ''' <summary>Gets or sets the payload.</summary>
  ''' <value>Parameter payload.</value>
  ''' <remarks></remarks>
  Public Payload() As Byte
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
    ' Empty payload so a default instance can be sized and encoded.
    Payload = New Byte() {}
  End Sub

  ''' <summary>Create a new instance of this parameter from the specified BinaryReader at the current position.</summary>
  ''' <param name="br">The BinaryReader from which to parse the new instance.</param>
  ''' <remarks></remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("Unknown").</summary>
  ''' <remarks>Use this method for debugging purposes only. The content of this method may change
  ''' without notice.</remarks>
  Overrides ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>Get the vendor PEN.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property VendorIdentifier() As UInt32
    Get
      ' Returns the value read from the stream, so an unrecognised parameter encodes back with its
      ' own vendor identifier.
      Return EncodedVendorIdentifier
    End Get
  End Property

  ''' <summary>Get the parameter subtype.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property ParameterSubtype() As UInt32
    Get
      ' Returns the subtype read from the stream, so it round-trips unchanged.
      Return EncodedParameterSubtype
    End Get
  End Property

  ''' <summary>Get the size in bytes of the parameter-specific content of this object.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property CustomDataSize() As UInt16
    Get
      ' The custom part is only the payload's byte count; the vendor identifier and subtype are
      ' not counted here.
      Return Misc.SizeOf(Payload)
    End Get
  End Property

  ''' <summary>Get the name of the vendor that owns this parameter.</summary>
  ''' <remarks></remarks>
  Overrides ReadOnly Property VendorName() As String
    Get
      Return _VendorName
    End Get
  End Property

  ''' <summary>Get the XML namespace of this parameter ("Unknown").</summary>
  ''' <remarks>The XML namespace must be a unique name for this domain of parameters.</remarks>
  Overrides ReadOnly Property [Namespace]() As String
    Get
      Return _Namespace
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Records where the body starts, so the bytes taken by the two identifiers are measured rather
    ' than assumed.
    Dim Start As Long = br.Position
    Me.EncodedVendorIdentifier = br.ReadUInt32()
    Me.EncodedParameterSubtype = br.ReadUInt32()
    ' The payload is what the body has left. With a DataSize of 20, the two UInt32 fields take 8
    ' bytes and leave 12. DataSize must be at least 8.
    Dim Remaining As UInt16 = CUShort(DataSize - CUShort(br.Position - Start))
    ParseCustomDataFrom(br, Remaining)
  End Sub

  ''' <summary>Parse the parameter-specific content of this object from the specified binary stream 
  ''' at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <param name="CustomDataSize">The size of the custom data to parse.</param>
  ''' <remarks>This content size is equal to the size of the segment, minus 12 (for the base 
  ''' class content), minus the size of the parameter header.</remarks>
  Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
    ' Every remaining byte is kept unparsed, so the payload can be written back unchanged.
    Me.Payload = br.ReadByteArray(CustomDataSize)
  End Sub

  ''' <summary>Encode the parameter-specific content of this object into the given binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
    ' Written raw with no length prefix; the parameter header's length is what bounds it when read
    ' back.
    bw.Write(Me.Payload)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' The payload appears under EncodedPayload as raw bytes.
    Misc.WriteFieldTo(xw, "EncodedPayload", Payload)
  End Sub
#End Region
#End Region

End Class
End Namespace
