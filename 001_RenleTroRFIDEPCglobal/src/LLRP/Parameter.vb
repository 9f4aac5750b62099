Imports System.Text
Imports System.Xml
Imports RenleTro.Diagnostics
Imports RenleTro.Utility

#Region " Class Attribute Info "
'8.1.3 Parameter The maximum encoded length of a Parameter is 65535

'8.1.3.1 Parameter Types 

'Type Range Parameter Name     Data Type        References 
'----------------------------------------------------------------------------------------
' 1         General Parameter Definitions 
' 128       UTCTimestamp             UNSIGNED LONG    9.2.3.1.1 
' 129       Uptime                   UNSIGNED LONG    9.2.3.1.2 
' 137       GeneralDeviceCapabilities                 9.2.3.2 
' 139       ReceiveSensitivityTableEntry              9.2.3.3 
' 149       PerAntennaReceiveSensitivityRange         9.2.3.4 
' 140       PerAntennaAirProtocol                     9.2.3.5 
' 141       GPIOCapabilities                 9.2.3.6 

'8.1.3.2 Parameter Header 
'The Parameter Header has two forms: TV and TLV. 

'8.1.3.2.1 TV Parameter Header 
'Type-Value (TV) Parameter headers have a one bit Type field: T, and a 7 bit Parameter Type field 
'Type-Value (TV) Format Parameters 
'Len 1 7 Bytes 
'TV  T Parameter Type Parameter Contents 

'8.1.3.2.2 TLV Parameter Header 
'Type-Length-Value (TLV) Parameter headers have a 6 bit Reserved field prepended to a 10 bit 
'Parameter Type field. This is followed by the 16 bit Parameter Length 
'Type-Length-Value (TLV) Format Parameters 
'Len 16 6 10 Bytes Of Parameter Contents 
'TL Reserved Parameter Type Parameter Length Parameter Contents 


'Parameters are encoded in one of two formats: as Type-Length-Values (TLV) elements or Type-Values (TV) 
'elements. For each parameter type only one format is defined. The initial byte of every parameter contains the data 
'that determines the remaining structure and length of a parameter. 
'Messages may contain one or more parameters, which may allow for repetition, depending on the message 
'definition. 
'Parameters may be nested. Any parameter type defined as a sub-parameter of another parameter type shall only 
'be contained within that parent parameter. 
'The space in which parameters carry their data is referred to as the parameter payload. 
'Parameters SHOULD be as short as practical. Whereas parameter 
'payload data MAY consist of any data type, including characters, octets, and bytes, all integer fields SHALL be 
'Big-Endian encoded. 


'This data file is encoded in the TLV format or TV format as specified in its definition. 
'TLV parameters contain the reserved 6-bit field, followed by the 10-bit type code, a 16-bit length field (number of 
'bytes), then the data. 
'TV parameters contain a single 7-bit type code, followed by the data. 

'TLV Parameter 

'Type Range Parameter Name     Data Type        References 
'----------------------------------------------------------------------------------------
' 1         General Parameter Definitions 
' 128       UTCTimestamp             UNSIGNED LONG    9.2.3.1.1 
' 129       Uptime                   UNSIGNED LONG    9.2.3.1.2 
' 137       GeneralDeviceCapabilities                 9.2.3.2 
' 139       ReceiveSensitivityTableEntry              9.2.3.3 
' 149       PerAntennaReceiveSensitivityRange         9.2.3.4 
' 140       PerAntennaAirProtocol                     9.2.3.5 
' 141       GPIOCapabilities                 9.2.3.6 

#End Region

Namespace LLRP
  ''' <summary>
  ''' This is the base for every LLRP parameter. Subclasses supply the type, sizes and field layout,
  ''' and this class fixes the order: header before data for both parsing and encoding.
  ''' </summary>
  <CLSCompliant(False)> _
  <DebuggerDisplay("{ToString(),nq}")> _
  Public MustInherit Class Parameter

    Protected Shared mTraceEnabled As Boolean

