' Encodes a 96-bit GDTI tag by mapping each identifier field onto a fixed or partition-dependent
' bit range of the tag memory held by the EPCTag base, through GetEPCField and SetEPCField. The
' 3-bit partition value selects, via two lookup tables, how bits 81 down to 41 and the 12 decimal
' digits are split between company prefix and document type. For that reason every prefix or
' document-type access reads the stored partition first. GetGS1IdString produces the text form,
' and ParseEPCTagUri reads it back, rebuilding the partition from the prefix's digit count.
Imports System.Text.RegularExpressions

Namespace TDS
	'***********************************************************************
	'Information on the GDTI-96 can be found in the
	'GS1 EPC Tag Data Standard:
	'http://www.gs1.org/gsmp/kc/epcglobal/tds/
	'***********************************************************************

	''' <summary>Represents an EPC Global Document Type Identifier GDTI-96 Class 1 tag.</summary>
	<CLSCompliant(False)>
	Public Class GDTI96
		Inherits EPCTag

		''' <summary>
		''' The partition must be written before the company prefix and document type, because their
		''' bit ranges and maximums are computed from the partition currently stored in the tag.
		''' </summary>
		Public Sub New( _
			ByVal FilterValue As Byte, _
			ByVal PartitionValue As Byte, _
			ByVal CompanyPrefix As ULong, _
			ByVal DocumentType As ULong, _
			ByVal SerialNumber As ULong _
			)
			MyBase.New(96, &H2C)
			Me.FilterValue = FilterValue
			Me.PartitionValue = PartitionValue
			Me.CompanyPrefix = CompanyPrefix
			Me.DocumentType = DocumentType
			Me.SerialNumber = SerialNumber
		End Sub

		Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
			InitEPCTag(96, Gen2PC, EPCData, &H2C)
		End Sub

		Public Property FilterValue As Byte
			Get
				Return CType(GetEPCField("FilterValue", 87, 85, 0, 7), Byte)
			End Get
			Set(ByVal value As Byte)
				SetEPCField("FilterValue", 87, 85, 0, 7, value)
			End Set
		End Property

		Public Property PartitionValue As Byte
			Get
				Return CType(GetEPCField("PartitionValue", 84, 82, 0, 6), Byte)
			End Get
			Protected Set(ByVal value As Byte)
				' Prefix and document type are cleared while the old partition still defines their
				' bit ranges, so no stale bits remain once the boundary between them moves.
				' Writing the same partition again leaves both untouched.
				If value <> Me.PartitionValue Then
					CompanyPrefix = 0
					DocumentType = 0
					SetEPCField("PartitionValue", 84, 82, 0, 6, value)
				End If
			End Set
		End Property

		Public Property CompanyPrefix As ULong
			Get
				' The prefix starts at bit 81 and runs downward for CompanyPrefixNumBits bits.
				' With partition 5 that is 24 bits, 81 to 58, capped at 9999999.
				Return GetEPCField("CompanyPrefix", 81, 82 - CompanyPrefixNumBits, _
					0, MaxCompanyPrefix)
			End Get
			Set(ByVal value As ULong)
				SetEPCField("CompanyPrefix", 81, 82 - CompanyPrefixNumBits, _
					0, MaxCompanyPrefix, value)
			End Set
		End Property

		Public Property DocumentType As ULong
			Get
				' The document type fills the rest down to bit 41. With partition 5 that is bits
				' 57 to 41, 17 bits, capped at 99999.
				Return GetEPCField("DocumentType", 81 - CompanyPrefixNumBits, _
					41, 0, MaxDocumentType)
			End Get
			Set(ByVal value As ULong)
				SetEPCField("DocumentType", 81 - CompanyPrefixNumBits, _
					41, 0, MaxDocumentType, value)
			End Set
		End Property

		Public Property SerialNumber As ULong
			Get
				' The serial uses the low 41 bits, 0 to 40, and the cap equals 2^41 − 1.
				Return GetEPCField("SerialNumber", 40, 0, 0, 2199023255551)
			End Get
			Set(ByVal value As ULong)
				SetEPCField("SerialNumber", 40, 0, 0, 2199023255551, value)
			End Set
		End Property

		Public ReadOnly Property MaxCompanyPrefix As ULong
			Get
				Return GetMaxCompanyPrefix(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property CompanyPrefixNumBits As Integer
			Get
				Return GetCompanyPrefixNumBits(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property CompanyPrefixLength As Integer
			Get
				Return GetCompanyPrefixLength(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property MaxDocumentType As ULong
			Get
				Return GetMaxDocumentType(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property DocumentTypeNumBits As Integer
			Get
				Return GetDocumentTypeNumBits(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property DocumentTypeLength As Integer
			Get
				Return GetDocumentTypeLength(PartitionValue)
			End Get
		End Property

		Public Overrides Function GetEncodingString() As String
			Return FilterValue.ToString() & "." & GetGS1IdString()
		End Function

		Public Overrides Function GetGS1IdString() As String
			Dim PrefixLength As Integer = CompanyPrefixLength
			' The 12 digits are shared, so with partition 0 (a 12-digit prefix) the document type
			' gets no digits and the string reads prefix, empty segment, serial, e.g.
			' 123456789012..5.
			Dim DocumentTypeLength As Integer = 12 - CompanyPrefixLength
			Dim st As String = _
				CompanyPrefix.ToString("D" & PrefixLength.ToString()) & "."

			If DocumentTypeLength > 0 Then
				' Zero-padded to its digit count, e.g. prefix length 7 and document type 89 give
				' 00089.
				st &= DocumentType.ToString("D" & DocumentTypeLength.ToString())
			End If

			st &= "." & SerialNumber.ToString()
			Return st
		End Function

		''' <summary>
		''' Any object that is not an EPCEncoding reaches Compare as Nothing.
		''' </summary>
		Public Overloads Function CompareTo(ByVal obj As Object) As Integer
			Return Compare(Me, TryCast(obj, EPCEncoding))
		End Function

		Public Overloads Function CompareTo(ByVal other As GDTI96) As Integer
			Return Compare(Me, other)
		End Function

		Public Overloads Function Equals(ByVal other As GDTI96) As Boolean
			Return Compare(Me, other) = 0
		End Function

		Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
			Return EPCMemory.Compare(v1, v2)
		End Function

		Public Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
			' The third group may be empty, which matches the form GetGS1IdString emits for
			' partition 0. The pattern is not anchored, and the fields are taken from the fifth
			' colon-separated token.
			If Regex.Match(Uri, "urn:epc:tag:gdti-96:(\d+)\.(\d+)\.(\d*)\.(\d+)").Success Then
				Dim Tokens As String() = Uri.Split(New Char() {":"c})
				Dim Fields As String() = Tokens(4).Split(New Char() {"."c})

				Dim FilterValue As Byte = CByte(Fields(0))
				' The partition comes from the prefix's digit count, leading zeros included, so
				' 0614141 (7 digits) gives partition 5.
				Dim PartitionValue As Byte = LookupPartitionValue(Fields(1).Length)
				Dim CompanyPrefix As ULong = CType(Fields(1), ULong)
				Dim DocumentType As ULong
				If Fields(2) = "" Then
					DocumentType = 0
				Else
					DocumentType = CType(Fields(2), ULong)
				End If
				Dim SerialNumber As ULong = CType(Fields(3), ULong)
				Return New GDTI96(FilterValue, PartitionValue, CompanyPrefix, _
					DocumentType, SerialNumber)
			Else
				Throw New EPCUriInvalidException("GDTI-96", Uri)
			End If
		End Function

		Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
			' Largest value with the partition's digit count, e.g. partition 5 gives 10^7 − 1 =
			' 9999999.
			Return CType(Math.Pow(10, GetCompanyPrefixLength(PartitionValue)), ULong) - CType(1, ULong)
		End Function

		Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return CompanyPrefixNumBitsTable(PartitionValue)
		End Function

		Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return CompanyPrefixLengthTable(PartitionValue)
		End Function

		Public Shared Function GetMaxDocumentType(ByVal PartitionValue As Integer) As ULong
			' For partition 0 the length is 0, so the maximum is 10^0 − 1 = 0 and the single
			' document-type bit can only hold 0.
			Return CType(Math.Pow(10, GetDocumentTypeLength(PartitionValue)), ULong) - CType(1, ULong)
		End Function

		Public Shared Function GetDocumentTypeNumBits(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			' Prefix and document type together always take 41 bits.
			Return 41 - CompanyPrefixNumBitsTable(PartitionValue)
		End Function

		Public Shared Function GetDocumentTypeLength(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return 12 - CompanyPrefixLengthTable(PartitionValue)
		End Function

		Protected Overrides ReadOnly Property _EncodingScheme As String
			Get
				Return "GDTI-96"
			End Get
		End Property

		Protected Overrides ReadOnly Property _UriEPCTagType As String
			Get
				Return "gdti-96"
			End Get
		End Property

		Protected Overrides ReadOnly Property _UriPureIdType As String
			Get
				Return "gdti"
			End Get
		End Property

		Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
			' Inverse of CompanyPrefixLengthTable: 12 digits give 0 and 6 digits give 6. Lengths
			' over 12 give a negative value, which the Byte conversion rejects with an
			' OverflowException, and lengths under 6 yield a partition above 6.
			Return CType(12 - CompanyPrefixLength, Byte)
		End Function

		Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
			' Guards every table lookup, since both tables are indexed by partition and have seven
			' entries.
			If PartitionValue < 0 Or 6 < PartitionValue Then
				Throw New EPCFieldOutOfRangeException( _
					"GDTI-96", "PartitionValue", PartitionValue, CByte(0), CByte(6))
			End If
		End Sub

		''' <summary>
		''' Indexed by partition 0 to 6. Each entry pairs a bit width with the digit count at the
		''' same index in the table below, e.g. partition 3 gives 30 bits for 9 digits.
		''' </summary>
		Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = _
			New Integer() {40, 37, 34, 30, 27, 24, 20}
		Shared ReadOnly CompanyPrefixLengthTable As Integer() = _
			New Integer() {12, 11, 10, 9, 8, 7, 6}

	End Class

End Namespace
