#Region " Imports "

Imports System.Text

#End Region

Namespace TDS

#Region " Gen 2 Tags "

    ''' -----------------------------------------------------------------------------
    ''' Project	 : MelbeNo.RFID.EPCglobal.TDS
    ''' Class	 : SSCC96
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Represents a 96-bit Gen 2 Serial Shipping Container Code.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <CLSCompliant(False)> _
    Public Class SSCC96 : Inherits EPCTag

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new SSCC96 Object.
        ''' </summary>
        ''' <param name="FilterValue">The 3-bit Filter Value.</param>
        ''' <param name="PartitionValue">The 3-bit Partition Value.</param>
        ''' <param name="CompanyPrefix">The Company Prefix.</param>
        ''' <param name="SerialNumber">The Serial Number.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal SerialNumber As ULong)
            ' Filter and Partition must be set before Company Prefix and Serial Number. The
            ' Partition Value decides where those two fields sit in the bits and how large they
            ' may be, and changing it clears them.
            MyBase.New(96, SSCC96_Header)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.SerialNumber = SerialNumber
            ' None of the other setters touch bits 23..0, so the trailing 24 bits are written as
            ' zero here explicitly.
            Unallocated = 0
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new SSCC96 Object.
        ''' </summary>
        ''' <param name="Gen2PC">The Gen 2 Tag's PC Portion.</param>
        ''' <param name="EPCData">The Gen 2 Tag's 96-bit EPC.</param>
        ''' -----------------------------------------------------------------------------
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' Builds the tag from the PC word and the EPC words read off a tag, with the fixed
            ' 96-bit length and the SSCC-96 header. The field setters are not run on this path.
            InitEPCTag(SSCC96_NumBits, Gen2PC, EPCData, SSCC96_Header)
        End Sub

#End Region

