' Models a 96-bit tag whose memory holds a filter value, a partition value, a company prefix, a
' service reference and an unallocated field. Each field is read and written in place through
' GetEPCField and SetEPCField, using the word and bit offsets in the constants block. The
' partition value picks, through two parallel tables, how many bits and decimal digits the company
' prefix gets. The service reference takes the remaining bits and digits, so its position in
' memory moves with the partition. Instances are built from field values, from raw Gen2 memory or
' by ParseEPCTagUri, and they render back to dotted strings with zero-padded digits.
Namespace TDS
<CLSCompliant(False)> _
Public Class GSRN96
    Inherits EPCTag

#Region "Constructors"
    ''' <summary>
    ''' Fields are written in dependency order. The partition goes first because the company prefix
    ''' width, the service reference width and the service reference position are all computed from
    ''' it, and because changing the partition zeroes both of those fields. Writing them after the
    ''' partition puts the caller's values at the new layout.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, _
                   ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, _
                   ByVal ServiceReference As ULong)

        MyBase.New(NumBits, Header)

        'Store the argument variables to their properties
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ServiceReference = ServiceReference

        'Set the Unallocated field to zero
        Me.Unallocated = 0
    End Sub

    ''' <summary>
    ''' Builds the object over existing tag memory. The raw protocol-control word and data words go
    ''' to InitEPCTag with this class's bit count and header, and each property then decodes its
    ''' value from that memory when it is read.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        InitEPCTag(NumBits, Gen2PC, EPCData, Header)
    End Sub
#End Region

#Region "Properties"

    Public Property FilterValue() As Byte
        Get
            Return GetEPCField(FilterValueStr, _
                               FilterValueWordOffset, _
                               FilterValueBitOffset, _
                               FilterValueNumBits, _
                               FilterValueMaxValue)
        End Get
        Set(ByVal value As Byte)
            SetEPCField(FilterValueStr, _
                        FilterValueWordOffset, _
                        FilterValueBitOffset, _
                        FilterValueNumBits, _
                        FilterValueMaxValue, _
                        value)
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return GetEPCField(PartitionValueStr, _
                               PartitionValueWordOffset, _
                               PartitionValueBitOffset, _
                               PartitionValueNumBits, _
                               PartitionValueMaxValue)
        End Get
        Protected Set(ByVal value As Byte)
            ' An unchanged partition leaves the stored company prefix and service reference alone;
            ' without this check, every write of the partition, including the constructor's, would
            ' clear them.
            If value = Me.PartitionValue Then Exit Property

            'The partition is changed, so the division of the company prefix
            'and the service reference is no longer the same. Change both
            'to zero
            Me.CompanyPrefix = 0
            ' The clearing happens before the new partition is written, so the zeros land in the
            ' bit ranges laid out by the old partition.
            Me.ServiceReference = 0

            'Now set the partition to the new value
            SetEPCField(PartitionValueStr, _
                        PartitionValueWordOffset, _
                        PartitionValueBitOffset, _
                        PartitionValueNumBits, _
                        PartitionValueMaxValue, _
                        value)
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            ' The width is recomputed from the current partition on every access, so reads and
            ' writes follow whatever PartitionValue holds at that moment.
            Return GetEPCField(CompanyPrefixStr, _
                               CompanyPrefixWordOffset, _
                               CompanyPrefixBitOffset, _
                               CompanyPrefixNumBits, _
                               MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            SetEPCField(CompanyPrefixStr, _
                        CompanyPrefixWordOffset, _
                        CompanyPrefixBitOffset, _
                        CompanyPrefixNumBits, _
                        MaxCompanyPrefix, _
                        value)
        End Set
    End Property

    Public Property ServiceReference() As ULong
        Get
            ' The service reference starts right after the company prefix, so its word and bit
            ' come from splitting the prefix's end bit. With partition 3 the prefix ends at bit 6
            ' + 30 = 36, which gives word 36 \ 16 = 2 and bit 36 Mod 16 = 4, and the field is 44 -
            ' 30 = 14 bits wide.
            Return GetEPCField(ServiceReferenceStr, _
                               ServiceReferenceWordOffset + (CompanyPrefixBitOffset + CompanyPrefixNumBits) \ 16, _
                               ServiceReferenceBitOffset + (CompanyPrefixBitOffset + CompanyPrefixNumBits) Mod 16, _
                               ServiceReferenceNumBits, _
                               MaxServiceReference)
        End Get
        Set(ByVal value As ULong)
            SetEPCField(ServiceReferenceStr, _
                        ServiceReferenceWordOffset + (CompanyPrefixBitOffset + CompanyPrefixNumBits) \ 16, _
                        ServiceReferenceBitOffset + (CompanyPrefixBitOffset + CompanyPrefixNumBits) Mod 16, _
                        ServiceReferenceNumBits, _
                        MaxServiceReference, _
                        value)
        End Set
    End Property

    Public Property Unallocated() As ULong
        Get
            ' Passes 0 as the largest allowed value, matching the constructor, which only stores
            ' zero here.
            Return GetEPCField(UnallocatedStr, _
                               UnallocatedWordOffset, _
                               UnallocatedBitOffset, _
                               UnallocatedNumBits, _
                               0)
        End Get
        Protected Set(ByVal value As ULong)
            SetEPCField(UnallocatedStr, _
                        UnallocatedWordOffset, _
                        UnallocatedBitOffset, _
                        UnallocatedNumBits, _
                        0, _
                        value)
        End Set
    End Property

    ''' <summary>
    ''' The derived properties below all forward the current partition to the shared lookups. They
    ''' change as soon as the partition does, and they throw through VerifyPartitionValueIsInRange
    ''' if it is outside 0 to 6.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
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

    Public ReadOnly Property MaxServiceReference() As ULong
        Get
            Return GetMaxServiceReference(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ServiceReferenceNumBits() As Integer
        Get
            Return GetServiceReferenceNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ServiceReferenceLength() As Integer
        Get
            Return GetServiceReferenceLength(PartitionValue)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Puts the filter value in front of the ID string, so partition 3, filter 3, prefix 123456789
    ''' and reference 42 give "3.123456789.0042".
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        'The encoding string is:
        'FilterValue.CompanyPrefix.ServiceReference

        'The string is composed of:
        Return _
            FilterValue.ToString() & "." & _
            GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        'The ID string is:
        'CompanyPrefix.ServiceReference

        'The string is composed of:
        Dim CompanyPrefixLen As Integer = CompanyPrefixLength
        ' The reference digit count is 13 minus the prefix digits, the same figure
        ' GetServiceReferenceLength returns. Both counts feed "D" format strings so that leading
        ' zeros a ULong cannot hold are restored, for example "D12" and "D1" for partition 0.
        Dim ServiceReferenceLen As Integer = 13 - CompanyPrefixLength

        Return _
            CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString()) & "." & _
            ServiceReference.ToString("D" & ServiceReferenceLen.ToString())
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an EPCEncoding reaches Compare as Nothing, and the result then
        ' depends on EPCMemory.Compare.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Overloads Function CompareTo(ByVal other As GSRN96) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As GSRN96) As Boolean
        Return Compare(Me, other) = ReturnValueEquals
    End Function

    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
