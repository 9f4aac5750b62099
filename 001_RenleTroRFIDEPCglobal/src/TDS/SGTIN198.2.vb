' Represents a 198-bit SGTIN tag held in the EPCTag base memory. The filter, partition, company
' prefix and item reference are numeric bit fields accessed through GetEPCField and SetEPCField.
' The serial number is character data in bits 139..0, converted by an encode and decode pair. The
' partition picks, through two tables, how the bits and digits above bit 140 are divided between
' prefix and item reference. Because those widths are re-read from the stored partition on every
' access, the partition must be set before those two fields. The class prints itself as dotted
' text and parses the tag URI form.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal.TDS.SGTIN198InternalFields

Namespace TDS

    <CLSCompliant(False)> _
    Public Class SGTIN198
        Inherits EPCTag

        ' CONSTRUCTORS =================================================================================================

#Region " Constructors "

        ''' <summary>
        ''' The partition is assigned before the prefix and item reference because their positions
        ''' and maxima depend on it. The serial number does not depend on the partition and is
        ''' written last.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                        ByVal CompanyPrefix As ULong, ByVal ItemReference As ULong, ByVal SerialNumber As String)
            MyBase.new(198, 54)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.ItemReference = ItemReference
            Me.SerialNumber = SerialNumber
        End Sub

#End Region

        ' PROPERTIES =================================================================================================

