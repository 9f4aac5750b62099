Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '3.2.1.20 ReceiveSensitivityTableEntry Parameter
  '1.11.1.7 ReceiveSensitivityTableEntry 
  '!0000 0000 1000 1011[11]   Type  
  '    0006[16]            Length 
  '    0004[16]            Index 
  '    0081[16]            ReceiveSensitivityValue 
  Public Class ReceiveSensitivityTableEntry : Inherits TLVParameter

    'Min Size = 8
    Protected Friend Const _Name As String = "ReceiveSensitivityTableEntry"
    ''' <summary>
    ''' Type 139 is encoded in the 10-bit TLV type field.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 139

#Region " Fields & Properties "

    Public Index As UInt16
    Public ReceiveSensitivityValue As UInt16

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
      MyBase.ParseFrom(br)
    End Sub

#End Region

#Region " Interface "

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
        ' Index and value are two UInt16 fields, so data is always 4 bytes and the encoded Length
        ' is 8.
        Return 4
      End Get
    End Property


    ''' <summary>
    ''' Initializes the Parameter from the Data in a BinaryReader.  The BinaryReader is expected to be 
    ''' pointing at the first byte in the parameter data.  The DataSize value comes from the ParseHeaderFrom
    ''' function or the BinaryReader can be assumed to have an accurate reading of BytesRemaining from the 
    ''' point it is handed to you.
    ''' </summary>
    ''' <param name="br">The BinaryReader to Read Data from.</param>
    ''' <remarks>br is expected to be pointing at the first byte in the parameter data.</remarks>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
      ' Exactly four bytes are read regardless of DataSize. The index comes before the value on
      ' the wire.
      Index = br.ReadUInt16()
      ReceiveSensitivityValue = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      bw.Write(Index)
      bw.Write(ReceiveSensitivityValue)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      Misc.WriteFieldTo(xw, "Index", Index)
      Misc.WriteFieldTo(xw, "ReceiveSensitivityValue", ReceiveSensitivityValue)
    End Sub

#End Region

  End Class

End Namespace
