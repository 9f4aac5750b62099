' Represents an SGTIN-198 EPC tag whose filter, partition, company prefix, item reference and
' serial number are read and written as bit fields of the inherited EPC memory through GetEPCField
' and SetEPCField. The partition value sets the layout: it picks the company prefix width in bits
' and digits from two parallel shared tables, and the item reference takes what remains. The
' prefix and item reference accessors therefore depend on the partition already stored. Serial
' numbers go through the shared encoder and decoder, which check GS1 alphanumeric text and a
' length range. Tag URIs are parsed into these fields, and the fields are formatted back into
' identifier strings.
Imports RenleTro.RFID.EPCglobal.EPCEncoding

Namespace TDS
    ''' <summary>
    ''' Identifies an instance of a specific <see cref="GS1-Aidc-Data-Standard">product</see>
    ''' </summary>
    <CLSCompliant(False)> Public Class SGTIN198 : Inherits EPCTag

        ''' <summary>
        ''' Parallel tables indexed by partition value: entry i of this table is the company prefix
        ''' width in bits, and entry i of CompanyPrefixLengthTable is its width in decimal digits.
        ''' </summary>
        Private Shared CompanyPrefixNumBitsTable() As Integer
        Private Shared CompanyPrefixLengthTable() As Integer

        Shared Sub New()

            ' Partition 0 gives a 12-digit prefix in 40 bits, and partition 6 gives a 6-digit
            ' prefix in 20 bits. A larger partition means a shorter prefix and so a longer item
            ' reference.
            CompanyPrefixNumBitsTable = {40, 37, 34, 30, 27, 24, 20}
            CompanyPrefixLengthTable = {12, 11, 10, 9, 8, 7, 6}

        End Sub
        ''' <summary>
        ''' The assignment order matters: PartitionValue is stored before CompanyPrefix and
        ''' ItemReference because their bit positions, widths and maximums are read from the stored
        ''' partition.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal ItemReference As ULong, ByVal SerialNumber As String)
            MyBase.New(EPCGen2TagSize.Type2TDS198Gen2, EPCMemory.SGTIN198Header)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.ItemReference = ItemReference
            Me.SerialNumber = SerialNumber
        End Sub
        ''' <summary>
        ''' Wraps an existing Gen2 PC word and EPC data words as this tag type, without setting
        ''' individual fields.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            MyBase.InitEPCTag(EPCTagType.Type2TDS198, Gen2PC, EPCData, EPCMemory.SGTIN198Header)
        End Sub


