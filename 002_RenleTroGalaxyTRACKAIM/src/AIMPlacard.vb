' Defines a 96-bit MelleLio placard tag and a factory that plugs it into NonEPCTagFactory. The bit
' fields (header, subheader, color code, reserved) are read and written through
' GetEPCField/SetEPCField, using each field's bit range and its min/max constants. Decoding takes
' one of two routes. The factory's Create builds a placard from a PC word and EPC words, then
' keeps it only if its tag URI matches the full URI pattern. ParseTagEncodingURI goes the other
' way and builds a placard from a full or short URI. The conversion helpers go through
' EPCEncodingFactory's hex or raw-URI parsing and return Nothing when parsing fails or the result
' is not an AIMPlacard.
Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTRACK.AIM.MelleLio
Imports RenleTro.Utility

<CLSCompliant(False)> _
Public Class AIMPlacardFactory : Inherits NonEPCTagSubFactory

#Region " Singleton "

    ''' <summary>
    ''' Built once when the type initializes; Register hands this same object to NonEPCTagFactory,
    ''' while reading Instance alone registers nothing.
    ''' </summary>
    Protected Shared mInstance As New AIMPlacardFactory

    Public Shared ReadOnly Property Instance() As AIMPlacardFactory
        Get
            Return mInstance
        End Get
    End Property

    Public Shared Sub Register()
        NonEPCTagFactory.Register(mInstance)
    End Sub

#End Region

#Region " NonEPCTagSubFactory method overrides "

    ''' <summary>
    ''' NumBits is ignored. A PC whose AFI is not 7 throws ArgumentException from the AIMPlacard
    ''' constructor. Any other tag whose URI fails UriRegexPatternTag, such as one whose header is
    ''' not 4, comes back as Nothing.
    ''' </summary>
    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As RFID.EPCglobal.TDS.NonEPCTag

        Dim tag = New AIMPlacard(Gen2PC, EPCData)

        If Not IsValidTagEncoding(tag.GetTagUriString()) Then tag = Nothing

        Return tag

    End Function

    Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As RFID.EPCglobal.TDS.NonEPCTag
        ' Passes -1 for NumBits, which the three-argument Create never reads.
        Return Create(-1, Gen2PC, EPCData)
    End Function

    ''' <summary>
    ''' Applies the same AFI 7 rule as IsValidGen2PC and the AIMPlacard constructor.
    ''' </summary>
    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Select Case AFI
            Case 7 : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Only the full "urn:mellelio:tag:aim-placard:" form matches here, even though
    ''' ParseTagEncodingUri also accepts the short form.
    ''' </summary>
    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Return Regex.IsMatch(Uri, AIMPlacard.UriRegexPatternTag)
    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As RFID.EPCglobal.TDS.NonEPCTag
        Return AIMPlacard.ParseTagEncodingURI(Uri)
    End Function

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

#End Region

End Class

<CLSCompliant(False)> _
Public Class AIMPlacard : Inherits MelleLioTag : Implements IComparable(Of AIMPlacard), IEquatable(Of AIMPlacard)

#Region " Constants "

    Public Const DefaultPC As UShort = 12551

    Public Const NumBits As Integer = 96

    Public Const EncodingScheme As String = "AIM-Placard"

    Public Const UriTagType As String = "aim-placard"
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" + UriTagType + ":"

    Private Const RegexPattern_HeaderValue As String = "(4)"
    Private Const RegexPattern_SubHeaderValue As String = "(0)"
    ''' <summary>
    ''' Matches decimal 1 to 65535 with no leading zeros, the same range as MinColorCode and
    ''' MaxColorCode. For example, "65535" matches through 6553[0-5], while "0", "007" and "65536"
    ''' fail.
    ''' </summary>
    Private Const RegexPattern_ColorCode As String = "([1-9]|[1-9][0-9]{1,3}|[1-5][0-9]{4}|6[0-4][0-9]{3}|65[0-4][0-9]{2}|655[0-2][0-9]|6553[0-5])"

    Public Const UriRegexPatternTagBody As String = RegexPattern_HeaderValue + "\." + RegexPattern_SubHeaderValue + "\." + RegexPattern_ColorCode
    ''' <summary>
    ''' (?i) makes the prefix case-insensitive, and (?-i) restores case sensitivity for the numeric
    ''' body. The ^ and $ anchors require the whole string to match.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" + UriRegexPatternPrefix + "(?-i)" + UriRegexPatternTagBody + "$"
    ''' <summary>
    ''' The short form drops the "urn:mellelio:tag:" part, for example "aim-placard:4.0.12".
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" + UriTagType + ":(?-i)" + UriRegexPatternTagBody + "$"

    Public Const MinHeaderValue As Byte = 4
    Public Const MaxHeaderValue As Byte = 4
    Public Const MinSubHeaderValue As Byte = 0
    Public Const MaxSubHeaderValue As Byte = 0

    Public Const MinColorCode As UShort = 1
    Public Const MaxColorCode As UShort = 65535

