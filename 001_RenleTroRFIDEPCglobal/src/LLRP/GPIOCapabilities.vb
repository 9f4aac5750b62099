Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '3.2.1.22 GPIOCapabilities Parameter 
  '10001101[8]    Type 
  '    0006[16]    Length 
  '    0001[16]    NumGPIs 
  '    0001[16]    NumGPOs 
  Public Class GPIOCapabilities : Inherits TLVParameter

    'Min Size = 8
    Protected Friend Const _Name As String = "GPIOCapabilities"
    ''' <summary>
    ''' Type 141 is encoded in the 10-bit TLV type field.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 141

#Region " Fields & Properties "

    Public NumGPIs As UInt16
    Public NumGPOs As UInt16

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
        ' Two UInt16 counts give a fixed 4 data bytes. The encoded Length is always 8.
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
      ' Inputs are read before outputs. EncodeDataInto must keep the same order.
      NumGPIs = br.ReadUInt16()
      NumGPOs = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      bw.Write(NumGPIs)
      bw.Write(NumGPOs)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      Misc.WriteFieldTo(xw, "NumGPIs", NumGPIs)
      Misc.WriteFieldTo(xw, "NumGPOs", NumGPOs)
    End Sub

#End Region

  End Class

End Namespace
