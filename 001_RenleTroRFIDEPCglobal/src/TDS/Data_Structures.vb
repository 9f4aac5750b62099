Namespace TDS
'--------------------------------------------------------------------------------------------------------------------------------
''' <summary>The Electronic Product Code Global Asset Identifier Individual Asset with 20 to 44 Bit Serial 
''' encoding class.</summary>
''' <remarks>The GIAI (Global Asset Identifier Individual Asset) with 20 to 44 Bit Serial is defined by the 
''' EPCglobal Tag Data Standard Version 1.4. The GIAI-202 replaces the GIAI-96 and contains a 20-44 bit Serial
''' Number and 11-7 bit Partition.  The total length of EPC code is 202-bit within a 256-bit code word leaving
''' 54 bits unused. See documentation for more details about tag and company prefix encoding.</remarks>
<CLSCompliant(False)> Partial Public Class GIAI202
	Inherits EPCTag

    '----------------------------------------------------------------------------------------------------------------------------
#Region "Class Specific Constants"

	' The number of bits of Company Prefix for the the Partion Values 0 to 6.
	Private Shared Readonly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, TotalDataDigits, 27, 24, 20}
	' The number of digits in the Company Prefix for the the Partion Values 0 to 6.
	Private Shared Readonly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 09, 08, 07, 06}

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Create EPC Tag Methods"

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Creates an instance of a GIAI with 20 to 44 bit Serial encoding class.</summary>
	Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal IndividualAssetReference As String)
		MyBase.New(202, 56)
		' PartitionValue must be set before CompanyPrefix and IndividualAssetReference. Its setter
		' clears both fields when the value changes, and their bit positions and limits are
		' computed from it.
		Me.FilterValue = FilterValue
		Me.PartitionValue = PartitionValue
		Me.CompanyPrefix = CompanyPrefix
		Me.IndividualAssetReference = IndividualAssetReference
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Named EPC Encoding Fields"

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Filter Value.  The Filter Value is normally used to identify whether the EPCTag is
	''' applied to a full case, pallet, or other common packaging.
	''' <pre>Bits = 3
	''' Values = 0 to 7
	''' </pre></summary>
	Public Property FilterValue() As Byte
		Get
			Return CByte(GetEPCField("Filter Value", 193, 191, 0UL, 7UL))
		End Get
		Set(ByVal value As Byte)
			SetEPCField("Filter Value", 193, 191, 0UL, 7UL, value)
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Partition Value.  The Partition Value is used to identify the number of bits used
	''' in the Indentifiers.  Changing the Partition Value will destroy the CompanyPrefix and IndividualAssetReference 
	''' information.
	''' <pre>Bits = 3
	''' Values = 0 to 6
	''' </pre></summary>
	Public Property PartitionValue() As Byte
		Get
			Return CByte(GetEPCField("Partition Value", 190, TotalDataBits, 0UL, 6UL))
		End Get
		Protected Set(ByVal PartitionValue As Byte)
			' The fields are cleared before the new partition is written, so the zeroes go to the
			' bit positions of the old layout. Setting the same partition again leaves
			' CompanyPrefix and IndividualAssetReference as they are.
			If (PartitionValue <> Me.PartitionValue) Then
				Me.CompanyPrefix = 0
				Me.IndividualAssetReference = "0"
				SetEPCField("Partition Value", 190, TotalDataBits, 0UL, 6UL, PartitionValue)
			End If
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or set the numeric Company Prefix
	''' <pre>Bits = GetCompanyPrefixNumBits(PartitionValue)
	''' Digits = GetCompanyPrefixLength(PartitionValue)
	''' Values = [0 .. GetMaxCompanyPrefix(PartitionValue)]
	''' </pre></summary>
	Public Property CompanyPrefix() As ULong
		Get
			' The field runs from bit 187 down to 188 - n, which is exactly n bits. At partition 0
			' (n = 40) that is bits 187 to 148, with a maximum of 10^12 - 1 = 999999999999.
			Return GetEPCField("Company Prefix", 187, 188 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Company Prefix", 187, 188 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
		End Set
	End Property

    Public Property IndividualAssetReference() As String
        Get
            ' The reference fills every bit from just below the Company Prefix down to bit 0, so
            ' it gets narrower as the prefix gets wider.
            Return GetEPCField("Individual Asset Reference", 187 - CompanyPrefixNumBits, 0, 7, New EPCEncoding.MultiCharacterDecoderDelegate(AddressOf DecodeIndividualAssetReference))
        End Get
        Set(ByVal value As String)
            SetEPCField("Individual Asset Reference", 187 - CompanyPrefixNumBits, 0, 7, New EPCEncoding.MultiCharacterEncoderDelegate(AddressOf EncodeIndividualAssetReference), value)
        End Set
    End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Instance Properties"

	''' <summary>Gets the Maximum Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxCompanyPrefix() As ULong
		Get
			' Each derived limit reads PartitionValue again from the encoded bits, so it follows
			' partition changes without keeping any cached state.
			Return GetMaxCompanyPrefix(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixNumBits() As Integer
		Get
			Return GetCompanyPrefixNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of digits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixLength() As Integer
		Get
			Return GetCompanyPrefixLength(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Individual Asset Reference based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property IndividualAssetReferenceNumBits() As Integer
		Get
			Return GetIndividualAssetReferenceNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the maximum number of characters of the Individual Asset Reference based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxIndividualAssetReferenceLength() As Integer
		Get
			Return GetIndividualAssetReferenceLength(PartitionValue)
		End Get
	End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of IEPCGS1Identifiers"

	''' <summary>Returns the Tag Encoding GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetEncodingString() As String
		' Filter 3 with pure id 0614141.X gives 3.0614141.X.
		Return FilterValue.ToString & "." & GetGS1IdString()
	End Function

	''' <summary>Returns the Pure Identity GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetGS1IdString() As String
		Dim Length As Integer = CompanyPrefixLength

		' The prefix is padded with leading zeros to its digit count because ParseEPCTagUri takes
		' the partition from that count. For example, 614141 at partition 5 prints as 0614141, and
		' 7 digits map back to 12 - 7 = 5.
		Return CompanyPrefix.ToString("D" & Length.ToString) & "." & IndividualAssetReference.ToString
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IComparable and Overloaded Compare Methods"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value. This method 
	''' casts the other instance to a <see cref="RenleTro.RFID.EPCglobal.EPCEncoding">EPCEncoding</see>.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal obj As Object) As Integer
		' An object that is not an EPCEncoding becomes Nothing here. The Compare remarks state
		' that this compares as 0.
		Return Compare(Me, TryCast(obj, EPCEncoding))
	End Function

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal other As GIAI202) As Integer
		Return Compare(Me, other)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IEquatable and Overloaded Equals Method"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns a boolean value, True if both 
	''' instances are encoded the same otherwise it returns False.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function Equals(ByVal other As GIAI202) As Boolean
		' Equality is Compare returning 0, so it follows the binary encoding and not the object
		' identity.
		Return Compare(Me, other) = 0
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of Shared Compare Method"

	''' <summary>Sorts the EPCEncoding instance based on Partition Value then the numeric values of the Company Prefix,
	''' Individual Asset Reference, and Serial Numbers.  When comparing instances that are encoded with different 
	''' Partition Values, only the values common to both instances are significant unless they are the Partition Values.</summary>
	''' <remarks>This method will handle all numeric to numeric comparisons regardless of Partition or encoding scheme.
	''' It will correctly order two instances of EPCTags even if they do not have the same encoding scheme.
	''' It will return 0 if one of the arguments is not an EPCTag or is nothing.</remarks>
	Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
		' All ordering rules live in EPCMemory.Compare, and this class adds none of its own.
		Return EPCMemory.Compare(v1, v2)
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Shared Parse Tag Methods"

	'------------------------------------------------------------------------------------------------------------------------
	Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
		' See if the Uri has a valid format.
		Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Uri, UriEPCTagEncodingRegexPattern)

		' Parse Uri using the m object for the match.
		If m.Success Then
			' In urn:epc:tag:<type>:3.0614141.X, index 4 holds the dotted field list 3.0614141.X.
			Dim Fields() As String = Uri.Split(":"c)
			Dim Parts() As String = Fields(4).Split(New Char() {"."c}, 3)

			Dim FilterValue As Byte = CByte(Parts(0))
			' The partition comes from how many digits the prefix has as written, leading zeros
			' included, not from its numeric value. 0614141 has 7 digits, which gives partition 5.
			Dim PartitionValue As Byte = LookupPartitionValue(Parts(1).Length)
			' CULng drops any leading zeros, but the length has already been read on the line
			' above.
			Dim CompanyPrefix As ULong = CULng(Parts(1))
            Dim IndividualAssetReference As String = Parts(2)

            ' Range and character checks happen in the property setters that the constructor
            ' calls, not in this method.
            Return New GIAI202(FilterValue, PartitionValue, CompanyPrefix, IndividualAssetReference)
        End If

		' Format was not a match.
		Throw New EPCUriInvalidException(EncodingScheme, Uri)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Partition Value Lookups"

	'--------------------------------------------------------------------------------------------------------------------
	Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
		' 10 to the power of at most 12 is exact in a Double, so the conversion loses nothing.
		' Partition 6 gives 10^6 - 1 = 999999.
		Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
	End Function

	''' <summary>Gets the Company Prefix Number Bittable.</summary>
	Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Company Prefix Length.</summary>
	Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixLengthTable(PartitionValue)
	End Function

	Public Shared Function GetMaxIndividualAssetReference(ByVal PartitionValue As Integer) As ULong
		' This limit is binary (2^bits - 1), while the prefix limit is decimal. It holds only
		' while the width stays below 64, because VB masks a ULong shift count to its low 6 bits.
		Return (1UL << (GetIndividualAssetReferenceNumBits(PartitionValue))) - 1UL
	End Function

	''' <summary> Gets the Individual Asset Reference Number Bittable.</summary>
	Public Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		' For every partition, prefix bits plus reference bits always add up to TotalDataBits.
		Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Individual Asset Reference Length.</summary>
	Public Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		' Likewise, prefix digits plus reference characters always add up to TotalDataDigits.
		Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Fields Encoding/Decoding Methods"

	''' <summary>Validates the Individual Asset Reference.  Returns True if the length and character set are correct
	''' otherwise returns False.</summary>
    Public Function IsValidIndividualAssetReference(ByVal IndividualAssetReference As String) As Boolean
        ' This is an instance method because the maximum length depends on this tag's current
        ' PartitionValue. An empty reference fails the lower bound of 1.
        If Not EPCTag.IsValidGS1Alphanum(IndividualAssetReference) OrElse Not (1 <= IndividualAssetReference.Length And IndividualAssetReference.Length <= MaxIndividualAssetReferenceLength) Then
            Return False
        End If

        Return True
    End Function

    Public Function EncodeIndividualAssetReference(ByVal IndividualAssetReference As String) As Byte()
        ' Trimming comes before validation, so surrounding spaces neither count toward the length
        ' nor get stored.
        IndividualAssetReference = IndividualAssetReference.Trim
        If Not IsValidIndividualAssetReference(IndividualAssetReference) Then
            Throw New EPCFieldInvalidException(EncodingScheme, "Individual Asset Reference", IndividualAssetReference)
        End If

        Dim EncodedIndividualAssetReference() As Byte = EPCTag.EncodeGS1Alphanum(IndividualAssetReference)
        ' This pads the array with zero bytes to exactly MaxIndividualAssetReferenceLength
        ' entries, so the field always receives an array of fixed size whatever the text length.
        ReDim Preserve EncodedIndividualAssetReference(0 To (MaxIndividualAssetReferenceLength - 1))
        Return EncodedIndividualAssetReference
    End Function

    Public Function DecodeIndividualAssetReference(ByVal EncodedIndividualAssetReference() As Byte) As String
        Dim IndividualAssetReference As String

        Try
            ' Any decoder failure is turned into EPCFieldInvalidException, so callers only ever
            ' see one exception type from a read.
            IndividualAssetReference = EPCTag.DecodeGS1Alphanum(EncodedIndividualAssetReference)
        Catch ex As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, "Individual Asset Reference Encoding", EncodedIndividualAssetReference)
        End Try

        ' The decoded text is checked again, so a value that is empty or too long for the current
        ' partition fails on read as well as on write.
        If Not IsValidIndividualAssetReference(IndividualAssetReference) Then
            Throw New EPCFieldInvalidException(EncodingScheme, "Individual Asset Reference", IndividualAssetReference)
        End If

        Return IndividualAssetReference
    End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Friend Constructor"

	''' <summary>Called by Settings.CreateEPCTag().</summary>
	Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
		MyBase.New()
		' The 56 passed here must stay equal to the value given to MyBase.New in the public
		' constructor. Field values are not checked here, only when the properties are read.
		InitEPCTag(EncodingLength, Gen2PC, EPCData, 56)
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Overridden MustOverride Properties and Methods"

	''' <summary>
	''' These overrides let the base class reach the shared per-class constants through an instance.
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

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Lookup Methods"

	''' <summary>
	''' This is the inverse of CompanyPrefixLengthTable. 12 digits give 0 and 6 digits give 6. A
	''' prefix of 5 or 13 digits gives a value outside 0 to 6.
	''' </summary>
	Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
		Return 12 - CompanyPrefixLength
	End Function

	''' <summary>
	''' Every table lookup runs this check first, so a bad partition raises
	''' EPCFieldOutOfRangeException and never an array index error.
	''' </summary>
	Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
		'Check if Partition Value is in valid range
		If (PartitionValue < 0) Or (6 < PartitionValue) Then
			Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
		End If
	End Sub

#End Region

End Class

''' <summary>The Electronic Product Code Global Asset Identifier Individual Asset with 38 Bit Serial encoding class.</summary>
''' <remarks>The GIAI (Global Asset Identifier Individual Asset) is defined by the EPCglobal Tag Data Standard 
''' Version 1.4. The GIAI-96 is composed of a 40 bit Prefix and a 38 bit Serial Number with a total length is 96-bits. See 
''' documentation for more details about tag and company prefix encoding.</remarks>
<CLSCompliant(False)> Partial Public Class GIAI96
	Inherits EPCTag

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Class Specific Constants"

	' The number of bits of Company Prefix for the the Partion Values 0 to 6.
	' The number of digits in the Company Prefix for the the Partion Values 0 to 6.
	Private Shared Readonly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 09, 08, 07, 06}

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Create EPC Tag Methods"

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Creates an instance of a GIAI with 38 bit Serial encoding class.</summary>
	Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal IndividualAssetReference As ULong)
		MyBase.New(96, 52)
		' PartitionValue must come before CompanyPrefix and IndividualAssetReference, because
		' their positions and limits depend on it and its setter clears them.
		Me.FilterValue = FilterValue
		Me.PartitionValue = PartitionValue
		Me.CompanyPrefix = CompanyPrefix
		Me.IndividualAssetReference = IndividualAssetReference
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Named EPC Encoding Fields"

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Filter Value.  The Filter Value is normally used to identify whether the EPCTag is
	''' applied to a full case, pallet, or other common packaging.
	''' <pre>Bits = 3
	''' Values = 0 to 7
	''' </pre></summary>
	Public Property FilterValue() As Byte
		Get
			' Bits 87 to 85 make 3 bits, which hold the values 0 to 7.
			Return CByte(GetEPCField("Filter Value", 87, 85, 0UL, 7UL))
		End Get
		Set(ByVal value As Byte)
			SetEPCField("Filter Value", 87, 85, 0UL, 7UL, value)
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Partition Value.  The Partition Value is used to identify the number of bits used
	''' in the Indentifiers.  Changing the Partition Value will destroy the CompanyPrefix and IndividualAssetReference 
	''' information.
	''' <pre>Bits = 3
	''' Values = 0 to 6
	''' </pre></summary>
	Public Property PartitionValue() As Byte
		Get
			Return CByte(GetEPCField("Partition Value", 84, TotalDataBits, 0UL, 6UL))
		End Get
		Protected Set(ByVal PartitionValue As Byte)
			' Clearing happens under the old layout before the new partition is written. Setting
			' an unchanged value keeps both fields.
			If (PartitionValue <> Me.PartitionValue) Then
				Me.CompanyPrefix = 0
				Me.IndividualAssetReference = 0
				SetEPCField("Partition Value", 84, TotalDataBits, 0UL, 6UL, PartitionValue)
			End If
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or set the numeric Company Prefix
	''' <pre>Bits = GetCompanyPrefixNumBits(PartitionValue)
	''' Digits = GetCompanyPrefixLength(PartitionValue)
	''' Values = [0 .. GetMaxCompanyPrefix(PartitionValue)]
	''' </pre></summary>
	Public Property CompanyPrefix() As ULong
		Get
			Return GetEPCField("Company Prefix", 81, TotalDataBits - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Company Prefix", 81, TotalDataBits - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
		End Set
	End Property

    Public Property IndividualAssetReference() As ULong
        Get
            ' The reference takes every bit below the prefix. Its top bit is 81 -
            ' CompanyPrefixNumBits, for example 41 at partition 0 (40 prefix bits).
            Return GetEPCField("Individual Asset Reference", 81 - CompanyPrefixNumBits, 0, 0UL, MaxIndividualAssetReference)
        End Get
        Set(ByVal value As ULong)
            SetEPCField("Individual Asset Reference", 81 - CompanyPrefixNumBits, 0, 0UL, MaxIndividualAssetReference, value)
        End Set
    End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Instance Properties"

	''' <summary>Gets the Maximum Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxCompanyPrefix() As ULong
		Get
			' Each limit reads PartitionValue again from the encoded bits every time.
			Return GetMaxCompanyPrefix(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixNumBits() As Integer
		Get
			Return GetCompanyPrefixNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of digits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixLength() As Integer
		Get
			Return GetCompanyPrefixLength(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the Maximum Individual Asset Reference based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxIndividualAssetReference() As ULong
		Get
			Return GetMaxIndividualAssetReference(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Individual Asset Reference based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property IndividualAssetReferenceNumBits() As Integer
		Get
			Return GetIndividualAssetReferenceNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of digits used for the Individual Asset Reference based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property IndividualAssetReferenceLength() As Integer
		Get
			Return GetIndividualAssetReferenceLength(PartitionValue)
		End Get
	End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of IEPCGS1Identifiers"

	''' <summary>Returns the Tag Encoding GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetEncodingString() As String
		Return FilterValue.ToString & "." & GetGS1IdString()
	End Function

	''' <summary>Returns the Pure Identity GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetGS1IdString() As String
		Dim Length As Integer = CompanyPrefixLength

		' The reference prints without padding, unlike the prefix. Because ParseEPCTagUri reads it
		' with CULng, leading zeros do not survive, so 007 comes back as 7.
		Return CompanyPrefix.ToString("D" & Length.ToString) & "." & IndividualAssetReference.ToString
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IComparable and Overloaded Compare Methods"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value. This method 
	''' casts the other instance to a <see cref="RenleTro.RFID.EPCglobal.EPCEncoding">EPCEncoding</see>.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal obj As Object) As Integer
		' A non-EPCEncoding argument becomes Nothing, which the Compare remarks say compares as 0.
		Return Compare(Me, TryCast(obj, EPCEncoding))
	End Function

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal other As GIAI96) As Integer
		Return Compare(Me, other)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IEquatable and Overloaded Equals Method"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns a boolean value, True if both 
	''' instances are encoded the same otherwise it returns False.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function Equals(ByVal other As GIAI96) As Boolean
		' Equality is Compare returning 0, which means the same binary encoding.
		Return Compare(Me, other) = 0
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of Shared Compare Method"

	''' <summary>Sorts the EPCEncoding instance based on Partition Value then the numeric values of the Company Prefix,
	''' Individual Asset Reference, and Serial Numbers.  When comparing instances that are encoded with different 
	''' Partition Values, only the values common to both instances are significant unless they are the Partition Values.</summary>
	''' <remarks>This method will handle all numeric to numeric comparisons regardless of Partition or encoding scheme.
	''' It will correctly order two instances of EPCTags even if they do not have the same encoding scheme.
	''' It will return 0 if one of the arguments is not an EPCTag or is nothing.</remarks>
	Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
		Return EPCMemory.Compare(v1, v2)
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Shared Parse Tag Methods"

	'------------------------------------------------------------------------------------------------------------------------
	Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
		' See if the Uri has a valid format.
		Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Uri, UriEPCTagEncodingRegexPattern)

		' Parse Uri using the m object for the match.
		If m.Success Then
			Dim Fields() As String = Uri.Split(":"c)
			Dim Parts() As String = Fields(4).Split("."c)

			Dim FilterValue As Byte = CByte(Parts(0))
			' The digit count of the prefix, including leading zeros, selects the partition: 12 -
			' length.
			Dim PartitionValue As Byte = LookupPartitionValue(Parts(1).Length)
			Dim CompanyPrefix As ULong = CULng(Parts(1))
			Dim IndividualAssetReference As ULong = CULng(Parts(2))

			' Range checks on each field happen in the setters that the constructor calls.
			Return New GIAI96(FilterValue, PartitionValue, CompanyPrefix, IndividualAssetReference)
		End If

		' Format was not a match.
		Throw New EPCUriInvalidException(EncodingScheme, Uri)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Partition Value Lookups"

	'--------------------------------------------------------------------------------------------------------------------
	Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
		' Partition 0 gives 999999999999 and partition 6 gives 999999. Both are exact, since
		' powers of ten up to 10^12 fit in a Double.
		Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
	End Function

	''' <summary>Gets the Company Prefix Number Bittable.</summary>
	Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Company Prefix Length.</summary>
	Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixLengthTable(PartitionValue)
	End Function

	Public Shared Function GetMaxIndividualAssetReference(ByVal PartitionValue As Integer) As ULong
		' This is a binary limit, 2^bits - 1; for example, 20 bits give 1048575. It is only valid
		' for widths below 64, because VB masks ULong shift counts to 6 bits.
		Return (1UL << (GetIndividualAssetReferenceNumBits(PartitionValue))) - 1UL
	End Function

	''' <summary> Gets the Individual Asset Reference Number Bittable.</summary>
	Public Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		' Prefix bits plus reference bits always add up to TotalDataBits.
		Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Individual Asset Reference Length.</summary>
	Public Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Friend Constructor"

	''' <summary>Called by Settings.CreateEPCTag().</summary>
	Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
		MyBase.New()
		' The 52 here must match the value used by the public constructor.
		InitEPCTag(EncodingLength, Gen2PC, EPCData, 52)
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Overridden MustOverride Properties and Methods"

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

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Lookup Methods"

	''' <summary>
	''' This inverts CompanyPrefixLengthTable. Prefix lengths other than 6 to 12 give a partition
	''' outside 0 to 6.
	''' </summary>
	Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
		Return 12 - CompanyPrefixLength
	End Function

	''' <summary>
	''' All table lookups are checked here first, so an out-of-range partition raises
	''' EPCFieldOutOfRangeException before any array index is used.
	''' </summary>
	Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
		'Check if Partition Value is in valid range
		If (PartitionValue < 0) Or (6 < PartitionValue) Then
			Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
		End If
	End Sub

