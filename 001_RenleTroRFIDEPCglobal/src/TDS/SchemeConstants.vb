' The constants half of the EPC scheme classes: the Tag Data Standard's values for each scheme,
' and the names EPCTagFactory reads (UriScheme, Name, EncodingLength).

Namespace TDS

    Partial Public Class GIAI202
        ''' <summary>
        ''' GIAI-202 spans 202 bits. Its data part is bounded by 188 bits and 30 digits.
        ''' </summary>
        Public Const EncodingLength As Integer = 202
        Public Const EncodingScheme As String = "GIAI-202"
        Public Const UriEPCTagType As String = "giai-202"
        Public Const UriPureIdType As String = "giai"
        Public Const TotalDataBits As Integer = 188
        Public Const TotalDataDigits As Integer = 30
        ''' <summary>
        ''' UriScheme is the lowercase URI tag type and Name is the uppercase scheme name. Both
        ''' alias the constants above, so each pair cannot drift apart.
        ''' </summary>
        Public Const UriScheme As String = UriEPCTagType
        ''' <summary>
        ''' Shadows lets this constant stand in place of any Name inherited from the base type. As a
        ''' Const it is read off the class itself, with no instance needed.
        ''' </summary>
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GIAI96
        Public Const EncodingLength As Integer = 96
        Public Const EncodingScheme As String = "GIAI-96"
        Public Const UriEPCTagType As String = "giai-96"
        Public Const UriPureIdType As String = "giai"
        Public Const TotalDataBits As Integer = 82
        Public Const TotalDataDigits As Integer = 25
        ''' <summary>
        ''' Seven entries, falling from 40 to 20 bits. That count matches a partition value of 0 to
        ''' 6, the range GSRN96 and GRAI96 declare through MinPartitionValue and MaxPartitionValue.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GID96
        Public Const EncodingLength As Integer = 96
        Public Const EncodingScheme As String = "GID-96"
        Public Const UriEPCTagType As String = "gid-96"
        Public Const UriPureIdType As String = "gid"
        ''' <summary>
        ''' Each maximum is all ones in its field width: 268435455 = 2^28 - 1, 16777215 = 2^24 - 1,
        ''' and 68719476735 = 2^36 - 1, which matches SerialNumberBits. The three fields take 88
        ''' bits and leave 8 of the 96.
        ''' </summary>
        Public Const MaxGeneralManagerNumber As ULong = 268435455UL
        Public Const SerialNumberBits As Integer = 36
        Public Const MaxObjectClass As ULong = 16777215UL
        ''' <summary>
        ''' The serial maximum must stay equal to 2^SerialNumberBits - 1. Changing one without the
        ''' other lets values through that do not fit the field.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 68719476735UL
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GRAI170
        Public Const EncodingLength As Integer = 170
        Public Const EncodingScheme As String = "GRAI-170"
        Public Const UriEPCTagType As String = "grai-170"
        Public Const UriPureIdType As String = "grai"
        Public Const TotalDataBits As Integer = 44
        Public Const TotalDataDigits As Integer = 12
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GSRN96
        Public Const EncodingScheme As String = "GSRN-96"
        Public Const UriEPCTagType As String = "gsrn-96"
        Public Const UriPureIdType As String = "gsrn"
        Public Const TotalDataBits As Integer = 58
        Public Const TotalDataDigits As Integer = 17
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        ''' <summary>
        ''' Pairs index by index with CompanyPrefixNumBitsTable. For example, index 0 is a 12-digit
        ''' prefix in 40 bits, and index 6 is a 6-digit prefix in 20 bits.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}
        ''' <summary>
        ''' The partition range 0 to 6 gives one valid index for each of the seven entries in both
        ''' tables above.
        ''' </summary>
        Public Const MinPartitionValue As Integer = 0
        Public Const MaxPartitionValue As Integer = 6
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GRAI96
        Public Const EncodingScheme As String = "GRAI-96"
        Public Const UriEPCTagType As String = "grai-96"
        Public Const UriPureIdType As String = "grai"
        Public Const TotalDataBits As Integer = 44
        Public Const TotalDataDigits As Integer = 12
        ''' <summary>
        ''' 274877906943 is 2^38 - 1, the largest value a 38-bit serial field holds.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 274877906943UL
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        Public Const MinPartitionValue As Integer = 0
        Public Const MaxPartitionValue As Integer = 6
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class SGLN195
        Public Const EncodingScheme As String = "SGLN-195"
        Public Const UriEPCTagType As String = "sgln-195"
        Public Const UriPureIdType As String = "sgln"
        Public Const TotalDataBits As Integer = 41
        Public Const TotalDataDigits As Integer = 12
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        Public Const MinPartitionValue As Integer = 0
        Public Const MaxPartitionValue As Integer = 6
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class DoD96
        Public Const EncodingLength As Integer = 96
        Public Const EncodingScheme As String = "DoD-96"
        Public Const UriEPCTagType As String = "usdod-96"
        Public Const UriPureIdType As String = "usdod"
        Public Const SerialNumberBits As Integer = 36
        ''' <summary>
        ''' Same bound as GID96: 2^36 - 1, paired with a SerialNumberBits of 36.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 68719476735UL
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GDTI96
        Public Const EncodingLength As Integer = 96
        Public Const EncodingScheme As String = "GDTI-96"
        Public Const UriEPCTagType As String = "gdti-96"
        Public Const UriPureIdType As String = "gdti"
        Public Const TotalDataBits As Integer = 41
        Public Const TotalDataDigits As Integer = 12
        ''' <summary>
        ''' 2199023255551 is 2^41 - 1, the largest value a 41-bit field holds.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 2199023255551UL
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class GDTI113
        Public Const EncodingLength As Integer = 113
        Public Const EncodingScheme As String = "GDTI-113"
        Public Const UriEPCTagType As String = "gdti-113"
        Public Const UriPureIdType As String = "gdti"
        Public Const TotalDataBits As Integer = 41
        Public Const TotalDataDigits As Integer = 12
        Public Const UriScheme As String = UriEPCTagType
        Public Shadows Const Name As String = EncodingScheme
    End Class

    Partial Public Class SGTIN96
        ''' <summary>
        ''' These public constants read from SGTIN96InternalFields, so the values are defined once
        ''' and the Friend class carries the full set.
        ''' </summary>
        Public Const EncodingLength As Integer = SGTIN96InternalFields.EncodingLength
        Public Const UriScheme As String = SGTIN96InternalFields.UriEPCTagType
        Public Shadows Const Name As String = SGTIN96InternalFields.EncodingScheme
    End Class

    ''' <summary>The SGTIN96 constants its class file imports.</summary>
    Friend NotInheritable Class SGTIN96InternalFields
        Friend Const EncodingLength As Integer = 96
        Friend Const EncodingScheme As String = "SGTIN-96"
        Friend Const UriEPCTagType As String = "sgtin-96"
        Friend Const UriPureIdType As String = "sgtin"
        Friend Const TotalDataBits As Integer = 44
        Friend Const TotalDataDigits As Integer = 13
        ''' <summary>
        ''' Same 2^38 - 1 bound as GRAI96's serial number.
        ''' </summary>
        Friend Const MaxSerialNumber As ULong = 274877906943UL
    End Class

    Partial Public Class SGLN96
        Public Const EncodingLength As Integer = SGLN96InternalFields.EncodingLength
        Public Const UriScheme As String = SGLN96InternalFields.UriEPCTagType
        Public Shadows Const Name As String = SGLN96InternalFields.EncodingScheme
    End Class

    ''' <summary>The SGLN96 constants its class file imports.</summary>
    Friend NotInheritable Class SGLN96InternalFields
        Friend Const EncodingLength As Integer = 96
        Friend Const EncodingScheme As String = "SGLN-96"
        Friend Const UriEPCTagType As String = "sgln-96"
        Friend Const UriPureIdType As String = "sgln"
        Friend Const TotalDataBits As Integer = 41
        Friend Const TotalDataDigits As Integer = 12
        ''' <summary>
        ''' 2^41 - 1, the same width as GDTI96's serial bound.
        ''' </summary>
        Friend Const MaxExtensionComponent As ULong = 2199023255551UL
    End Class

    Partial Public Class SGTIN198
        Public Const EncodingLength As Integer = SGTIN198InternalFields.EncodingLength
        Public Const UriScheme As String = SGTIN198InternalFields.UriEPCTagType
        Public Shadows Const Name As String = SGTIN198InternalFields.EncodingScheme
    End Class

    ''' <summary>The SGTIN198 constants its class file imports.</summary>
    Friend NotInheritable Class SGTIN198InternalFields
        Friend Const EncodingLength As Integer = 198
        Friend Const EncodingScheme As String = "SGTIN-198"
        Friend Const UriEPCTagType As String = "sgtin-198"
        Friend Const UriPureIdType As String = "sgtin"
        Friend Const TotalDataBits As Integer = 44
        Friend Const TotalDataDigits As Integer = 13
        ''' <summary>
        ''' Unlike SGTIN96, which caps its serial by numeric value, SGTIN-198 caps it by length.
        ''' </summary>
        Friend Const MaxSerialNumberLength As Integer = 20
    End Class

    Partial Public Class SSCC96
        ''' <summary>
        ''' SSCC96 takes its values from the EPCGen2TagConstants module rather than from a dedicated
        ''' Friend class.
        ''' </summary>
        Public Const EncodingLength As Integer = SSCC96_NumBits
        Public Const UriScheme As String = SSCC96_UriEPCTagType
        Public Shadows Const Name As String = SSCC96_EncodingScheme
    End Class

    Partial Public Class UnprogrammedEPCTag
        Public Const EncodingLength As Integer = 96
        Public Shadows Const Name As String = UnprogrammedEPCTag_EncodingScheme
    End Class

    ''' <summary>The constants EPCGen2Tags.vb's SSCC96, UndefinedEPCTag and UnprogrammedEPCTag read.</summary>
    Friend Module EPCGen2TagConstants
        ''' <summary>
        ''' The largest partition value. It matches the 0 to 6 range the other schemes declare.
        ''' </summary>
        Public Const PartitionValue_Max As ULong = 6UL
        Public Const EncodingPartsSeparator As String = "."
        Public Const PaddingCharacter As String = "D"
        ''' <summary>
        ''' Anchored at both ends. It takes one digit from 0 to 7, a dot, a 6-to-12-digit run, a
        ''' dot, and a 5-to-11-digit run. For example, "urn:epc:tag:sscc-96:3.1234567.1234567890"
        ''' passes with 7 + 10 digits.
        ''' </summary>
        Public Const EPCTagUriRegEx As String = "^urn:epc:tag:sscc-96:[0-7]\.[0-9]{6,12}\.[0-9]{5,11}$"
        Public Const SSCC96_EncodingScheme As String = "SSCC-96"
        Public Const SSCC96_UriEPCTagType As String = "sscc-96"
        Public Const SSCC96_UriPureIdType As String = "sscc"
        ''' <summary>
        ''' {0:X2} prints the header as two uppercase hex digits, so a header of 12 shows as "0C".
        ''' {1} takes the second format argument as given.
        ''' </summary>
        Public Const HeaderAlreadyDefinedMsg As String = "Header ({0:X2}) is a defined EPC Header ({1})"
        Public Const HeaderParamName As String = "Header"
        ''' <summary>
        ''' Must remain a Const, because a Const initializer may only reference other constants.
        ''' </summary>
        Public Const BitsPerWord As Integer = Constants.NumBitsPerWord
        Public Const UndefinedEPCTag_EncodingScheme As String = "Undefined EPC Encoding Scheme"
        Public Const UnprogrammedEPCTag_Header As Byte = 0
        ''' <summary>
        ''' Filled as name, value, lower bound, upper bound. For example, ("NumBits", 200, 0, 96)
        ''' gives "NumBits (200) is out-of-range: [0, 96]".
        ''' </summary>
        Public Const OutOfRangeBetweenValuesMsg As String = "{0} ({1}) is out-of-range: [{2}, {3}]"
        Public Const UnprogrammedEPCTag_NumBitsParamName As String = "NumBits"
        Public Const UnprogrammedEPCTag_EncodingScheme As String = "Unprogrammed"
    End Module

    ''' <summary>The tag URI forms EPCTagFactory.ParseUri accepts: urn:epc:tag:TYPE:BODY, or TYPE:BODY.</summary>
    Public NotInheritable Class Patterns
        ''' <summary>
        ''' Both patterns below are built from EPCTag constants by concatenation, so a change to the
        ''' prefix or the type pattern changes what URIs match.
        ''' </summary>
        Public Const ENCODING_SCHEME_SECTION As String = EPCTag.UriEPCTagTypePrefix
        ''' <summary>
        ''' Matches a bare "TYPE:" at the start, with no prefix in front.
        ''' </summary>
        Public Const PURENET_URI_LEAD_PATTERN As String = "^" & EPCTag.UriEPCTagTypeRegexPattern & ":"
        ''' <summary>
        ''' The prefix is pasted into the pattern as is, so any regular-expression characters in it
        ''' act as pattern syntax rather than literal text.
        ''' </summary>
        Public Const ENCODING_SCHEME_SECTION_PATTERN As String = "^" & ENCODING_SCHEME_SECTION & EPCTag.UriEPCTagTypeRegexPattern & ":"
    End Class

End Namespace