#Region " Properties "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets or Sets the Filter Value.
        ''' </summary>
        ''' <value cref="System.Byte">The Filter Value.</value>
        ''' -----------------------------------------------------------------------------
        Public Property FilterValue() As Byte
            Get
                Return GetEPCField(FilterValue_Name, SSCC96_FilterValue_StartBit, SSCC96_FilterValue_EndBit, 0, FilterValue_Max)
            End Get
            Set(ByVal Value As Byte)
                SetEPCField(FilterValue_Name, SSCC96_FilterValue_StartBit, SSCC96_FilterValue_EndBit, 0, FilterValue_Max, Value)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets or Sets the Partition Value.
        ''' </summary>
        ''' <value cref="System.Byte">The Partition Value.</value>
        ''' -----------------------------------------------------------------------------
        Public Property PartitionValue() As Byte
            Get
                ' Bits 84..82. Three bits can hold 0 to 7, but only 0 to 6 have a layout. The
                ' Company Prefix and Serial Number members throw EPCFieldOutOfRangeException for
                ' any other partition.
                Return GetEPCField(SSCC96_PartitionValue_Name, SSCC96_PartitionValue_StartBit, SSCC96_PartitionValue_EndBit, 0, PartitionValue_Max)
            End Get
            Protected Set(ByVal Value As Byte)
                ' Setting the same partition again is a no-op and leaves the Company Prefix and
                ' Serial Number untouched.
                If Value <> PartitionValue Then
                    ' Both fields are cleared while the old partition is still in force, so the
                    ' bits they cleared match their old positions. Once the partition changes, the
                    ' boundary between them moves, and any old digits would be read back as
                    ' different numbers.
                    Me.CompanyPrefix = 0
                    SerialNumber = 0
                    ' The partition is written last. Writing it first would make the two clears
                    ' above use the new boundary and leave stale bits behind.
                    SetEPCField(SSCC96_PartitionValue_Name, SSCC96_PartitionValue_StartBit, SSCC96_PartitionValue_EndBit, 0, PartitionValue_Max, Value)
                End If
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets or sets the Company Prefix.
        ''' </summary>
        ''' <value cref="System.UInt64">The Company Prefix.</value>
        ''' -----------------------------------------------------------------------------
        Public Property CompanyPrefix() As ULong
            Get
                ' The Company Prefix runs from bit 81 down through CompanyPrefixNumBits bits. For
                ' partition 0 it is 40 bits, bits 81..42. For partition 6 it is 20 bits, bits
                ' 81..62.
                Return GetEPCField(SSCC96_CompanyPrefix_Name, SSCC96_CompanyPrefix_StartBit, SSCC96_CompanyPrefix_StartBit + 1 - CompanyPrefixNumBits, 0, MaxCompanyPrefix)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField(SSCC96_CompanyPrefix_Name, SSCC96_CompanyPrefix_StartBit, SSCC96_CompanyPrefix_StartBit + 1 - CompanyPrefixNumBits, 0, MaxCompanyPrefix, Value)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets or Sets the Serial Number.
        ''' </summary>
        ''' <value cref="System.UInt64">The Serial Number.</value>
        ''' -----------------------------------------------------------------------------
        Public Property SerialNumber() As ULong
            Get
                ' The Serial Number starts just below the Company Prefix and always ends at bit
                ' 24. For partition 0 that is bits 41..24, 18 bits. For partition 6 it is bits
                ' 61..24, 38 bits.
                Return GetEPCField(SSCC96_SerialNumber_Name, SSCC96_CompanyPrefix_StartBit - CompanyPrefixNumBits, SSCC96_SerialNumber_EndBit, 0, MaxSerialNumber)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField(SSCC96_SerialNumber_Name, SSCC96_CompanyPrefix_StartBit - CompanyPrefixNumBits, SSCC96_SerialNumber_EndBit, 0, MaxSerialNumber, Value)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets or Sets the Unallocated space at the end of the SSCC96.
        ''' </summary>
        ''' <value cref="System.UInt64">The Unallocated space</value>
        ''' -----------------------------------------------------------------------------
        Public Property Unallocated() As ULong
            Get
                ' The low 24 bits, 23..0, hold values 0 to 16777215.
                Return GetEPCField(SSCC96_Unallocated_Name, SSCC96_Unallocated_StartBit, SSCC96_Unallocated_EndBit, 0, SSCC96_Unallocated_Max)
            End Get
            Protected Set(ByVal Value As ULong)
                SetEPCField(SSCC96_Unallocated_Name, SSCC96_Unallocated_StartBit, SSCC96_Unallocated_EndBit, 0, SSCC96_Unallocated_Max, Value)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Maximum Company Prefix allowed in the current partition.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                ' This and the members below read the Partition Value currently stored. Raw data
                ' with a partition of 7 makes each of them throw EPCFieldOutOfRangeException.
                Return GetMaxCompanyPrefix(PartitionValue)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the number of bits in the Company Prefix field.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property CompanyPrefixNumBits() As Int32
            Get
                Return GetCompanyPrefixNumBits(PartitionValue)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Length of the Company Prefix field.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property CompanyPrefixLength() As Int32
            Get
                Return GetCompanyPrefixLength(PartitionValue)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Maximum Serial Number allowed in the current partition.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property MaxSerialNumber() As ULong
            Get
                Return GetMaxSerialNumber(PartitionValue)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the number of bits in the Serial Number field.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property SerialNumberNumBits() As Int32
            Get
                Return GetSerialNumberNumBits(PartitionValue)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Length of the Serial Number field.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property SerialNumberLength() As Int32
            Get
                Return GetSerialNumberLength(PartitionValue)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetEncodingString() As String
            ' The result is the Filter Value, the separator, then the string from GetGS1IdString.
            Return String.Concat(FilterValue.ToString, EncodingPartsSeparator, GetGS1IdString())
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetGS1IdString() As String
            ' The two widths always add up to 17 digits. Partition 0 gives a 12-digit Company
            ' Prefix and a 5-digit Serial Number. Partition 6 gives 6 and 11.
            Dim CompanyPrefixMaxLength As Int32 = CompanyPrefixLength
            Dim SerialNumberMaxLength As Int32 = 17 - CompanyPrefixLength
            ' The numeric format string is PaddingCharacter followed by the width, so for
            ' partition 0 the suffixes are "12" and "5".
            Return CompanyPrefix.ToString(String.Concat(PaddingCharacter, CompanyPrefixMaxLength.ToString)) & EncodingPartsSeparator & SerialNumber.ToString(String.Concat(PaddingCharacter, SerialNumberMaxLength.ToString))
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the full SSCC String.
        ''' </summary>
        ''' <returns>The SSCC String.</returns>
        ''' -----------------------------------------------------------------------------
        Public Function GetSSCCString() As String
            Dim CompanyPrefixMaxLength As Int32 = CompanyPrefixLength
            Dim SerialNumberMaxLength As Int32 = 17 - CompanyPrefixLength
            ' The Serial Number is formatted first at its full width so its leading character
            ' exists even when the value is small.
            Dim Work As String = SerialNumber.ToString(String.Concat(PaddingCharacter, SerialNumberMaxLength.ToString))

            ' The first character of the padded Serial Number goes in front of the Company Prefix
            ' and the rest goes after it. With a 12-digit prefix and serial "12345", the result is
            ' "1", then the prefix, then "2345": 17 characters in all. Work always has at least 5
            ' characters, so Substring(1) cannot fail on length.
            Return Work.Substring(0, 1) & CompanyPrefix.ToString(String.Concat(PaddingCharacter, CompanyPrefixMaxLength.ToString)) & Work.Substring(1)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable.CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' An object that is not an EPCEncoding is passed on as Nothing rather than raising an
            ' InvalidCastException.
            Return SSCC96.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable(Of Integer).CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal other As SSCC96) As Integer
            Return SSCC96.Compare(Me, other)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IEquatable(Of Boolean).Equals" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function Equals(ByVal other As SSCC96) As Boolean
            Return SSCC96.Compare(Me, other) = 0
        End Function