#End Region

End Class

''' <summary>The Electronic Product Code General Identifier encoding class.</summary>
''' <remarks>The GID (General Identifier) is defined by the EPCglobal Tag Data Standard Version 1.4.  The
''' <b>General Manager Number</b>, <b>Object Class</b>, and <b>Serial Number</b> are all numeric values and are defined and
''' owned by specific companies with a specified range of numbers encoded into RFID tags.  As such, a <b>General Manager
''' Number</b> is defined for a company by EPCglobal preventing other companies from assigning duplicate numbers.  For
''' example the number <i>123456</i> is the <b>General Manager Number</b> for a specific company.  The companies may further 
''' choose to encode additional structure into their tags, such as a unique number for a specific <b>Object Class</b> combined 
''' with a <b>Serial Number</b> for a specific product.  As product numbers are defined by the specific company, EPCglobal 
''' assigns no meaning to the values of those <b>Object Class</b> and <b>Serial Number</b> and only guarantees that when 
''' applied by the company with the specific <b>General Manager Number</b> the combined number will be unique for all products.</remarks>
<CLSCompliant(False)> Partial Public Class GID96
	Inherits EPCTag

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Create EPC Tag Methods"

	''' <summary>Creates an instance of a GID encoding class.</summary>
	Public Sub New(ByVal GeneralManagerNumber As ULong, ByVal ObjectClass As ULong, ByVal SerialNumber As ULong)
		MyBase.New(96, 53)
		' Every GID field has a fixed bit position, so the order of assignment does not matter
		' here.
		Me.GeneralManagerNumber = GeneralManagerNumber
		Me.ObjectClass = ObjectClass
		Me.SerialNumber = SerialNumber
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Named EPC Encoding Fields"

	''' <summary>Gets or sets the General Manager Number of the EPC TAg.  The General Manager Number is normally a 
	''' unique number assigned by EPCglobal.
	''' <pre>Bits = 28
	''' Values = 0 to 268435455
	''' </pre></summary>
	Public Property GeneralManagerNumber() As ULong
		Get
			' Bits 87 to 60 make 28 bits, with no partition and no filter field.
			Return GetEPCField("General Manager Number", 87, 60, 0UL, MaxGeneralManagerNumber)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("General Manager Number", 87, 60, 0UL, MaxGeneralManagerNumber, value)
		End Set
	End Property

	''' <summary>Gets or sets the Object Class of the EPC TAg.  The Object Class is normally an unique number assigned
	''' by the General Manager to represent a unique class of product.
	''' <pre>Bits = 24
	''' Values = 0 to 16777215
	''' </pre></summary>
	Public Property ObjectClass() As ULong
		Get
			Return GetEPCField("Object Class", 59, SerialNumberBits, 0UL, MaxObjectClass)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Object Class", 59, SerialNumberBits, 0UL, MaxObjectClass, value)
		End Set
	End Property

	''' <summary>Gets or sets the Serial Number of the EPC TAg.  The Serial Number is normally an unique number, within
	''' the Object Class, assigned by the General Manager when the tag is created.
	''' <pre>Bits = 36
	''' Values = 0 to 68719476735
	''' </pre></summary>
	Public Property SerialNumber() As ULong
		Get
			' Bits 35 to 0 make 36 bits, so the largest value the field can hold is 2^36 - 1 =
			' 68719476735.
			Return GetEPCField("Serial Number", 35, 0, 0UL, MaxSerialNumber)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Serial Number", 35, 0, 0UL, MaxSerialNumber, value)
		End Set
	End Property

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Implementation of IEPCGS1Identifiers"

	''' <summary>Returns the Tag Encoding GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetEncodingString() As String
		' GID has no filter or partition, so the tag encoding string is the same as the pure
		' identity string.
		Return GetGS1IdString()
	End Function

	''' <summary>Returns the Pure Identity GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetGS1IdString() As String
		' No field is padded, and parsing uses CULng for all three parts, so these numbers
		' round-trip with any leading zeros lost.
		Return GeneralManagerNumber.ToString & "." & ObjectClass.ToString & "." & SerialNumber.ToString
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IComparable and Overloaded Compare Methods"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value. This method 
	''' casts the other instance to a <see cref="RenleTro.RFID.EPCglobal.EPCEncoding">EPCEncoding</see>.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal obj As Object) As Integer
		' A non-EPCEncoding argument becomes Nothing, which the Compare remarks say compares as 0.
		Return Compare(Me, TryCast(obj, EPCEncoding))
	End Function

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal other As GID96) As Integer
		Return Compare(Me, other)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IEquatable and Overloaded Equals Method"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns a boolean value, True if both 
	''' instances are encoded the same otherwise it returns False.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function Equals(ByVal other As GID96) As Boolean
		' Equal means Compare returns 0, which is judged on the binary encoding.
		Return Compare(Me, other) = 0
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of Shared Compare Method"

	''' <summary>Sorts the EPCEncoding instance based on the numeric values of the General Manager Number, Object Class,
	''' and Serial Numbers.</summary>
	''' <remarks>This method will handle numeric to numeric comparisons for GID-96 encoded tags.
	''' It will correctly order two instances of GID-96 tags.
	''' It will return 0 if one of the arguments is not an GID-96 tag or is nothing.</remarks>
	Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
		Return EPCMemory.Compare(v1, v2)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Parse Tag Methods"

	Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
		' See if the Uri has a valid format.
		Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Uri, UriEPCTagEncodingRegexPattern)

		' Parse Uri using the m object for the match.
		If m.Success Then
			Dim Fields() As String = Uri.Split(":"c)
			' The GID tag URI has exactly three numeric parts and no filter value, unlike the
			' partitioned schemes.
			Dim SplitFields() As String = Fields(4).Split("."c)

			' If Success then create a new tag object else throw exception
			Dim GeneralManagerNumber As ULong = CULng(SplitFields(0))
			Dim ObjectClass As ULong = CULng(SplitFields(1))
			Dim SerialNumber As ULong = CULng(SplitFields(2))

			' Field ranges are enforced by the setters called from the constructor.
			Return New GID96(GeneralManagerNumber, ObjectClass, SerialNumber)
		End If

		' Format was not a match.
		Throw New EPCUriInvalidException(EncodingScheme, Uri)
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Friend Constructor"

	''' <summary>Called by Settings.CreateEPCTag().</summary>
	Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
		MyBase.New()
		' The 53 here must match the value used by the public constructor.
		InitEPCTag(EncodingLength, Gen2PC, EPCData, 53)
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Overridden MustOverride Properties and Methods"

	''' <summary>
	''' These overrides expose the shared per-class constants to the base class.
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

