' Represents a 96-bit GRAI tag encoding as a view over EPC memory. Each field property reads or
' writes bits through the base class's GetEPCField and SetEPCField instead of keeping its own
' copy. The partition value is the hub: the company prefix and asset type take their bit widths,
' digit counts and maximums from it through the shared tables, so changing it clears those two
' fields. Objects come from the field-by-field constructor, from raw memory words, or from
' ParseEPCTagUri, which turns a grai-96 tag URI into the constructor's arguments. GetGS1IdString
' and GetEncodingString format the fields back into text.
Option Compare Text

Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.EPCMemory

Namespace TDS
' Class ref: EPC Tag Data Standard Version 1.5 Section 5.2.6 (page 49)
<System.CLSCompliant(False)> _
Public Class GRAI96 : Inherits EPCTag

    ' Table ref to Bit Allocation Map is the EPC Tag Data Standard version 1.5 Table 5-9 (page 54)
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal AssetType As ULong, ByVal SerialNumber As ULong)
        ' Fixes the tag at 96 bits with header byte &H33. The assignments below must keep this
        ' order: PartitionValue's setter can zero CompanyPrefix and AssetType, so those two are
        ' assigned only after it.
        MyBase.New(96, CByte(&H33))
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.AssetType = AssetType
        Me.SerialNumber = SerialNumber
    End Sub

    ''' <summary>
    ''' Wraps an existing Gen2 protocol-control word and EPC memory words instead of building the
    ''' fields one by one, with the same size and header as the public constructor.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        MyBase.New()
        InitEPCTag(96, Gen2PC, EPCData, CByte(&H33))
    End Sub

    Public Property FilterValue() As Byte
        Get
            ' The last two arguments give the accepted range, 0 to 7, which fits the 3-bit width.
            Return CByte(GetEPCField("FilterValue", 8, 3, 0UL, 7UL))
        End Get
        Set(ByVal value As Byte)
            SetEPCField("FilterValue", 8, 3, 0UL, 7UL, CULng(value))
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return CByte(GetEPCField("PartitionValue", 11, 3, 0UL, 6UL))
        End Get
        Protected Set(ByVal value As Byte)
            ' Zeroing runs before the new partition is written, so those writes still use the old
            ' partition's positions and maximums. Setting the current value again leaves both
            ' fields untouched.
            If value <> PartitionValue Then ' the partition size changes, so reset the dependent fields so that the user notices and re-enters the data
                CompanyPrefix = 0UL ' reset
                AssetType = 0UL ' reset
                SetEPCField("PartitionValue", 11, 3, 0UL, 6UL, CULng(value))
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            ' Both the field position and the maximum depend on the current PartitionValue, so the
            ' stored number only has meaning under the partition it was written with.
            Return GetEPCField("CompanyPrefix", 14, 58 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("CompanyPrefix", 14, 58 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
        End Set
    End Property

    Public Property AssetType() As ULong
        Get
            Return GetEPCField("AssetType", 58 - CompanyPrefixNumBits, 61, 0UL, MaxAssetType)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("AssetType", 58 - CompanyPrefixNumBits, 61, 0UL, MaxAssetType, value)
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            ' &H3FFFFFFFFFF is the accepted maximum, and unlike the prefix and asset type it does
            ' not depend on the partition.
            Return GetEPCField("SerialNumber", 61, 51, 0UL, &H3FFFFFFFFFFUL)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("SerialNumber", 61, 51, 0UL, &H3FFFFFFFFFFUL, value)
        End Set
    End Property

#Region "Enum-like Lookups"

    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            ' Every lookup in this region reads PartitionValue from tag memory on each call, so
            ' results follow any change to the partition.
            Return GetMaxCompanyPrefix(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxAssetType() As ULong
        Get
            Return GetMaxAssetType(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetTypeNumBits() As Integer
        Get
            Return GetAssetTypeNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetTypeLength() As Integer
        Get
            Return GetAssetTypeLength(PartitionValue)
        End Get
    End Property
#End Region

    Public Overrides Function GetEncodingString() As String
        '' 2 fields: FilterValue, GS1 Identifier <- Description in EPCGlobal Identifier Keys and Codes Standard v2.0 (TDS Table 8-3, pg 130)
        Return Me.FilterValue.ToString & DEF_HeaderSeparator & GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        '' GRAI-96: Company Prefix, followed by Asset Type, followed by Serial Number

        Dim AssetTypeNumDigits As Integer, CompanyPrefixNumDigits As Integer = Me.CompanyPrefixLength
        ' Prefix and asset-type digits always total 13. Example: partition 5 gives a 7-digit
        ' prefix and 6 asset-type digits, so prefix 1234567, asset type 42 and serial 9 become
        ' 1234567, 000042 and 9 joined by the separator.
        AssetTypeNumDigits = 13 - Me.CompanyPrefixLength

        Dim EncStr As String = Me.CompanyPrefix.ToString("D" & CompanyPrefixNumDigits.ToString) & DEF_HeaderSeparator
        ' The table's prefix lengths of 6 to 12 keep this between 1 and 7, so the branch runs for
        ' every valid partition. The serial number is never zero-padded.
        If AssetTypeNumDigits > 0 Then
            EncStr &= Me.AssetType.ToString("D" & AssetTypeNumDigits.ToString)
        End If
        EncStr &= DEF_HeaderSeparator & Me.SerialNumber.ToString
        Return EncStr
    End Function


    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an EPCEncoding becomes Nothing before it reaches
        ' EPCMemory.Compare.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Overloads Function CompareTo(ByVal other As GRAI96) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As GRAI96) As Boolean
        Return Compare(Me, other) = 0
    End Function

    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    Public Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        ' The pattern requires the grai-96 header followed by four decimal fields that run to the
        ' end of the string.
        If Regex.Match(Uri, "grai-96" & DEF_UriHeaderSeparator & _
        RawDecimalFieldRegExStr & DEF_UriFieldSeparator & _
        RawDecimalFieldRegExStr & DEF_UriFieldSeparator & _
        RawDecimalFieldRegExStr & DEF_UriFieldSeparator & _
        RawDecimalFieldRegExStr & "$").Success Then
            '' Header: (grai-96)
            '' 4 Fields: Filter Value, company prefix, asset type, serial no.
            Dim FilterValue As Byte, PartitionValue As Byte, CompanyPrefix As ULong, AssetType As ULong, SerialNumber As ULong
            Dim Fields() As String, subFields() As String
            Fields = Uri.Split(DEF_UriHeaderSeparator)
            subFields = Fields(1).Split(DEF_UriFieldSeparator)
            FilterValue = CByte(subFields(0))         ' section 14.3.4(c)
            ' The value comes from how many digits the prefix text has, not from its numeric
            ' value, so leading zeros count.
            PartitionValue = LookupPartitionValue(subFields(1).Length) ' use the length of the raw company prefix to derive PartitionValue, TDS Table 14-1 (pg 80). section 16.6.2 (pg 113) for Partition Table
            CompanyPrefix = CULng(subFields(1))      ' section 14.5.4, only numeric string
            ' Option Compare Text governs this comparison. An empty asset type field becomes 0
            ' instead of reaching CULng.
            If subFields(2) = "" Then
                ' no asset type digits
                AssetType = 0UL                               ' section 14.5.5, only numeric string
            Else
                AssetType = CULng(subFields(2))
            End If
            SerialNumber = CULng(subFields(3))       ' section 14.5.5, only numeric string

            ' The constructor sets the partition before the prefix and asset type, so the parsed
            ' values are stored under the derived partition.
            Return New GRAI96(FilterValue, PartitionValue, CompanyPrefix, AssetType, SerialNumber)
        Else
            ' Any text that does not match the pattern is rejected with the scheme name and the
            ' original URI.
            Throw New EPCUriInvalidException("grai-96", Uri)
        End If
    End Function


#Region "Partition Lookup Methods (Non-Enum)"

    ' Table ref: EPC Tag Data Standard version 1.5 Table 14-1 (page 80). This table indicates the number of digits in the Company Prefix. The 13th digit is the first digit of the Asset Type
    Private Shared CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    ''' <summary>
    ''' Both tables are indexed by partition value 0 to 6, and each bit width pairs with the digit
    ''' count in the same slot. The asset type takes whatever remains of 44 bits and 13 digits.
    ''' </summary>
    Private Shared CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' Example: partition 5 has a 7-digit prefix, so the maximum is 10^7 - 1 = 9999999. The
        ' range check happens inside GetCompanyPrefixLength.
        Return CULng(10 ^ GetCompanyPrefixLength(PartitionValue)) - 1UL
    End Function

    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    Public Shared Function GetMaxAssetType(ByVal PartitionValue As Integer) As ULong
        ' Example: partition 5 leaves 13 - 7 = 6 asset-type digits, so the maximum is 999999.
        Return CULng(10 ^ GetAssetTypeLength(PartitionValue)) - 1UL
    End Function

    Public Shared Function GetAssetTypeNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Example: partition 5 gives 44 - 24 = 20 bits.
        Return 44 - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetAssetTypeLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return 13 - CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' This scheme name, together with the tag and pure identity type names below, is what the base
    ''' class receives for this encoding.
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return "grai-96"
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return "grai"
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return "asset"
        End Get
    End Property

    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return CByte(13 - CompanyPrefixLength)
    End Function

    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Or evaluates both comparisons. Any value outside 0 to 6 throws here, before the table
        ' lookups could index past the arrays.
        If PartitionValue < 0 Or 6 < PartitionValue Then
            Throw New EPCFieldOutOfRangeException("grai-96", "PartitionValue", PartitionValue, CByte(0), CByte(6))
        End If
    End Sub
#End Region

End Class
End Namespace