#Region "Properties"

        Public Property FilterValue() As Byte
            Get
                Return CByte(Me.GetEPCField(SGTIN_FilterValueFieldName, SGTIN198_FilterValueStart, SGTIN198_FilterValueEnd, SGTIN_FilterValueMinValue, SGTIN_FilterValueMaxValue))
            End Get
            Set(value As Byte)
                Me.SetEPCField(SGTIN_FilterValueFieldName, SGTIN198_FilterValueStart, SGTIN198_FilterValueEnd, SGTIN_FilterValueMinValue, SGTIN_FilterValueMaxValue, value)
            End Set
        End Property
        Public Property PartitionValue() As Byte
            Get
                Return CByte(Me.GetEPCField(SGTIN_PartitionFieldName, SGTIN198_PartitionValueStart, SGTIN198_PartitionValueEnd, SGTIN198_PartitionValueMinValue, SGTIN198_PartitionValueMaxValue))
            End Get
            Protected Set(value As Byte)
                ' Only a real change resets the layout. The prefix and item reference are zeroed
                ' while the old partition is still stored, so the bits cleared are the ones laid
                ' out for the old widths. Clearing them after the new partition was written would
                ' use the new widths and could leave old bits behind.
                If value <> Me.PartitionValue Then
                    Me.CompanyPrefix = 0
                    Me.ItemReference = 0
                    Me.SetEPCField(SGTIN_PartitionFieldName, SGTIN198_PartitionValueStart, SGTIN198_PartitionValueEnd, SGTIN198_PartitionValueMinValue, SGTIN198_PartitionValueMaxValue, value)
                End If
            End Set
        End Property
        Public Property CompanyPrefix() As ULong
            Get
                ' The field runs from SGTIN198_CompanyPrefixStart down by the partition's bit
                ' count. For partition 5 that is 24 bits, and values are capped at 9,999,999.
                Return Me.GetEPCField(SGTIN_CompanyPrefixFieldName, SGTIN198_CompanyPrefixStart, SGTIN198_CompanyPrefixStart - Me.CompanyPrefixNumBits, 0, Me.MaxCompanyPrefix)
            End Get
            Set(value As ULong)
                Me.SetEPCField(SGTIN_CompanyPrefixFieldName, SGTIN198_CompanyPrefixStart, SGTIN198_CompanyPrefixStart - Me.CompanyPrefixNumBits, 0, Me.MaxCompanyPrefix, value)
            End Set
        End Property
        Public Property ItemReference() As ULong
            Get
                ' The item reference begins exactly where the company prefix ends, so its start
                ' point moves with the partition.
                Return Me.GetEPCField(SGTIN_ItemReferenceFieldName, SGTIN198_CompanyPrefixStart - Me.CompanyPrefixNumBits, SGTIN198_ItemReferenceNumBitsUsed, 0, Me.MaxItemReference)
            End Get
            Set(value As ULong)
                Me.SetEPCField(SGTIN_ItemReferenceFieldName, SGTIN198_CompanyPrefixStart - Me.CompanyPrefixNumBits, SGTIN198_ItemReferenceNumBitsUsed, 0, Me.MaxItemReference, value)
            End Set
        End Property
        Public Property SerialNumber() As String
            Get
                ' The decoder delegate turns the raw field bytes into text. DecodeSerialNumber
                ' rejects text that fails the serial number checks.
                Return Me.GetEPCField(SGTIN_SerialNumberFieldName, SGTIN198_SerialNumberStart, SGTIN198_SerialNumberNumBitsUsed, 0, AddressOf DecodeSerialNumber)
            End Get
            Set(value As String)
                ' The encoder delegate trims and validates the text before it is written, so an
                ' invalid serial throws instead of being stored.
                Me.SetEPCField(SGTIN_SerialNumberFieldName, SGTIN198_SerialNumberStart, SGTIN198_SerialNumberNumBitsUsed, 0, AddressOf EncodeSerialNumber, value)
            End Set
        End Property

        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                Return GetMaxCompanyPrefix(Me.PartitionValue)
            End Get
        End Property
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GetCompanyPrefixNumBits(Me.PartitionValue)
            End Get
        End Property
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GetCompanyPrefixLength(Me.PartitionValue)
            End Get
        End Property
        Public ReadOnly Property MaxItemReference() As ULong
            Get
                Return GetMaxItemReference(Me.PartitionValue)
            End Get
        End Property
        Public ReadOnly Property ItemReferenceNumBits() As Integer
            Get
                Return GetItemReferenceNumBits(Me.PartitionValue)
            End Get
        End Property
        Public ReadOnly Property ItemReferenceLength() As Integer
            Get
                Return GetItemReferenceLength(Me.PartitionValue)
            End Get
        End Property