#End Region

#Region " Constructors "

    Public Sub New(ByVal ColorCode As UShort)

        MyBase.New(NumBits, 7, 4, 0)

        Me.ColorCode = ColorCode

    End Sub

#End Region

#Region " Binary Encoding Properties "

    ''' <summary>
    ''' Bits 95..88 are the top byte of the 96-bit EPC; since the min and max are both 4, only 4 is
    ''' in range.
    ''' </summary>
    Public Property HeaderCode() As Byte
        Get
            Return GetEPCField("Header Code", 95, 88, MinHeaderValue, MaxHeaderValue)
        End Get
        Set(ByVal value As Byte)
            SetEPCField("Header Code", 95, 88, MinHeaderValue, MaxHeaderValue, value)
        End Set
    End Property

    Public Property SubHeaderCode() As Byte
        Get
            Return GetEPCField("SubHeader Code", 87, 80, MinSubHeaderValue, MaxSubHeaderValue)
        End Get
        Set(ByVal value As Byte)
            SetEPCField("SubHeader Code", 87, 80, MinSubHeaderValue, MaxSubHeaderValue, value)
        End Set
    End Property

    Public Property ColorCode() As UShort
        Get
            Return GetEPCField("Color Code", 79, 64, MinColorCode, MaxColorCode)
        End Get
        Set(ByVal value As UShort)
            SetEPCField("Color Code", 79, 64, MinColorCode, MaxColorCode, value)
        End Set
    End Property

    ''' <summary>
    ''' Bounds of 0 and 0 pin the low 64 bits to zero.
    ''' </summary>
    Public Property Reserved() As ULong
        Get
            Return GetEPCField("Reserved", 63, 0, 0, 0)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Reserved", 63, 0, 0, 0, value)
        End Set
    End Property

#End Region

    Public Overrides Function GetEncodingString() As String
        ' Reads the base-class Header and SubHeader rather than HeaderCode and SubHeaderCode. For
        ' example, header 4, subheader 0 and color 300 give "4.0.300".
        Return String.Format("{0:D}.{1}.{2}", Me.Header, Me.SubHeader, Me.ColorCode)
    End Function

    ''' <summary>
    ''' An object that is not a MelleLioTag reaches Compare as Nothing.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    Public Overloads Function CompareTo(ByVal other As AIMPlacard) As Integer Implements IComparable(Of AIMPlacard).CompareTo
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As AIMPlacard) As Boolean Implements IEquatable(Of AIMPlacard).Equals
        ' Equality is EPC-memory equality through Compare, not reference identity.
        Return Compare(Me, other) = 0
    End Function

    Public Shared Shadows Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        ' Compares the EPC memory, so any MelleLioTag can be compared with a placard.
        Return EPCMemory.Compare(v1, v2)
    End Function

    Public Shared Function TryConvertTagDataToAIMPlacard(ByVal Data As UShort()) As AIMPlacard

        If Data Is Nothing Then Return Nothing
        ' Expects the PC word followed by six EPC words, since 96 bits is 6 × 16; any other length
        ' returns Nothing.
        If Data.Length <> 7 Then Return Nothing

        Dim Gen2PC As UShort = Data(0)
        ' Leaves out the PC word at index 0 so that only EPC words are passed on.
        Dim EPCData As UShort() = Data.GetSubset(1, 6)

        Return TryConvertTagDataToAIMPlacard(Gen2PC, EPCData)

    End Function

    Public Shared Function TryConvertTagDataToAIMPlacard(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As AIMPlacard

        If EPCData Is Nothing Then Return Nothing
        If EPCData.Length <> 6 Then Return Nothing

        ' TryCast turns a successful decode of some other tag type into Nothing.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), AIMPlacard)

    End Function

    Public Shared Function TryConvertRawURItoAIMPlacard(ByVal RawURI As String) As AIMPlacard
        If [String].IsNullOrEmpty(RawURI) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), AIMPlacard)
    End Function

    Public Shared Function TryConvertTagHexToAIMPlacard(ByVal HexString As String) As AIMPlacard
        If [String].IsNullOrEmpty(HexString) Then Return Nothing
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), AIMPlacard)
    End Function

    Public Shared Shadows Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As EPCEncoding
        Try
            ' Builds "PPPP." followed by the EPC words in X4 form, for example "0001." for PC 1. A
            ' Nothing EPCData, or any exception, ends in the Catch and returns Nothing.
            Dim HexString As String = [String].Concat(Gen2PC.ToString("X4"), ".", EPCData.AsString("X4"))
            Dim tag As EPCEncoding = Nothing
            ' The Boolean result is not read; tag simply stays Nothing when parsing fails.
            EPCEncodingFactory.TryParseHex(HexString, tag)
            Return tag
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Shadows Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim tag As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, tag)
            Return tag
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Shadows Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim tag As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, tag)
            Return tag
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIMPlacard

        Dim Bit As AIMPlacard

        ' Prefixes a short-form URI with UriMelleLioTagTypePrefix so that the full pattern below
        ' can test it. A Nothing Uri throws from Regex.IsMatch.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then Uri = UriMelleLioTagTypePrefix + Uri

        If Regex.Match(Uri, UriRegexPatternTag).Success Then

            ' The prefix "urn:mellelio:tag:aim-placard:" fills indices 0 to 3, leaving the
            ' body at index 4.
            Dim Vals = Uri.Split(CChar(":"))

            Dim VAL = Vals(4).Split(CChar("."))
            Dim headerValue = CByte(VAL(0))
            Dim subHeaderValue = CByte(VAL(1))
            ' CUShort cannot overflow here, because the regex has already limited the color code
            ' to 1..65535.
            Dim colorValue = CUShort(VAL(2))

            Try
                Bit = New AIMPlacard(colorValue)
            Catch ex As Exception
                Throw ex
            End Try

        Else

            ' Any URI that matches neither form lands here; TryParseTagEncodingURI converts the
            ' exception into a False result.
            Throw New EPCUriInvalidException(EncodingScheme, Uri)

        End If

        Return Bit

    End Function

    ''' <summary>
    ''' Catches every exception from parsing, including one from a Nothing string, and reports it as
    ''' False with Tag set to Nothing.
    ''' </summary>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIMPlacard) As Boolean
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean

        ' Checks three things in order: the word count must equal the words needed for 96 bits,
        ' the NSI toggle must be set, and the AFI must be 7. The constructor checks only the AFI.
        Dim numWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
        If numWords <> Functions.WordsForNumBits(NumBits) Then Return False

        Dim NSI As Boolean = Functions.GetNSIToggleBitFromPC(Gen2PC)
        If NSI = False Then Return False

        Dim afi As Byte = Functions.GetAFIFromPC(Gen2PC)
        Select Case afi
            Case 7 : Return True
            Case Else : Return False
        End Select

    End Function

#Region " Overrides "

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Friend Sub New()
        ' The first EPC word, 1024, is 0x0400, so bits 95..88 hold 4 (header) and bits 87..80 hold
        ' 0 (subheader); the remaining words are zero.
        Me.New(DefaultPC, {1024, 0, 0, 0, 0, 0})
    End Sub


    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())

        ' The AFI is checked before InitMelleLioTag, so a wrong PC throws before any EPC memory is
        ' set. The message shows the PC as four hex digits and the AFI as two.
        Dim afi = Functions.GetAFIFromPC(Gen2PC)

        Select Case afi

            ' AFI 7 needs no action and falls through to initialization.
            Case 7

            Case Else
                Dim msg As [String] = [String].Format("Invalid Gen2PC ({0:X4}) for EPC Tag (AFI = {1:X2}).", Gen2PC, afi)
                Throw New ArgumentException(msg, "Gen2PC")
        End Select

        ' The header and color code are not checked at this point, which is why the factory's
        ' Create validates the result through the URI pattern.
        InitMelleLioTag(NumBits, Gen2PC, EPCData)

    End Sub

#End Region

End Class
