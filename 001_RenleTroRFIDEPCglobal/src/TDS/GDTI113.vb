Imports System.Text.RegularExpressions

Namespace TDS

    ''' <summary> Represents a GDTI-113 Document Type </summary>
    ''' <remarks>Documentation available on www.gs1.org</remarks>
    <CLSCompliant(False)> _
    Public Class GDTI113
        Inherits EPCTag
#Region "Constructors"

        ''' <summary>Named factory constructor</summary>
        ''' <param name="FilterValue">The tag filter value (between 0 and 7 inclusive)</param>
        ''' <param name="PartitionValue">The tag partition value (between 0 and 6 inclusive)</param>
        ''' <param name="CompanyPrefix">The company prefix, ensure that you set <paramref name="PartitionValue"/> appropriately before attempting to set this field</param>
        ''' <param name="DocumentType">The document type, ensure that you set <paramref name="PartitionValue"/> appropriately before attempting to set this field</param>
        ''' <param name="SerialNumber">The serial number, up to 17 characters</param>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal DocumentType As ULong, ByVal SerialNumber As String)
            MyBase.New(113, CByte(&H3A))
            Me.FilterValue = FilterValue
            ' PartitionValue must be set before CompanyPrefix and DocumentType. Its setter zeroes
            ' both fields when the partition changes, and their allowed maximums are read from the
            ' current partition. Reversing the order would wipe or reject them.
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.DocumentType = DocumentType
            Me.SerialNumber = SerialNumber
            Return
        End Sub 'New

        ''' <summary>Protected class constructor</summary>
        ''' <param name="Gen2PC">The EPC G2 tag Protocol Control bits</param>
        ''' <param name="EPCData">The EPCData without CRC16 or Gen2PC</param>
        ''' <remarks>This constructor should only be used to read tag data from an actual tag. If you are writing to a tag you should always use the other constructor</remarks>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' The fields are loaded straight from the tag data without going through the property
            ' setters, so neither the partition reset nor serial validation runs here. The length
            ' 113 and header &H3A must match the public constructor.
            InitEPCTag(113, Gen2PC, EPCData, CByte(&H3A))
            Return
        End Sub 'New
#End Region 'Constructors