#End Region

#Region " Static Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Compares two EPCEncoding objects.
        ''' </summary>
        ''' <param name="v1">The first EPCEncoding object.</param>
        ''' <param name="v2">The second EPCEncoding object.</param>
        ''' <returns>
        ''' "-1" if v1 is less than v2.
        ''' "0" if v1 is equal to v2.
        ''' "1" if v1 is greater than v2.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="EPCTag.ParseEPCTagUri" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' Only a string that matches EPCTagUriRegEx reaches the splitting below. Anything else
            ' throws EPCUriInvalidException, not a parse error.
            If Text.RegularExpressions.Regex.Match(Uri, EPCTagUriRegEx).Success Then
                Dim EPCTagData As String = Uri
                Dim SerialNumber As ULong
                Dim URIParts() As String
                Dim Filter As Byte
                Dim PartitionValue As Byte
                Dim CompanyPrefix As ULong

                ' First split the string by the ':' character, then
                ' take the last portion, then split that by the
                ' '.' character.
                URIParts = EPCTagData.Split(":"c)
                ' Index 4 is the text after the fourth colon. It is split on '.' into Filter,
                ' Company Prefix and Serial Number, in that order.
                Dim Work As String = URIParts(4)
                URIParts = Work.Split("."c)

                Filter = CByte(URIParts(0))
                ' The partition comes from the number of characters in the Company Prefix, not
                ' from its value, so leading zeros count. "0614141" has 7 digits and gives
                ' partition 5. Only lengths 6 to 12 map onto partitions 6 to 0.
                PartitionValue = LookupPartitionValue(URIParts(1).Length)
                CompanyPrefix = CULng(URIParts(1))
                SerialNumber = CULng(URIParts(2))
                ' The values go through the public constructor, so its setter order and range
                ' checks apply to parsed URIs too.
                Return New SSCC96(Filter, PartitionValue, CompanyPrefix, SerialNumber)
            Else
                Throw New EPCUriInvalidException(SSCC96_EncodingScheme, Uri)
            End If
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Maximum Company Prefix value for the specified partition.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Int32) As ULong
            ' Partition 0 gives 10^12 - 1 = 999999999999, which fits in the 40 bits given to it
            ' (2^40 is about 1.1 * 10^12). Math.Pow is exact for these powers of ten.
            Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the number of bits in the Company Prefix.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Int32) As Int32
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Length of the Company Prefix.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Int32) As Int32
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Maximum Serial Number value for the specified partition.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetMaxSerialNumber(ByVal PartitionValue As Int32) As ULong
            ' Partition 0 gives 10^5 - 1 = 99999 in 18 bits. Partition 6 gives 10^11 - 1 in 38
            ' bits, and 2^38 is about 2.7 * 10^11, so the decimal maximum always fits in the bits.
            Return CULng(Math.Pow(10, GetSerialNumberLength(PartitionValue))) - 1UL
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the number of bits in the Serial Number.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetSerialNumberNumBits(ByVal PartitionValue As Int32) As Int32
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Company Prefix and Serial Number share bits 81..24, which is 58 bits. Partition 0
            ' leaves 58 - 40 = 18 bits for the Serial Number.
            Return 58 - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Gets the Length of the Serial Number.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value to query.</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetSerialNumberLength(ByVal PartitionValue As Int32) As Int32
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Company Prefix and Serial Number share 17 decimal digits. Partition 0 leaves 17 - 12
            ' = 5 digits.
            Return 17 - CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

#Region " Overridable Properties "

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' The SSCC-96 Encoding Scheme.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return SSCC96_EncodingScheme
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' The SSCC-96 EPC Tag URI type.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return SSCC96_UriEPCTagType
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' The SSCC Pure Identity URI type.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return SSCC96_UriPureIdType
            End Get
        End Property

#End Region

#Region " Protected Constants "

        Protected Const FilterValue_Name As String = "Filter Value"

        '
        ' SSCC-96 Bit Layout --
        ' 8 bit Header, 3 bit Filter, 3 bit Partition,
        ' 20 - 40 bit Company Prefix, 18 - 38 bit Serial Number, 24 bits Unallocated.
        ' Bit positions are counted from the least significant bit (bit 0);
        ' each field runs from its Start Bit down to its End Bit.
        '
        Protected Const SSCC96_NumBits As Int32 = 96
        Protected Const SSCC96_Header As Byte = 49

        Protected Const FilterValue_Max As Byte = 7

        Protected Const SSCC96_FilterValue_StartBit As Int32 = 87
        Protected Const SSCC96_FilterValue_EndBit As Int32 = 85

        Protected Const SSCC96_Unallocated_NumBits As Int32 = 24
        Protected Const SSCC96_Unallocated_StartBit As Int32 = 23
        Protected Const SSCC96_Unallocated_EndBit As Int32 = 0
        ''' <summary>
        ''' 64 - 24 = 40, and shifting the all-ones value right by 40 leaves 2^24 - 1 = 16777215.
        ''' </summary>
        Protected Const SSCC96_Unallocated_Max As ULong = ULong.MaxValue >> (64 - SSCC96_Unallocated_NumBits)

        Protected Const SSCC96_PartitionValue_StartBit As Int32 = 84
        Protected Const SSCC96_PartitionValue_EndBit As Int32 = 82

        '
        ' The Company Prefix starts on a fixed bit position and the Serial Number
        ' ends on a fixed bit position; the boundary between them is determined
        ' by the value of the Partition bits.
        '
        Protected Const SSCC96_CompanyPrefix_StartBit As Int32 = 81
        ''' <summary>
        ''' Bits 81 to 24 inclusive give the 58 bits split between the two fields.
        ''' </summary>
        Protected Const SSCC96_SerialNumber_EndBit As Int32 = 24

        Protected Const SSCC96_CompanyPrefix_Name As String = "Company Prefix"
        Protected Const SSCC96_PartitionValue_Name As String = "Partition Value"
        Protected Const SSCC96_SerialNumber_Name As String = "Serial Number"
        Protected Const SSCC96_Unallocated_Name As String = "Unallocated"

#End Region

#Region " Protected Static Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Looks up the appropriate Partition Value for the given Company Prefix Length.
        ''' </summary>
        ''' <param name="CompanyPrefixLength">The Company Prefix Length.</param>
        ''' -----------------------------------------------------------------------------
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Int32) As Byte
            ' This is the inverse of CompanyPrefixLengthTable: length 12 gives 0 and length 6
            ' gives 6. Lengths outside 6 to 12 give no partition in the range 0 to 6.
            Return CType(12 - CInt(CompanyPrefixLength), Byte)
        End Function

        '
        ' This Collection of Company Prefix Number of Bits at index i
        ' corresponds to the Partition value i
        '
        Protected Shared CompanyPrefixNumBitsTable() As Int32 = {40, 37, 34, 30, 27, 24, 20}

        '
        ' This Collection of Company Prefix Lengths at index i
        ' corresponds to the Partition value i
        '
        Protected Shared CompanyPrefixLengthTable() As Int32 = {12, 11, 10, 9, 8, 7, 6}

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Verifies that the Partition Value is within range.
        ''' </summary>
        ''' <param name="PartitionValue">The Partition Value.</param>
        ''' -----------------------------------------------------------------------------
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Int32)
            ' The limit of 6 matches the seven entries in each of the two tables, so a value that
            ' passes here can always index them.
            If PartitionValue < 0 Or PartitionValue > 6 Then
                Throw New EPCFieldOutOfRangeException(SSCC96_EncodingScheme, SSCC96_PartitionValue_Name, PartitionValue, CByte(0), CByte(6))
            End If
        End Sub

#End Region

    End Class

#End Region

#Region " Undefined EPC Tag "

    ''' -----------------------------------------------------------------------------
    ''' Project	 : MelbeNo.RFID.EPCglobal.TDS
    ''' Class	 : UndefinedEPCTag
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Represents a tag whose header is not a defined encoding.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <CLSCompliant(False)> _
Public Class UndefinedEPCTag : Inherits EPCTag

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UndefinedEPCTag object.
        ''' </summary>
        ''' <param name="NumBits">The number of bits in this Undefined Tag's EPC Portion.</param>
        ''' <param name="Header">The 8-bit header.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
            MyBase.New(NumBits, Header)
            ' The check runs after the base constructor. Any header that EPCTagFactory already
            ' maps to an encoding scheme is rejected with an ArgumentException, even though the
            ' base object has been built.
            If EPCTagFactory.IsDefinedHeaderByte(Header) Then

                Dim Msg As String = String.Format(HeaderAlreadyDefinedMsg, Header, EPCTagFactory.GetEncodingScheme(Header))

                Throw New ArgumentException(Msg, HeaderParamName)
            End If
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UndefinedEPCTag object.
        ''' </summary>
        ''' <param name="Gen2PC">The Gen 2 Tag's PC Portion.</param>
        ''' <param name="EPCData">The Gen 2 Tag's EPC Portion.</param>
        ''' -----------------------------------------------------------------------------
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' The bit length is the word count held in the PC word times BitsPerWord.
            Me.New(GetNumWordsFromPC(Gen2PC) * BitsPerWord, Gen2PC, EPCData)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UndefinedEPCTag object.
        ''' </summary>
        ''' <param name="NumBits">The Number of Bits in the EPC.</param>
        ''' <param name="Gen2PC">The Gen 2 Tag's PC Portion.</param>
        ''' <param name="EPCData">The Gen 2 Tag's EPC Portion.</param>
        ''' <remarks>
        ''' 	<para>
        '''   <note type="note">This method is protected, but it is not intended to be
        '''   overridden.</note>
        ''' 	</para>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Protected Friend Sub New(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' This path does not run the defined-header check of the public constructor, and it
            ' passes no header of its own.
            InitEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

#End Region

#Region " Public Methods "

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetEncodingString() As String
            ' There is no encoding string for an undefined header, so callers get Nothing and must
            ' allow for it. GetGS1IdString below behaves the same way.
            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable.CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            Return UndefinedEPCTag.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable(Of Integer).CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal other As UndefinedEPCTag) As Integer
            Return UndefinedEPCTag.Compare(Me, other)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IEquatable(Of Boolean).Equals" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function Equals(ByVal other As UndefinedEPCTag) As Boolean
            Return UndefinedEPCTag.Compare(Me, other) = 0
        End Function