#Region " Abstract Interface "

    '===================================================================
    '*  Interface
    '*
    '===================================================================

    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Type() As UInt16

    Public MustOverride ReadOnly Property HeaderSize() As UInt16
    Public MustOverride ReadOnly Property DataSize() As UInt16

    Protected MustOverride Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
    Protected MustOverride Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)

    Protected MustOverride Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
    Protected MustOverride Sub EncodeDataInto(ByVal bw As BinaryWriter)

    Protected MustOverride Sub WriteFieldsTo(ByVal xw As XmlWriter)

#End Region

#Region " Interface "

    '===================================================================
    '*  Interface
    '*
    '===================================================================

    Public ReadOnly Property Length() As UInt16
      Get
        ' Length is always derived, never stored. The TLV header writes it, so any DataSize that
        ' disagrees with the bytes EncodeDataInto emits gives a wrong header length.
        Return CUShort(HeaderSize + DataSize)
      End Get
    End Property

    ''*************************************************************************************
    ''*   Parsing Methods
    ''*   
    ''*************************************************************************************

    Protected Sub New()
    End Sub

    Public Sub ParseFrom(ByVal br As BinaryReader)
      Dim DataSize As UInt16
      ' The header parse returns the full parameter length, header included.
      ParseHeaderFrom(br, DataSize)
      ' The header bytes are removed to get the data size. For example, a TLV length of 12 with a
      ' 4-byte header leaves 8 bytes for ParseDataFrom.
      Dim ParamDataSize As UInt16 = CUShort(DataSize - HeaderSize)
      ParseDataFrom(br, ParamDataSize)
    End Sub

    ''*************************************************************************************
    ''*   Encoding Methods
    ''*   
    ''*************************************************************************************

    Public Function Encode() As Byte()
      Dim bw As New BinaryWriter()
      EncodeInto(bw)
      Return bw.GetData
    End Function

    Public Sub EncodeInto(ByVal bw As BinaryWriter)
      ' The header must go first. For TLV it carries Length, which is computed from DataSize
      ' before any data is written.
      EncodeHeaderInto(bw)
      EncodeDataInto(bw)
    End Sub

    ''*************************************************************************************
    ''*   XML Methods
    ''*   
    ''*************************************************************************************

    ''' <summary>
    ''' Returns a String containing XML Data for Current Object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXml() As String
      Dim sb As New StringBuilder()


      ' make into a string
      Dim xw As XmlWriter
      Dim xwSettings As New XmlWriterSettings()
      xwSettings.Encoding = Encoding.UTF8
      xwSettings.Indent = True
      ' A plain StringWriter reports UTF-16, which the XmlWriter would put in the declaration.
      ' This writer reports UTF-8 instead.
      xw = XmlWriter.Create(New EncodedStringWriter(sb, Encoding.UTF8), xwSettings)
      WriteTo(xw)
      ' Close flushes the writer. Without it, the StringBuilder can be missing the tail of the
      ' document.
      xw.Close()

      Return sb.ToString
    End Function

    ''' <summary>
    ''' Writes the Current object to the provided XmlWriter
    ''' </summary>
    ''' <param name="xw"></param>
    ''' <remarks></remarks>
    Public Sub WriteTo(ByVal xw As XmlWriter)
      xw.WriteStartElement(Name)
      WriteFieldsTo(xw)
      xw.WriteEndElement()
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("Name: {0},  Type: {1}", Name, Type)
    End Function

    ''' <summary>
    ''' Returns True if CheckFields finds no fault in the fields.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsValid() As Boolean
      Get
        ' Any exception from CheckFields becomes False. Since the base CheckFields does nothing,
        ' IsValid is True unless a subclass overrides it.
        Try
          CheckFields()
          Return True
        Catch ex As Exception
          Return False
        End Try
      End Get
    End Property

    ''' <summary>
    ''' Throws an exception if the fields do not comply with the rules.
    ''' </summary>
    Public Overridable Sub CheckFields()
    End Sub

#End Region

