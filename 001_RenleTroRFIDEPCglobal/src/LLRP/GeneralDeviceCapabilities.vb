Imports RenleTro.RFID.Utility
Imports System.Xml
Imports RenleTro.Diagnostics

Namespace LLRP

  '9.2.3.2 GeneralDeviceCapabilities Parameter 
  '    00 1000 1001[10]    Type 
  '    0009[16]            Length 
  '    00F1[16]            Max Number of Antennae Supported 
  'b0  0[1]     CanSetAntennaProperties 
  'b1  0[1]     HasUTCClockCapability
  'b2  0[14]    Reserved 
  '    00000000[32]        Device Manufacturer Name 
  '    00000002[32]        Model Name 
  '                        Reader Firmware Version 
  '                        Sub Parameters 
  Public Class GeneralDeviceCapabilities : Inherits TLVParameter

    'Min Size = 16
    Protected Friend Const _Name As String = "GeneralDeviceCapabilities"
    ''' <summary>
    ''' Type 137 fills the 10-bit type field of the TLV header, so the first header word on the wire
    ''' is 0x0089 with the six reserved bits zero.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 137

#Region " Fields & Properties "

    Public MaxNumberOfAntennaSupported As UInt16
    Public CanSetAntennaProperties As Boolean
    Public HasUTCClockCapability As Boolean
    Public Reserved As UInt16
    Public DeviceManufacturerName As UInt32
    Public ModelName As UInt32
    Public ReaderFirmwareVersion As String
    Public SubParameters As List(Of Parameter)

#End Region

#Region " Constructors "

    Public Sub New()
      SubParameters = New List(Of Parameter)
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
        ' The 12 fixed bytes are 2 for the antenna count, 2 for the flag word and 4 each for the
        ' manufacturer and model numbers. The firmware string and subparameters add whatever
        ' Misc.SizeOf reports, which must match what EncodeDataInto writes, because the TLV header
        ' takes its length from here.
        Return CUShort(12 + Misc.SizeOf(ReaderFirmwareVersion) + Misc.SizeOf(Of Parameter)(SubParameters))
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
      If Trace_Enabled Then Trace.WriteLine("GeneralDeviceCapabilities.ParseDataFrom")
      ' The start position is kept so the bytes used by the fixed fields and the variable-length
      ' firmware string can be measured after they are read.
      Dim st As Long = br.Position
      MaxNumberOfAntennaSupported = br.ReadUInt16()
      Dim b3b2b1b0 As UInt16 = br.ReadUInt16()
      ' The two flags occupy bits 15 and 14 of the word. SetBit in EncodeDataInto uses the same
      ' positions, so both places must change together.
      CanSetAntennaProperties = Misc.TestBit(b3b2b1b0, 15)
      HasUTCClockCapability = Misc.TestBit(b3b2b1b0, 14)
      Reserved = CUShort((b3b2b1b0 >> 0) And &H3FFF)
      DeviceManufacturerName = br.ReadUInt32()
      ModelName = br.ReadUInt32()
      ReaderFirmwareVersion = br.ReadString()

      ' Whatever remains of the declared data belongs to subparameters. For example, DataSize 30
      ' with 12 fixed bytes and an 8-byte firmware string leaves 10 bytes for
      ' ParameterFactory.ParseAll.
      Dim SubParamSize As UInt16 = CUShort(DataSize - CUShort(br.Position - st))
      SubParameters = ParameterFactory.ParseAll(br, SubParamSize)
    End Sub

    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
      ' Fields are written in the same order ParseDataFrom reads them. Reordering either side
      ' breaks the round trip.
      bw.Write(MaxNumberOfAntennaSupported)
      Dim b3b2b1b0 As UInt16 = 0
      Misc.SetBit(b3b2b1b0, 15, CanSetAntennaProperties)
      Misc.SetBit(b3b2b1b0, 14, HasUTCClockCapability)
      b3b2b1b0 = b3b2b1b0 Or CUShort((Reserved And &H3FFF) << 0)
      bw.Write(b3b2b1b0)
      bw.Write(DeviceManufacturerName)
      bw.Write(ModelName)
      bw.Write(ReaderFirmwareVersion)

      bw.Write(Of Parameter)(SubParameters)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
      Misc.WriteFieldTo(xw, "Max_Number_of_Antennae_Supported", MaxNumberOfAntennaSupported)
      Misc.WriteFieldTo(xw, "CanSetAntennaProperties", CanSetAntennaProperties)
      Misc.WriteFieldTo(xw, "HasUTCClockCapability", HasUTCClockCapability)
      Misc.WriteFieldTo(xw, "DeviceManufacturerName", DeviceManufacturerName)
      Misc.WriteFieldTo(xw, "ModelName", ModelName)
      Misc.WriteFieldTo(xw, "ReaderFirmwareVersion", ReaderFirmwareVersion)

      Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
    End Sub

#End Region

  End Class

End Namespace