#End Region

#Region " Static Methods "

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="EPCEncoding.Compare" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#End Region

#Region " Overridable Properties "

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' The Undefined EPC Tag Encoding Scheme.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return UndefinedEPCTag_EncodingScheme
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                ' There is no EPC Tag URI type or Pure Identity URI type for these tags, so both
                ' return Nothing.
                Return Nothing
            End Get
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <returns>
        ''' Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property

#End Region

    End Class

#End Region

#Region " Unprogrammed EPC Tag "

    ''' -----------------------------------------------------------------------------
    ''' Project	 : MelbeNo.RFID.EPCglobal.TDS
    ''' Class	 : UnprogrammedEPCTag
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Represents an unprogrammed tag.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <CLSCompliant(False)> _
Public Class UnprogrammedEPCTag : Inherits EPCTag

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UnprogrammedEPCTag object.
        ''' </summary>
        ''' <param name="NumBits">The number of bits in the Unprogrammed EPC Portion.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal NumBits As Integer)
            MyBase.New(NumBits, UnprogrammedEPCTag_Header)
            ' Lengths from 0 to 96 inclusive are accepted. The check runs after the base
            ' constructor, so a bad length fails only once the base has been built.
            If NumBits < 0 OrElse NumBits > 96 Then

                Dim Msg As String = String.Format(OutOfRangeBetweenValuesMsg, UnprogrammedEPCTag_NumBitsParamName, NumBits, 0, 96)

                Throw New ArgumentOutOfRangeException(UnprogrammedEPCTag_NumBitsParamName, Msg)
            End If
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UnprogrammedEPCTag object.
        ''' </summary>
        ''' <param name="Gen2PC">The Gen 2 Tag's PC Portion.</param>
        ''' <param name="EPCData">The Gen 2 Tag's EPC Portion.</param>
        ''' -----------------------------------------------------------------------------
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' As with UndefinedEPCTag, the bit length comes from the PC word count. The 0 to 96
            ' check of the public constructor is not applied on this path.
            Me.New(GetNumWordsFromPC(Gen2PC) * BitsPerWord, Gen2PC, EPCData)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Creates a new UnprogrammedEPCTag object.
        ''' </summary>
        ''' <param name="NumBits">The Number of Bits in the EPC.</param>
        ''' <param name="Gen2PC">The Gen 2 Tag's PC Portion.</param>
        ''' <param name="EPCData">The Gen 2 Tag's EPC Portion.</param>
        ''' -----------------------------------------------------------------------------
        Protected Friend Sub New(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' The Unprogrammed header is passed here, as the public constructor does.
            InitEPCTag(NumBits, Gen2PC, EPCData, UnprogrammedEPCTag_Header)
        End Sub

#End Region

#Region " Public Methods "

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetEncodingString() As String
            ' Blank memory has no encoding string or GS1 identifier, and no URI types, so all four
            ' of those members return Nothing.
            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc/>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable.CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            Return UnprogrammedEPCTag.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IComparable(Of Integer).CompareTo" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function CompareTo(ByVal other As UnprogrammedEPCTag) As Integer
            Return UnprogrammedEPCTag.Compare(Me, other)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="IEquatable(Of Boolean).Equals" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Function Equals(ByVal other As UnprogrammedEPCTag) As Boolean
            Return UnprogrammedEPCTag.Compare(Me, other) = 0
        End Function

#End Region

#Region " Static Methods "

        ''' -----------------------------------------------------------------------------
        ''' <inheritdoc cref="EPCEncoding.Compare" />
        ''' -----------------------------------------------------------------------------
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#End Region

#Region " Overridable Properties "

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' The Unprogrammed EPC Tag Encoding Scheme.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return UnprogrammedEPCTag_EncodingScheme
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <returns>
        ''' Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return Nothing
            End Get
        End Property

        ''' ----------------------------------------------------------------------------
        ''' <returns>
        ''' Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
