Option Explicit On
Option Strict On

Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.BitMath
Imports RenleTro.RFID.EPCglobal.TDS.EPCDecoding
Imports RenleTro.RFID.EPCglobal.TDS.Functions

Namespace MelleLio

   <CLSCompliant(False)> _
   <RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
   Public MustInherit Class MelleLioTag
      Inherits RenleTro.RFID.EPCglobal.TDS.NonEPCTag
      Public Const UrnMelleLioNamespaceId As String = "mellelio"
      Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"
      Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
      Public Const UriMelleLioTagBodyRegexPattern As String = ".+"
      ''' <summary>
      ''' The full form is the prefix, then a type of lowercase letters, a hyphen and digits, then a
      ''' colon and a non-empty body, e.g. urn:mellelio:tag:abc-12:xyz. The short form below drops
      ''' the prefix.
      ''' </summary>
      Public Const UriMelleLioTagEncodingRegexPattern As String = _
                                      "^" & UriMelleLioTagTypePrefix & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"
      Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

      Protected MustOverride ReadOnly Property _UriTagType() As String

#Region " Base Properties "
      ''' <summary>
      ''' The first EPC word holds the header in its upper byte and the sub-header in its lower
      ''' byte, so word &amp;H3A05 gives header &amp;H3A and sub-header &amp;H05. Throws when the
      ''' EPC data is empty, as it is after the default constructor.
      ''' </summary>
      Public ReadOnly Property Header() As Byte
         Get
            If (mEPCData.Length < 1) Then
               Throw New Exception("Invalid EPC Data Length")
            End If
            ' Upper 8 bits hold the Header
            Return CByte(mEPCData(0) >> 8)
         End Get
      End Property

      Public ReadOnly Property SubHeader() As Byte
         Get
            If (mEPCData.Length < 1) Then
               Throw New Exception("Invalid EPC Data Length")
            End If
            ' Preserve Lower 8 bits of Subheader
            Return CByte(mEPCData(0) And &HFF)
         End Get
      End Property
#End Region

#Region " Abstract Interface "
      Public Overrides ReadOnly Property UriTagPrefix() As String
         Get
            Dim u As String = _UriTagType
            If (u Is Nothing) Then
               Return Nothing
            End If
            ' With a type of abc-12 the prefix is urn:mellelio:tag:abc-12: and it is Nothing when
            ' the subclass gives no type.
            Return UriMelleLioTagTypePrefix & u & ":"
         End Get
      End Property
#End Region

#Region " Constructors "
      ' Default, empty constructor for setting data after creation. The mEPCData array will be
      ' initialized to a zero length.
      Protected Sub New()
      End Sub
      ' Preferred constructor for creation - specify the length and where the data
      ' will be set after creation.
      Protected Sub New(ByVal NumBits As Integer,
                        ByVal AFI As Byte)
         Dim Gen2PC As UShort
         Gen2PC = EncodeProtocolControl(WordsForNumBits(NumBits), True, AFI)
         Dim EPCData() As UShort = RenleTro.RFID.EPCglobal.TDS.EPCEncoding.CreateEPCDataArray(WordsForNumBits(NumBits))
         InitMelleLioTag(NumBits, Gen2PC, EPCData)
      End Sub

      ' Preferred constructor for creation - specify the length and where the data
      ' will be set after creation.
      Protected Sub New(ByVal NumBits As Integer,
                        ByVal AFI As Byte,
                        ByVal Header As Byte,
                        ByVal SubHeader As Byte)
         Dim Gen2PC As UShort
         Gen2PC = EncodeProtocolControl(WordsForNumBits(NumBits), True, AFI)
         Dim EPCData() As UShort = CreateEPCDataArray(WordsForNumBits(NumBits), Header, SubHeader)
         InitMelleLioTag(NumBits, Gen2PC, EPCData)
      End Sub


      ' Constructor for decoding purposes.
      Protected Sub New(ByVal NumBits As Integer,
                        ByVal AFI As Byte,
                        ByVal EPCData() As UShort)
         Dim Gen2PC As UShort = _
                  EncodeProtocolControl(WordsForNumBits(NumBits), True, AFI)
         InitMelleLioTag(NumBits, Gen2PC, EPCData)
      End Sub

      ' Constructor for decoding purposes.
      Protected Sub New(ByVal NumBits As Integer,
                        ByVal Gen2PC As UShort,
                        ByVal EPCData() As UShort)
         ' The given protocol-control word is used as is instead of being built from NumBits and
         ' AFI.
         InitMelleLioTag(NumBits, Gen2PC, EPCData)
      End Sub

      Protected Sub InitMelleLioTag(ByVal NumBits As Integer,
                                 ByVal Gen2PC As UShort,
                                 ByVal EPCData() As UShort)
         InitNonEPCTag(NumBits, Gen2PC, EPCData)
      End Sub

      ''' <summary>
      ''' The base tag is set up before the check, so a mismatch throws ArgumentException after
      ''' initialisation. An empty EPCData fails when its first word is read.
      ''' </summary>
      Protected Sub InitMelleLioTag(ByVal NumBits As Integer,
                                 ByVal Gen2PC As UShort,
                                 ByVal EPCData() As UShort,
                                 ByVal ExpectedHeaderByte As Byte,
                                 ByVal ExpectedSubHeaderByte As Byte)
         InitMelleLioTag(NumBits, Gen2PC, EPCData)
         Dim ReceivedHeaderByte As Byte
         Dim ReceivedSubHeaderByte As Byte

         ReceivedHeaderByte = CByte(EPCData(0) >> 8)
         ' The header is checked before the sub-header, so only the first mismatch is reported, as
         ' two-digit hex.
         If (ReceivedHeaderByte <> ExpectedHeaderByte) Then
            Dim s As String = String.Format("Invalid Header Byte ({0:X2}) in EPC Data. Expecting {1:X2}", _
                                            ReceivedHeaderByte, ExpectedHeaderByte)
            Throw New ArgumentException(s, "EPCData")
         End If

         ReceivedSubHeaderByte = CByte(EPCData(0) And &HFF)
         If (ReceivedSubHeaderByte <> ExpectedSubHeaderByte) Then
            Dim s As String = String.Format("Invalid Sub-Header Byte ({0:X2}) in EPC Data. Expecting {1:X2}", _
                                            ReceivedSubHeaderByte, ExpectedSubHeaderByte)
            Throw New ArgumentException(s, "EPCData")
         End If
      End Sub

      ' Creates a new EPC Data array with the specified header byte values
      Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer,
                                                   ByVal Header As Byte,
                                                   ByVal SubHeader As Byte) As UShort()
         ' NumWords must be at least 1; with 0 the array is empty and setting its first word
         ' throws. Header &H3A and SubHeader &H05 give a first word of &H3A05, and the other words
         ' stay zero.
         Dim AryEPC(NumWords - 1) As UShort
         ' First word holds the Header (upper byte) and SubHeader (lower byte).
         AryEPC(0) = (CUShort(Header) << 8) Or SubHeader
         Return AryEPC
      End Function

#End Region

   End Class

End Namespace
