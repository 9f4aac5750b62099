' Represents a 96-bit SGLN tag as named bit fields inside the EPCTag base memory. Each field is
' read and written through GetEPCField and SetEPCField, using fixed bit positions and value
' ranges. The partition value selects, through two lookup tables, how the bits and decimal digits
' are split between the company prefix and the location reference. Those widths and maxima are
' re-read from the stored partition on every access, so the partition must be written before those
' two fields. Changing the partition also zeroes them. The class prints itself as dotted text and
' parses the tag URI form back into a tag.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal.TDS.SGLN96InternalFields

Namespace TDS

    <CLSCompliant(False)> _
    Public Class SGLN96
        Inherits EPCTag

        ' CONSTRUCTORS =================================================================================================

#Region " Constructors "

        ''' <summary>
        ''' Builds a tag with the extension component cleared. The partition is assigned before the
        ''' prefix and location reference because their bit positions and maxima are computed from
        ''' the stored partition each time they are accessed.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                        ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong)
            MyBase.new(96, 50)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            Me.ExtensionComponent = 0
        End Sub

        ''' <summary>
        ''' Same as the four-argument form, but it also writes the extension component into bits 40
        ''' down to 0.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                        ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong, _
                        ByVal ExtensionComponent As ULong)
            MyBase.new(96, 50)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            Me.ExtensionComponent = ExtensionComponent
        End Sub

#End Region

        ' PROPERTIES =================================================================================================

#Region " Encoding Property Declarations "

        ''' <summary>
        ''' The filter occupies bits 87..85, so it accepts 0 through 7.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CByte(GetEPCField("Filter Value", _
                                    87, 85, _
                                    0UL, 7UL))
            End Get
            Set(ByVal Value As Byte)
                SetEPCField("Filter Value", _
                                87, 85, _
                                0UL, 7UL, Value)
            End Set
        End Property

        ''' <summary>
        ''' The partition occupies bits 84..82 and accepts 0 through 6. It is the index into both
        ''' lookup tables used by the special properties below.
        ''' </summary>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(GetEPCField("Partition Value", _
                                    84, 82, _
                                    0UL, 6UL))
            End Get
            Protected Set(ByVal Value As Byte)
                ' The prefix and location reference are zeroed while the old partition still
                ' defines their boundaries, so their old bits are cleared. After the new partition
                ' is written, leftover bits would be read under a different split. Assigning the
                ' current value again writes nothing and leaves both fields untouched.
                If (Value <> PartitionValue) Then
                    CompanyPrefix = 0   ' zero the values of these two fields when the partition value changes
                    LocationReference = 0
                    SetEPCField("Partition Value", _
                                    84, 82, _
                                    0UL, 6UL, Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The prefix starts right below the partition at bit 81 and ends at 82 minus its width.
        ''' For example, partition 5 gives 24 bits, spanning 81..58, with a maximum of 10^7 - 1 =
        ''' 9999999.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                Return GetEPCField("Company Prefix", _
                                    81, 82 - CompanyPrefixNumBits, _
                                    0UL, MaxCompanyPrefix)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("Company Prefix", _
                                81, 82 - CompanyPrefixNumBits, _
                                0UL, MaxCompanyPrefix, Value)
            End Set
        End Property

        ''' <summary>
        ''' The location reference starts on the bit just below the company prefix. For partition 5
        ''' that is bit 57. Its maximum comes from the digits left over after the prefix.
        ''' </summary>
        Public Property LocationReference() As ULong
            Get
                Return GetEPCField("Location Reference", _
                                    81 - CompanyPrefixNumBits, TotalDataBits, _
                                    0UL, MaxLocationReference)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("Location Reference", _
                                81 - CompanyPrefixNumBits, TotalDataBits, _
                                0UL, MaxLocationReference, Value)
            End Set
        End Property

        ''' <summary>
        ''' The extension is a fixed field at bits 40..0 and does not depend on the partition.
        ''' </summary>
        Public Property ExtensionComponent() As ULong
            Get
                Return GetEPCField("Extension Component", _
                                    40, 0, _
                                    0UL, MaxExtensionComponent)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("Extension Component", _
                                40, 0, _
                                0UL, MaxExtensionComponent, Value)
            End Set
        End Property

#End Region

