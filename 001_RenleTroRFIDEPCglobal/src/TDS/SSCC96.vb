' Represents a 96-bit SSCC EPC tag with header 31 hex. Each bit field of the tag memory is a
' property, read and written through the base GetEPCField and SetEPCField with a bit span and an
' allowed range. The partition value picks, from two parallel tables, how bits 81 down to 24 are
' split between company prefix and serial number. Because of that, the prefix and serial
' properties recompute their spans and maxima on every access, and they must be written after the
' partition. Tags are built from field values, from raw Gen2 PC and EPC words, or by parsing a tag
' URI, and they format back to zero-padded dotted strings.
Imports RenleTro.RFID.EPCglobal.TDS.TDSv1_4.ImplementationReference.Schemes

Namespace TDS
    ''' <summary>Implementation of the 96-bit SSCC structure.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class SSCC96
        Inherits EPCTag

        ''' <summary>
        ''' Both tables are indexed by partition value 0 to 6 and give the company prefix width in
        ''' bits and in decimal digits. For example, partition 5 gives 24 bits and 7 digits.
        ''' </summary>
        Protected Shared CompanyPrefixNumBitsTable As Integer() = {40, 37, 34, 30, 27, 24, 20}
        Protected Shared CompanyPrefixLengthTable As Integer() = {12, 11, 10, 9, 8, 7, 6}

        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal SerialNumber As ULong)
            ' The partition is assigned before prefix and serial, because their bit spans are
            ' derived from it. Unallocated is cleared last to fill bits 23 to 0.
            MyBase.New(96, &H31)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.SerialNumber = SerialNumber
            Me.Unallocated = 0
        End Sub


        Public Property FilterValue() As Byte
            Get
                ' Filter occupies bits 87 to 85, limited to 0 to 7.
                Return CByte(GetEPCField("Filter Value", 87, 85, 0UL, 7UL))
            End Get
            Set(ByVal value As Byte)
                SetEPCField("Filter Value", 87, 85, 0UL, 7UL, value)
            End Set
        End Property

        ''' <summary>
        ''' When setting the PartitionValue, you should be aware 
        '''    that the CompanyPrefix and SerialNumber will be reset to Zero.
        ''' </summary>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(GetEPCField("Partition Value", 84, 82, 0UL, 6UL))
            End Get
            Protected Set(ByVal value As Byte)
                ' Returning early keeps an unchanged partition from wiping the prefix and serial.
                If value = Me.PartitionValue Then Exit Property

                ' The old fields are zeroed while the old partition still defines their spans, so
                ' no stale bits remain under the new layout.
                Me.CompanyPrefix = 0
                Me.SerialNumber = 0

                SetEPCField("Partition Value", 84, 82, 0UL, 6UL, value)
            End Set
        End Property

        Public Property CompanyPrefix() As ULong
            Get
                ' The span starts at bit 81. With partition 0 (40 bits) it ends at bit 42.
                Return GetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Company Prefix", 81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
            End Set
        End Property

        Public Property SerialNumber() As ULong
            Get
                ' The serial starts just below the prefix and ends at bit 24. With partition 5 it
                ' runs from bit 57 to 24, which is 34 bits.
                Return GetEPCField("Serial Number", 81 - CompanyPrefixNumBits, 24, 0UL, MaxSerialNumber)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Serial Number", 81 - CompanyPrefixNumBits, 24, 0UL, MaxSerialNumber, value)
            End Set
        End Property

        Public Property Unallocated() As ULong
            Get
                ' The range 0 to 0 allows only zero in the trailing 24 bits.
                Return GetEPCField("Unallocated", 23, 0, 0UL, 0UL)
            End Get
            Protected Set(ByVal value As ULong)
                SetEPCField("Unallocated", 23, 0, 0UL, 0UL, value)
            End Set
        End Property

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

        Public ReadOnly Property MaxSerialNumber() As ULong
            Get
                Return GetMaxSerialNumber(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property SerialNumberNumBits() As Integer
            Get
                Return GetSerialNumberNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property SerialNumberLength() As Integer
            Get
                Return GetSerialNumberLength(PartitionValue)
            End Get
        End Property


        Public Overrides Function GetEncodingString() As String
            ' The filter is written unpadded, followed by the padded prefix and serial.
            Return FilterValue.ToString & "." & Me.GetGS1IdString
        End Function

        Public Overrides Function GetGS1IdString() As String
            ' The prefix is left-padded to its digit count, so with partition 5 the prefix 614141
            ' becomes 0614141.
            Dim GetCompanyPrefixFormatString As String = "D" & Me.CompanyPrefixLength.ToString
            ' Serial digits are whatever TotalDataDigits leaves after the prefix digits.
            Dim SerialNumberLengthValue As Integer = Me.TotalDataDigits - Me.CompanyPrefixLength
            Dim GetSerialNumberFormatString As String = "D" & SerialNumberLengthValue.ToString
            Return CompanyPrefix.ToString(GetCompanyPrefixFormatString) & "." & SerialNumber.ToString(GetSerialNumberFormatString)
        End Function


#Region " IComparable "
        Public Function CompareTo(ByVal obj As Object) As Integer
            ' TryCast yields Nothing for an object that is not an EPCEncoding, and that Nothing is
            ' passed on to EPCMemory.Compare.
            Return Me.Compare(Me, TryCast(obj, EPCEncoding))
        End Function
#End Region 'IComparable

#Region " IComparable of Type "
        Public Function CompareTo(ByVal other As SSCC96) As Integer
            Return Compare(Me, other)
        End Function


        Public Function Equals(ByVal other As SSCC96) As Boolean
            Return (Me.CompareTo(other) = 0)
        End Function


        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function
#End Region 'IComparable of Type


#Region " ParseEPCTagUri "

        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            If Text.RegularExpressions.Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
                Const GS1PrefixRowIndex As Integer = 0
                Const GS1IdentifierRowIndex As Integer = 1
                Const GS1SerialNumberRowIndex As Integer = 2

                ' The fifth colon-separated part holds filter, prefix and serial separated by
                ' dots.
                Dim UriParts() As String = Uri.Split(":"c)
                Dim CompanyPrefixComponents() As String = UriParts(4).Split("."c)
                Dim FilterValue As Byte = CompanyPrefixComponents(GS1PrefixRowIndex)
                ' The partition is taken from the digit count of the prefix, so leading zeros in
                ' the URI matter.
                Dim PartitionValue As Byte = LookupPartitionValue(CompanyPrefixComponents(GS1IdentifierRowIndex).Length)
                ' The implicit string conversions parse the decimal digits into numbers.
                Dim CompanyPrefix As ULong = CompanyPrefixComponents(1)
                Dim SerialNumber As ULong = CompanyPrefixComponents(2)


                Return New SSCC96(FilterValue, PartitionValue, CompanyPrefix, SerialNumber)
            Else
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If

        End Function
#End Region 'ParseEPCTagUri


        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Exponentiation yields a Double that is narrowed to ULong. Partition 0 gives 10^12 −
            ' 1 = 999999999999.
            Return (10 ^ GetCompanyPrefixLength(PartitionValue)) - 1
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxSerialNumber(ByVal PartitionValue As Integer) As ULong
            Return (10 ^ GetSerialNumberLength(PartitionValue)) - 1
        End Function

        Public Shared Function GetSerialNumberNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' The serial width is the remaining data bits after the prefix width for this
            ' partition.
            Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetSerialNumberLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' These overrides pass the class's shared scheme and URI type names up to the base class.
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
        ''' This builds the tag from raw Gen2 words, passing EncodingLength and header 31 hex to
        ''' InitEPCTag instead of setting fields.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            InitEPCTag(EncodingLength, Gen2PC, EPCData, &H31)
        End Sub


        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' This inverts CompanyPrefixLengthTable, so a 7-digit prefix gives 5. A length under 6
            ' yields a value above 6, and a length over 12 gives a negative result that cannot fit
            ' in a Byte.
            Return 12 - CompanyPrefixLength
        End Function

        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' The seven table entries make 0 to 6 the only valid indices.
            If PartitionValue < 0 Or 6 < PartitionValue Then Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
        End Sub
    End Class
End Namespace
