Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.Compatibility.InteropServices

Namespace TDS
    ''' <summary>
    ''' Represents a class for EPC Tag Data Standard Global Individual Asset Identifier 96-bit Tag Encoding.
    ''' </summary>
    ''' <remarks>
    ''' This class implements the EPC Tag Data Standard 1.3 Global Individual Asset Identifier (GIAI) Tag Encodings.
    ''' </remarks>
    <CLSCompliant(False)> _
    Partial Public Class GIAI96

        Inherits EPCTag

#Region "Partition Tables"

        ''' <summary>
        ''' Both tables are indexed by partition value, 0 through 6, and entry p of each describes
        ''' the same layout. Partition 3 gives 30 bits for up to 9 digits: 10^9 = 1,000,000,000 fits
        ''' under 2^30 = 1,073,741,824. Partition 0 gives 40 bits for 12 digits: 10^12 fits under
        ''' 2^40 = 1,099,511,627,776.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
        ''' <summary>
        ''' Length for partition p is 12 - p. LookupPartitionValue inverts this mapping.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the RenleTro.RFID.EPCglobal.TDS.GIAI96 class.
        ''' </summary>
        ''' <param name="FilterValue">The desired Filter value for this tag.</param>
        ''' <param name="PartitionValue">The desired Partition value for this tag.  See Remarks below.</param>
        ''' <param name="CompanyPrefix">The desired Company Prefix subfield contents desired for this tag.</param>
        ''' <param name="IndividualAssetReference">The desired Individual Asset Reference subfields contents
        ''' desired for this tag.</param>
        ''' <remarks>
        ''' The TDS 1.3 specification does not provide for a default Partition Value to be used with the GIAI-96
        ''' encoding scheme. And the GIAI-96 encoding is a fixed length encoding which requires that this tag
        ''' not omit any subfield values.  As such, a separate Partition subfield is required and must be provided.
        ''' </remarks>
        Public Sub New(ByVal FilterValue As Byte, _
                       ByVal PartitionValue As Byte, _
                       ByVal CompanyPrefix As ULong, _
                       ByVal IndividualAssetReference As ULong)
            MyBase.New(EPCTag.EncodingSchemeValue._96_BIT, GIAI96.TagSizeBits)
            Me.FilterValue = FilterValue
            ' Partition must be set before CompanyPrefix and IndividualAssetReference. Its setter
            ' zeroes both fields, and their bit widths and maximum values are derived from it.
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.IndividualAssetReference = IndividualAssetReference
        End Sub

        ''' <summary>
        ''' Constructor for use by the EPCTag.Parse() function
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, _
                                 ByVal EPCData() As UInt16)
            MyBase.New()
            ' This path does not go through the property setters, so their per-field range limits
            ' are not applied to the supplied words here.
            MyBase.InitEPCTag(EncodingSchemeValue._96_BIT, _
                              Gen2PC, _
                              EPCData, _
                              TagSizeBits)
        End Sub
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the desired value of the Filter field for this tag.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CByte(MyBase.GetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._FILTER_INDEX), _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).StartIndex, _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).NumBits, _
                                                0, _
                                                (1UL << EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).NumBits) - 1UL))
            End Get
            Set(ByVal Value As Byte)
                MyBase.SetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._FILTER_INDEX), _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).StartIndex, _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).NumBits, _
                                   0, _
                                   (1UL << EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._FILTER_INDEX).NumBits) - 1UL, _
                                   Value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of the Partition field for this tag.
        ''' </summary>
        ''' <seealso cref="EPCTag.EPCRange_Exception">EPCRange_Exception</seealso>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(MyBase.GetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._PARTITION_INDEX), _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).StartIndex, _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).NumBits, _
                                                0, _
                                                (1UL << EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).NumBits) - 1UL))
            End Get

            Protected Set(ByVal Value As Byte)
                ' Setting the same partition again returns here, so the existing prefix and asset
                ' reference are kept rather than zeroed.
                If Value = Me.PartitionValue Then
                    Exit Property
                End If

                ' The two fields are cleared while the old partition is still stored, so the clear
                ' uses the old widths and limits. Zero fits any partition's range. Callers must
                ' set the prefix and asset reference again after the new partition is written.
                Me.CompanyPrefix = 0UL
                Me.IndividualAssetReference = 0UL

                MyBase.SetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._PARTITION_INDEX), _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).StartIndex, _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).NumBits, _
                                   0, _
                                   (1UL << EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._PARTITION_INDEX).NumBits) - 1UL, _
                                   Value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Company Prefix subfield value.
        ''' </summary>
        ''' <seealso cref="EPCTag.EPCRange_Exception">EPCRange_Exception</seealso>
        Public Property CompanyPrefix() As ULong
            Get
                ' The width and upper limit are recomputed from the stored partition on every
                ' access. After a partition change, the same bits are read under a different
                ' layout.
                Return CULng(MyBase.GetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._COMPANYPREFIX_INDEX), _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._COMPANYPREFIX_INDEX).StartIndex, _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._COMPANYPREFIX_INDEX).NumBits - Me.CompanyPrefixNumBits, _
                                                0, _
                                                Me.MaxCompanyPrefix))
            End Get
            Set(ByVal Value As ULong)
                MyBase.SetEPCField(EpcTDS13URNTable(_UriEPCTagType)(EPCTag._COMPANYPREFIX_INDEX), _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._COMPANYPREFIX_INDEX).StartIndex, _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._COMPANYPREFIX_INDEX).NumBits - Me.CompanyPrefixNumBits, _
                                   0, _
                                   Me.MaxCompanyPrefix, _
                                   Value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Individual Asset Reference subfield value.
        ''' </summary>
        ''' <seealso cref="EPCTag.EPCRange_Exception">EPCRange_Exception</seealso>
        Public Property IndividualAssetReference() As ULong
            Get
                ' The start position shifts by the prefix width, so a partition change moves where
                ' this field is read and written.
                Return CULng(MyBase.GetEPCField(EpcTDS13URNTable(_UriEPCTagType)( _
                                                EPCTag._INDIVIDUALASSETREFERENCE_INDEX), _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)( _
                                                EPCTag._INDIVIDUALASSETREFERENCE_INDEX).StartIndex - Me.CompanyPrefixNumBits, _
                                                EpcTDS13Table(EncodingSchemeValue.GIAI_96)( _
                                                EPCTag._INDIVIDUALASSETREFERENCE_INDEX).NumBits, _
                                                0, _
                                                Me.MaxIndividualAssetReference))
            End Get
            Set(ByVal Value As ULong)
                MyBase.SetEPCField(EpcTDS13URNTable(_UriEPCTagType)( _
                                   EPCTag._INDIVIDUALASSETREFERENCE_INDEX), _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)( _
                                   EPCTag._INDIVIDUALASSETREFERENCE_INDEX).StartIndex - Me.CompanyPrefixNumBits, _
                                   EpcTDS13Table(EncodingSchemeValue.GIAI_96)( _
                                   EPCTag._INDIVIDUALASSETREFERENCE_INDEX).NumBits, _
                                   0, _
                                   Me.MaxIndividualAssetReference, _
                                   Value)
            End Set
        End Property