#End Region

#Region "Static Method Candidates"
    ''' <summary>
    ''' Checks the string against UriRegEx, then splits it on colons and splits the fifth token on
    ''' dots into filter value, company prefix and service reference. A failed match throws
    ''' EPCUriInvalidException, while a non-numeric or too large token fails in the CType
    ''' conversions.
    ''' </summary>
    Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        ' Uri should have the following format:
        ' "urn:<industry>:<uri_type>:<uri_extension>"

        'Use a regex query to perform a preliminary validation. Additional validation
        'will be performed if the prelim passes
        If System.Text.RegularExpressions.Regex.Match(Uri, UriRegEx).Success Then
            'Since the regex matched, this is likely a valid GSRN URI

            'GSRN-96 URI extension format:
            '   <FilterValue>.<CompanyPrefix>.<ServiceReference>

            'Variables for parsing
            Dim Tokens() As String
            Dim UriExtensionTokens() As String
            ' Chosen from the number of characters in the prefix token rather than its numeric
            ' value, so leading zeros count: "0012345" has 7 characters and gives partition 12 - 7
            ' = 5.
            Dim PartitionValue As Byte
            Dim FilterValue As Byte
            Dim CompanyPrefix As ULong
            Dim ServiceReference As ULong


            'Split the URI into its parts
            Tokens = Uri.Split(":")

            'Remove the industry and the uri type
            UriExtensionTokens = Tokens(4).Split(".")

            'The first token is the filter value
            FilterValue = CType(UriExtensionTokens(0), Byte)

            'The second token is company prefix and the third is the service reference
            'determine the partition value based on the length of the company prefix
            PartitionValue = LookupPartitionValue(UriExtensionTokens(1).Length)

            'The second token is the company prefix
            CompanyPrefix = CType(UriExtensionTokens(1), ULong)

            'The third token is the service reference
            ServiceReference = CType(UriExtensionTokens(2), ULong)

            'Create the new GSRN96 tag
            Dim EPCTagReturned As New GSRN96(FilterValue, _
                                             PartitionValue, _
                                             CompanyPrefix, _
                                             ServiceReference)

            ' The constructor writes the partition before the prefix and the reference, so the
            ' widths used to store them match the digit count parsed here.
            Return EPCTagReturned
        Else
            'If the process gets to this point, the regex failed to match
            Throw New EPCUriInvalidException(EncodingSchemeStr, Uri)
        End If
    End Function

    Public Shared Shadows Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' The ^ operator yields a Double, which is converted back to ULong before one is
        ' subtracted; partition 2 gives 10 digits and a maximum of 9999999999.
        Return CULng(10 ^ GetCompanyPrefixLength(PartitionValue)) - 1UL
    End Function

    Public Shared Shadows Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CInt(CompanyPrefixNumBitsTable(PartitionValue))
    End Function

    Public Shared Shadows Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CInt(CompanyPrefixLengthTable(PartitionValue))
    End Function

    Public Shared Shadows Function GetMaxServiceReference(ByVal PartitionValue As Integer) As ULong
        Return CULng(10 ^ GetServiceReferenceLength(PartitionValue)) - 1UL
    End Function

    Public Shared Shadows Function GetServiceReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Company prefix and service reference share 44 bits, so partition 6 gives 44 - 20 = 24
        ' bits for the reference.
        Return CInt(44 - CompanyPrefixNumBitsTable(PartitionValue))
    End Function

    Public Shared Shadows Function GetServiceReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Company prefix and service reference share 13 digits, so partition 6 gives 13 - 6 = 7
        ' reference digits.
        Return CInt(13 - CompanyPrefixLengthTable(PartitionValue))
    End Function

