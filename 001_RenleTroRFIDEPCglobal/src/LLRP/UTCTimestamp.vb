Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '3.2.1.4 UTCTimestamp Parameter 
  '1.9.2.3.1.1 UTCTimestamp 
  '1000 0000[8]            Type  
  '    0008[16]            Length 
  '    4111 9512 67A6 8E6A[64] Microseconds  
  Public Class UTCTimestamp : Inherits TLVParameter

    'Expected Size = 8
    Protected Friend Const _Name As String = "UTCTimestamp"
    ''' <summary>
    ''' Type 128 is encoded in the 10-bit TLV type field.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 128

#Region " Fields & Properties "

    Public Microseconds As UInt64
    ''' <summary>
    ''' This is computed from Microseconds on every read and holds no state of its own. Setting
    ''' Microseconds changes it.
    ''' </summary>
    Public ReadOnly Property Timestamp() As Date
      Get
        Return Misc.MicrosecondsToTimestamp(Microseconds)
      End Get
    End Property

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
        ' One UInt64 gives a fixed 8 data bytes, or 12 including the TLV header.
        Return 8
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
      Microseconds = br.ReadUInt64()
    End Sub

    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      bw.Write(Microseconds)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      ' XML carries the converted date, not the raw microsecond count that goes on the wire.
      Misc.WriteFieldTo(xw, "Timestamp", Timestamp)
    End Sub

#End Region

  End Class

End Namespace