#Region "Properties"

        ''' <summary> Gets or sets the tag filter value </summary>
        ''' <value>Integer value between 0 and 7</value>
        ''' <remarks>This value is not used for matching, so its value is not important in most cases and can be left at zero</remarks>
        Public Property FilterValue() As Byte
            Get
                Return CByte(GetEPCField("FilterValue", 89, 3, 0, 7))
            End Get
            Set(ByVal value As Byte)
                SetEPCField("FilterValue", 89, 3, 0, 7, CULng(value))
            End Set
        End Property 'FilterValue

        ''' <summary> Gets or sets the partition value </summary>
        ''' <value>Integer from 0 to 6 inclusive</value>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(GetEPCField("PartitionValue", 95, 3, 0, 6))
            End Get
            Protected Set(ByVal value As Byte)
                ' Assigning the current partition again leaves CompanyPrefix and DocumentType
                ' untouched. Only an actual change clears them.
                If value <> PartitionValue Then
                    ' Reset fields with a dependency on this value
                    CompanyPrefix = 0
                    ' Both fields are cleared while the old partition is still stored, so the
                    ' zeroes are written under the old layout before the new partition is written
                    ' below.
                    DocumentType = 0
                    SetEPCField("PartitionValue", 95, 3, 0, 6, CULng(value))
                End If
            End Set
        End Property 'PartitionValue

        ''' <summary> Gets or sets the company prefix for the current partition </summary>
        ''' <value>Integer value in the range of 0 to MaxCompanyPrefix</value>
        ''' <remarks>Ensure you set PartitionValue to an appropriate value before attempting to set this field</remarks>
        Public Property CompanyPrefix() As ULong
            Get
                ' The allowed maximum follows the current partition, so a prefix valid under one
                ' partition may be out of range under another.
                Return GetEPCField("CompanyPrefix", 98, CompanyPrefixNumBits, 0, MaxCompanyPrefix)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("CompanyPrefix", 98, CompanyPrefixNumBits, 0, MaxCompanyPrefix, Value)
            End Set
        End Property 'CompanyPrefix

        ''' <summary> Gets or sets the document type for the current partition </summary>
        ''' <value>Integer value in the range of 0 to MaxDocumentType</value>
        ''' <remarks>Ensure you set PartitionValue to an appropriate value before attempting to set this field</remarks>
        Public Property DocumentType() As ULong
            Get
                ' As with CompanyPrefix, the allowed maximum changes with the partition.
                Return GetEPCField("DocumentType", 98 - CompanyPrefixNumBits, DocumentTypeNumBits, 0, MaxDocumentType)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("DocumentType", 98 - CompanyPrefixNumBits, DocumentTypeNumBits, 0, MaxDocumentType, Value)
            End Set
        End Property 'DocumentType

        ''' <summary> Gets or sets the serial number in 8 bit ASCII on this tag </summary>
        ''' <value>Text, up to 17 characters long, allowed characters are a to z (upper or lower case), plus the numbers 0 to 9, and the symbols - / '  ( ) . + ? ! ' ' " % * , - . / : ; = _ </value>
        Public Property SerialNumber() As String
            Get
                Return GetEPCField("SerialNumber", 139, 68, AddressOf DecodeSerialNumber)
            End Get
            Set(ByVal value As String)
                SetEPCField("SerialNumber", 139, 68, AddressOf EncodeSerialNumber, value)
            End Set
        End Property 'SerialNumber


        ''' <summary> Gets the maximum allowed value of CompanyPrefix for the current partition </summary>
        ''' <value>Integer value</value>
        ''' <remarks>Based on the current value of the PartitionValue property</remarks>
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                Return GetMaxCompanyPrefix(PartitionValue)
            End Get
        End Property 'MaxCompanyPrefix

        ''' <summary> Gets the number of bits allocated to the CompanyPrefix field on this tag </summary>
        ''' <value>Integer value in the range of 20 to 40 bits</value>
        ''' <remarks>
        ''' Based on the current value of the PartitionValue property
        ''' Because this is a fixed length tag you need to decide how many significant digits your GS1 company prefix has before determining the appropriate value for the PartitionValue property.
        ''' </remarks>
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GetCompanyPrefixNumBits(PartitionValue)
            End Get
        End Property 'CompanyPrefixNumBits

        ''' <summary> Gets the number of decimal digits in the Company Prefix field </summary>
        ''' <value>Integer value between 6 and 12 digits</value>
        ''' <remarks>
        ''' Based on the current value of the PartitionValue property
        ''' This is equal to the length of the company prefix in digits.
        ''' Because this is a fixed length tag you need to decide how many significant digits your GS1 company prefix has before determining the appropriate value for the PartitionValue property.
        ''' </remarks>
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GetCompanyPrefixLength(PartitionValue)
            End Get
        End Property 'CompanyPrefixLength


        ''' <summary> Gets the maximum allowed value of DocumentType for the current partition </summary>
        ''' <value>Integer value</value>
        ''' <remarks>Based on the current value of the PartitionValue property</remarks>
        Public ReadOnly Property MaxDocumentType() As ULong
            Get
                Return GetMaxDocumentType(PartitionValue)
            End Get
        End Property 'MaxDocumentType

        ''' <summary> Gets the number of bits allocated to the DocumentType field on this tag </summary>
        ''' <value>Integer value in the range of 0 to 20 bits</value>
        ''' <remarks>
        ''' Based on the current value of the PartitionValue property
        ''' 98 - Company Prefix bits = this value
        ''' Because this is a fixed length tag you need to decide how many significant digits your GS1 company prefix has before determining the appropriate value for the PartitionValue property.
        ''' </remarks>
        Public ReadOnly Property DocumentTypeNumBits() As Integer
            Get
                Return GetDocumentTypeNumBits(PartitionValue)
            End Get
        End Property 'DocumentTypeNumBits

        ''' <summary> Gets the number of decimal digits in the DocumentType field </summary>
        ''' <value>Integer value between 0 and 6 digits</value>
        ''' <remarks>
        ''' Based on the current value of the PartitionValue property
        ''' This is equal to the length of item reference in digits (after zero padding)
        ''' Because this is a fixed length tag you need to decide how many significant digits your GS1 company prefix has before determining the appropriate value for the PartitionValue property.
        ''' </remarks>
        Public ReadOnly Property DocumentTypeLength() As Integer
            Get
                Return GetDocumentTypeLength(PartitionValue)
            End Get
        End Property 'DocumentTypeLength

#End Region 'Properties

