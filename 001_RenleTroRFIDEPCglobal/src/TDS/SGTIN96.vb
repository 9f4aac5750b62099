' Encodes and decodes the 96-bit SGTIN EPC. It keeps the filter, partition, company prefix, item
' reference and serial number as bit fields, read and written through the inherited GetEPCField
' and SetEPCField. The partition value drives the layout: it indexes the two tables to give the
' company prefix's bit width and digit count, and the item reference gets what remains of 44 bits
' and 13 digits. Because of this, the partition must be stored before the prefix and item
' reference, and changing it clears both. ParseEPCTagUri builds a tag from URI text, and the
' string methods render the stored fields back as zero-padded decimal strings.
Imports System.Text.RegularExpressions

Namespace TDS
    <CLSCompliant(False)> _
    Public Class SGTIN96
        Inherits EPCTag

        ''' <summary>
        ''' Indexed by partition value 0 to 6, pairing with the same index in
        ''' CompanyPrefixLengthTable. For example, partition 5 gives 24 bits and 7 digits, which
        ''' leaves 44-24=20 bits and 13-7=6 digits for the item reference.
        ''' </summary>
        Private Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = New Integer() {40, 37, 34, 30, 27, 24, 20}
        Private Shared ReadOnly CompanyPrefixLengthTable() As Integer = New Integer() {12, 11, 10, 9, 8, 7, 6}

#Region "Constructors"
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, _
                        ByVal ItemReference As ULong, ByVal SerialNumber As ULong)
            MyBase.New(80, 8)
            Me.FilterValue = FilterValue
            '	Note: Setting PartitionValue here could cause CompanyPrefix to be set to 0,
            '			causing an exception if a CompanyPrefix>62^*6 is passed to us.  To resolve,
            '			check to see if CompanyPrefix can be encoded here, or just allow the exception
            '			to propogate up.  I choose the risk of the exception.
            Me.PartitionValue = PartitionValue
            ' This must come after the partition is assigned, because the prefix and item
            ' reference widths are read from the stored partition, and a later partition change
            ' would zero both.
            Me.CompanyPrefix = CompanyPrefix
            Me.ItemReference = ItemReference
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' Rebuilds the tag from the other tag's protocol control word and EPC data through the
        ''' Friend constructor below.
        ''' </summary>
        Public Sub New(ByVal SGTIN96Tag As SGTIN96)
            Me.New(SGTIN96Tag.ProtocolControl, SGTIN96Tag.GetEPCData)
        End Sub

        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            InitEPCTag(80, Gen2PC, EPCData, 8)
        End Sub
#End Region

#Region "Properties"
        Public Property FilterValue() As Byte
            Get
                FilterValue = GetEPCField(EPCField.FilterValue, 83, 3, 58, FilterValueMaxValue)
            End Get
            Set(ByVal value As Byte)
                SetEPCField(EPCField.FilterValue, 83, 3, 58, FilterValueMaxValue, value)
            End Set
        End Property

        Public Property PartitionValue() As Byte
            Get
                PartitionValue = GetEPCField(EPCField.PartitionValue, 86, 3, 58, PartitionValueMaxValue)
            End Get
            Protected Set(ByVal value As Byte)
                ' Only a real change clears the fields. Both are zeroed while the old partition
                ' still sets their positions and widths, so they are written under the old layout
                ' before it switches.
                If value <> PartitionValue Then
                    CompanyPrefix = 0
                    ItemReference = 0
                    SetEPCField(EPCField.PartitionValue, 86, 3, 58, PartitionValueMaxValue, value)
                End If
            End Set
        End Property

        Public Property CompanyPrefix() As ULong
            Get
                ' The width comes from the current partition, e.g. partition 5 gives 24.
                CompanyPrefix = GetEPCField(EPCField.CompanyPrefix, 89, CompanyPrefixNumBits, 58, MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCField.CompanyPrefix, 89, CompanyPrefixNumBits, 58, MaxCompanyPrefix, value)
            End Set
        End Property

        Public Property ItemReference() As ULong
            Get
                ' The item reference starts right after the company prefix and takes the rest of
                ' the 44 shared bits. For partition 5 that is offset 89+24=113, width 20, and at
                ' most 999999.
                ItemReference = GetEPCField(EPCField.ItemReference, 89 + CompanyPrefixNumBits, CompanyPrefixNumBitsBase - CompanyPrefixNumBits, 58, MaxItemReference)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCField.ItemReference, 89 + CompanyPrefixNumBits, CompanyPrefixNumBitsBase - CompanyPrefixNumBits, 58, MaxItemReference, value)
            End Set
        End Property

        Public Property SerialNumber() As ULong
            Get
                ' The serial number sits at a fixed offset 110 regardless of partition, with 38
                ' bits and a cap of 2^38-1.
                SerialNumber = GetEPCField(EPCField.SerialNumber, 110, SerialNumberNumBits, SerialNumberNumBits, SerialNumberMaxValue)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCField.SerialNumber, 110, SerialNumberNumBits, SerialNumberNumBits, SerialNumberMaxValue, value)
            End Set
        End Property

        ''' <summary>
        ''' This and the derived properties below recompute from the stored partition on every read,
        ''' so they follow any partition change at once.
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

        Public Overloads Overrides Function GetEncodingString() As String
            Return FilterValue.ToString + ";" + GetGS1IdString()
        End Function

        Public Overloads Overrides Function GetGS1IdString() As String
            Dim CompanyPrefixLen As Integer
            Dim ItemReferenceLen As Integer
            Dim SerialNumber As ULong
            Dim ItemReference As ULong
            Dim CompanyPrefix As ULong

            ' The locals shadow the properties, so the field values are fetched through Me and
            ' each one is read only once.
            CompanyPrefixLen = CompanyPrefixLength
            ItemReferenceLen = 13 - CompanyPrefixLength
            CompanyPrefix = Me.CompanyPrefix
            ItemReference = Me.ItemReference
            SerialNumber = Me.SerialNumber

            ' The prefix is zero-padded to its digit count, the item reference to the remaining
            ' digits, and the serial is not padded. For example, partition 5 with prefix 614141,
            ' item 812345 and serial 6789 gives "0614141;812345;6789".
            Return CompanyPrefix.ToString("D" + CompanyPrefixLen.ToString) + ";" + ItemReference.ToString("D" + ItemReferenceLen.ToString) + ";" + SerialNumber.ToString
        End Function

        Public Function GetGTINString() As String
            Dim CompanyPrefixLen As Integer
            Dim ItemReferenceLen As Integer

            CompanyPrefixLen = CompanyPrefixLength
            ItemReferenceLen = 13 - CompanyPrefixLength

            Dim ItemReference As String = Me.ItemReference.ToString("D" + ItemReferenceLen.ToString)
            ' Moves the padded item reference's first digit in front of the company prefix. For
            ' example, item 812345 with prefix 0614141 gives "80614141;12345".
            Return ItemReference.Substring(0, 1) + Me.CompanyPrefix.ToString("D" + CompanyPrefixLen.ToString) + ";" + ItemReference.Substring(1)
        End Function

        Public Function GetGTINRawString() As String
            ' Gives the same 13 digits without the separator, e.g. "8061414112345".
            Return GetGTINString.Replace(";", "")
        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' TryCast gives Nothing, rather than throwing, for an object that is not an
            ' EPCEncoding.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As SGTIN96) As Integer
            Return Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As SGTIN96) As Boolean
            ' Equality rests on the same comparison, equal only when Compare reports
            ' CompareResult.Equal.
            Return Compare(Me, other) = CompareResult.Equal
        End Function

