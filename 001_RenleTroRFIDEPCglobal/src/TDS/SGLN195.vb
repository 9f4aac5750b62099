Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Math
Imports RenleTro.RFID.EPCglobal.EPCEncoding
Imports RenleTro.RFID.EPCglobal.EPCTag
Imports RenleTro.RFID.EPCglobal.EPCMemory

Namespace TDS

    ''' <summary>
    ''' A class that represents a Serialized Global Location Number (SGLN) EPC Tag.
    ''' </summary>
    ''' 
    <CLSCompliant(False)> _
    Public Class SGLN195
        Inherits EPCTag

        ' We need a table to get the number of bits that will respresent the company prefix
        Private Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = {40, 37, 34, 30, 27, 24, 20}

        ' We need a table to get the company prefix length
        Private Shared ReadOnly CompanyPrefixLengthTable As Integer() = {12, 11, 10, 9, 8, 7, 6}

#Region "Constructors"
        ''' <summary>
        ''' Constructor for making a SGLN-195 EPC Tag.
        ''' </summary>
        ''' <param name="FilterValue">
        ''' The Filter Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 and 7, inclusive.
        ''' </param>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <param name="CompanyPrefix">
        ''' The Company Prefix to use for the EPC Tag. This is an unsigned integer whose value represents a Global Location Number (Company Prefix).
        ''' This value is a GS1 Company Prefix and sometimes referred to as the GLN Prefix. This value is needed when creating the URI.
        ''' </param>
        ''' <param name="LocationReference">
        ''' The Location Reference to use for the EPC Tag. This is an unsigned integer whose value represents a Location Reference "number". 
        ''' </param>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong)
            MyBase.New(EncodingBitLength, 0)

            Me.FilterValue = FilterValue
            ' The partition has to be set before Company Prefix and Location Reference. Their bit
            ' positions and maximums are read from the current partition, and a later partition
            ' change would reset both to zero.
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            ' An empty string fails IsValidExtensionComponent, which requires 1 to 13 characters,
            ' so this constructor stores a one-character "0".
            Me.ExtensionComponent = "0"
        End Sub

        ''' <summary>
        ''' Constructor for making a SGLN-195 EPC Tag.
        ''' </summary>
        ''' <param name="FilterValue">
        ''' The Filter Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 and 7, inclusive.
        ''' </param>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <param name="CompanyPrefix">
        ''' The Company Prefix to use for the EPC Tag. This is an unsigned integer whose value represents a Global Location Number (Company Prefix).
        ''' This value is a GS1 Company Prefix and sometimes referred to as the GLN Prefix. This value is needed when creating the URI.
        ''' </param>
        ''' <param name="LocationReference">
        ''' The Location Reference to use for the EPC Tag. This is an unsigned integer whose value represents a Location Reference "number".
        ''' </param>
        ''' <param name="ExtensionComponent">
        ''' The Extension Component to use for the EPC Tag. This is a string containing uppercase letters, numbers and certain symbols. The entire component 
        ''' must be less than 13 bytes (104 bits).
        ''' </param>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong, ByVal ExtensionComponent As String)
            MyBase.New(EncodingBitLength, 0)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            Me.ExtensionComponent = ExtensionComponent
        End Sub

        ''' <summary>
        ''' Builds the tag from a Gen2 protocol-control word and data words read off a tag. It goes
        ''' through InitEPCTag instead of the property setters.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
            InitEPCTag(EncodingBitLength, Gen2PC, EPCData, 0)
        End Sub
#End Region

#Region "Fields"
        ''' <summary>
        ''' The Filter Value used for the EPC Tag. This must be an integer that represents a 3-bit value between 0 and 7, inclusive.
        ''' </summary>
        ''' <returns></returns>
        Public Property FilterValue() As Byte
            Get
                Return CByte(GetEPCField(EncodingField.FilterValue))
            End Get
            Set(ByVal Value As Byte)
                SetEPCField(EncodingField.FilterValue, , , , , Value)
            End Set
        End Property

        ''' <summary>
        ''' The Partition Value used for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' Note that when this value is set, it invalidates any previous values of the Company Prefix or Location Reference since
        ''' the number of bits used for each is directly related to this value. 
        ''' </remarks>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(GetEPCField(EncodingField.PartitionValue))
            End Get
            Protected Set(ByVal Value As Byte)
                ' Returning early keeps the current Company Prefix and Location Reference when the
                ' partition does not actually change. Any real change wipes both, because their
                ' bit widths and digit counts all follow from the partition.
                If Value = Me.PartitionValue Then
                    Exit Property
                End If
                ' These two are cleared while the old partition is still in place, so the zeroes
                ' go over the old bit layout. Only after that is the new partition written. If the
                ' order were reversed, the clears would use the new widths and could leave stale
                ' bits from the old layout.
                Me.CompanyPrefix = 0UL
                Me.LocationReference = 0UL
                SetEPCField(EncodingField.PartitionValue, , , , , Value)
            End Set
        End Property

        ''' <summary>
        ''' The Company Prefix used for the EPC Tag. This is an unsigned integer whose value represents a Global Location Number (Company Prefix).
        ''' This value is a GS1 Company Prefix and sometimes referred to as the GLN Prefix.
        ''' </summary>
        ''' <returns></returns>
        Public Property CompanyPrefix() As ULong
            Get
                Return GetEPCField(EncodingField.CompanyPrefix, EncodingBitLength - 1, EncodingBitLength - CompanyPrefixNumBits, 0, MaxCompanyPrefix)
            End Get
            Set(ByVal Value As ULong)
                ' The bit positions and the maximum are worked out from the current partition each
                ' time, so this depends on PartitionValue already being set.
                SetEPCField(EncodingField.CompanyPrefix, EncodingBitLength - 1, EncodingBitLength - CompanyPrefixNumBits, 0, MaxCompanyPrefix, Value)
            End Set
        End Property

        ''' <summary>
        ''' The Location Reference used for the EPC Tag. This is an unsigned integer whose value represents a Location Reference "number".
        ''' </summary>
        ''' <returns></returns>
        Public Property LocationReference() As ULong
            Get
                Return GetEPCField(EncodingField.LocationReference, EncodingBitLength - 1 - CompanyPrefixNumBits, EncodingBitLength - CompanyPrefixNumBits - LocationReferenceNumBits, 0, MaxLocationReference)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField(EncodingField.LocationReference, EncodingBitLength - 1 - CompanyPrefixNumBits, EncodingBitLength - CompanyPrefixNumBits - LocationReferenceNumBits, 0, MaxLocationReference, Value)
            End Set
        End Property

        ''' <summary>
        ''' The Extension Component used for the EPC Tag. This is a string containing uppercase letters, numbers and certain symbols.
        ''' </summary>
        ''' <returns></returns>
        Public Property ExtensionComponent() As String
            Get
                Return GetEPCField(EncodingField.ExtensionComponent, , , , AddressOf DecodeExtensionComponent)
            End Get
            Set(ByVal Value As String)
                SetEPCField(EncodingField.ExtensionComponent, , , , AddressOf EncodeExtensionComponent, Value)
            End Set
        End Property