#Region "Public Methods"

        ''' <summary> Gets the encoding scheme and optional tag filter value in string format </summary>
        ''' <returns>String containing the encoding scheme and optional tag filter values as you would find on a GS1 2D barcode</returns>
        Public Overrides Function GetEncodingString() As String
            ' The filter value comes first, then a "1", then the GS1 string. For example, filter 3
            ' gives "31" followed by GetGS1IdString.
            Return (FilterValue.ToString & "1" & GetGS1IdString())
        End Function

        ''' <summary> Gets the encoded data in a format suitable for output as a GS1 barcode </summary>
        ''' <returns>String (Not Null)</returns>
        Public Overrides Function GetGS1IdString() As String
            ' Field lengths and data must be output using string in order to maintain leading zeros
            Dim GS1String As String = CompanyPrefix.ToString("D" & CompanyPrefixLength.ToString) & "1"
            ' This equals DocumentTypeLength, since the company prefix and document type digits
            ' always total 20.
            Dim DocumentLength As Integer = 20 - CompanyPrefixLength

            If DocumentLength > 0 Then
                ' Zero padding keeps leading zeros, for example partition 6 with DocumentType 42
                ' gives "00000042".
                GS1String += DocumentType.ToString("D" & DocumentLength.ToString)
            End If

            ' For partition 0, CompanyPrefix 614141, DocumentType 5 and serial "789", the result
            ' joins "614141", "1", "00000000000005", "1" and "789".
            GS1String += "1" & SerialNumber
            Return GS1String
        End Function 'GetGS1IdString

#End Region 'Public Methods

#Region "IComparable<EPCTDSTag> Implementation"

        ''' <summary>Default sort order comparer </summary>
        ''' <param name="obj">Object to compare with (if not valid EPCTDSTag type, this object is always placed first in list)</param>
        ''' <returns>-1 if this object is first, 0 if objects are numerically equal, +1 if <paramref name="obj"/> is first.</returns>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' Any obj that is not an EPCEncoding is passed on as Nothing.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function 'CompareTo

        ''' <summary>Default sort order comparer </summary>
        ''' <param name = "other">Tag to compare with</param>
        ''' <returns>-1 if this object is first, 0 if objects are numerically equal, +1 if <paramref name="other"/> is first.</returns>
        Public Overloads Function CompareTo(ByVal other As GDTI113) As Integer
            Return Compare(Me, other)
        End Function 'CompareTo

#End Region 'IComparable<T> Implementation