#Region "Special Comparison Properties"

        ''' <summary>
        ''' Gets the maximum allowed Company Prefix value by this tag.
        ''' </summary>
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                ' Each Max, NumBits and Length property below re-reads the partition field on
                ' every call. They throw EPCFieldOutOfRangeException if the stored partition is
                ' outside MinPartitionValue..MaxPartitionValue.
                Return GetMaxCompanyPrefix(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of bits used to encode the Company Prefix subfield.
        ''' </summary>
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GetCompanyPrefixNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum number of digits allowed to represent the Company Prefix subfield.
        ''' </summary>
        ''' <remarks>
        ''' This value also determines when leading 0's are required on the Company Prefix subfield's EPC URI
        ''' representation.
        ''' </remarks>
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GetCompanyPrefixLength(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum allowed Individual Asset Reference value by this tag.
        ''' </summary>
        Public ReadOnly Property MaxIndividualAssetReference() As ULong
            Get
                Return GetMaxIndividualAssetReference(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of bits used to encode the Individual Asset Reference subfield.
        ''' </summary>
        Public ReadOnly Property IndividualAssetReferenceNumBits() As Integer
            Get
                Return GetIndividualAssetReferenceNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum number of digits allowed to represent the Individual Asset Reference subfield.
        ''' </summary>
        ''' <remarks>
        ''' This value also determines when leading 0's are required on the Indivdual Asset Reference subfield's
        ''' EPC URI representation.
        ''' </remarks>
        Public ReadOnly Property IndividualAssetReferenceLength() As Integer
            Get
                Return GetIndividualAssetReferenceLength(Me.PartitionValue)
            End Get
        End Property

#End Region

#End Region

#Region "Methods"

        ''' <summary>
        ''' Gets the hex-encoded binary EPC Encoding String representation of this EPCTag instance.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            ' The filter comes first, followed by the prefix padded to CompanyPrefixLength and
            ' then the unpadded asset reference. The padding keeps the prefix's digit count, which
            ' is what ParseEPCTagUri uses to recover the partition.
            Return Me.FilterValue.ToString & _
                   "." & _
                   Me.GetGS1IdString()
        End Function

        ''' <summary>
        ''' Gets the EPC Tag's GS1 Identification Key in ASCII string form.
        ''' </summary>
        Public Overrides Function GetGS1IdString() As String
            ' The Company Prefix subfield is zero-preserving.
            Return Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString()) & _
                   "." & _
                   Me.IndividualAssetReference.ToString()
        End Function

#Region "IComparable Implementation"

        ''' <summary>
        ''' Compares this instance to another object and returns an integer that indicates
        ''' whether this instance precedes, follows, or occurs in the same position in the sort
        ''' order as the other object.
        ''' </summary>
        ''' <param name="obj">An object to compare with this instance, or (System.Object)Nothing.</param>
        ''' <returns>An integer that indicates the relationship of this instance to the other
        ''' object.
        ''' Less than zero - This instance is less than the other object.
        ''' Zero - This instance is equal to the other object.
        ''' Greater than zero - This instance is greater than the other object.
        ''' </returns>
        ''' <seealso cref="Compare">Compare</seealso>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' Any object that is not an EPCEncoding reaches Compare as Nothing.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' <summary>
        ''' Compares this instance to a GIAI-96 object and returns an integer that indicates
        ''' whether this instance precedes, follows, or occurs in the same position in the sort
        ''' order as the other GIAI-96 encoded object.
        ''' </summary>
        ''' <param name="other">A GIAI-96 object to compare with this instance, or (RenleTro.RFID.EPCglobal.TDS.GIAI96)Nothing.</param>
        ''' <returns>An integer that indicates the relationship of this instance to the other
        ''' object.
        ''' Less than zero - This instance is less than the other object.
        ''' Zero - This instance is equal to the other object.
        ''' Greater than zero - This instance is greater than the other object.
        ''' </returns>
        ''' <seealso cref="Compare">Compare</seealso>
        Public Overloads Function CompareTo(ByVal other As GIAI96) As Integer
            Return Compare(Me, other)
        End Function

#End Region

#Region "IEquatable Implementation"

        ''' <summary>
        ''' Determines whether this instance and another GIAI-96 encoding object have the same value.
        ''' </summary>
        ''' <param name="other">A GIAI-96 encoding object to compare to this instance.</param>
        ''' <returns>Returns True if the two encodings are of equal value; else False</returns>
        ''' <seealso cref="CompareTo">CompareTo</seealso>
        Public Overloads Function Equals(ByVal other As GIAI96) As Boolean
            ' Equality is defined through Compare, so Equals and the sort order always agree on
            ' which tags match.
            Return (Compare(Me, other) = 0I)
        End Function

#End Region

        ''' <summary>
        ''' Compares two EPCTag instances of the same type and returns an integer that
        ''' indicates whether the first instance precedes, follows, or occurs in the same position
        ''' in the sort order as the second instance.
        ''' </summary>
        ''' <param name="v1">An EPCTag instance to compare to.</param>
        ''' <param name="v2">An EPCTag instance of the same EPC Encoding Scheme as v1.</param>
        ''' <returns>An integer that indicates the relationship of "v1" to "v2".</returns>
        ''' <remarks>
        ''' Less than zero - "v1" is less than "v2".  
        ''' Zero - "v1" has the same value as "v2".
        ''' Greater than zero - "v1" is greater than "v2".
        ''' </remarks>
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, _
                                                 ByVal v2 As EPCEncoding) As Integer
            ' Both overloads of CompareTo and Equals end here, so ordering rules are kept in
            ' EPCMemory.Compare only.
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' <summary>
        ''' Parses the EPC Tag URI for an instance of the EPC Encoding Scheme and
        ''' returns an RenleTro.RFID.EPCglobal.EPCTag object associated with the specified value.
        ''' </summary>
        ''' <param name="Uri">The EPC Tag URI</param>
        ''' <exception cref="RenleTro.RFID.EPCglobal.EPCUriInvalidException">
        ''' The EPC Tag URI is invalid for this type.
        ''' </exception>
        ''' <seealso cref="ParseEPCTagProperty">ParseEPCTagProperty</seealso>
        ''' <seealso cref="EPCTag.GetUriTagType">GetUriTagType</seealso>
        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' Validate the Uri
            If Regex.Match(Uri, EPC_URI_REG_EX).Success Then
                ' Parse the components as decimals
                Dim uriComponents As String() = Uri.Split(":"c)
                Dim pureAssetIdSplit As String() = uriComponents(EpcTDS13Table(EncodingSchemeValue.GID_96).Length).Split("."c)
                Dim filter As Byte = CByte(pureAssetIdSplit(0))
                ' The partition comes from the digit count of the second dot-separated part, not
                ' from its value. For example, "0614141" has 7 digits and "614141" has 6, so they
                ' give different partitions.
                Dim partition As Byte = LookupPartitionValue(pureAssetIdSplit(1).Length)
                ' CULng drops leading zeros; the digit count that matters has already been
                ' captured in the partition.
                Dim company As ULong = CULng(pureAssetIdSplit(1))
                Dim item As ULong = CULng(pureAssetIdSplit(2))
                ' Going through the public constructor applies the setters' range limits to the
                ' parsed values.
                Return New GIAI96(filter, _
                                  partition, _
                                  company, _
                                  item)
            Else
                Throw New EPCUriInvalidException(EPCTag.EncodingScheme(EncodingSchemeValue.GIAI_96), Uri)
            End If
        End Function

        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Validation of PartitionValue happens inside GetCompanyPrefixLength. For partition 2
            ' the length is 10, giving 10^10 minus CompanyPrefixTableBase. Math.Pow returns these
            ' powers of ten exactly as Double, so CULng loses nothing for lengths 6 to 12.
            Return CULng(Math.Pow(10.0, GIAI96.GetCompanyPrefixLength(PartitionValue))) - _
                   GIAI96.CompanyPrefixTableBase
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            ' Validate the Partition
            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            ' Validate the Partition
            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxIndividualAssetReference(ByVal PartitionValue As Integer) As ULong
            ' The shift count must stay below 63 for 1L << n to equal 2^n as a positive Long. Here
            ' n is the asset field's width minus the table's prefix width for this partition.
            Return CULng(1L << GetIndividualAssetReferenceNumBits(PartitionValue)) - GIAI96.ItemTableBase
        End Function

        Public Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            ' Validate the Partition
            VerifyPartitionValueIsInRange(PartitionValue)

            ' The prefix and asset reference share one fixed bit budget. Every bit a partition
            ' gives to the prefix is taken from the asset reference.
            Return EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._INDIVIDUALASSETREFERENCE_INDEX).NumBits - _
                   CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
            ' Validate the Partition
            VerifyPartitionValueIsInRange(PartitionValue)

            ' Digits are traded the same way as bits. A longer prefix leaves fewer asset reference
            ' digits.
            Return EpcTDS13NumOfDigits(EpcTDS13Table(EncodingSchemeValue.GIAI_96)(EPCTag._INDIVIDUALASSETREFERENCE_INDEX).NumBits) - _
                   CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

