Option Explicit On
Option Strict On

Namespace TDS
''' <summary>
''' GS1 Company Prefix Index with Individual Asset Reference Tag.
''' </summary>
<System.CLSCompliant(False)> Public Class GIAI202 : Inherits EPCTag
    ''' <summary>
    ''' Both tables are indexed by partition value and must stay parallel with seven entries each.
    ''' For example, partition 0 means a 40-bit, 12-digit prefix, and partition 6 means a 20-bit,
    ''' 6-digit prefix.
    ''' </summary>
    Protected Shared CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Protected Shared CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

    ''' <summary>
    ''' Initializes an empty GIAI202 Tag.
    ''' </summary>
    ''' <param name="FilterValue">The Filter Value of the GIAI202 EPC.</param>
    ''' <param name="PartitionValue">The Partition Value of the GIAI202 EPC.  Set the Company Prefix value directly, do not set this value.</param>
    ''' <param name="CompanyPrefix">The Company Prefix assigned by GS1.</param>
    ''' <param name="IndividualAssetReference">The Individual Asset Reference assigned by the corporation.</param>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal IndividualAssetReference As String)
        MyBase.New(202, CByte(&H38))

        ' Order matters: setting PartitionValue to a different value resets CompanyPrefix and
        ' IndividualAssetReference. It must come first, or the two values set after it would be
        ' wiped.
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.IndividualAssetReference = IndividualAssetReference
    End Sub

    ''' <summary>
    ''' Initialized an GIAI202 Tag based on an EPC.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 Protocol-Control.</param>
    ''' <param name="EPCData">The EPC data in 16-bit words.</param>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
        MyBase.New()
        ' Uses the same scheme number and constant as the public constructor, so decoded and newly
        ' built tags share one layout.
        Me.InitEPCTag(202, Gen2PC, EPCData, CByte(&H38))
    End Sub

    ''' <summary>
    ''' The Filter Value of the GIAI202 EPC.
    ''' </summary>
    Public Property FilterValue() As Byte
        Get
            ' A 3-bit field, so the stored value is 0-7.
            Return CByte(Me.GetEPCField("filter", 8, 3, System.UInt64.MinValue, System.Byte.MaxValue))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField("filter", 8, 3, System.UInt64.MinValue, System.Byte.MaxValue, CULng(value))
        End Set
    End Property

    ''' <summary>
    ''' The Partition Value of the GIAI202 EPC.
    ''' </summary>
    ''' <remarks>Setting the PartitionValue causes the Individual Asset Reference to be reset to zero.  You must set the PartitionValue before setting the Company Prefix or Individual Asset Reference.</remarks>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(Me.GetEPCField("Partition", 11, 3, System.UInt64.MinValue, System.Byte.MaxValue))
        End Get
        Protected Set(ByVal value As Byte)
            ' Nothing is reset when the value is unchanged. The clears run before the new
            ' partition is written, so they use the old partition's field widths and cover the
            ' bits the old values occupied.
            If value <> Me.PartitionValue Then
                Me.CompanyPrefix = 0UL
                Me.IndividualAssetReference = "0"
                Me.SetEPCField("Partition", 11, 3, System.UInt64.MinValue, System.Byte.MaxValue, CULng(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Company Prefix of the GIAI202 EPC.  This value must be set before setting the Individual Asset Reference.
    ''' </summary>
    Public Property CompanyPrefix() As ULong
        Get
            ' Width and maximum are recomputed from the current partition on every access.
            Return Me.GetEPCField("Company Prefix", 14, Me.CompanyPrefixNumBits, 0UL, Me.MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            Me.SetEPCField("Company Prefix", 14, Me.CompanyPrefixNumBits, 0UL, Me.MaxCompanyPrefix, value)
        End Set
    End Property

    ''' <summary>
    ''' The Individual Asset Reference of the GIAI202 EPC.  The Company Prefix must be set first.
    ''' </summary>
    Public Property IndividualAssetReference() As String
        Get
            Return Me.GetEPCField("Individual Asset Reference", 14 + Me.CompanyPrefixNumBits, 0, Integer.MaxValue, AddressOf Me.DecodeIndividualAssetReference)
        End Get
        Set(ByVal value As String)
            Me.SetEPCField("Individual Asset Reference", 14 + Me.CompanyPrefixNumBits, 0, Integer.MaxValue, AddressOf Me.EncodeIndividualAssetReference, value)
        End Set
    End Property

    ''' <summary>
    ''' The Maximum value the Company Prefix can be set to, based on the Partition Value.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GIAI202.GetMaxCompanyPrefix(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' The number of bits the Company Prefix consists of, based on the Partition Value.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GIAI202.GetCompanyPrefixNumBits(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' The number of digits the Company Identification consists of, based on the Partition Value.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GIAI202.GetCompanyPrefixLength(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' The number of bits the Individual Asset Reference consists of, based on the Partition Value.
    ''' </summary>
    Public ReadOnly Property IndividualAssetReferenceNumBits() As Integer
        Get
            Return GIAI202.GetIndividualAssetReferenceNumBits(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' The maximum length of the Individual Asset Reference, based on the Partition Value.
    ''' </summary>
    Public ReadOnly Property MaxIndividualAssetReferenceLength() As Integer
        Get
            Return GIAI202.GetIndividualAssetReferenceLength(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' The string containing the Filter Value and GS1 Identifier for this EPC Tag.
    ''' </summary>
    ''' <returns>For GIAI202, this returns "[Filter Value]/[GS1 Identifier]".</returns>
    Public Overrides Function GetEncodingString() As String
        ' This is the same "filter/prefix/reference" form that ParseEPCTagUri reads from the third
        ' part of a tag URI.
        Return Me.FilterValue.ToString & "/" & Me.GetGS1IdString
    End Function

    ''' <summary>
    ''' The GS1 Identifier of this EPC Tag.
    ''' </summary>
    ''' <returns>For GIAI202, this returns "[Company Prefix]/[Individual Asset Reference]".</returns>
    Public Overrides Function GetGS1IdString() As String
        ' The prefix is zero-padded to its digit count, so the string parses back to the same
        ' partition. For example, partition 5 gives 7 digits, and 12345 becomes "0012345".
        Return Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString) & "/" & Me.IndividualAssetReference.ToString
    End Function

    ''' <summary>
    ''' Returns 0 if this GIAI202 Tag is equal to the other GIAI202 Tag, ignoring the Filter Value.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An object that is not an EPCEncoding reaches Compare as Nothing.
        Return GIAI202.Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    ''' <summary>
    ''' Returns 0 if this GIAI202 Tag is equal to the other GIAI202 Tag, ignoring the Filter Value.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal other As GIAI202) As Integer
        Return GIAI202.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Indicates whether this GIAI202 Tag is equal to the other GIAI202 Tag, ignoring the Filter Value.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As GIAI202) As Boolean
        ' Defined through Compare so that Equals and CompareTo always agree.
        Return GIAI202.Compare(Me, other) = 0
    End Function

    ''' <summary>
    ''' Compares two EPCTags despite different filter values.
    ''' </summary>
    ''' <param name="v1">If v1 is null, then v2 is null or not.</param>
    ''' <param name="v2">If v2 is null, then v1 is null or not.</param>
    ''' <returns>Negative (-1) if v1 is less than v2 or if v2 is null.  Positive (+1) if v1 is greater than v2 or if v1 is null.  Zero (0) if both are null.</returns>
    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Parses an EPC Tag URI into a GIAI202 Tag.
    ''' </summary>
    ''' <param name="Uri">The EPC Tag URI.</param>
    Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        ' The third dot-separated part must be "filter/prefix/reference". The filter is a single
        ' digit 0-7, the prefix is 6-12 digits, and the reference contains no slash.
        If System.Text.RegularExpressions.Regex.Match(Uri, "^[^.]+\.[^.]+\.[0-7]/\d{6,12}/[^/]+$").Success Then
            Dim UriParts() As String = Uri.Split(New Char() {"."c}, 3)
            Dim GS1CompanyPrefixParts() As String = UriParts(2).Split(New Char() {"/"c})
            ' The regex allows only one digit 0-7 here, so CByte cannot overflow.
            Dim FilterValue As Byte = CByte(GS1CompanyPrefixParts(0))
            ' The digit count of the prefix selects the partition, so leading zeros are
            ' significant. For example, "0012345" has 7 digits and gives partition 5.
            Dim PartitionValue As Byte = LookupPartitionValue(GS1CompanyPrefixParts(1).Length)
            ' At most 12 digits, which fits in a ULong.
            Dim CompanyPrefix As ULong = CULng(GS1CompanyPrefixParts(1))
            Dim IndividualAssetReference As String = GS1CompanyPrefixParts(2)

            ' The constructor sets the partition before the prefix and reference, which keeps them
            ' from being reset.
            Return New GIAI202(FilterValue, PartitionValue, CompanyPrefix, IndividualAssetReference)
        Else
            Throw New EPCUriInvalidException("GIAI202", Uri)
        End If
    End Function

    ''' <summary>
    ''' Retrieves the maximum value for the Company Prefix based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' 10 to the power of the digit count, minus one. For example, partition 6 gives 6 digits
        ' and a maximum of 999999. 10^12 is exact as a Double, so the conversion loses nothing.
        Return CULng(System.Math.Pow(10, GIAI202.GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Retrieves the number of bits that the Company Prefix consists of based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        GIAI202.VerifyPartitionValueIsInRange(PartitionValue)
        Return GIAI202.CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Retrieves the number of digits that the Company Prefix consists of based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        GIAI202.VerifyPartitionValueIsInRange(PartitionValue)
        Return GIAI202.CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Retrieves the maximum value for the Individual Asset Reference based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetMaxIndividualAssetReference(ByVal PartitionValue As Integer) As ULong
        Return CULng(1L << GIAI202.GetIndividualAssetReferenceNumBits(PartitionValue)) - 1UL
    End Function

    ''' <summary>
    ''' Retrieves the number of bits that the Individual Asset Reference consists of based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        GIAI202.VerifyPartitionValueIsInRange(PartitionValue)
        Return 188 - GIAI202.CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Retrieves the maximum number of characters the Individual Asset Reference must consist of based on the Partition Value.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Public Overloads Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
        GIAI202.VerifyPartitionValueIsInRange(PartitionValue)
        Return 30 - GIAI202.CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Verifies that the characters within the Individual Asset Reference are valid based on which characters are valid for GS1 alphanumeric.
    ''' </summary>
    Public Function IsValidIndividualAssetReference(ByVal IndividualAssetReference As String) As Boolean
        ' Comparison binds tighter than Not, so the first test is just the IsValidGS1Alphanum
        ' result. The "0 > Length" test can never be true, so in effect the reference must be GS1
        ' alphanumeric and no longer than MaxIndividualAssetReferenceLength.
        Return Not EPCTag.IsValidGS1Alphanum(IndividualAssetReference) = False _
            AndAlso ((0 > IndividualAssetReference.Length) = False _
            And (IndividualAssetReference.Length > Me.MaxIndividualAssetReferenceLength) = False)
    End Function

    ''' <summary>
    ''' Converts the Individual Asset Reference into byte array of GS1 alphanumeric data.
    ''' </summary>
    Public Function EncodeIndividualAssetReference(ByVal IndividualAssetReference As String) As Byte()
        ' Surrounding whitespace is dropped before validation and is never stored.
        IndividualAssetReference = IndividualAssetReference.Trim

        If Not Me.IsValidIndividualAssetReference(IndividualAssetReference) Then
            Throw New EPCFieldInvalidException("GIAI202", "Individual Asset Reference", IndividualAssetReference)
        End If

        Dim Reference() As Byte = EPCTag.EncodeGS1Alphanum(IndividualAssetReference)

        ' Shorter references are padded with zero bytes, so the encoded field always has
        ' MaxIndividualAssetReferenceLength bytes.
        ReDim Preserve Reference(Me.MaxIndividualAssetReferenceLength - 1)

        Return Reference
    End Function

    ''' <summary>
    ''' Converts a byte array of GS1 alphanumeric data into a string.
    ''' </summary>
    Public Function DecodeIndividualAssetReference(ByVal EncodedIndividualAssetReference() As Byte) As String
        Dim IndividualAssetReference As String

        ' Any decoding failure is reported as an invalid field carrying the raw bytes; the
        ' original exception is not kept.
        Try
            IndividualAssetReference = EPCTag.DecodeGS1Alphanum(EncodedIndividualAssetReference)
        Catch ex As System.Exception
            Throw New EPCFieldInvalidException("GIAI202", "EncodedIndividualAssetReference", EncodedIndividualAssetReference)
        End Try

        ' Data read from tag memory must pass the same rules the setter enforces.
        If Not Me.IsValidIndividualAssetReference(IndividualAssetReference) Then
            Throw New EPCFieldInvalidException("GIAI202", "Individual Asset Reference", IndividualAssetReference)
        End If

        Return IndividualAssetReference
    End Function

    ''' <summary>
    ''' The Encoding Scheme used in EPC Tag URI (GIAI202).
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return "GIAI202"
        End Get
    End Property

    ''' <summary>
    ''' The Type of EPC Tag used in EPC Tag URIs (giai-202).
    ''' </summary>
    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return "giai-202"
        End Get
    End Property

    ''' <summary>
    ''' The Type of Pure Identity used in EPC Pure Identity URIs (giai).
    ''' </summary>
    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return "giai"
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the Partition Value based on the Company Prefix length, so the length of the Company Prefix can be set instead of the Partition Value.
    ''' </summary>
    ''' <param name="CompanyPrefixLength">Only values 6-12 allowed.</param>
    Protected Overloads Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Prefix digits plus partition value always total 12, so 12 digits give 0 and 6 digits
        ' give 6. Nothing here checks the range; lengths 0-5 give 7-12, which
        ' VerifyPartitionValueIsInRange rejects later.
        Return CByte(12 - CompanyPrefixLength)
    End Function

    ''' <summary>
    ''' Determines if a Partition Value is within range.
    ''' </summary>
    ''' <param name="PartitionValue">Only values 0-6 allowed.</param>
    Protected Overloads Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Only 0-6 index the tables. 7 fits in the 3-bit field but has no entry.
        If 0 > PartitionValue Or PartitionValue > 6 Then
            Throw New EPCFieldOutOfRangeException("GIAI202", "Partition", PartitionValue, CByte(0), CByte(6))
        End If
    End Sub
End Class
End Namespace
