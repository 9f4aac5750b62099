Imports RenleTro.Utility
Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '(379) PerAntennaAirProtocol 
  'LLRP::Class This is a TLVParameter object. 
  'FullName RenleTro.RFID.EPCglobal.LLRP.PerAntennaAirProtocol 
  'ParamName PerAntennaAirProtocol 
  'ParamType 140 
  '1.10.1 Implementation 
  '    AntennaID         Mandatory AntennaID field. 
  '    ProtocolID        List of ID (byte) for protocol 
  Public Class PerAntennaAirProtocol : Inherits TLVParameter

    'Min Size = 9
    Protected Friend Const _Name As String = "PerAntennaAirProtocol"
    ''' <summary>
    ''' Type 140 is placed in the 10-bit TLV type field by the base class.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 140

#Region " Fields & Properties "

    Public AntennaID As UInt16
    Public Protocols As List(Of AirProtocols)

#End Region

#Region " Constructors "

    Public Sub New()
      Protocols = New List(Of AirProtocols)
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
        ' This is 2 bytes of AntennaID, 2 bytes of count prefix for the protocol list, and one
        ' byte per protocol. Three protocols give 7 data bytes, or 11 with the header.
        Return CUShort(2 + 2 + Misc.GetCountOf(Protocols))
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
      If Trace_Enabled Then Trace.WriteLine("PerAntennaAirProtocol.ParseDataFrom")
      AntennaID = br.ReadUInt16()
      ' Protocol IDs arrive as a counted byte list, matching the count prefix assumed in DataSize.
      Dim arr As List(Of Byte) = br.ReadListOfByte()
      Protocols = New List(Of AirProtocols)
      For Each t As Byte In arr
        ' Each byte is converted to AirProtocols without a range check, so unknown IDs are kept as
        ' their numeric values.
        Protocols.Add(CType(t, AirProtocols))
      Next
    End Sub

    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      bw.Write(AntennaID)
      ' Protocols are narrowed back to bytes so the list is written in the same byte-list form
      ' ParseDataFrom reads.
      Dim arr As New List(Of Byte)
      For Each t As Byte In Protocols
        arr.Add(t)
      Next
      bw.Write(arr)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      Misc.WriteFieldTo(xw, "AntennaID", AntennaID)
      ' Protocols appear in XML as one string joined with ":", not as separate elements.
      Misc.WriteFieldTo(xw, "Protocols", ArrayEx.AsString(Protocols.ToArray, Nothing, ":"))
    End Sub

#End Region

  End Class

End Namespace