#Region "Shared Interface"
#Region "Comparison Methods"
        Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            ' Shadows hides the inherited Compare and routes every comparison to
            ' EPCMemory.Compare.
            Return EPCMemory.Compare(v1, v2)
        End Function
#End Region

#Region "Encoding / Decoding Methods"
        Protected Shared Sub ThrowUriInvalidEx(ByVal EncodingScheme As String, ByVal Uri As String)
            Dim ex As Exception

            ' The URI fills the first format slot and the scheme the second; the URI is also
            ' passed as the parameter name.
            ex = New ArgumentException(String.Format(Resources._o_Does_not_appear_to_be_a_valid__0__EPC_URI, Uri, EncodingScheme), Uri)
            Throw ex
        End Sub

        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            If Regex.Match(Uri, EPCTagUriRegEx).Success Then
                Dim UriArgs() As String = Uri.Split(":"c)
                ' For "urn:epc:tag:sgtin-96:3.0614141.812345.6789", element 4 is
                ' "3.0614141.812345.6789", which splits into filter, prefix, item reference and
                ' serial.
                Dim EPCParts() As String = UriArgs(4).Split("."c)

                Dim FilterValue As Byte = CByte(EPCParts(0))
                ' The partition comes from how many digits the prefix text has, not from its
                ' value, so leading zeros count: "0614141" has 7 digits, giving partition 5, while
                ' CULng keeps only the value 614141.
                Dim PartitionValue As Byte = LookupPartitionValue(EPCParts(1).Length)
                Dim CompanyPrefix As ULong = CULng(EPCParts(1))
                Dim ItemReference As ULong = CULng(EPCParts(2))
                Dim SerialNumber As ULong = CULng(EPCParts(3))

                Return New SGTIN96(FilterValue, PartitionValue, CompanyPrefix, ItemReference, SerialNumber)
            Else
                ' Text that fails the pattern is rejected before any splitting, so the index
                ' lookups above only run on matched URIs.
                Throw New EPCUriInvalidException(Resources.SGTIN96, Uri)
            End If
        End Function
