Imports System.Text.RegularExpressions
Namespace TDS

#Region "GSRN-96"

''' <summary>
''' Class for the 96-bit GS1 GSRN EPC Encoding.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Partial Public Class GSRN96
    Inherits EPCTag
#Region "EPC Field Constructors"
    ''' <summary>
    ''' Creates a new 96-bit GSRN tag.
    ''' </summary>
    ''' <param name="FilterValue">3-bit Filter value</param>
    ''' <param name="PartitionValue">3-bit Partiton value</param>
    ''' <param name="CompanyPrefix">40-bit binary Company Prefix</param>
    ''' <param name="ServiceReference">Service Reference value</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, ByVal ServiceReference As ULong)
        MyBase.New(EncodingLength, Header)

        Me.FilterValue = FilterValue
        ' This must come before CompanyPrefix and ServiceReference. A partition change clears
        ' both, and their bit positions and maximums are computed from the partition value.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ServiceReference = ServiceReference
        ' The Unallocated range is 0 to 0, so 0 is the only value it accepts.
        Me.Unallocated = 0
    End Sub
#End Region
#Region "Constants"
    ''' <summary>
    ''' Bit layout counted from bit 95: filter 87-85, partition 84-82, Company Prefix from bit 81
    ''' for 40 down to 20 bits, Service Reference below it down to bit 24, and Unallocated 23-0.
    ''' Bits 95-88 belong to no field here, which leaves eight bits, the width of Header.
    ''' </summary>
    Public Const EncodingLength As Integer = 96
    Public Const Header As Byte = &H2D

