Imports System.IO, System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Environment
Imports RenleTro.RFID.Llrp.Binary
Imports RenleTro.Utility

Namespace LLRP
''' <summary>Specifies a Block Write Tag Access operation for an AccessSpec.</summary><remarks></remarks>
Partial Public Class C1G2BlockWrite
  Inherits OpSpec

#Region "Information about this Class"
  ''' <summary>
  ''' Name reported by the Name property; the remarks there limit it to debugging use.
  ''' </summary>
  Protected Friend Const _Name As String = "C1G2BlockWrite"
  ''' <summary>
  ''' Type code returned by Type; the body layout in ParseDataFrom and EncodeDataInto belongs to
  ''' this code.
  ''' </summary>
  Protected Friend Const _Type As UInt16 = 347
#End Region

#Region "C1G2BlockWrite Parameters"
  ''' <summary>Specifies a Tag-vendor-unique index into custom access methods, standard access methods, or 
  ''' standard operations. This ID is used as a reference to an access operation and is returned in the Access Report.</summary>
  ''' <remarks></remarks>
  Public OpSpecID As UInt16

  ''' <summary>32-bit unsigned integer containing password to be used during Access operation.</summary>
  ''' <remarks></remarks>
  Public AccessPassword As UInt32

  ''' <summary>A class that represents the C1G2MemoryBank parameter.</summary>
  ''' <remarks></remarks>
  Public MemoryBank As C1G2MemoryBank

  ''' <summary>Value shall be set to 0.</summary>
  ''' <remarks></remarks>
  Public Reserved As Byte

  ''' <summary>Starting address of the data to be written.</summary>
  ''' <remarks>NOTE: This is always expressed in words. Zero indicates the first word in the memory 
  ''' associated with the MemoryBankID.</remarks>
  Public WordPointer As UInt16

  ''' <summary>Data to be written (if any).</summary>
  ''' <remarks>NOTE: BlockWrite data is always expressed in words.</remarks>
  Public WriteData As List(Of UInt16)
#End Region

#Region "Constructors"
  ''' <summary>Create a new instance of this parameter.</summary>
  ''' <remarks></remarks>
  Public Sub New()
    ' Start with an empty list so a default instance can be sized and encoded without first
    ' assigning WriteData.
    WriteData = New List(Of UInt16)
  End Sub

  ''' <summary>Create a new instance of this parameter with the specified value(s).</summary>
  ''' <remarks></remarks>
  Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MemoryBank As C1G2MemoryBank, _
                 ByVal WordPointer As UInt16, ByVal WordCount As UInt16, ByVal WriteData As List(Of UInt16))
    ' Runs the default constructor first. Its empty list is then replaced by the WriteData
    ' argument, and Reserved stays 0.
    Me.New()
    Me.OpSpecID = OpSpecID
    Me.AccessPassword = AccessPassword
    Me.MemoryBank = MemoryBank
    Me.WordPointer = WordPointer
    ' Stores the caller's list itself, not a copy, so later changes to that list change what gets
    ' encoded. Passing Nothing replaces the empty list with Nothing.
    Me.WriteData = WriteData
  End Sub

  ''' <summary>Create a new instance of this parameter with values parsed from the specified binary stream 
  ''' at the current position.</summary>
  ''' <remarks>This constructor is protected so that it is only used internally by the library 
  ''' or through reflection.</remarks>
  Protected Friend Sub New(ByVal br As BinaryReader)
    ' This constructor does not call the default one, so WriteData holds only what ParseDataFrom
    ' assigns.
    ParseFrom(br)
  End Sub
#End Region

#Region "Method Overrides"
  ''' <summary>Get the name of this parameter ("C1G2BlockWrite").</summary>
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
      ' The fixed part is 9 bytes: OpSpecID 2, AccessPassword 4, the bank byte 1 and WordPointer
      ' 2, in the order EncodeDataInto writes them. The list's share must equal what bw.Write
      ' emits for WriteData.
      Return 2 + 4 + 1 + 2 + Misc.SizeOf(WriteData)
    End Get
  End Property

#Region "Parsing, Encoding, Writing"
  ''' <summary>Parse this object from the specified binary stream at the current position.</summary>
  ''' <param name="br">The binary stream from which to parse.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
    ' Reads must stay in exactly the order EncodeDataInto writes, because nothing inside the body
    ' marks where one field ends.
    Me.OpSpecID = br.ReadUInt16()
    Me.AccessPassword = br.ReadUInt32()
    Dim Octet As Byte = br.ReadByte
    ' The memory bank is the top two bits of the shared byte: &HC0 gives 3 and &H40 gives 1.
    Me.MemoryBank = CType(Octet >> 6 And &H3, C1G2MemoryBank)
    Me.Reserved = Octet And &H3F
    Me.WordPointer = br.ReadUInt16()
    Me.WriteData = br.ReadListOfUInt16()
  End Sub

  ''' <summary>Encode the content of this object into the specified binary stream.</summary>
  ''' <param name="bw">The binary stream into which to encode.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    bw.Write(Me.OpSpecID)
    bw.Write(Me.AccessPassword)
    Dim ByteField As Byte = 0
    ' Only the low two bits of MemoryBank are kept and moved to bits 7 and 6, so bank 2 becomes
    ' &H80.
    ByteField = ByteField Or CType(MemoryBank And &H3, Byte) << 6
    ByteField = ByteField Or (Me.Reserved And &H3F)
    bw.Write(ByteField)
    bw.Write(Me.WordPointer)
    bw.Write(Me.WriteData)
  End Sub

  ''' <summary>Encode the attributes and elements contained by this object into the specified XmlWriter.</summary>
  ''' <param name="xw">The XML stream to which to write.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
    ' OpSpecID is written under the element name AccessSpecID, as in the result classes, so XML
    ' readers look for that name.
    Misc.WriteFieldTo(xw, "AccessSpecID", Me.OpSpecID)
    Misc.WriteFieldTo(xw, "AccessPassword", AccessPassword)
    ' The bank goes out as its number, not its enum name.
    Misc.WriteFieldTo(xw, "MemoryBank", CByte(MemoryBank))
    Misc.WriteFieldTo(xw, "WordPointer", WordPointer)
    Misc.WriteFieldTo(xw, "WriteData", WriteData, EMTYSTR)
  End Sub
#End Region
#End Region

End Class
End Namespace