#End Region

        Public Overrides Function GetEncodingString() As String
            ' Produces the filter value, then the delimiter, then the GS1 identifier string.
            Return Me.FilterValue.ToString & EncodingStringDelimiter & Me.GetGS1IdString
        End Function
        Public Overrides Function GetGS1IdString() As String
            ' The item reference gets the digits the prefix leaves out of SGTIN_UriTotalLength,
            ' the same rule GetItemReferenceLength applies.
            Dim ItemReferenceLength = SGTIN_UriTotalLength - Me.CompanyPrefixLength
            ' The "d" formats zero-pad each number to its digit width. For example, prefix 614141
            ' with a 7-digit prefix length becomes "0614141". Leading zeros are kept so that a
            ' parse can recover the partition from the prefix length.
            Return (Me.CompanyPrefix.ToString("d" & Me.CompanyPrefixLength.ToString) & EncodingStringDelimiter & Me.ItemReference.ToString("d" & ItemReferenceLength.ToString) & EncodingStringDelimiter & Me.SerialNumber)
        End Function

        ''' <summary>
        ''' Compares this <see cref="SGTIN198">SGTIN instance</see> to the specified <see cref="EPCEncoding">SGTIN object</see>
        ''' </summary>
        ''' <param name="obj">An <see cref="EPCEncoding">encoding value object</see> to compare to this <see cref="SGTIN198">EPC tag instance</see>.</param>
        ''' <returns>A sorting value describing the relationship of this tag's encoding to that of the specified object.<para>Less than zero: this object is less than object "other".</para><para>Zero: this object equals object "other".</para><para>Greater than zero: this object is greater than object "other".</para></returns>
        ''' <remarks>Comparisons should only be made with other <see cref="EPCEncoding">encoding value</see> instances that have the exact same encoding scheme.</remarks>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' TryCast yields Nothing when obj is not an EPCEncoding, and that Nothing is passed to
            ' the comparison as is.
            Return EPCMemory.Compare(Me, TryCast(obj, EPCEncoding))
        End Function
        Public Overloads Function CompareTo(other As SGTIN198) As Integer
            Return EPCMemory.Compare(Me, other)
        End Function


        Public Overloads Function Equals(other As SGTIN198) As Boolean
            Return EPCMemory.Compare(Me, other) = 0
        End Function
        Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

        Public Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            If Text.RegularExpressions.Regex.Match(Uri, SGTIN_UriMatchPattern).Success Then
                Dim splitter() As Char = {":"c}
                Dim components() As String = Uri.Split(splitter)
                splitter = {"."c}
                ' After splitting on colons, the fifth component holds the dot-separated filter,
                ' company prefix, item reference and serial number, in that order.
                Dim args() As String = components(4).Split(splitter)

                Dim FilterVal As Byte = CByte(args(0))
                ' The partition comes from the digit count of the prefix text, including leading
                ' zeros. For example, "0614141" has 7 digits, so the partition is 12 - 7 = 5.
                Dim PartitionVal As Byte = LookupPartitionValue(args(1).Length)
                Dim CompanyPrefix As ULong = CULng(args(1))
                Dim ItemReference As ULong = CULng(args(2))
                ' The serial number is passed on unchanged; the constructor's SerialNumber setter
                ' trims and validates it.
                Dim SerialNumber As String = args(3)

                Return New SGTIN198(FilterVal, PartitionVal, CompanyPrefix, ItemReference, SerialNumber)
            Else
                Throw New EPCUriInvalidException(SGTIN_EncodingScheme, Uri)
            End If
        End Function

        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' The maximum is 10 to the power of the digit count, minus one, computed as a Double
            ' and then converted. For partition 0 that is 999,999,999,999. The partition is
            ' range-checked inside GetCompanyPrefixLength.
            Return CULng(10 ^ (GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function
        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function
        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function
        Public Shared Function GetMaxItemReference(ByVal PartitionValue As Integer) As ULong
            Return CULng(10 ^ (GetItemReferenceLength(PartitionValue))) - 1UL
        End Function
        Public Shared Function GetItemReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' The item reference takes the bits the prefix leaves out of
            ' SGTIN_ItemReferenceNumBits, so the two widths always add up to that constant.
            Return SGTIN_ItemReferenceNumBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function
        Public Shared Function GetItemReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return SGTIN_UriTotalLength - CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
            ' Both the GS1 alphanumeric check and the inclusive length bounds must pass.
            Return IsValidGS1Alphanum(SerialNumber) AndAlso (SerialNumber.Length >= SGTIN198_SerialNumberMinLength And SerialNumber.Length <= SGTIN198_SerialNumberMaxLength)
        End Function
        Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()
            ' Trimming happens before validation, so leading and trailing whitespace neither
            ' counts toward the length nor gets encoded.
            SerialNumber = SerialNumber.Trim
            If IsValidSerialNumber(SerialNumber) = False Then
                Throw New EPCFieldInvalidException(SGTIN_EncodingScheme, SGTIN_SerialNumberFieldName, SerialNumber)
            Else
                Dim Result() As Byte = EncodeGS1Alphanum(SerialNumber)
                ' Resizes the encoded bytes to exactly SGTIN198_SerialNumberMaxLength entries. Any
                ' added entries are zero.
                ReDim Preserve Result(SGTIN198_SerialNumberMaxLength - 1)
                Return Result
            End If
        End Function
        Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
            Dim Result As String = DecodeGS1Alphanum(EncodedSerialNumber)
            Try
                ' Any exception raised by this decode is rethrown as an EPCFieldInvalidException
                ' that names the encoded field and carries the raw bytes.
                Result = DecodeGS1Alphanum(EncodedSerialNumber)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(SGTIN_EncodingScheme, SGTIN198_EncodedSerialNumberFieldName, EncodedSerialNumber)
            End Try
            ' Decoded text is checked with the same rules as input, so stored data that decodes to
            ' invalid text is rejected.
            If IsValidSerialNumber(Result) = False Then Throw New EPCFieldInvalidException(SGTIN_EncodingScheme, SGTIN_SerialNumberFieldName, Result)
            Return Result
        End Function

#Region "Shared helper methods"

        ''' <summary>
        ''' These overrides give the base class the scheme and URI type strings for this encoding.
        ''' </summary>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return SGTIN_EncodingScheme
            End Get
        End Property
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return SGTIN_UriEPCTagType
            End Get
        End Property
        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return SGTIN_UriPureIdType
            End Get
        End Property
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' This is the inverse of CompanyPrefixLengthTable: a 12-digit prefix gives partition 0
            ' and a 6-digit prefix gives partition 6. A length outside the table's range is not
            ' checked here.
            Return CByte(12 - CompanyPrefixLength)
        End Function
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' Every table lookup calls this check first, so a bad partition throws
            ' EPCFieldOutOfRangeException with the allowed bounds instead of an index error.
            If PartitionValue < SGTIN198_PartitionValueMinValue Or PartitionValue > SGTIN198_PartitionValueMaxValue Then
                Throw New EPCFieldOutOfRangeException(SGTIN_EncodingScheme, SGTIN_PartitionFieldName, PartitionValue, SGTIN198_PartitionValueMinValue, SGTIN198_PartitionValueMaxValue)
            End If
        End Sub

#End Region

    End Class
End Namespace