#Region "EncodingScheme and UriTagType Get-only Properties"

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EPCTag.EncodingScheme(EncodingSchemeValue.GIAI_96)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return EPCTag.EnumTypeToURITypeString(EncodingSchemeValue.GIAI_96)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return EPCTag.UriPureIdType(EncodingSchemeValue.GIAI_96)
            End Get
        End Property

#End Region

#Region "Internal Implementation Interfaces for RenleTro.RFID.EPCglobal.TDS Namespace Use Only"

        ''' <summary>
        ''' A prefix of 7 digits gives MaxCompanyPrefixDigits - 7. A result below 0 or above 255
        ''' makes CByte throw OverflowException, not EPCFieldOutOfRangeException.
        ''' </summary>
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            Return CByte(GIAI96.MaxCompanyPrefixDigits - CompanyPrefixLength)
        End Function

        ''' <summary>
        ''' Every shared helper calls this before indexing the partition tables, so a bad partition
        ''' is reported as EPCFieldOutOfRangeException rather than IndexOutOfRangeException.
        ''' </summary>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' Validate the Partition Value
            If PartitionValue < GIAI96.MinPartitionValue Or _
               GIAI96.MaxPartitionValue < PartitionValue Then
                ' The reported limits are the class constants, not the bounds of the partition
                ' tables.
                Throw New EPCFieldOutOfRangeException(EPCTag.EncodingScheme(EncodingSchemeValue.GIAI_96), _
                                                      EpcTDS13URNTable(EPCTag.EnumTypeToURITypeString(EncodingSchemeValue.GIAI_96))(EPCTag._PARTITION_INDEX), _
                                                      PartitionValue, _
                                                      GIAI96.MinPartitionValue, _
                                                      GIAI96.MaxPartitionValue)
            End If
        End Sub

#End Region

    End Class
End Namespace