#Region "Properties That Are Not Directly Set"
        ''' <summary>
        ''' The maximum value the Company Prefix can have. This value changes according to the current Partition Value set.
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                Return GetMaxCompanyPrefix(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Company Prefix. This is is directly related to the Partition Value.
        ''' </summary>
        ''' 
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GetCompanyPrefixNumBits(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of characters the Company Prefix has. The characters represent the decimal numerals 0 through 9. The number of characters the Company Prefix
        ''' has is not to be confused with the number of bits it uses. For that use CompanyPrefixNumBits.
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GetCompanyPrefixLength(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The maximum value the Location Reference can have. This value changes according to the current Partition Value set.
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Public ReadOnly Property MaxLocationReference() As ULong
            Get
                Return GetMaxLocationReference(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Location Reference. This is is directly related to the Partition Value.
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Public ReadOnly Property LocationReferenceNumBits() As Integer
            Get
                Return GetLocationReferenceNumBits(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of characters the Location Reference has. The characters represent the decimal numerals 0 through 9. The number of characters the Location Reference
        ''' has is not to be confused with the number of bits it uses. For that use LocationReferenceNumBits.
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Public ReadOnly Property LocationReferenceLength() As Integer
            Get
                Return GetLocationReferenceLength(PartitionValue)
            End Get
        End Property

#End Region
#End Region

        ''' <summary>
        ''' Gets a list of the values that identify this EPC Tag.
        ''' </summary>
        ''' <returns>
        ''' A string that contains the Filter Value, Company Prefix, Location Reference and Extension Component.
        ''' </returns>
        Public Overrides Function GetEncodingString() As String
            ' The filter value comes first, followed by the same fields that GetGS1IdString
            ' produces, joined by CDataDelimiter.
            Return Me.FilterValue.ToString() & CDataDelimiter & Me.GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String
            Dim prefixLength As Integer = Me.CompanyPrefixLength
            ' The digit counts passed to the format always add up to 12. For example, partition 5
            ' gives 7 prefix digits and 5 reference digits.
            Dim refLength As Integer = 12 - Me.CompanyPrefixLength

            ' Add company prefix
            Dim Result As String = Me.CompanyPrefix.ToString(CDataFormat & prefixLength.ToString()) & CDataDelimiter

            ' Add location reference if its length is not 0
            If refLength > 0 Then
                Result &= Me.LocationReference.ToString(CDataFormat & refLength.ToString())
            End If

            ' Add extension
            Return Result & CDataDelimiter & Me.ExtensionComponent

        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' TryCast turns any object that is not an EPCEncoding into Nothing before it is
            ' compared.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As SGLN195) As Integer
            Return Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As SGLN195) As Boolean
            ' Two tags are equal only when the shared Compare reports CompareResult.Equal for
            ' them.
            Return (Compare(Me, other) = CompareResult.Equal)
        End Function

        ''' <summary>
        ''' Shared comparison function for EPC Encodings. Returns -1 if v1 is less than v2. Returns 1 if v1 is greater than v2. Returns 0 if they are equal.
        ''' </summary>
        ''' <param name="v1">The first EPC Encoding to compare.</param>
        ''' <param name="v2">The second EPC Encoding to compare.</param>
        ''' <returns></returns>
        ''' 
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' <summary>
        ''' Parses a URI to create an EPC Tag.
        ''' </summary>
        ''' <param name="Uri">
        ''' The URI to parse.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' Anything that does not match the SGLN-195 URI pattern is rejected with
            ' EPCUriInvalidException before any splitting is done.
            If Regex.Match(Uri, SGLN195UriMatchString).Success Then
                Dim s As String() = Uri.Split(":"c)
                ' The fifth colon-separated part holds the dotted fields
                ' filter.prefix.reference.extension, in that order.
                Dim Parts As String() = s(4).Split("."c)
                Dim pval As Byte = CByte(Parts(0))
                ' The partition comes from how many digits the prefix has in the URI, leading
                ' zeros included. For example, a 7-digit prefix gives 12 - 7 = 5. A prefix longer
                ' than 12 digits makes the value negative, and CByte then throws an
                ' OverflowException.
                Dim pvallen As Byte = LookupPartitionValue(Parts(1).Length)
                Dim cp As ULong = CULng(Parts(1))
                Dim lp As ULong
                ' An empty location reference means a 12-digit prefix (partition 0), where the
                ' reference takes no digits. It is stored as zero.
                If Parts(2) = "" Then
                    lp = 0UL
                Else
                    lp = CULng(Parts(2))
                End If
                Dim ec As String = Parts(3)

                ' The parsed filter, the derived partition and the extension all pass through the
                ' property setters, which check each one against its range.
                Return New SGLN195(pval, pvallen, cp, lp, ec)

            Else
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
        End Function

#Region "Encoding Utility Functions"
        ''' <summary>
        ''' Gets the maximum value the Company Prefix can have based on the Partition Value for this type of EPC.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Math.Pow returns a Double. Powers of ten up to 10^12 are exact in a Double, so the
            ' conversion loses nothing. For example, partition 5 gives 9999999.
            Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' This gets the number of bits that will represent the company prefix of the EPC code based on the
        ''' Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' The Company Prefix Num Bits
        ''' 
        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            ' The range check comes before the table lookup, so a bad partition raises the EPC
            ' range exception instead of an IndexOutOfRangeException.
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' This gets the length of the company prefix ID based on the Partition Value. If the Partition Value is 5,
        ''' then the company prefix will be an ID of 7 characters (numerals from 0 to 9) long and will use 24 bits.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' The Company Prefix ID Length
        ''' 
        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Gets the maximum value the Location Reference can have based on the Partition Value for this type of EPC.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
            ' With 0 reference digits (partition 0) this is 10^0 - 1 = 0, so zero is the only
            ' allowed reference. With partition 5 it is 99999.
            Return CULng(Math.Pow(10, GetLocationReferenceLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' This gets the number of bits that will represent the location reference of the EPC code. This 
        ''' number changes based on the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' The Location Reference Num Bits
        '''
        Public Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Company Prefix and Location Reference share 41 bits between them. For example,
            ' partition 5 gives the prefix 24 bits and leaves 41 - 24 = 17 for the reference.
            Return 41 - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' This gets the length of the location reference ID.
        ''' </summary>
        ''' <param name="PartitionValue">
        ''' The Partition Value to use for the EPC Tag. This must be an integer that represents a 3-bit value between 0 (dec 0) and 6 (dec 6), inclusive.
        ''' </param>
        ''' <returns></returns>
        ''' The Location Reference Length
        ''' 
        Public Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Company Prefix and Location Reference share 12 decimal digits between them. For
            ' example, partition 5 gives 12 - 7 = 5 reference digits, and partition 0 gives none.
            Return 12 - CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Checks if the Extension Component is a valid one for this EPC type.
        ''' </summary>
        ''' <param name="ExtensionComponent">
        ''' The extension component of the EPC Tag.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function IsValidExtensionComponent(ByVal ExtensionComponent As String) As Boolean
            ' AndAlso skips the length test when the characters are already invalid. A valid value
            ' has 1 to 13 characters.
            Return IsValidGS1Alphanum(ExtensionComponent) AndAlso ((1 <= ExtensionComponent.Length) And (ExtensionComponent.Length <= 13))
        End Function

        ''' <summary>
        ''' This is shared function used by the ExtensionComponent property to encode the value for the extension component into the EPC tag.
        ''' </summary>
        ''' <param name="ExtensionComponent">
        ''' The Extension Component to encode.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function EncodeExtensionComponent(ByVal ExtensionComponent As String) As Byte()

            ' The value is trimmed before validation, so leading or trailing spaces do not count
            ' toward the 13-character limit or the character check.
            ExtensionComponent = ExtensionComponent.Trim()

            If Not IsValidExtensionComponent(ExtensionComponent) Then
                Throw New EPCFieldInvalidException(EncodingScheme, EncodingField.ExtensionComponent, ExtensionComponent)
            End If

            Dim result As Byte() = EncodeGS1Alphanum(ExtensionComponent)
            ' ReDim Preserve fixes the length at 13 bytes. Shorter encodings are padded with zero
            ' bytes, and any bytes past the 13th are dropped.
            ReDim Preserve result(12)   ' Pad to 104 bits, 13 bytes

            Return result

        End Function

        ''' <summary>
        ''' This is a shared function used by the ExtensionComponent property to decode the extension component from the EPC tag.
        ''' </summary>
        ''' <param name="EncodedExtensionComponent">
        ''' The Extension Component, encoded in a byte array, to decode.
        ''' </param>
        ''' <returns></returns>
        ''' 
        Public Shared Function DecodeExtensionComponent(ByVal EncodedExtensionComponent As Byte()) As String

            Dim result As String

            Try
                result = DecodeGS1Alphanum(EncodedExtensionComponent)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, EncodingField.ExtensionComponent, EncodedExtensionComponent)
            End Try

            ' The decoded text is checked again, so tag memory holding characters or a length that
            ' this scheme does not allow is reported as an invalid field.
            If Not IsValidExtensionComponent(result) Then
                Throw New EPCFieldInvalidException(EncodingScheme, EncodingField.ExtensionComponent, result)
            End If

            Return result

        End Function
#End Region

#Region "Private Code"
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

        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            Return CByte(12 - CompanyPrefixLength)
        End Function

        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' Seven is a legal 3-bit number, but both tables have only seven entries (0 to 6). The
            ' value is therefore rejected here rather than causing an out-of-range array index.
            If (PartitionValue < 0 Or PartitionValue > 6) Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, EncodingField.PartitionValue, PartitionValue, CByte(0), CByte(6))
            End If
        End Sub
#End Region

    End Class

End Namespace