#Region " Common Methods "

    Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As UInt16
      ' The TV form is tested first, by the top bit of the first byte. Both branches only peek, so
      ' the reader position is unchanged.
      If (TVParameter.IsTVParameter(br)) Then
        Return TVParameter.PeekParameterType(br)
      Else
        Return TLVParameter.PeekParameterType(br)
      End If
    End Function

    Protected Shared Function ParseParameters(ByVal br As BinaryReader, ByVal Count As Long) As List(Of Parameter)
      Return ParameterFactory.ParseAll(br, Count)
    End Function

#End Region

#Region " Nested Types "

    ''' <summary>
    ''' A StringWriter that reports the given Encoding.
    ''' </summary>
    Private NotInheritable Class EncodedStringWriter : Inherits System.IO.StringWriter

      Private mEncoding As System.Text.Encoding

      Public Sub New(ByVal sb As StringBuilder, ByVal enc As System.Text.Encoding)
        MyBase.New(sb)
        mEncoding = enc
      End Sub

      Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
        Get
          Return mEncoding
        End Get
      End Property

    End Class

#End Region

  End Class

  ''' <summary>
  ''' The TV form has a single header byte, with the top bit set and a 7-bit type, and no length
  ''' field. The size therefore comes entirely from the subclass DataSize.
  ''' </summary>
  Public MustInherit Class TVParameter : Inherits Parameter

    Protected Const mTVBit As Byte = 1
    Protected Const _HeaderSize As UInt16 = 1  '/// 7 bits of Type

#Region " Constructors "

    Protected Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Interface "

    Public Overrides ReadOnly Property HeaderSize() As UInt16
      Get
        Return _HeaderSize
      End Get
    End Property

#End Region

#Region " Parsing Operations "

    Protected Overrides Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
      If mTraceEnabled Then Trace.WriteLine("TVParameter.ParseHeaderFrom")
      ' Bytes remaining are captured before the header byte is read, so the comparison with Length
      ' below counts the header too.
      Dim BytesRemaining As Long = br.BytesRemaining
      If (BytesRemaining < _HeaderSize) Then Throw New Exception("[Buffer too Short]")

      Dim b As Byte = br.ReadByte()
      Dim mTV As Byte = CByte((b >> 7) And &H1)
      If (mTV <> mTVBit) Then
        Dim err As String = String.Format("Invalid Type bit {0:X} for TVParameter; should be {1}", mTV, mTVBit)
        Throw New Exception(err)
      End If
      ' Only 7 bits carry the type, so TV types range from 0 to 127.
      Dim ParamType As Byte = CByte((b >> 0) And &H7F)
      If (ParamType <> Type) Then
        Dim err As String = String.Format("Invalid type {0} for TVParameter; should be {1}", ParamType, Type)
        Throw New Exception(err)
      End If

      ' With no length on the wire, the required size is this class's own Length, meaning the
      ' header byte plus the fixed DataSize.
      If (BytesRemaining < Length) Then
        Dim err As String = String.Format("Reader Underflow: Remaining {0} : Required {1} for Parameter", BytesRemaining, Length)
        Throw New Exception(err)
      End If
      ParamLength = Length

    End Sub

#End Region

#Region " Encoding Operations "

    Protected Overrides Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
      Dim b As Byte = 0
      b = b Or (mTVBit << 7)
      ' Only the low 7 bits of Type are written. Types from 0 to 127 survive a round trip.
      b = b Or CByte((Type And &H7F) << 0)
      bw.Write(b)
    End Sub

#End Region

#Region " Common Methods "

    Protected Friend Shared Function IsTVParameter(ByVal br As BinaryReader) As Boolean
      ' At least one byte must be available, even though only a peek follows.
      If br.BytesRemaining < _HeaderSize Then Throw New Exception("[Buffer too Short]")
      Dim b As Byte = br.PeekByte
      Dim mTV As Byte = CByte((b >> 7) And &H1)
      Return (mTV = mTVBit)
    End Function

    Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As Byte
      If br.BytesRemaining < _HeaderSize Then Throw New Exception("[Buffer too Short]")
      Dim b As Byte = br.PeekByte
      Dim ParamType As Byte = CByte((b >> 0) And &H7F)
      Return ParamType
    End Function

#End Region

  End Class

  ''' <summary>
  ''' The TLV form is a 16-bit word holding 6 reserved zero bits and a 10-bit type, followed by a
  ''' 16-bit length that counts the header as well as the data.
  ''' </summary>
  Public MustInherit Class TLVParameter : Inherits Parameter

    Protected Const mReserved As Byte = 0 '6 bits of Reserved
    Protected Const _HeaderSize As UInt16 = 4  '/// 6 bits of Reserved + 10 bits of Type + 16 bits of Length 

#Region " Constructors "

    Protected Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Interface "

    Public Overrides ReadOnly Property HeaderSize() As UInt16
      Get
        Return _HeaderSize
      End Get
    End Property

#End Region

#Region " Parsing Operations "

    Protected Overrides Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
      If mTraceEnabled Then Trace.WriteLine("TLVParameter.ParseHeaderFrom")
      ' Bytes remaining are taken before the 4 header bytes are read, so they are compared with
      ' ParamLen, which includes those same 4 bytes.
      Dim BytesRemaining As Long = br.BytesRemaining
      If (BytesRemaining < _HeaderSize) Then Throw New Exception("[Buffer too Short]")

      Dim w As UInt16 = br.ReadUInt16()
      Dim ReservedBits As Byte = CByte((w >> 10) And &H3F)
      ' Nonzero reserved bits are rejected. This also rejects a TV byte, since its top bit is set.
      If (ReservedBits <> mReserved) Then
        Dim err As String = String.Format("Invalid Reserved field {0} for TLVParameter; should be {1}", ReservedBits, mReserved)
        Throw New Exception(err)
      End If
      ' The type takes 10 bits, so TLV types range from 0 to 1023.
      Dim ParamType As UInt16 = CUShort((w >> 0) And &H3FF)
      If (ParamType <> Type) Then
        Dim err As String = String.Format("Invalid Parameter Type, {0}, for TLVParameter; should be {1}", ParamType, Type)
        Throw New Exception(err)
      End If

      Dim ParamLen As UInt16 = br.ReadUInt16()
      ' A declared length larger than the bytes left in the reader throws before any data is
      ' parsed.
      If (BytesRemaining < ParamLen) Then
        Dim err As String = String.Format("Reader Underflow: Remaining {0} : Required {1} for Parameter", BytesRemaining, ParamLen)
        Throw New Exception(err)
      End If
      ParamLength = ParamLen

    End Sub

#End Region

#Region " Protected Encoding "

    Protected Overrides Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
      Dim w As UInt16 = 0
      ' Reserved bits are written as zero, which is what ParseHeaderFrom and IsTLVParameter
      ' require.
      w = w Or (mReserved << 10)
      w = w Or CType((Type And &H3FF) << 0, UInt16)
      bw.Write(w)
      ' Length is derived from DataSize at encode time. For example, GPIOCapabilities writes
      ' 0x008D then 0x0008.
      bw.Write(Length)
    End Sub

#End Region

#Region " Common Methods "

    Protected Friend Function IsTLVParameter(ByVal br As BinaryReader) As Boolean
      ' The full 4-byte header must be present, even though only the first word is peeked.
      If br.BytesRemaining < _HeaderSize Then Throw New Exception("[Buffer too Short]")
      Dim w As UInt16 = br.PeekUInt16
      Dim ReservedBits As Byte = CByte((w >> 10) And &H3F)
      Return (ReservedBits = mReserved)
    End Function

    Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As UInt16
      ' This throws unless all 4 header bytes are available, even though only the first 2 are
      ' examined.
      If br.BytesRemaining < _HeaderSize Then Throw New Exception("[Buffer too Short]")
      Dim w As UInt16 = br.PeekUInt16
      Dim ParamType As UInt16 = CUShort((w >> 0) And &H3FF)
      Return ParamType
    End Function

#End Region

  End Class


End Namespace