#End Region

End Class

''' <summary>The Electronic Product Code Global Return able Asset Identifier encoding class.</summary>
''' <remarks>The GRAI (Global Return able Asset Identifier) is defined by the EPCglobal Tag Data Standard Version 1.4.
''' The Serial Number is normally an unique number, with the Company Prefix and Asset Type, applied by the company at 
''' the time the tag is created.  See doc for more details about tag and company prefix encoding.</remarks>
<CLSCompliant(False)> Partial Public Class GRAI170
	Inherits EPCTag

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Class Specific Constants"

	' The number of bits of Company Prefix for the the Partion Values 0 to 6.
	Private Shared Readonly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
	' The number of digits in the Company Prefix for the the Partion Values 0 to 6.
	Private Shared Readonly CompanyPrefixLengthTable() As Integer = {TotalDataDigits, 11, 10, 9, 8, 7, 6}

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Create EPC Tag Methods"

	''' <summary>Creates an instance of a GRAI encoding class.</summary>
	Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal AssetType As ULong, ByVal SerialNumber As String)
		MyBase.New(170, 55)
		Me.FilterValue = FilterValue
		' PartitionValue must be set before CompanyPrefix and AssetType, which depend on it and
		' are cleared when it changes. SerialNumber does not depend on the partition.
		Me.PartitionValue = PartitionValue
		Me.CompanyPrefix = CompanyPrefix
		Me.AssetType = AssetType
		Me.SerialNumber = SerialNumber
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Named EPC Encoding Fields"

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Filter Value.  The Filter Value is normally used to identify whether the EPCTag is
	''' applied to a full case, pallet, or other common packaging.
	''' <pre>Bits = 3
	''' Values = 0 to 7
	''' </pre></summary>
	Public Property FilterValue() As Byte
		Get
			' Bits 161 to 159 make 3 bits, which hold the values 0 to 7.
			Return CByte(GetEPCField("Filter Value", 161, 159, 0UL, 7UL))
		End Get
		Set(ByVal value As Byte)
			SetEPCField("Filter Value", 161, 159, 0UL, 7UL, value)
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Partition Value.  The Partition Value is used to identify the number of bits used
	''' in the Indentifiers.  Changing the Partition Value will destroy the CompanyPrefix and AssetType information.
	''' <pre>Bits = 3
	''' Values = 0 to 6
	''' </pre></summary>
	Public Property PartitionValue() As Byte
		Get
			Return CByte(GetEPCField("Partition Value", 158, 156, 0UL, 6UL))
		End Get
		Protected Set(ByVal PartitionValue As Byte)
			' Only CompanyPrefix and AssetType are cleared. SerialNumber sits at fixed bits 111 to
			' 0, so it survives a partition change.
			If (PartitionValue <> Me.PartitionValue) Then
				Me.CompanyPrefix = 0
				Me.AssetType = 0
				SetEPCField("Partition Value", 158, 156, 0UL, 6UL, PartitionValue)
			End If
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or set the numeric Company Prefix
	''' <pre>Bits = GetCompanyPrefixNumBits(PartitionValue)
	''' Digits = GetCompanyPrefixLength(PartitionValue)
	''' Values = [0 .. GetMaxCompanyPrefix(PartitionValue)]
	''' </pre></summary>
	Public Property CompanyPrefix() As ULong
		Get
			' The field spans bits 155 down to 156 - n, which is n bits. At partition 6 (n = 20)
			' that is bits 155 to 136.
			Return GetEPCField("Company Prefix", 155, 156 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Company Prefix", 155, 156 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or set the numeric Asset Type.
	''' <pre>Bits = GetAssetTypeNumBits(PartitionValue)
	''' Digits = GetAssetTypeLength(PartitionValue)
	''' Values = [0 .. GetMaxAssetType(PartitionValue)]
	''' </pre></summary>
	Public Property AssetType() As ULong
		Get
			' The asset type fills the space between the prefix and bit 112. Partition 0 leaves
			' bits 115 to 112 (4 bits), and partition 6 leaves bits 135 to 112 (24 bits).
			Return GetEPCField("Asset Type", 155 - CompanyPrefixNumBits, 112, 0UL, MaxAssetType)
		End Get
		Set(ByVal value As ULong)
			SetEPCField("Asset Type", 155 - CompanyPrefixNumBits, 112, 0UL, MaxAssetType, value)
		End Set
	End Property

	'------------------------------------------------------------------------------------------------------------------------
	''' <summary>Gets or sets the Serial Number of the EPC TAg.  The Serial Number is normally an unique number, with the 
	''' Company Prefix and Asset Type, applied by the company at the time the tag is created.
	''' <pre>Bytes = 7 to 16
	''' Values = Upper case letters and numbers including: Space, + - / .
	''' </pre></summary>
	Public Property SerialNumber() As String
		Get
			' The serial always occupies bits 111 to 0, whatever the partition. That is 112 bits,
			' or 16 entries taken 7 bits each.
			Return GetEPCField("Serial Number", 111, 0, 7, New EPCEncoding.MultiCharacterDecoderDelegate(AddressOf DecodeSerialNumber))
		End Get
		Set(ByVal value As String)
			SetEPCField("Serial Number", 111, 0, 7, New EPCEncoding.MultiCharacterEncoderDelegate(AddressOf EncodeSerialNumber), value)
		End Set
	End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Instance Properties"

	''' <summary>Gets the Maximum Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxCompanyPrefix() As ULong
		Get
			' Each limit reads PartitionValue again from the encoded bits.
			Return GetMaxCompanyPrefix(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixNumBits() As Integer
		Get
			Return GetCompanyPrefixNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of digits used for the Company Prefix based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property CompanyPrefixLength() As Integer
		Get
			Return GetCompanyPrefixLength(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the Maximum Asset Type based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property MaxAssetType() As ULong
		Get
			Return GetMaxAssetType(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of bits used for the Asset Type based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property AssetTypeNumBits() As Integer
		Get
			Return GetAssetTypeNumBits(PartitionValue)
		End Get
	End Property

	''' <summary>Gets the number of digits used for the Asset Type based on the current value of the PartitionValue.</summary>
	Public ReadOnly Property AssetTypeLength() As Integer
		Get
			Return GetAssetTypeLength(PartitionValue)
		End Get
	End Property

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of IEPCGS1Identifiers"

	''' <summary>Returns the Tag Encoding GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetEncodingString() As String
		Return FilterValue.ToString & "." & GetGS1IdString()
	End Function

	''' <summary>Returns the Pure Identity GS1 Identifier string.</summary>
	Public Overloads Overrides Function GetGS1IdString() As String
		Dim CompanyPrefixDigits As Integer = CompanyPrefixLength
		' At partition 0 the length table holds TotalDataDigits, so AssetTypeDigits is 0.
		Dim AssetTypeDigits As Integer = TotalDataDigits - CompanyPrefixLength
		' The prefix is padded with leading zeros because the partition is taken back from its
		' digit count when parsing.
		Dim IdString As String = CompanyPrefix.ToString("D" & CompanyPrefixDigits.ToString) & "."

		' With no asset type digits the part is left empty, giving prefix..serial. ParseEPCTagUri
		' reads that empty part back as 0.
		If (AssetTypeDigits > 0) Then IdString &= AssetType.ToString("D" & AssetTypeDigits.ToString)
		IdString &= "." & SerialNumber

		Return IdString
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IComparable and Overloaded Compare Methods"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value. This method 
	''' casts the other instance to a <see cref="RenleTro.RFID.EPCglobal.EPCEncoding">EPCEncoding</see>.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal obj As Object) As Integer
		' A non-EPCEncoding argument becomes Nothing, which the Compare remarks say compares as 0.
		Return Compare(Me, TryCast(obj, EPCEncoding))
	End Function

	''' <summary>Compares the numeric binary encoding of this instance to another and returns an integer that indicates whether
	''' this instance precedes, follows, or appears in the same position in the sort order as the specified value.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function CompareTo(ByVal other As GRAI170) As Integer
		Return Compare(Me, other)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of System.IEquatable and Overloaded Equals Method"

	''' <summary>Compares the numeric binary encoding of this instance to another and returns a boolean value, True if both 
	''' instances are encoded the same otherwise it returns False.</summary>
	''' <remarks>See the <see cref="Compare(EPCEncoding, EPCEncoding)">overloaded Compare method</see> for more details.</remarks>
	Public Overloads Function Equals(ByVal other As GRAI170) As Boolean
		' Equal means Compare returns 0, that is, the same binary encoding.
		Return Compare(Me, other) = 0
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Implementation of Shared Compare Method"

	''' <summary>Sorts the EPCEncoding instance based on Partition Value then the numeric values of the Company Prefix,
	''' Asset Type, and Serial Numbers.  When comparing instances that are encoded with different 
	''' Partition Values, only the values common to both instances are significant unless they are the Partition Values.</summary>
	''' <remarks>This method will handle all numeric to numeric comparisons regardless of Partition or encoding scheme.
	''' It will correctly order two instances of EPCTags even if they do not have the same encoding scheme.
	''' It will return 0 if one of the arguments is not an EPCTag or is nothing.</remarks>
	Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
		Return EPCMemory.Compare(v1, v2)
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Shared Parse Tag Methods"

	'------------------------------------------------------------------------------------------------------------------------
	Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
		' See if the Uri has a valid format.
		Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Uri, UriEPCTagEncodingRegexPattern)

		' Parse Uri using the m object for the match.
		If m.Success Then
			Dim Fields() As String = Uri.Split(":"c)
			Dim Parts() As String = Fields(4).Split(New Char() {"."c}, 4)

			Dim FilterValue As Byte = CByte(Parts(0))
			' The partition is taken from the prefix digit count through LookupPartitionValue, so
			' leading zeros in the prefix matter.
			Dim PartitionValue As Byte = LookupPartitionValue(Parts(1).Length)
			Dim CompanyPrefix As ULong = CULng(Parts(1))
			Dim AssetType As ULong
			' An empty asset type part is what GetGS1IdString writes at partition 0. Mapping it to
			' 0 keeps that output parseable.
			If (Parts(2) = "") Then
				AssetType = 0
			Else
				AssetType = CULng(Parts(2))
			End If
			' The serial is passed on as text. EncodeSerialNumber trims and validates it when the
			' constructor assigns it.
			Dim SerialNumber As String = Parts(3)

			Return New GRAI170(FilterValue, PartitionValue, CompanyPrefix, AssetType, SerialNumber)
		End If

		' Format was not a match.
		Throw New EPCUriInvalidException(EncodingScheme, Uri)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Partition Value Lookups"

	Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
		Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
	End Function

	''' <summary>Gets the Company Prefix Number Bittable.</summary>
	Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Company Prefix Length.</summary>
	Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return CompanyPrefixLengthTable(PartitionValue)
	End Function

	''' <summary>Gets the Maximum Asset Type.</summary>
	Public Shared Function GetMaxAssetType(ByVal PartitionValue As Integer) As ULong
		' At partition 0 this is 10^0 - 1 = 0, so the asset type must be 0 there. At partition 6
		' it is 10^(TotalDataDigits - 6) - 1.
		Return CULng(Math.Pow(10, GetAssetTypeLength(PartitionValue))) - 1UL
	End Function

	''' <summary> Gets the Asset Type Number Bittable.</summary>
	Public Shared Function GetAssetTypeNumBits(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		' Prefix bits plus asset type bits always add up to TotalDataBits.
		Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
	End Function

	''' <summary>Gets the Asset Type Length.</summary>
	Public Shared Function GetAssetTypeLength(ByVal PartitionValue As Integer) As Integer
		VerifyPartitionValueIsInRange(PartitionValue)
		Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
	End Function