#Region " Special Properties "

        ''' <summary>
        ''' These values are recomputed from the stored partition on every read, so they change as
        ''' soon as PartitionValue is assigned.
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

        Public ReadOnly Property MaxLocationReference() As ULong
            Get
                Return GetMaxLocationReference(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property LocationReferenceNumBits() As Integer
            Get
                Return GetLocationReferenceNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property LocationReferenceLength() As Integer
            Get
                Return GetLocationReferenceLength(PartitionValue)
            End Get
        End Property

#End Region

        ' CONVERSION  ================================================================================================

#Region " Conversion Functions "

        ''' <summary>
        ''' Returns the filter digit, a dot, and then the text from GetGS1IdString.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return FilterValue.ToString & "." & GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String
            ' Both numbers are zero-padded to the current partition's digit counts so that leading
            ' zeros of the prefix survive. For example, prefix 614141 under partition 5 prints as
            ' 0614141.
            Dim num_company_prefix_digits As Integer = CompanyPrefixLength
            Dim num_location_ref_digits As Integer = TotalDataDigits - CompanyPrefixLength

            Dim result As String = CompanyPrefix.ToString("D" & num_company_prefix_digits.ToString) & "."
            ' Partition 0 gives the prefix all TotalDataDigits digits and leaves zero location
            ' digits. In that case the location segment is left empty, producing two adjacent
            ' dots, which ParseEPCTagUri reads back as 0.
            If (num_location_ref_digits > 0) Then
                result = result & LocationReference.ToString("D" & num_location_ref_digits.ToString)
            End If
            ' The extension is appended without any padding.
            result = result & "." & ExtensionComponent.ToString()
            Return result
        End Function

#End Region

        ' COMPARISON =================================================================================================

#Region " Comparison Functions "

        ''' <summary>
        ''' Any object that is not an EPCEncoding reaches Compare as Nothing.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As SGLN96) As Integer
            Return Compare(Me, other)
        End Function

        ''' <summary>
        ''' Two tags are equal exactly when Compare returns 0, so equality follows the same ordering
        ''' as CompareTo.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As SGLN96) As Boolean
            Return Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' All comparison overloads funnel into EPCMemory.Compare on the base encoding type.
        ''' </summary>
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#End Region

        ' PARSING  ====================================================================================================

#Region " Parsing Functions "

        ''' <summary>
        ''' The text must first match the scheme pattern. Then the fifth colon-separated word is
        ''' split on dots into filter, company prefix, location reference and extension, in that
        ''' order.
        ''' </summary>
        Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            Dim m1 As Match = Regex.Match(Uri, UriEPCTagEncodingRegexPattern)
            If (m1.Success) Then
                Dim UriWords() As String = Uri.Split(":"c)
                Dim GS1Components() As String = UriWords(4).Split("."c)

                Dim FilterValue As Byte = CType(GS1Components(0), Byte)
                ' The partition is derived from the prefix's character count, taken from the text
                ' before conversion to ULong would drop leading zeros. For example, 0614141 counts
                ' as seven digits, giving TotalDataDigits - 7.
                Dim PartitionValue As Byte = LookupPartitionValue(GS1Components(1).Length)
                Dim CompanyPrefix As ULong = CType(GS1Components(1), ULong)
                Dim LocationReference As ULong
                ' An empty location segment, as GetGS1IdString writes it for partition 0, becomes
                ' 0.
                If (GS1Components(2) = "") Then
                    LocationReference = 0
                Else
                    LocationReference = CType(GS1Components(2), ULong)
                End If
                Dim ExtensionComponent As ULong = CType(GS1Components(3), ULong)

                ' The constructor stores the partition first, so the parsed prefix and location
                ' reference are written using the widths that partition selects.
                Return New SGLN96(FilterValue, PartitionValue, CompanyPrefix, LocationReference, ExtensionComponent)
            Else
                ' Text that fails the pattern raises EPCUriInvalidException carrying this scheme
                ' and the URI.
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
        End Function

        ''' <summary>
        ''' Returns the largest number that fits the prefix's decimal digits. For length 7 that is
        ''' 10^7 - 1 = 9999999. The power is computed as a Double and then converted to ULong.
        ''' </summary>
        Public Overloads Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), ULong) - 1UL
        End Function

        ''' <summary>
        ''' The range check runs first, so a partition outside 0..6 raises
        ''' EPCFieldOutOfRangeException rather than an array index error.
        ''' </summary>
        Public Overloads Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Overloads Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' The location reference gets whatever digits TotalDataDigits leaves after the prefix.
        ''' Partition 0 leaves none, so its maximum is 10^0 - 1 = 0.
        ''' </summary>
        Public Overloads Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
            Return CType(10 ^ GetLocationReferenceLength(PartitionValue), ULong) - 1UL
        End Function

        ''' <summary>
        ''' The location reference's bits are likewise whatever remains of TotalDataBits after the
        ''' prefix bits.
        ''' </summary>
        Public Overloads Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Overloads Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

        ' INTERFACE TO OTHER CLASSES =================================================================================

#Region " Friend-Access Functions "

        ''' <summary>
        ''' Builds a tag from raw Gen2 protocol-control and EPC words rather than field values. It
        ''' passes the same 50 that the public constructors give the base.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            InitEPCTag(EncodingLength, Gen2PC, EPCData, 50)
        End Sub

#End Region

        ' INTERNAL PARAMETERS & HELPER FUNCTIONS =====================================================================

#Region " Internal Parameters "

        ''' <summary>
        ''' Both tables are indexed by partition 0..6: this one holds the prefix's bit width and the
        ''' next holds its decimal digits. Both fall as the partition rises, and partition 0 gives
        ''' the prefix every data digit.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = {TotalDataDigits, 11, 10, 9, 8, 7, 6}

        ''' <summary>
        ''' These overrides hand the scheme constants imported from SGLN96InternalFields to the
        ''' EPCTag base.
        ''' </summary>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return UriEPCTagType
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return UriPureIdType
            End Get
        End Property

        ''' <summary>
        ''' Computes the partition as TotalDataDigits minus the prefix length, by arithmetic rather
        ''' than by searching CompanyPrefixLengthTable.
        ''' </summary>
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            Return CType(TotalDataDigits - CompanyPrefixLength, Byte)
        End Function

        ''' <summary>
        ''' Accepts 0 through 6, one value per entry of each lookup table, and reports that range in
        ''' the exception.
        ''' </summary>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If (PartitionValue < 0 Or 6 < PartitionValue) Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
            End If
        End Sub

#End Region

    End Class

End Namespace