#End Region
#Region "EPC Fields and property access methods"
    ''' <summary>
    ''' Gets or sets the value for the 3-bit Filter Value EPC field.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FilterValue() As Byte
        Get
            Return CByte(GetEPCField("Filter Value", 87, 85, 0UL, 7UL))
        End Get
        Set(ByVal Value As Byte)
            SetEPCField("Filter Value", 87, 85, 0UL, 7UL, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value for the 3-bit Partition Value EPC field.
    ''' The Company Prefix and Service Reference will be reset if a new value is assigned to this property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(GetEPCField("Partition Value", 84, 82, 0UL, 6UL))
        End Get
        Protected Set(ByVal value As Byte)
            ' Company Prefix and Service Reference together always span bits 81 to 24, whatever
            ' the partition, so zeroing both clears that whole span. Values split under the old
            ' partition would mean nothing under the new one. An unchanged value clears nothing.
            ' The setter is Protected, so public callers fix the partition only through the
            ' constructor.
            If value <> PartitionValue Then
                ' The assignment of a different value for the partition value 
                ' wipes out the values of the other EPC fields for this encoding.
                CompanyPrefix = 0
                ServiceReference = 0
                SetEPCField("Partition Value", 84, 82, 0UL, 6UL, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Company Prefix EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompanyPrefix() As ULong
        Get
            ' Occupies CompanyPrefixNumBits bits ending at bit 82 minus that width. Example:
            ' partition 5 gives 24 bits at 81 to 58, holding 0 to 9,999,999.
            Return GetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Service Reference EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ServiceReference() As ULong
        Get
            ' Starts right below the Company Prefix and always ends at bit 24. Example: partition
            ' 5 puts it at bits 57 to 24, 34 bits.
            Return GetEPCField("Service Reference", 81 - CompanyPrefixNumBits, 24, 0UL, MaxServiceReference)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Service Reference", 81 - CompanyPrefixNumBits, 24, 0UL, MaxServiceReference, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the value for the Unallocated EPC field, which is always 0.
    ''' This field has a fixed length of 24 bits.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Unallocated() As ULong
        Get
            ' Fixed at bits 23 to 0 for every partition; the range 0 to 0 admits only zero.
            Return GetEPCField("Unallocated", 23, 0, 0UL, 0UL)
        End Get
        Protected Set(ByVal value As ULong)
            SetEPCField("Unallocated", 23, 0, 0UL, 0UL, value)
        End Set
    End Property

#End Region
#Region "EPC Field Properties and Methods, specific to this EPC tag encoding"
    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            ' These derived values are recomputed from the stored partition on every read, so they
            ' follow any partition change.
            Return GetMaxCompanyPrefix(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Service Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxServiceReference() As ULong
        Get
            Return GetMaxServiceReference(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Service Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceReferenceNumBits() As Integer
        Get
            Return GetServiceReferenceNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Service Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceReferenceLength() As Integer
        Get
            Return GetServiceReferenceLength(PartitionValue)
        End Get
    End Property
#End Region
#Region "EPC Encoding properties and methods that override the EPCTag class members"
    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:tag: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString & "." & GetGS1IdString()
    End Function

    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:id: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class as an EPC ID URI.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetGS1IdString() As String
        Dim LeftFields, RightDigits As Integer, Result As String, Temp As ULong

        LeftFields = CompanyPrefixLength
        ' Equals GetServiceReferenceLength for the current partition.
        RightDigits = TotalDataDigits - CompanyPrefixLength

        ' The "D" format pads with leading zeros to the digit count, so a Company Prefix of 614141
        ' at partition 5 (7 digits) is written as 0614141. ParseEPCTagUri takes the partition from
        ' that digit count, so the padding is needed to read the tag back.
        Result = Me.CompanyPrefix.ToString("D" & LeftFields.ToString) & "."
        Temp = Me.ServiceReference
        Result += Temp.ToString("D" & RightDigits.ToString)

        Return Result
    End Function
#End Region
#Region "Additional EPC Encoding static methods to process the Encoding String"
    ''' <summary>
    ''' Parse a 96-bit GSRN tag from an EPC Tag URI.
    ''' </summary>
    ''' <param name="Uri">String containing the EPC Tag URI of a properly formatted 96-bit GSRN tag.</param>
    ''' <returns>Returns this class object based upon the parsed EPC Tag URI.</returns>
    ''' <remarks></remarks>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            ' Splitting on ':' puts the field list at index 4 of urn:epc:tag:<scheme>:<fields>.
            ' Splitting that on '.' gives filter, Company Prefix and Service Reference, in that
            ' order.
            Dim FId As String() = Uri.Split(":")
            Dim FId96 As String() = FId(4).Split(".")
            Dim Filter, Partition As Byte, Cp_, Sr As ULong
            ' Strings become Byte and ULong through implicit Visual Basic conversion; a
            ' non-numeric or too large value throws here.
            Filter = FId96(0)

            ' The partition follows from how many Company Prefix digits there are, leading zeros
            ' included, not from the numeric value.
            Partition = LookupPartitionValue(FId96(1).Length) ' This is checked by the regexp pattern

            Cp_ = FId96(1)
            Sr = FId96(2)

            ' The constructor sets the partition before the other fields, so the parsed values are
            ' not cleared by it.
            Return New GSRN96(Filter, Partition, Cp_, Sr)
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Company Prefix value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' Computed through Double as 10 to the digit count, minus 1. Partition 0 gives 10^12 - 1 =
        ' 999,999,999,999, well inside the range Double holds exactly.
        Return CULng(System.Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Company Prefix EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        ' The range check runs first, so a bad partition is reported as
        ' EPCFieldOutOfRangeException naming the Partition Value field.
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Service Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Service Reference value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Service Reference EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxServiceReference(ByVal PartitionValue As Integer) As ULong
        Return CULng(System.Math.Pow(10, GetServiceReferenceLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Service Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Service Reference EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServiceReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Whatever TotalDataBits the Company Prefix does not take goes to the Service Reference,
        ' so the two widths always add up to TotalDataBits.
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Service Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServiceReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Likewise, the two digit counts always add up to TotalDataDigits.
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function
#End Region
#Region "Class Initialization"
    ''' <summary>
    ''' Creates a new instance of this class from data read from an RFID tag.
    ''' </summary>
    ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
    ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
    ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
        InitEPCTag(EncodingLength, Gen2PC, EPCData, Header)
    End Sub
#End Region
#Region "Private and Protected methods" 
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
    ''' Returns the paritition value, given the number of decimal digits for the Company Prefix EPC field.
    ''' </summary>
    ''' <param name="CompanyPrefixLength">Number of decimal digits in the Company Prefix EPC field.</param>
    ''' <returns>Partition value based on the number of decimal digits in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Inverse of CompanyPrefixLengthTable: 12 digits gives partition 0, 7 gives 5, 6 gives 6.
        Return 12 - CompanyPrefixLength
    End Function

    ''' <summary>
    ''' Tests whether or not a given 3-bit partition value is in the range of allowed values.
    ''' </summary>
    ''' <param name="PartitionValue">Value to test.</param>
    ''' <remarks></remarks>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' The parameter is Integer, so negative values are rejected here too. The exception
        ' reports the allowed range MinPartitionValue to MaxPartitionValue.
        If (PartitionValue < 0) Or (PartitionValue > MaxPartitionValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer
        ' Any object that is not an EPCEncoding is passed on as Nothing.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Function CompareTo(ByVal other As GSRN96) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As GSRN96) As Boolean
        ' This is an overload, not an override. Equals(Object) and GetHashCode keep the base
        ' behaviour, so collections that call those do not use this comparison.
        Return Compare(Me, other) = 0
    End Function

    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        ' Shared and typed on EPCEncoding, so it compares tags of any encoding through
        ' EPCMemory.Compare, not only GSRN96.
        Return EPCMemory.Compare(v1, v2)
    End Function
End Class

#End Region
#Region "GRAI-96"
''' <summary>
''' Class for the 96-bit GS1 GRAI EPC Encoding.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Partial Public Class GRAI96
    Inherits EPCTag
#Region "EPC Field Constructors"
    ''' <summary>
    ''' Creates a new 96-bit GRAI tag.
    ''' </summary>
    ''' <param name="FilterValue">3-bit Filter value</param>
    ''' <param name="PartitionValue">3-bit Partiton value</param>
    ''' <param name="CompanyPrefix">40-bit binary GS1 Company Prefix</param>
    ''' <param name="AssetType">Asset Type value</param>
    ''' <param name="SerialNumber">38-bit private serial number</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, ByVal AssetType As ULong, ByVal SerialNumber As ULong)
        MyBase.New(EncodingLength, Header)

        Me.FilterValue = FilterValue
        ' This must come before CompanyPrefix and AssetType, because a partition change clears
        ' both and their widths come from it.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.AssetType = AssetType
        Me.SerialNumber = SerialNumber
    End Sub
#End Region
#Region "Constants"
    Public Const EncodingLength As Integer = 96
    ''' <summary>
    ''' Bit layout: filter 87-85, partition 84-82, Company Prefix from bit 81 for 40 down to 20
    ''' bits, and Asset Type below it down to bit 38. Serial Number takes bits 37-0, 38 bits,
    ''' whatever the partition.
    ''' </summary>
    Public Const Header As Byte = &H33

    ''' <summary>
    ''' Indexed by partition 0 to 6 and kept in step with the bit table above. Entry 0 gives the
    ''' Company Prefix every data digit.
    ''' </summary>
    Private Shared ReadOnly CompanyPrefixLengthTable As Integer() = {TotalDataDigits, 11, 10, 9, 8, 7, 6}
#End Region
#Region "EPC Fields and property access methods"
    ''' <summary>
    ''' Gets or sets the value for the 3-bit Filter Value EPC field.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FilterValue() As Byte
        Get
            Return CByte(MyBase.GetEPCField("Filter Value", 87, 85, 0UL, 7UL))
        End Get
        Set(ByVal Value As Byte)
            MyBase.SetEPCField("Filter Value", 87, 85, 0UL, 7UL, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value for the 3-bit Partition Value EPC field.
    ''' The Company Prefix and Asset Type will be reset if a new value is assigned to this property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(MyBase.GetEPCField("Partition Value", 84, 82, 0UL, 6UL))
        End Get
        Protected Set(ByVal value As Byte)
            If value <> PartitionValue Then
                ' The assignment of a different value for the partition value 
                ' wipes out the values of the other EPC fields for this encoding.
                CompanyPrefix = 0
                ' Company Prefix and Asset Type together span bits 81 to 38 for every partition,
                ' so this clears that span. Serial Number, at fixed bits 37-0, keeps its value.
                AssetType = 0
                MyBase.SetEPCField("Partition Value", 84, 82, 0UL, 6UL, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Company Prefix EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompanyPrefix() As ULong
        Get
            ' Example: partition 0 puts it at bits 81 to 42, leaving Asset Type only bits 41 to
            ' 38. Partition 6 puts it at 81 to 62.
            Return MyBase.GetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            MyBase.SetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Asset Type EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value part of the EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AssetType() As ULong
        Get
            ' Always ends at bit 38, so its width is whatever the Company Prefix leaves above
            ' that.
            Return MyBase.GetEPCField("Asset Type", 81 - CompanyPrefixNumBits, 38, 0UL, MaxAssetType)
        End Get
        Set(ByVal value As ULong)
            MyBase.SetEPCField("Asset Type", 81 - CompanyPrefixNumBits, 38, 0UL, MaxAssetType, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Serial Number EPC field.
    ''' </summary>
    ''' <value>Decimal value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SerialNumber() As ULong
        Get
            Return MyBase.GetEPCField("Serial Number", 37, 0, 0UL, MaxSerialNumber)
        End Get
        Set(ByVal value As ULong)
            MyBase.SetEPCField("Serial Number", 37, 0, 0UL, MaxSerialNumber, value)
        End Set
    End Property

#End Region
#Region "EPC Field Properties and Methods, specific to this EPC tag encoding"
    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Asset Type 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxAssetType() As ULong
        Get
            Return GetMaxAssetType(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Asset Type 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AssetTypeNumBits() As Integer
        Get
            Return GetAssetTypeNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Asset Type 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AssetTypeLength() As Integer
        Get
            Return GetAssetTypeLength(PartitionValue)
        End Get
    End Property
#End Region
#Region "EPC Encoding properties and methods that override the EPCTag class members"
    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:tag: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString & "." & GetGS1IdString()
    End Function

    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:id: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class as an EPC ID URI.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetGS1IdString() As String
        Dim LeftFields, RightDigits As Integer, Result As String

        LeftFields = CompanyPrefixLength
        RightDigits = TotalDataDigits - CompanyPrefixLength

        Result = Me.CompanyPrefix.ToString("D" & LeftFields.ToString) & "."
        ' When RightDigits is 0, nothing is written between the dots, giving "prefix..serial".
        ' ParseEPCTagUri reads that empty field back as 0.
        If RightDigits > 0 Then
            Result += Me.AssetType.ToString("D" & RightDigits.ToString)
        End If
        ' Serial Number is written without padding, unlike the two fields before it.
        Result = Result & "." & Me.SerialNumber.ToString

        Return Result
    End Function
#End Region
#Region "Additional EPC Encoding static methods to process the Encoding String"

    ''' <summary>
    ''' Parse a 96-bit GRAI tag from an EPC Tag URI.
    ''' </summary>
    ''' <param name="Uri">String containing the EPC Tag URI of a properly formatted 96-bit GRAI tag.</param>
    ''' <returns>Returns this class object based upon the parsed EPC Tag URI.</returns>
    ''' <remarks></remarks>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            Dim FId As String() = Uri.Split(":")
            Dim FId96 As String() = FId(4).Split(".")
            Dim Filter, Partition As Byte, Cp_, At_, Sn As ULong
            Filter = FId96(0)

            Partition = LookupPartitionValue(FId96(1).Length) ' This is checked by the regexp pattern

            Cp_ = FId96(1)
            ' An empty Asset Type field, as GetGS1IdString writes it when there are no digits, is
            ' read as 0.
            If FId96(2) = "" Then
                At_ = 0UL
            Else
                At_ = FId96(2)
            End If
            Sn = FId96(3)

            Return New GRAI96(Filter, Partition, Cp_, At_, Sn)
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Company Prefix value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        Return CULng(System.Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Company Prefix EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Asset Type 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Asset Type value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Asset Type EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxAssetType(ByVal PartitionValue As Integer) As ULong
        ' At partition 0 the Company Prefix takes all TotalDataDigits digits, so the Asset Type
        ' length is 0. 10^0 - 1 then leaves 0 as the only allowed value.
        Return CULng(System.Math.Pow(10, GetAssetTypeLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Asset Type 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Asset Type EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAssetTypeNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Asset Type 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAssetTypeLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

#End Region
#Region "Class Initialization and Properties that override the EPCTag class members"
    ''' <summary>
    ''' Creates a new instance of this class from data read from an RFID tag.
    ''' </summary>
    ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
    ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
    ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
        InitEPCTag(EncodingLength, Gen2PC, EPCData, Header)
    End Sub
#End Region
#Region "Private and Protected methods"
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
    ''' Returns the paritition value, given the number of decimal digits for the Company Prefix EPC field.
    ''' </summary>
    ''' <param name="CompanyPrefixLength">Number of decimal digits in the Company Prefix EPC field.</param>
    ''' <returns>Partition value based on the number of decimal digits in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Inverse of CompanyPrefixLengthTable: all TotalDataDigits digits gives partition 0, 6
        ' digits gives partition 6.
        Return TotalDataDigits - CompanyPrefixLength
    End Function

    ''' <summary>
    ''' Tests whether or not a given 3-bit partition value is in the range of allowed values.
    ''' </summary>
    ''' <param name="PartitionValue">Value to test.</param>
    ''' <remarks></remarks>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        If (PartitionValue < 0) Or (PartitionValue > MaxPartitionValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer
        ' Any object that is not an EPCEncoding is passed on as Nothing.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Function CompareTo(ByVal other As GRAI96) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As GRAI96) As Boolean
        ' This is an overload; Equals(Object) and GetHashCode are not affected by it.
        Return Compare(Me, other) = 0
    End Function

    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
End Class
#End Region
#Region "SGLN-195"

''' <summary>
''' Class for the 195-bit GS1 SGLN EPC Encoding.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Partial Public Class SGLN195
    Inherits EPCTag
#Region "EPC Field Constructors"
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, _
                   ByVal LocationReference As ULong)
        MyBase.New(EncodingLength, Header)

        Me.FilterValue = FilterValue
        ' This must come before CompanyPrefix and LocationReference, because a partition change
        ' clears both.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.LocationReference = LocationReference
        ' An empty string fails IsValidExtensionComponent, which requires 1 to 20 characters, so
        ' this constructor stores a one-character "0".
        ExtensionComponent = "0"
    End Sub

    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, _
                   ByVal LocationReference As ULong, ByVal ExtensionComponent As String)
        MyBase.New(EncodingLength, Header)

        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.LocationReference = LocationReference
        Me.ExtensionComponent = ExtensionComponent
    End Sub
#End Region
#Region "Constants"
    ''' <summary>
    ''' Bit layout of the 195 bits: filter 186-184, partition 183-181, Company Prefix from bit 180
    ''' down, Location Reference down to bit 140, and Extension Component 139-0. That last span is
    ''' 140 bits, 20 characters of 7 bits each, matching MaxExtensionComponentLength.
    ''' </summary>
    Public Const EncodingLength As Integer = 195
    Public Const Header As Byte = &H39
    Public Const MaxExtensionComponentLength As Integer = 20

    Private Shared ReadOnly CompanyPrefixLengthTable As Integer() = {TotalDataDigits, 11, 10, 9, 8, 7, 6}
#End Region
#Region "EPC Fields and property access methods"
    ''' <summary>
    ''' Gets or sets the value for the 3-bit Filter Value EPC field.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FilterValue() As Byte
        Get
            Return CByte(GetEPCField("Filter Value", 186, 184, 0UL, 7UL))
        End Get
        Set(ByVal Value As Byte)
            SetEPCField("Filter Value", 186, 184, 0UL, 7UL, Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value for the 3-bit Partition Value EPC field.
    ''' The Company Prefix and Location Reference will be reset if a new value is assigned to this property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(GetEPCField("Partition Value", 183, 181, 0UL, 6UL))
        End Get
        Protected Set(ByVal value As Byte)
            If value <> PartitionValue Then
                ' The assignment of a different value for the partition value 
                ' wipes out the values of the other EPC fields for this encoding.
                CompanyPrefix = 0
                ' Company Prefix and Location Reference together span bits 180 to 140 for every
                ' partition. The Extension Component at 139-0 is left as it is.
                LocationReference = 0
                SetEPCField("Partition Value", 183, 181, 0UL, 6UL, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Company Prefix EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompanyPrefix() As ULong
        Get
            ' Example: partition 5 puts it at bits 180 to 157, 24 bits.
            Return GetEPCField("Company Prefix", 180, 181 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Company Prefix", 180, 181 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the decimal value for the Location Reference EPC field.
    ''' The partition value determines the number of bits for this field encoding.
    ''' </summary>
    ''' <value>Decimal value part of the EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LocationReference() As ULong
        Get
            Return GetEPCField("Location Reference", 180 - CompanyPrefixNumBits, 140, 0UL, MaxLocationReference)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Location Reference", 180 - CompanyPrefixNumBits, 140, 0UL, MaxLocationReference, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the 20-Character Alphanumeric String for the Extension Component EPC field.
    ''' </summary>
    ''' <value>String value of EPC field.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExtensionComponent() As String
        Get
            ' The 140 bits are read in 7-bit units: 140 / 7 = 20 characters.
            Return GetEPCField("Extension Component", 139, 0, 7, _
                               New MultiCharacterDecoderDelegate(AddressOf DecodeExtensionComponent))
        End Get
        Set(ByVal value As String)
            ' Goes through EncodeExtensionComponent, which trims, validates and sizes the value.
            ' An invalid value throws EPCFieldInvalidException.
            SetEPCField("Extension Component", 139, 0, 7, _
                        New MultiCharacterEncoderDelegate(AddressOf EncodeExtensionComponent), value)
        End Set
    End Property

#End Region
#Region "EPC Field Properties and Methods, specific to this EPC tag encoding"
    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Location Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxLocationReference() As ULong
        Get
            Return GetMaxLocationReference(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of bits used to represent the Location Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LocationReferenceNumBits() As Integer
        Get
            Return GetLocationReferenceNumBits(PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of decimal digits in the Location Reference 
    ''' with the current partition value of this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LocationReferenceLength() As Integer
        Get
            Return GetLocationReferenceLength(PartitionValue)
        End Get
    End Property
#End Region
#Region "EPC Encoding properties and methods that override the EPCTag class members"
    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:tag: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString & "." & GetGS1IdString()
    End Function

    ''' <summary>
    ''' Returns the encoding represented by this class as a version of the EPC tag URI
    ''' that goes inside of the urn:epc:id: namespace.
    ''' </summary>
    ''' <returns>String version of this EPCEncoding class as an EPC ID URI.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetGS1IdString() As String
        Dim LeftFields, RightDigits As Integer, Result As String, LR As ULong

        LeftFields = CompanyPrefixLength
        RightDigits = TotalDataDigits - CompanyPrefixLength

        Result = Me.CompanyPrefix.ToString("D" & LeftFields.ToString) & "."
        ' Location Reference is skipped when it has no digits, leaving an empty field that
        ' ParseEPCTagUri reads back as 0.
        If RightDigits > 0 Then
            LR = Me.LocationReference
            Result = Result & LR.ToString("D" & RightDigits.ToString)
        End If
        ' The extension is appended as stored, with no padding.
        Result = Result & "." & Me.ExtensionComponent

        Return Result
    End Function
#End Region
#Region "Additional EPC Encoding static methods to process the Encoding String"

    ''' <summary>
    ''' Parses a 195-bit SGLN tag from the EPC Tag URI.
    ''' </summary>
    ''' <param name="Uri">String containing the EPC Tag URI of a properly formatted 195-bit SGLN tag.</param>
    ''' <returns>Returns this class object based upon the parsed EPC Tag URI.</returns>
    ''' <remarks></remarks>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            Dim FId As String() = Uri.Split(":")
            Dim FId195 As String() = FId(4).Split(".")
            Dim Filter, Partition As Byte, Cp_, Lr As ULong, Ex As String
            Filter = FId195(0)

            Partition = LookupPartitionValue(FId195(1).Length) ' This is checked by the regexp pattern

            Cp_ = FId195(1)
            ' An empty Location Reference field, as GetGS1IdString writes it when there are no
            ' digits, is read as 0.
            If FId195(2) = "" Then
                Lr = 0UL
            Else
                Lr = FId195(2)
            End If
            ' Passed on as text; the constructor's setter trims and validates it.
            Ex = FId195(3)

            Return New SGLN195(Filter, Partition, Cp_, Lr, Ex)
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Company Prefix value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        Return CULng(System.Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Company Prefix EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Company Prefix 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the maximum allowed decimal value for the Location Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose maximum Location Reference value is to be calculated.</param>
    ''' <returns>Largest decimal value that can be encoded in the Location Reference EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
        Return CULng(System.Math.Pow(10, GetLocationReferenceLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Returns the number of bits used to represent the Location Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of bits for the Location Reference EPC field is to be calculated.</param>
    ''' <returns>Number of bits for encoding the EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of decimal digits in the Location Reference 
    ''' with the specified partition value.
    ''' </summary>
    ''' <param name="PartitionValue">Partition Value whose number of 
    ''' decimal digits for the EPC field is to be calculated.</param>
    ''' <returns>Number of decimal digits in this EPC field.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Tests whether the string conforms to the rules for an Extension Component component.
    ''' A properly formated 20-Character Alphanumeric String does NOT have leading or trailing white space.
    ''' Correct: "123"
    ''' Incorrect: "  a  " or "1 23"
    ''' </summary>
    ''' <param name="ExtensionComponent">String to test.</param>
    ''' <returns>Returns True if the string qualifies as an Extension Component component. Returns False otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidExtensionComponent(ByVal ExtensionComponent As String) As Boolean

        ' Character rules are checked first, then length.
        If Not IsValidGS1Alphanum(ExtensionComponent) Then
            Return False
        End If

        ' Only a length outside 1 to MaxExtensionComponentLength reaches Else, so an empty string
        ' returns False.
        If 1 <= ExtensionComponent.Length And _
           ExtensionComponent.Length <= MaxExtensionComponentLength Then
        Else
            Return False
        End If

        Return True
    End Function

    Public Shared Function EncodeExtensionComponent(ByVal ExtensionComponent As String) As Byte()
        ' Trimmed before the check, so surrounding white space is dropped instead of rejected: "
        ' a  " encodes as "a". Inner characters are still left for IsValidGS1Alphanum to judge.
        ' Nothing throws NullReferenceException on Trim.
        ExtensionComponent = ExtensionComponent.Trim()
        If Not IsValidExtensionComponent(ExtensionComponent) Then
            Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component", ExtensionComponent)
        End If

        Dim Bytes As Byte() = EncodeGS1Alphanum(ExtensionComponent)
        ' Sizes the array to exactly MaxExtensionComponentLength entries; any added entries are 0.
        ReDim Preserve Bytes(MaxExtensionComponentLength - 1)

        Return Bytes
    End Function

    Public Shared Function DecodeExtensionComponent(ByVal EncodedExtensionComponent As Byte()) As String
        Dim Result As String

        Try
            ' Any decoder failure is rethrown as EPCFieldInvalidException carrying the raw bytes.
            ' The original exception is not kept.
            Result = DecodeGS1Alphanum(EncodedExtensionComponent)
        Catch ex As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component Encoding", EncodedExtensionComponent)
        End Try

        ' Decoded text must pass the same rules as on encoding, so an empty or over-long result is
        ' rejected.
        If Not IsValidExtensionComponent(Result) Then
            Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component", Result)
        End If

        Return Result
    End Function

#End Region
#Region "Class Initialization and Properties that override the EPCTag class members"
    ''' <summary>
    ''' Creates a new instance of this class from data read from an RFID tag.
    ''' </summary>
    ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
    ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
    ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
        InitEPCTag(EncodingLength, Gen2PC, EPCData, Header)
    End Sub

#End Region
#Region "Private and Protected Methods"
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
    ''' Returns the paritition value, given the number of decimal digits for the Company Prefix EPC field.
    ''' </summary>
    ''' <param name="CompanyPrefixLength">Number of decimal digits in the Company Prefix EPC field.</param>
    ''' <returns>Partition value based on the number of decimal digits in the Company Prefix EPC field.</returns>
    ''' <remarks></remarks>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Inverse of CompanyPrefixLengthTable: all TotalDataDigits digits gives partition 0, 6
        ' digits gives partition 6.
        Return TotalDataDigits - CompanyPrefixLength
    End Function

    ''' <summary>
    ''' Tests whether or not a given 3-bit partition value is in the range of allowed values.
    ''' </summary>
    ''' <param name="PartitionValue">Value to test.</param>
    ''' <remarks></remarks>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        If (PartitionValue < 0) Or (PartitionValue > MaxPartitionValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer
        ' Any object that is not an EPCEncoding is passed on as Nothing.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Function CompareTo(ByVal other As SGLN195) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As SGLN195) As Boolean
        ' This is an overload; Equals(Object) and GetHashCode are not affected by it.
        Return Compare(Me, other) = 0
    End Function

    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
End Class

#End Region

End Namespace