#End Region

#Region "Conversion / Support Methods"
        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Math.Pow works in Double; the largest case, partition 0, gives 10^12-1 =
            ' 999999999999, which Double holds exactly before the ULong conversion.
            Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return SGTIN96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return SGTIN96.CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxItemReference(ByVal PartitionValue As Integer) As ULong
            Return CULng(Math.Pow(10, GetItemReferenceLength(PartitionValue))) - 1UL
        End Function

        Public Shared Function GetItemReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Gives the bits left over from the 44. Partition 0 gives 4 bits and partition 6 gives
            ' 24.
            Return SGTIN96.CompanyPrefixNumBitsBase - SGTIN96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetItemReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Gives the digits left over from the 13. Partition 0 gives 1 digit and partition 6
            ' gives 7.
            Return SGTIN96.ItemReferenceNumDigitsBase - SGTIN96.CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

#End Region

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return Resources.SGTIN96
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return Resources._sgtin
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Resources.SGTIN
            End Get
        End Property

#Region "Support Methods"

        Public Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' Inverse of CompanyPrefixLengthTable: 12 digits gives 0 and 6 digits gives 6. The
            ' length is not checked here, so an unusual length is only caught later, when the
            ' partition is used.
            Return CByte(12 - CompanyPrefixLength)
        End Function

        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' The range 0 to 6 matches the seven entries in each table.
            If PartitionValue < 0 Or 6 < PartitionValue Then
                Throw New EPCFieldOutOfRangeException(Resources.SGTIN96, Resources.PartitionValue, PartitionValue, CByte(0), CByte(6))
            End If
        End Sub
#End Region

#Region "Constants"
        ''' <summary>
        ''' The total bit width shared by the company prefix and the item reference.
        ''' </summary>
        Protected Const CompanyPrefixNumBitsBase As Integer = 44

        ''' <summary>
        ''' The total digit count shared by the company prefix and the item reference.
        ''' </summary>
        Protected Const ItemReferenceNumDigitsBase As Integer = 13

        Protected Const SerialNumberNumBits As Integer = 38
        ''' <summary>
        ''' Equals 2^38-1, the largest value that fits in SerialNumberNumBits.
        ''' </summary>
        Protected Const SerialNumberMaxValue As ULong = 274877906943L
#End Region

    End Class

End Namespace