#Region " Encoding Property Declarations "

        ''' <summary>
        ''' The filter occupies bits 189..187, so it accepts 0 through 7.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CByte(GetEPCField("Filter Value", _
                                    189, 187, _
                                    0UL, 7UL))
            End Get
            Set(ByVal Value As Byte)
                SetEPCField("Filter Value", _
                                189, 187, _
                                0UL, 7UL, Value)
            End Set
        End Property

        ''' <summary>
        ''' The partition occupies bits 186..184 and accepts 0 through 6. It is the index into both
        ''' lookup tables.
        ''' </summary>
        Public Property PartitionValue() As Byte
            Get
                Return CByte(GetEPCField("Partition Value", _
                                    186, 184, _
                                    0UL, 6UL))
            End Get
            Protected Set(ByVal Value As Byte)
                ' The prefix and item reference are cleared while the old partition still sets
                ' their boundaries. Once the new value is written, any leftover bits would be read
                ' under a different split. Assigning the current value again writes nothing and
                ' leaves both fields untouched.
                If (Value <> PartitionValue) Then
                    Me.CompanyPrefix = 0   ' zero the values of these two fields when the partition value changes
                    Me.ItemReference = 0
                    SetEPCField("Partition Value", _
                                    186, 184, _
                                    0UL, 6UL, Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The prefix begins at bit 183 and ends at 184 minus its width. For example, partition 0
        ''' uses 40 bits (183..144) and allows up to twelve digits, 999999999999.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                Return GetEPCField("Company Prefix", _
                                    183, 184 - CompanyPrefixNumBits, _
                                    0UL, MaxCompanyPrefix)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("Company Prefix", _
                                183, 184 - CompanyPrefixNumBits, _
                                0UL, MaxCompanyPrefix, Value)
            End Set
        End Property

        ''' <summary>
        ''' The item reference starts just below the prefix, at 183 minus the prefix width, and
        ''' always ends at bit 140, so it takes whatever the prefix leaves. With partition 0 that is
        ''' bits 143..140.
        ''' </summary>
        Public Property ItemReference() As ULong
            Get
                Return GetEPCField("Item Reference", _
                                    183 - CompanyPrefixNumBits, 140, _
                                    0UL, MaxItemReference)
            End Get
            Set(ByVal Value As ULong)
                SetEPCField("Item Reference", _
                                183 - CompanyPrefixNumBits, 140, _
                                0UL, MaxItemReference, Value)
            End Set
        End Property

        ''' <summary>
        ''' The serial is stored as characters, not as a number. The delegates convert between the
        ''' string and its bytes, and the 7 corresponds to the 7-bit character encoding those
        ''' helpers use.
        ''' </summary>
        Public Property SerialNumber() As String
            Get
                Return GetEPCField("Serial Number", _
                                    139, 0, _
                                    7, AddressOf DecodeSerialNumber)
            End Get
            Set(ByVal Value As String)
                SetEPCField("Serial Number", _
                                139, 0, _
                                7, AddressOf EncodeSerialNumber, Value)
            End Set
        End Property

#End Region

#Region " Special Properties "

        ''' <summary>
        ''' These values are recomputed from the stored partition on every read, so they track
        ''' PartitionValue immediately.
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

        Public ReadOnly Property MaxItemReference() As ULong
            Get
                Return GetMaxItemReference(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property ItemReferenceNumBits() As Integer
            Get
                Return GetItemReferenceNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property ItemReferenceLength() As Integer
            Get
                Return GetItemReferenceLength(PartitionValue)
            End Get
        End Property

#End Region

        ' CONVERSION  ================================================================================================

#Region " Conversion Functions "

        Public Overrides Function GetEncodingString() As String
            Return FilterValue.ToString & "." & GetGS1IdString()
        End Function

        ''' <summary>
        ''' The prefix and item reference are zero-padded to the partition's digit counts; for
        ''' example, prefix 614141 under partition 5 prints as 0614141. The serial is already text
        ''' and is appended as decoded.
        ''' </summary>
        Public Overrides Function GetGS1IdString() As String
            Dim num_company_prefix_digits As Integer = Me.CompanyPrefixLength
            Dim num_item_ref_digits As Integer = TotalDataDigits - CompanyPrefixLength

            Return CompanyPrefix.ToString("D" & num_company_prefix_digits.ToString) & "." & _
                    ItemReference.ToString("D" & num_item_ref_digits.ToString) & "." & _
                    SerialNumber
        End Function

#End Region

        ' COMPARISON =================================================================================================

#Region " Comparison Functions "

        ''' <summary>
        ''' An object that is not an EPCEncoding is passed to Compare as Nothing.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As SGTIN198) As Integer
            Return Compare(Me, other)
        End Function

        ''' <summary>
        ''' Returns true exactly when Compare returns 0.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As SGTIN198) As Boolean
            Return Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' Ordering is delegated to EPCMemory.Compare on the base encoding type.
        ''' </summary>
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#End Region

        ' PARSING  ====================================================================================================

#Region " Parsing Functions "

        ''' <summary>
        ''' After the text matches the scheme pattern, the fifth colon-separated word is split on
        ''' dots into filter, prefix, item reference and serial. For example, the word
        ''' 3.0614141.812345.ABC has a seven-character prefix, which maps to partition 12 - 7 = 5.
        ''' </summary>
        Public Overloads Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            Dim m1 As Match = Regex.Match(Uri, UriEPCTagEncodingRegexPattern)
            If (m1.Success) Then
                Dim UriWords() As String = Uri.Split(":"c)
                Dim GS1Components() As String = UriWords(4).Split("."c)

                Dim FilterValue As Byte = CType(GS1Components(0), Byte)
                ' The length is taken from the text so that leading zeros of the prefix still
                ' count toward the partition.
                Dim PartitionValue As Byte = LookupPartitionValue(GS1Components(1).Length)
                Dim CompanyPrefix As ULong = CType(GS1Components(1), ULong)
                Dim ItemReference As ULong = CType(GS1Components(2), ULong)
                ' The serial stays a string and is handed to the SerialNumber property, whose
                ' encoder trims and validates it.
                Dim SerialNumber As String = GS1Components(3)

                Return New SGTIN198(FilterValue, PartitionValue, CompanyPrefix, ItemReference, SerialNumber)
            Else
                ' Text that does not match the pattern raises EPCUriInvalidException naming this
                ' scheme and the URI.
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
        End Function

        ''' <summary>
        ''' Returns 10 raised to the prefix length, minus 1; length 7 gives 9999999. The power is a
        ''' Double that is then converted to ULong.
        ''' </summary>
        Public Overloads Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), ULong) - 1UL
        End Function

        ''' <summary>
        ''' The range check runs first, so a partition outside 0..6 raises
        ''' EPCFieldOutOfRangeException instead of an array index error.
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
        ''' The item reference gets the digits TotalDataDigits leaves after the prefix digits, so
        ''' its maximum shrinks as the prefix grows.
        ''' </summary>
        Public Overloads Shared Function GetMaxItemReference(ByVal PartitionValue As Integer) As ULong
            Return CType(10 ^ GetItemReferenceLength(PartitionValue), ULong) - 1UL
        End Function

        ''' <summary>
        ''' The item reference's bits are the part of TotalDataBits the prefix does not use.
        ''' </summary>
        Public Overloads Shared Function GetItemReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Overloads Shared Function GetItemReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' IsValidGS1Alphanum is evaluated first and then the length bounds, all short-circuited.
        ''' An empty string therefore fails on the lower bound of 1.
        ''' </summary>
        Public Overloads Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
            ' Serial Number field is between 1 and MaxSerialNumberLength long and conforms to GS1-Alphanum
            Return (IsValidGS1Alphanum(SerialNumber) _
                        AndAlso (1 <= SerialNumber.Length) _
                        AndAlso (SerialNumber.Length <= MaxSerialNumberLength))
        End Function

        ''' <summary>
        ''' Produces the serial field's bytes at a fixed size so that every serial fills the same
        ''' span.
        ''' </summary>
        Public Overloads Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()
            ' Surrounding whitespace is removed before validation, so " A1 " is encoded as "A1". A
            ' Nothing argument fails at this call with a NullReferenceException.
            SerialNumber = SerialNumber.Trim
            If (Not IsValidSerialNumber(SerialNumber)) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If

            ' Convert the String to ASCII bytes in 7-bit-ASCII encoding
            Dim Result() As Byte = EncodeGS1Alphanum(SerialNumber)

            ' Expand to full field size
            ReDim Preserve Result(MaxSerialNumberLength - 1)

            ' The array is now exactly MaxSerialNumberLength bytes long. The encoded characters
            ' keep their positions, and any slots added by ReDim Preserve hold zero.
            Return Result
        End Function

        ''' <summary>
        ''' Reverses EncodeSerialNumber. The decoded text must then pass the same GS1-Alphanum and
        ''' length rules as on encoding, so only values that could be written back are returned.
        ''' </summary>
        Public Overloads Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
            Dim SerialNumber As String = DecodeGS1Alphanum(EncodedSerialNumber)

            ' Process the Serial Number into the GS1-Alphanum character set
            Try
                ' Any failure in decoding is rethrown as EPCFieldInvalidException labelled "Serial
                ' Number Encoding", carrying the raw bytes.
                SerialNumber = DecodeGS1Alphanum(EncodedSerialNumber)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number Encoding", EncodedSerialNumber)
            End Try

            ' Verify the Serial Number meets the EPC-URI field conformance requirements
            If (Not IsValidSerialNumber(SerialNumber)) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If

            Return SerialNumber
        End Function

#End Region

        ' INTERFACE TO OTHER CLASSES =================================================================================

#Region " Friend-Access Functions "

        ''' <summary>
        ''' Creates the tag from raw Gen2 protocol-control and EPC words. It passes the same 54 as
        ''' the public constructor's base call.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            InitEPCTag(EncodingLength, Gen2PC, EPCData, 54)
        End Sub

#End Region

        ' INTERNAL PARAMETERS & HELPER FUNCTIONS =====================================================================

#Region " Internal Parameters "

        ''' <summary>
        ''' Holds the company prefix's bit width for each partition, indexed 0..6. The item
        ''' reference's width is TotalDataBits minus the entry.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, MaxSerialNumberLength}
        ''' <summary>
        ''' Holds the prefix's digit count for each partition, from 12 down to 6.
        ''' LookupPartitionValue inverts this table as 12 minus the length.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

        ''' <summary>
        ''' These overrides expose the SGTIN198InternalFields scheme constants to the EPCTag base.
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
        ''' Length 12 maps to partition 0 and length 6 to partition 6, matching
        ''' CompanyPrefixLengthTable.
        ''' </summary>
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            Return CType(12 - CompanyPrefixLength, Byte)
        End Function

        ''' <summary>
        ''' Allows 0 through 6, one value per table entry, and reports that range in the exception.
        ''' </summary>
        Protected Overloads Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If (PartitionValue < 0 Or 6 < PartitionValue) Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, CByte(0), CByte(6))
            End If
        End Sub

#End Region

    End Class

End Namespace