#End Region

	'--------------------------------------------------------------------------------------------------------------------
#Region "Shared Fields Encoding/Decoding Methods"

	''' <summary>
	''' The serial limit is a fixed 1 to 16 characters, so unlike the GIAI-202 check this can be
	''' Shared. An empty serial is rejected.
	''' </summary>
	Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
		'Check if the serial number pass the character and length criteria.
		If Not EPCTag.IsValidGS1Alphanum(SerialNumber) OrElse Not (1 <= SerialNumber.Length And SerialNumber.Length <= 16) Then
			Return False
		End If

		Return True
	End Function

	''' <summary>Encodes the Serial Number so it will fit within the encoding limits of the AT.</summary>
	Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()
		'Check if the Serial Number is valid
		SerialNumber = SerialNumber.Trim
		' Trimming comes first, so surrounding spaces are neither counted nor stored.
		If Not IsValidSerialNumber(SerialNumber) Then
			Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
		End If

		Dim EncodedSerialNumber() As Byte = EPCTag.EncodeGS1Alphanum(SerialNumber)
		' This pads with zero bytes to exactly 16 entries, matching the fixed serial field.
		ReDim Preserve EncodedSerialNumber(0 To 15)
		Return EncodedSerialNumber
	End Function

	Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
		Dim SerialNumber As String

		Try
			' Any decoder failure is reported as EPCFieldInvalidException, so reads raise a single
			' exception type.
			SerialNumber = EPCTag.DecodeGS1Alphanum(EncodedSerialNumber)
		Catch ex As Exception
			Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number Encoding", EncodedSerialNumber)
		End Try

		' The decoded text is checked again, so an empty or over-long serial fails on read too.
		If Not IsValidSerialNumber(SerialNumber) Then
			Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
		End If

		Return SerialNumber
	End Function

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Friend Constructor"

	''' <summary>Called by Settings.CreateEPCTag().</summary>
	Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
		MyBase.New()
		' The 55 here must match the value used by the public constructor.
		InitEPCTag(EncodingLength, Gen2PC, EPCData, 55)
	End Sub

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Overridden MustOverride Properties and Methods"

	''' <summary>
	''' These overrides expose the shared per-class constants to the base class.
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

#End Region

	'----------------------------------------------------------------------------------------------------------------------------
#Region "Lookup Methods"

	''' <summary>
	''' This inverts CompanyPrefixLengthTable: a prefix of TotalDataDigits digits gives partition 0.
	''' </summary>
	Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
		Return TotalDataDigits - CompanyPrefixLength
	End Function

	''' <summary>
	''' Each table lookup is guarded here, so a partition outside 0 to 6 raises
	''' EPCFieldOutOfRangeException before indexing.
	''' </summary>
	Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
		'Check if Partition Value is in valid range
		If (PartitionValue < 0) Or (6 < PartitionValue) Then
			Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
		End If
	End Sub

#End Region

End Class

End Namespace