#Region "IEquatable<EPCTDSTag> Implementation"

        ''' <summary>Object equality comparison</summary>
        ''' <param name="other">Object to compare with</param>
        ''' <returns>True if objects are numerically equal, False if they are unequal</returns>
        Public Overloads Function Equals(ByVal other As GDTI113) As Boolean
            Return Compare(Me, other) = 0
        End Function 'Equals

#End Region 'IEquatable<GDTI113> Implementation

#Region "Static Methods"

        ''' <summary>Numerical comparison of two tags derived from EPCEncoding</summary>
        ''' <param name = "v1">The tag appearing before in numerical order</param>
        ''' <param name = "v2">The tag appearing after in numerical order</param>
        ''' <returns>-1 = v1 is less than v2 (v1 before v2), 0 = v1 equals v2, +1 = v1 is greater than v2 (V1 after V2)</returns>
        ''' <remarks>This can be used as a default sort order for a list containing different types of tags derived from EPCEncoding.</remarks>
        Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function 'Compare

        ''' <summary> Parses EPCTagURI format into an appropriate derived class of EPCTag </summary>
        ''' <param name="Uri">EPCTagURI string to parse as described in TDS 1.4 section 6. Allowed values are as follows:
        ''' urn:epc:tag:gdti-113:Filter.CompanyPrefix.DocumentType.SerialNumber
        ''' </param>
        ''' <returns>Appropriate derived type of EPCTag object, if possible. Otherwise throws exception</returns>
        Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' The match is case-sensitive and anchored at the start, so an upper-case scheme
            ' prefix is rejected. A match also guarantees at least five colon-separated parts for
            ' the split below.
            If Regex.Match(Uri, "^urn:epc:tag:gdti-113:").Success Then
                Dim FilterValue As Byte
                Dim CompanyPrefix As ULong
                Dim DocumentType As ULong
                Dim SerialNumber As String

                ' The fifth colon-separated part holds
                ' Filter.CompanyPrefix.DocumentType.SerialNumber. Fewer than four dot-separated
                ' fields makes the indexing below throw IndexOutOfRangeException.
                Dim fields As String() = Uri.Split(":"c)(4).Split("."c)
                Dim PartitionValue As Byte

                FilterValue = CByte(fields(0))
                ' The partition comes from the digit count of the company prefix text before
                ' conversion, so leading zeros count toward it. A prefix shorter than 6 digits
                ' makes the length minus 6 negative, and CByte throws OverflowException.
                PartitionValue = LookupPartitionValue(fields(1).Length)
                CompanyPrefix = CULng(fields(1))

                ' An empty DocumentType field is accepted and means 0, since CULng of an empty
                ' string would throw InvalidCastException.
                If fields(2) = "" Then
                    DocumentType = 0
                Else
                    DocumentType = CULng(fields(2))
                End If

                ' Only the fourth dot-separated field is taken, so text after any further dot is
                ' not part of the serial.
                SerialNumber = fields(3)
                Return New GDTI113(FilterValue, PartitionValue, CompanyPrefix, DocumentType, SerialNumber)
            Else
                Throw New EPCUriInvalidException("gs1:gdti-113", Uri)
            End If
        End Function 'ParseEPCTagUri

        ''' <summary> Gets the maximum allowed value of CompanyPrefix for the requested partition </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value as an unsigned 64-bit integer</returns>
        Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Ten to the power of the digit count, minus one. Partition 0 gives 6 digits and a
            ' maximum of 999999; partition 6 gives 12 digits and 999999999999. Math.Pow returns a
            ' Double, which holds these powers of ten exactly.
            Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function 'GetMaxCompanyPrefix

        ''' <summary> Gets the number of bits allocated to the CompanyPrefix field on this tag </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value in the range of 20 to 40 bits</returns>
        ''' <remarks>Because this is a fixed length tag you need to decide how many significant digits your GS1 company prefix has before determining the appropriate value for the PartitionValue property</remarks>
        Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function 'GetCompanyPrefixNumBits

        ''' <summary> Gets the number of decimal digits in the company prefix for this partition value </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value between 6 and 12 digits</returns>
        ''' <remarks>This is equal to the length of the company prefix in digits.
        ''' Because this is a fixed length tag you need to decide how many significant digits your company prefix has before determining the appropriate value for the PartitionValue property</remarks>
        Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function 'GetCompanyPrefixLength


        ''' <summary> Gets the maximum allowed value of DocumentType for the requested partition </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value as an unsigned 64-bit integer</returns>
        Shared Function GetMaxDocumentType(ByVal PartitionValue As Integer) As ULong
            ' The digit count is 20 minus the company prefix length. Partition 0 gives 14 digits
            ' and a maximum of 99999999999999, still exact as a Double.
            Return CULng(Math.Pow(10, GetDocumentTypeLength(PartitionValue))) - 1UL
        End Function 'GetMaxDocumentType

        ''' <summary> Gets the number of bits allocated to the DocumentType field for this partition </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value in the range of 0 to 20 bits</returns>
        ''' <remarks>Because this is a fixed length tag you need to decide how many significant digits your company prefix has before determining the appropriate value for the PartitionValue property</remarks>
        Shared Function GetDocumentTypeNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' The bit widths of the company prefix and document type always total 98.
            Return 98 - CompanyPrefixNumBitsTable(PartitionValue)
        End Function 'GetDocumentTypeNumBits

        ''' <summary> Gets the number of decimal digits in the DocumentType field </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <returns>Integer value between 0 and 6 digits</returns>
        ''' <remarks>This is equal to the length of DocumentType in digits (after zero padding). Because this is a fixed length tag you need to decide how many significant digits your company prefix has before determining the appropriate value for the PartitionValue property</remarks>
        Shared Function GetDocumentTypeLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Company prefix digits and document type digits always total 20, for example 6 + 14
            ' for partition 0 or 12 + 8 for partition 6.
            Return 20 - CompanyPrefixLengthTable(PartitionValue)
        End Function 'GetDocumentTypeLength

        ''' <summary> Tests serial number for validity </summary>
        ''' <param name="SerialNumber">Serial Number to test</param>
        ''' <returns>True, if valid<para />False, if invalid</returns>
        Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
            ' Accepts zero to 17 digits, so an empty serial is valid; the serial is encoded as a
            ' number. A null argument makes Regex.IsMatch throw ArgumentNullException.
            Return Regex.IsMatch(SerialNumber, "^[0-9]{0,17}$")
        End Function 'IsValidSerialNumber

        ''' <summary>Converts string serial number to numeric encoded form</summary>
        Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As ULong
            ' Surrounding whitespace is dropped before validation, so a serial read back may be
            ' shorter than the one assigned.
            SerialNumber = SerialNumber.Trim()

            If Not IsValidSerialNumber(SerialNumber) Then
                Throw New EPCFieldInvalidException("gs1:gdti-113", "SerialNumber", SerialNumber)
            End If

            ' The leading "1" keeps the serial's leading zeros through the numeric conversion, for
            ' example "00123" becomes 100123. An empty serial encodes as 1. A serial of at most 17
            ' characters gives at most 18 digits, which fits in a ULong.
            Return CULng("1" & SerialNumber)
        End Function 'EncodeSerialNumber

        ''' <summary>Converts numeric encoded serial number to string form</summary>
        Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber As ULong) As String
            Dim encodedString As String = EncodedSerialNumber.ToString

            ' A value without the leading "1" marker was not produced by EncodeSerialNumber. For
            ' example 0 gives "0" and is rejected. ToString of a ULong is never empty, so only the
            ' marker test can reject here.
            If String.IsNullOrEmpty(encodedString) OrElse Not encodedString.StartsWith("1") Then
                Throw New EPCFieldInvalidException("gs1:gdti-113", "SerialNumber", EncodedSerialNumber)
            End If

            ' Stripping the marker turns 100123 back into "00123", and 1 into an empty serial.
            Dim SerialNumber As String = encodedString.Substring(1)

            If Not IsValidSerialNumber(SerialNumber) Then
                Throw New EPCFieldInvalidException("gs1:gdti-113", "SerialNumber", SerialNumber)
            End If

            Return SerialNumber
        End Function 'DecodeSerialNumber

#End Region 'Static Methods

#Region "EPCTag Abstract Implementation"
        ''' <summary>Gets the encoding scheme name as it appears in the W3C XML schema</summary>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                ' The same scheme text is passed as the scheme name to every exception this class
                ' throws.
                Return "gs1:gdti-113"
            End Get
        End Property 'EncodingScheme

        ''' <summary>Gets the type of EPC tag when represented as an EPCTagURI</summary>
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return "gdti-113"
            End Get
        End Property 'UriEPCTagType

        ''' <summary>Gets the type of this Pure Identity EPCTagURI</summary>
        ''' <value>Can be simple data types such as URI, Integer, String, Date, or other formats such as ISBN.</value>
        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return "gdti"
            End Get
        End Property 'UriPureIdType

#End Region 'EPCTag Abstract Implementation

#Region "Internals"
        ''' <summary> Verifies partition value is between 0 and 6 inclusive (with optional exception) </summary>
        ''' <param name="PartitionValue">TDS tag partition number (allowed values are integers 0 to 6)</param>
        ''' <exception cref="EPCFieldOutOfRangeException">Thrown if <paramref name="PartitionValue" /> is less than 0 or greater than 6</exception>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If (PartitionValue < 0) Or (6 < PartitionValue) Then
                Throw New EPCFieldOutOfRangeException("gs1:gdti-113", "PartitionValue", PartitionValue, CByte(0), CByte(6))
            End If
        End Sub 'VerifyPartitionValueIsInRange

        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            Return CByte(CompanyPrefixLength - 6)
        End Function 'LookupPartitionValue

#End Region 'Internals

#Region "Constant Data"

        Shared ReadOnly CompanyPrefixNumBitsTable As Integer()
        Shared ReadOnly CompanyPrefixLengthTable As Integer()

        ''' <summary>
        ''' Both tables are indexed by partition value 0 to 6 and hold seven entries each. Every
        ''' lookup is guarded by VerifyPartitionValueIsInRange. In the length table, partition 0
        ''' means 6 digits and partition 6 means 12.
        ''' </summary>
        Shared Sub New()
            ' Initialize Company Prefix bit length lookup table
            CompanyPrefixNumBitsTable = New Integer(6) {24 + 4, 27 + 3, 30 + 2, 34 + 1, 37 + 0, 40 + -1, 40 + 0}
            ' Initialize Company Prefix digit length lookup table
            CompanyPrefixLengthTable = New Integer(6) {6, 7, 8, 9, 10, 11, 12}
            Return
        End Sub 'New
#End Region 'ConstantData
    End Class 'GDTI113
End Namespace
