Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '3.2.1.21 PerAntennaReceiveSensitivityRange Parameter 
  '!0000 0000 1001 0101[9]   Type 
  '    0008[16]            Length 
  '    0003[16]            AntennaID 
  '    0000[16]            ReceiveSensitivityIndexMin 
  '    0005[16]            ReceiveSensitivityIndexMax 
  Public Class PerAntennaReceiveSensitivityRange : Inherits TLVParameter

    'Min Size = 10
    Protected Friend Const _Name As String = "PerAntennaReceiveSensitivityRange"
    ''' <summary>
    ''' Type 149 is encoded in the 10-bit TLV type field, so the full parameter is 4 header bytes
    ''' plus the fixed 6 data bytes.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 149

#Region " Fields & Properties "

    Public AntennaID As UInt16
    Public ReceiveSensitivityIndexMin As UInt16
    Public ReceiveSensitivityIndexMax As UInt16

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
        ' Three UInt16 fields give a fixed 6 bytes. The encoded Length is always 10.
        Return 6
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
      ' Exactly six bytes are read in wire order: AntennaID, minimum, then maximum. The DataSize
      ' argument is not consulted.
      AntennaID = br.ReadUInt16()
      ReceiveSensitivityIndexMin = br.ReadUInt16()
      ReceiveSensitivityIndexMax = br.ReadUInt16()
    End Sub

    ''' <summary>
    ''' The write order must match the read order in ParseDataFrom.
    ''' </summary>
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      bw.Write(AntennaID)
      bw.Write(ReceiveSensitivityIndexMin)
      bw.Write(ReceiveSensitivityIndexMax)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      Misc.WriteFieldTo(xw, "AntennaID", AntennaID)
      Misc.WriteFieldTo(xw, "ReceiveSensitivityIndexMin", ReceiveSensitivityIndexMin)
      Misc.WriteFieldTo(xw, "ReceiveSensitivityIndexMax", ReceiveSensitivityIndexMax)
    End Sub

#End Region

  End Class

End Namespace