#End Region

#Region "Shadowed Methods"

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingSchemeStr
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return UriTagTypeStr
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return UriPureIdentityTypeStr
        End Get
    End Property

#End Region

#Region "Constants"

    Private Const EncodingSchemeStr As String = "gsrn96"
    Private Const UriTagTypeStr As String = "gsrn96"
    Private Const UriPureIdentityTypeStr As String = "gsrn"
    Private Const UriRegEx As String = "(urn:epc:(tag|id):gsrn:\d{1,18}.\d{1,18})"

    Protected Const NumBits As Integer = 96
    Protected Const Header As Byte = 45

    'The following constants serve to make the code more readable
    'Filter Value
    Private Const FilterValueStr As String = "Filter Value"
    ''' <summary>
    ''' Each field is located by a 16-bit word index plus a bit index within that word. Filter
    ''' value, partition value and company prefix are packed in that order, starting at bit 0 of
    ''' word 0.
    ''' </summary>
    Private Const FilterValueWordOffset As Integer = 0
    Private Const FilterValueBitOffset As Integer = 0
    Private Const FilterValueNumBits As Integer = 3
    Private Const FilterValueMaxValue As ULong = 7

    'Partition Value
    Private Const PartitionValueStr As String = "Partition Value"
    Private Const PartitionValueWordOffset As Integer = 0
    Private Const PartitionValueBitOffset As Integer = 3
    Private Const PartitionValueNumBits As Integer = 3
    Private Const PartitionValueMaxValue As ULong = 6

    'Company Prefix
    Private Const CompanyPrefixStr As String = "Company Prefix"
    Private Const CompanyPrefixWordOffset As Integer = 0
    Private Const CompanyPrefixBitOffset As Integer = 6
    Private Const MaxCoderBits As Integer = 44

    'Service Reference
    Private Const ServiceReferenceStr As String = "Service Reference"
    ''' <summary>
    ''' Both offsets are zero because the service reference getter and setter add the end position
    ''' of the company prefix when they are called.
    ''' </summary>
    Private Const ServiceReferenceWordOffset As Integer = 0
    Private Const ServiceReferenceBitOffset As Integer = 0

    'Unallocated Space
    Private Const UnallocatedStr As String = "Unallocated"
    ''' <summary>
    ''' Word 4, bit 12 is absolute bit 4 * 16 + 12 = 76, so this 12-bit field covers bits 76 to 87.
    ''' </summary>
    Private Const UnallocatedWordOffset As Integer = 4
    Private Const UnallocatedBitOffset As Integer = 12
    Private Const UnallocatedNumBits As Integer = 12

    'Partition Table
    Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

#End Region
#Region "Shared Methods"
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Inverse of CompanyPrefixLengthTable: 12 digits give partition 0 and 6 digits give
        ' partition 6.
        Return CType(12 - CompanyPrefixLength, Byte)
    End Function

    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Every static width and length lookup calls this before indexing the tables, so an
        ' out-of-range partition raises EPCFieldOutOfRangeException instead of an array index
        ' error.
        If PartitionValue < 0 Or 6 < PartitionValue Then
            Throw New EPCFieldOutOfRangeException(EncodingSchemeStr, PartitionValueStr, PartitionValue, CByte(0), CByte(6))
        End If
    End Sub
#End Region
End Class
End Namespace
