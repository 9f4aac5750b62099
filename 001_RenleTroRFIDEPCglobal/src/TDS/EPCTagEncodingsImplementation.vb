' Defines three EPC tag types, DoD96, GDTI96 and GDTI113, each a partial class inheriting EPCTag.
' Their properties hold no values of their own: each one reads and writes a named bit range of the
' tag's memory through the base GetEPCField and SetEPCField helpers, with range limits or encoder
' and decoder delegates. Values arrive in one of three ways: the public constructor writes each
' property in turn, ParseEPCTagUri splits a URI into field strings and passes them to that
' constructor, and the protected constructor takes a Gen2 PC word and an array of data words.
' GetGS1IdString and GetEncodingString rebuild text from memory. For both GDTI types the partition
' value sets the width and range of the company prefix and document type, so it must be written
' before them.
#Region " Option Statements "

Option Strict On
Option Explicit On
Option Infer Off

#End Region

#Region " Imports Directives "

Imports System.CLSCompliantAttribute
Imports System.Globalization.CultureInfo
Imports System.Runtime.InteropServices.ComVisibleAttribute
Imports System.Text.RegularExpressions
Imports System.Text.RegularExpressions.Regex

Imports RenleTro.RFID.EPCglobal.EPCEncoding
Imports RenleTro.RFID.EPCglobal.EPCMemory
Imports RenleTro.RFID.EPCglobal.EPCTags

#End Region

Namespace TDS

#Region " InterfaceCode - DoD96 "

    <CLSCompliant(False)> _
    Partial Public Class DoD96
        Inherits EPCTag

#Region " Constructors "

        ''' <summary>
        ''' Reserves the encoding through the base constructor, then stores each argument through
        ''' its property so that the setters' range checks and encoding apply. The identifier is
        ''' trimmed here, and its encoder trims it again.
        ''' </summary>
        Public Sub New( _
            ByVal FilterValue As Byte, _
            ByVal GovtManagedIdentifier As String, _
            ByVal SerialNumber As ULong)

            ' The second base argument, 47, is the same value the word-array constructor of this
            ' type passes to InitEPCTag.
            MyBase.New(96, 47)
            Me.FilterValue = FilterValue
            Me.GovtManagedIdentifier = GovtManagedIdentifier.Trim()
            Me.SerialNumber = SerialNumber

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Held from bit 87 down to bit 84, and limited to 0 through 15, which is as many values as
        ''' four positions can hold.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CType(GetEPCField("Filter Value", 87, 84, 0UL, 15UL), Byte)
            End Get
            Set(ByVal value As Byte)
                SetEPCField("Filter Value", 87, 84, 0UL, 15UL, CType(value, ULong))
            End Set
        End Property

        ''' <summary>
        ''' Stored from bit 83 down to SerialNumberBits as character bytes. The setter turns the
        ''' text into six ASCII bytes with EncodeGovtManagedIdentifier, and the getter reverses that
        ''' with DecodeGovtManagedIdentifier, which drops the leading space. So writing " 1ABC2" or
        ''' "1ABC2" reads back as "1ABC2".
        ''' </summary>
        Public Property GovtManagedIdentifier() As String
            Get
                Return GetEPCField("Govt Managed Identifier", _
                    83, SerialNumberBits, 8, AddressOf DecodeGovtManagedIdentifier)
            End Get
            Set(ByVal value As String)
                SetEPCField("Govt Managed Identifier", _
                    83, SerialNumberBits, 8, AddressOf EncodeGovtManagedIdentifier, value)
            End Set
        End Property

        ''' <summary>
        ''' Occupies bit 35 down to bit 0, with an upper bound of MaxSerialNumber.
        ''' </summary>
        Public Property SerialNumber() As ULong
            Get
                Return GetEPCField("Serial Number", 35, 0, 0UL, MaxSerialNumber)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Serial Number", 35, 0, 0UL, MaxSerialNumber, value)
            End Set
        End Property

#End Region

#Region " Public Encoding Methods "

        ''' <summary>
        ''' For this type the encoding string and the GS1 id string are the same three dot-separated
        ''' fields with the filter first, for example "2.1ABC2.12345".
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String
            Return FilterValue.ToString & "." & GovtManagedIdentifier & "." & SerialNumber.ToString
        End Function

#End Region

#Region " Public Compare & Equals Methods "

        ''' <summary>
        ''' TryCast turns any argument that is not an EPCEncoding into Nothing, and the ordering
        ''' itself comes from EPCMemory.Compare.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) _
            As Integer

            Return DoD96.Compare(Me, TryCast(obj, EPCEncoding))

        End Function

        Public Function CompareTo(ByVal other As DoD96) _
            As Integer

            Return Compare(Me, other)

        End Function

        ''' <summary>
        ''' Declared with Overloads, so it adds a typed Equals beside the inherited one rather than
        ''' replacing it. Two tags are equal when EPCMemory.Compare returns 0.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As DoD96) _
            As Boolean

            Return Compare(Me, other) = 0

        End Function

        ''' <summary>
        ''' Every typed comparison in this class goes through here, so ordering and equality follow
        ''' EPCMemory.Compare on the two encodings.
        ''' </summary>
        Public Shared Function Compare( _
            ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) _
            As Integer

            Return EPCMemory.Compare(v1, v2)

        End Function

#End Region

#Region " ParseEPCTagUri "

        ''' <summary>
        ''' Accepts only URIs that match UriEPCTagEncodingRegexPattern. The fifth colon-separated
        ''' part holds the filter, the CAGE code and the serial, separated by dots. Each is
        ''' converted and passed to the public constructor, whose setters apply the ranges and the
        ''' CAGE check. A URI that fails the pattern raises EPCUriInvalidException.
        ''' </summary>
        Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

            If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then

#Region " Parse URN Fields "
                ' Parse Uri into its component parts
                Dim _
                    UriParts() As String = Uri.Split(CType(":", Char))

                ' Fetch the DoD portion of the EPC:TDS URN
                Dim _
                    DoDURI As String = UriParts(4)

                ' Parse DoD field values
                Dim _
                    DoDField() As String = DoDURI.Split(CType(".", Char))
#End Region

#Region " Parse DoD Field Values "
                ' Parse DoD fields
                Dim _
                    Filter As Byte = CType(DoDField(0), Byte)
                ' The identifier stays text at this point. It is checked only when the
                ' constructor's setter encodes it.
                Dim _
                    GovtManagedIdentifier As String = DoDField(1)
                ' CULng raises a conversion error on non-numeric text instead of returning a
                ' default.
                Dim _
                    SerialNumber As ULong = CULng(DoDField(2))
#End Region

#Region " Verification and Return Value "
                ' Create EPCTag using fields
                Return New DoD96( _
                    Filter, GovtManagedIdentifier, SerialNumber)
#End Region

            Else
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If

        End Function

#End Region

#Region " DoD96-specific Methods "

        ' Validation of fields of this type

        Public Shared Function IsValidCAGECode(ByVal CAGECode As String) As Boolean
            Return Regex.IsMatch(CAGECode, "^[0-9][A-HJ-NP-Z0-9]{3}[0-9]$")
        End Function

        ''' <summary>
        ''' The length check runs on the untrimmed text, so five characters pass, or six when one of
        ''' them is a leading or trailing space. For example, " 1ABC2" is accepted, while "1ABC2X"
        ''' passes the length check but fails the CAGE pattern.
        ''' </summary>
        Public Shared Function IsValidGovtManagedIdentifier(ByVal GovtManagedIdentifier As String) As Boolean
            If GovtManagedIdentifier.Length < 5 Then
                Return False
            End If
            If GovtManagedIdentifier.Length > 6 Then
                Return False
            End If
            Return IsValidCAGECode(GovtManagedIdentifier.Trim())
        End Function

        ' The Govt Managed Identifier is encoded as a SPACE followed by the 5-character CAGE code

        Public Shared Function EncodeGovtManagedIdentifier(ByVal CAGECode As String) As Byte()
            ' Trims the text, rejects anything that is not a valid CAGE code, and returns six
            ' ASCII bytes: a space followed by the five characters. Six is the exact length
            ' DecodeGovtManagedIdentifier demands.
            CAGECode = CAGECode.Trim()
            If Not IsValidCAGECode(CAGECode) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier", CAGECode)
            End If
            Return System.Text.Encoding.ASCII.GetBytes(" " & CAGECode)
        End Function

        ''' <summary>
        ''' Reverses EncodeGovtManagedIdentifier. The array must be exactly six bytes, start with a
        ''' space and carry a valid CAGE code in the other five. Otherwise the method throws
        ''' EPCFieldInvalidException with a message naming the condition that failed.
        ''' </summary>
        Public Shared Function DecodeGovtManagedIdentifier(ByVal CAGECodeEncoding() As Byte) As String
            If CAGECodeEncoding Is Nothing Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", Nothing, "is Nothing")
            End If
            If CAGECodeEncoding.Length < 6 Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", CAGECodeEncoding, "is Too Short")
            End If
            If CAGECodeEncoding.Length > 6 Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", CAGECodeEncoding, "is Too Long")
            End If

            Dim CAGECode As String
            Dim EncodedString As String
            Try
                ' ASCII decoding maps bytes above 127 to a question mark, which then fails the
                ' CAGE check further down.
                EncodedString = System.Text.Encoding.ASCII.GetString(CAGECodeEncoding, 0, CAGECodeEncoding.Length)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", CAGECodeEncoding, "is Invalid: Not ASCII")
            End Try

            If EncodedString(0) <> " "c Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", CAGECodeEncoding, "is Invalid: First Char <> SPACE")
            End If

            ' Six bytes always give six characters here, so Substring(1, 5) takes everything after
            ' the space.
            CAGECode = EncodedString.Substring(1, 5)
            If Not IsValidCAGECode(CAGECode) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Govt Managed Identifier Encoding", CAGECodeEncoding)
            End If

            Return CAGECode

        End Function

#End Region

    End Class

#End Region

#Region " InterfaceCode - GDTI96 "

    <CLSCompliant(False)> _
    Partial Public Class GDTI96
        Inherits EPCTag

#Region " Constructors "

        ''' <summary>
        ''' PartitionValue is written before CompanyPrefix and DocumentType because their bit ranges
        ''' and maximums are computed from the partition already in memory. In the other order they
        ''' would be checked and placed under the previous partition's layout.
        ''' </summary>
        Public Sub New( _
            ByVal FilterValue As Byte, _
            ByVal PartitionValue As Byte, _
            ByVal CompanyPrefix As ULong, _
            ByVal DocumentType As ULong, _
            ByVal SerialNumber As ULong)

            ' 44 is also the value this type passes to InitEPCTag in its word-array constructor.
            MyBase.New(96, 44)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.DocumentType = DocumentType
            Me.SerialNumber = SerialNumber

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Held from bit 87 down to bit 85, with a range of 0 through 7.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CType(GetEPCField("Filter Value", 87, 85, 0UL, 7UL), Byte)
            End Get
            Set(ByVal value As Byte)
                SetEPCField("Filter Value", 87, 85, 0UL, 7UL, CType(value, ULong))
            End Set
        End Property

        ''' <summary>
        ''' The range 0 through 6 gives one value per entry in each of the two partition tables.
        ''' </summary>
        Public Property PartitionValue() As Byte
            Get
                Return CType(GetEPCField("Partition Value", 84, 82, 0UL, 6UL), Byte)
            End Get
            Protected Set(ByVal value As Byte)
                ' Only a changed partition does anything. The prefix and document type are zeroed
                ' so that, once the new partition moves the boundary between them, both read back
                ' as 0 rather than as leftover bits split across the new boundary.
                If value <> PartitionValue Then
                    CompanyPrefix = 0UL
                    DocumentType = 0UL
                    SetEPCField("Partition Value", 84, 82, 0UL, 6UL, CType(value, ULong))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Runs from bit 81 down to 82 minus CompanyPrefixNumBits, which is exactly
        ''' CompanyPrefixNumBits positions. For partition 6 that is 20 bits, from 81 to 62, and the
        ''' value is capped at MaxCompanyPrefix, which is 999999 for that partition's six digits.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                Return GetEPCField("Company Prefix", _
                    81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Company Prefix", _
                    81, 82 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts at the bit just below the company prefix, which is 61 for partition 6. It is
        ''' capped at MaxDocumentType, the largest number with DocumentTypeLength digits.
        ''' </summary>
        Public Property DocumentType() As ULong
            Get
                Return GetEPCField("Document Type", _
                    81 - CompanyPrefixNumBits, TotalDataBits, 0UL, MaxDocumentType)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Document Type", _
                    81 - CompanyPrefixNumBits, TotalDataBits, 0UL, MaxDocumentType, value)
            End Set
        End Property

        ''' <summary>
        ''' Held from bit 40 down to bit 0, with an upper bound of MaxSerialNumber.
        ''' </summary>
        Public Property SerialNumber() As ULong
            Get
                Return GetEPCField("Serial Number", 40, 0, 0UL, MaxSerialNumber)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Serial Number", 40, 0, 0UL, MaxSerialNumber, value)
            End Set
        End Property

#End Region

#Region " Public Derived Properties "

        ''' <summary>
        ''' Each derived property reads PartitionValue from memory on every call, so it follows the
        ''' current layout and goes through the range check in the shared helpers.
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

        Public ReadOnly Property MaxDocumentType() As ULong
            Get
                Return GetMaxDocumentType(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeNumBits() As Integer
            Get
                Return GetDocumentTypeNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeLength() As Integer
            Get
                Return GetDocumentTypeLength(PartitionValue)
            End Get
        End Property

#End Region

#Region " Public Encoding Methods "

        ''' <summary>
        ''' Puts the filter value in front of the GS1 id string, for example "3." followed by the
        ''' prefix, document type and serial.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return FilterValue.ToString & "." & GetGS1IdString()
        End Function

        ''' <summary>
        ''' Both numbers are stored without leading zeros, so the prefix is padded to its
        ''' partition's digit count and the document type to the digits that remain. For example, a
        ''' 7-digit prefix of 614141 becomes "0614141". When the prefix takes all TotalDataDigits,
        ''' no digits remain and the middle field stays empty, as in "prefix..serial".
        ''' </summary>
        Public Overrides Function GetGS1IdString() As String
            Dim CompanyPrefixLen As Integer = CompanyPrefixLength  ' digit length
            Dim DocumentTypeLen As Integer = TotalDataDigits - CompanyPrefixLength
            Dim Result As String = CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString) & "."
            If DocumentTypeLen > 0 Then
                Result &= DocumentType.ToString("D" & DocumentTypeLen.ToString)
            End If
            Result &= "." & SerialNumber.ToString
            Return Result
        End Function

#End Region

#Region " Public Compare & Equals Methods "

        Public Function CompareTo(ByVal obj As Object) _
            As Integer

            ' Same TryCast-to-Nothing behaviour as the other classes before EPCMemory.Compare.
            Return GDTI96.Compare(Me, TryCast(obj, EPCEncoding))

        End Function

        Public Function CompareTo(ByVal other As GDTI96) _
            As Integer

            Return Compare(Me, other)

        End Function

        Public Overloads Function Equals(ByVal other As GDTI96) _
            As Boolean

            Return Compare(Me, other) = 0

        End Function

        Public Shared Function Compare( _
            ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) _
            As Integer

            Return EPCMemory.Compare(v1, v2)

        End Function

#End Region

#Region " ParseEPCTagUri "

        ''' <summary>
        ''' Reads the fifth colon-separated part of the URI as the filter, company prefix, document
        ''' type and serial. The partition is not in the URI, so it is recovered from the prefix's
        ''' digit count.
        ''' </summary>
        Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' Reference: TDS v1.3.1, pages 52-53

            If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then

#Region " Parse URN Fields "
                ' Parse Uri into its component parts
                Dim _
                    UriParts() As String = Uri.Split(CType(":", Char))

                ' Fetch the GDTI portion of the EPC:TDS URN
                Dim _
                    GDTIURI As String = UriParts(4)

                ' Parse GDTI field values
                Dim _
                    GDTIField() As String = GDTIURI.Split(CType(".", Char))
#End Region

#Region " Parse GDTI Field Values "
                ' Parse GDTI fields
                Dim _
                    Filter As Byte = CType(GDTIField(0), Byte) ' 1 digit
                ' The digit count is taken from the text before it becomes a number, so leading
                ' zeros count: "0614141" has 7 digits and gives TotalDataDigits minus 7. The
                ' number 614141 alone would have only 6 digits.
                Dim Partition As Byte = _
                    LookupPartitionValue(GDTIField(1).Length)  ' Partition digit from CP Prefix length
                Dim _
                    CompanyPrefix As ULong = CULng(GDTIField(1))
                Dim _
                    DocumentType As ULong
                ' An empty document type field, as written when the prefix uses every data digit,
                ' becomes 0 here, because CULng would fail on empty text.
                If GDTIField(2) = "" Then
                    DocumentType = 0UL
                Else
                    DocumentType = CULng(GDTIField(2))
                End If
                Dim _
                    SerialNumber As ULong = CULng(GDTIField(3))
#End Region

#Region " Verification and Return Value "
                ' Create EPCTag using fields
                Return New GDTI96( _
                    Filter, Partition, CompanyPrefix, DocumentType, SerialNumber)
#End Region

            Else
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If

        End Function

#End Region

#Region " GDTI96-specific Methods "

        ''' <summary>
        ''' Computes 10 raised to the prefix's digit count, minus 1, so six digits give 999999.
        ''' GetCompanyPrefixLength checks the partition first.
        ''' </summary>
        Public Shared Function GetMaxCompanyPrefix( _
            ByVal PartitionValue As Integer) _
            As ULong

            Return CType(Math.Pow(10, GetCompanyPrefixLength(PartitionValue)), ULong) - 1UL

        End Function

        ''' <summary>
        ''' Looks the partition up in the table. The range check keeps the index inside the seven
        ''' entries.
        ''' </summary>
        Public Shared Function GetCompanyPrefixNumBits( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixNumBitsTable(PartitionValue)

        End Function

        Public Shared Function GetCompanyPrefixLength( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixLengthTable(PartitionValue)


        End Function

        ''' <summary>
        ''' Uses the same formula for the document type digits. A partition whose prefix uses every
        ''' data digit gives 10^0 - 1 = 0, so only 0 fits.
        ''' </summary>
        Public Shared Function GetMaxDocumentType( _
            ByVal PartitionValue As Integer) _
            As ULong

            Return CType(Math.Pow(10, GetDocumentTypeLength(PartitionValue)), ULong) - 1UL

        End Function

        ''' <summary>
        ''' Returns the bits left for the document type, which is TotalDataBits minus the prefix's
        ''' share from the table.
        ''' </summary>
        Public Shared Function GetDocumentTypeNumBits( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)

        End Function

        ''' <summary>
        ''' Returns the digits left after the prefix, which is TotalDataDigits minus the table
        ''' entry, so partition 0 leaves zero digits.
        ''' </summary>
        Public Shared Function GetDocumentTypeLength( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)

        End Function

#End Region

#Region " Public Tables "

        ''' <summary>
        ''' Both tables are indexed by partition 0 through 6, and each pairs a bit width with a
        ''' decimal digit count. Partition 6 pairs 20 bits with 6 digits.
        ''' </summary>
        Public Shared ReadOnly _
            CompanyPrefixNumBitsTable() As Integer = { _
            40, _
            37, _
            34, _
            30, _
            27, _
            24, _
            20}

        ' Length in decimal digits (rather than bits)
        Public Shared ReadOnly _
            CompanyPrefixLengthTable() As Integer = { _
            TotalDataDigits, _
            11, _
            10, _
             9, _
             8, _
             7, _
             6}

#End Region

    End Class

#End Region

#Region " InterfaceCode - GDTI113 "

    <CLSCompliant(False)> _
    Partial Public Class GDTI113
        Inherits EPCTag

#Region " Constructors "

        ''' <summary>
        ''' Uses the same write order as GDTI96, with the partition first because it sets the prefix
        ''' and document type bounds. The serial here is a digit string rather than a number.
        ''' </summary>
        Public Sub New( _
            ByVal FilterValue As Byte, _
            ByVal PartitionValue As Byte, _
            ByVal CompanyPrefix As ULong, _
            ByVal DocumentType As ULong, _
            ByVal SerialNumber As String)

            ' 113 is the encoding size, and 58 is also the value this type passes to InitEPCTag in
            ' its word-array constructor.
            MyBase.New(113, 58)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.DocumentType = DocumentType
            Me.SerialNumber = SerialNumber

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Held from bit 104 down to bit 102. Every fixed position in this layout sits 17 above the
        ''' matching GDTI96 position (104 against 87, 101 against 84, 98 against 81), and 17 is the
        ''' difference between 113 and 96.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                Return CType(GetEPCField("Filter Value", 104, 102, 0UL, 7UL), Byte)
            End Get
            Set(ByVal value As Byte)
                SetEPCField("Filter Value", 104, 102, 0UL, 7UL, CType(value, ULong))
            End Set
        End Property

        Public Property PartitionValue() As Byte
            Get
                Return CType(GetEPCField("Partition Value", 101, 99, 0UL, 6UL), Byte)
            End Get
            Protected Set(ByVal value As Byte)
                ' When changing the Partition Value, invalidate the other sub-fields as they
                ' may not be valid for the new Partition Value, and make no sense to retain
                If value <> PartitionValue Then
                    CompanyPrefix = 0UL
                    DocumentType = 0UL
                    SetEPCField("Partition Value", 101, 99, 0UL, 6UL, CType(value, ULong))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Runs from bit 98 down to 99 minus CompanyPrefixNumBits, which is exactly that many
        ''' positions. At partition 0 the 40 bits run from 98 to 59.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                Return GetEPCField("Company Prefix", _
                    98, 99 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Company Prefix", _
                    98, 99 - CompanyPrefixNumBits, 0UL, MaxCompanyPrefix, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts at the bit just below the prefix and ends at position 58, whereas GDTI96 uses
        ''' TotalDataBits as its lower position.
        ''' </summary>
        Public Property DocumentType() As ULong
            Get
                Return GetEPCField("Document Type", _
                    98 - CompanyPrefixNumBits, 58, 0UL, MaxDocumentType)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Document Type", _
                    98 - CompanyPrefixNumBits, 58, 0UL, MaxDocumentType, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored as a number over bits 57 down to 0 through EncodeSerialNumber and
        ''' DecodeSerialNumber. The property handles digit strings, while memory holds the number
        ''' with a leading 1.
        ''' </summary>
        Public Property SerialNumber() As String
            Get
                Return GetEPCField("Serial Number", _
                    57, 0, AddressOf DecodeSerialNumber)
            End Get
            Set(ByVal value As String)
                SetEPCField("Serial Number", _
                    57, 0, AddressOf EncodeSerialNumber, value)
            End Set
        End Property

#End Region

#Region " Public Derived Properties "

        ''' <summary>
        ''' These derived properties read PartitionValue on each call and use this class's tables.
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

        Public ReadOnly Property MaxDocumentType() As ULong
            Get
                Return GetMaxDocumentType(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeNumBits() As Integer
            Get
                Return GetDocumentTypeNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeLength() As Integer
            Get
                Return GetDocumentTypeLength(PartitionValue)
            End Get
        End Property

#End Region

#Region " Public Encoding Methods "

        Public Overrides Function GetEncodingString() As String
            Return FilterValue.ToString & "." & GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String

            ' See TDS v1.3.1, pages 39-40
            Dim CompanyPrefixLen As Integer = CompanyPrefixLength  ' digit length
            ' Pads the prefix and document type the same way as GDTI96. The serial is appended as
            ' its stored digit string, so leading zeros such as "007" are kept.
            Dim DocumentTypeLen As Integer = TotalDataDigits - CompanyPrefixLength

            Dim Result As String = CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString) & "."
            If DocumentTypeLen > 0 Then
                Result &= DocumentType.ToString("D" & DocumentTypeLen.ToString)
            End If
            Result &= "." & SerialNumber

            Return Result


        End Function

#End Region

#Region " Public Compare & Equals Methods "

        Public Function CompareTo(ByVal obj As Object) _
            As Integer

            Return GDTI113.Compare(Me, TryCast(obj, EPCEncoding))

        End Function

        Public Function CompareTo(ByVal other As GDTI113) _
            As Integer

            Return Compare(Me, other)

        End Function

        Public Overloads Function Equals(ByVal other As GDTI113) _
            As Boolean

            Return Compare(Me, other) = 0

        End Function

        Public Shared Function Compare( _
            ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) _
            As Integer

            Return EPCMemory.Compare(v1, v2)

        End Function

#End Region

#Region " ParseEPCTagUri "

        ''' <summary>
        ''' Uses the same field layout as the GDTI96 parser, but the serial stays text so its
        ''' leading zeros reach EncodeSerialNumber intact.
        ''' </summary>
        Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            ' Reference: TDS v 1.3.1, pages 39-40

            If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then

#Region " Parse URN Fields "
                ' Parse Uri into its component parts
                Dim _
                    UriParts() As String = Uri.Split(CType(":", Char))

                ' Fetch the GDTI portion of the EPC:TDS URN
                Dim _
                    GDTIURI As String = UriParts(4)

                ' Parse GDTI field values
                Dim _
                    GDTIField() As String = GDTIURI.Split(CType(".", Char))
#End Region

#Region " Parse GDTI Field Values "
                ' Parse GDTI fields
                Dim _
                    Filter As Byte = CType(GDTIField(0), Byte) ' 1 digit
                ' The partition comes from the prefix's digit count, with leading zeros included.
                Dim Partition As Byte = _
                    LookupPartitionValue(GDTIField(1).Length)  ' Partition digit from CP Prefix length
                Dim _
                    CompanyPrefix As ULong = CULng(GDTIField(1))
                Dim _
                    DocumentType As ULong
                ' An empty document type field becomes 0 instead of reaching CULng.
                If GDTIField(2) = "" Then
                    DocumentType = 0UL
                Else
                    DocumentType = CULng(GDTIField(2))
                End If
                Dim _
                    SerialNumber As String = GDTIField(3)  ' 1-17 digits
#End Region

#Region " Verification and Return Value "
                ' Create EPCTag using fields
                Return New GDTI113( _
                    Filter, Partition, CompanyPrefix, DocumentType, SerialNumber)
#End Region

            Else
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If

        End Function

#End Region

#Region " GDTI113-specific Methods "

        ''' <summary>
        ''' Uses the same formulas as GDTI96, 10 to the digit count minus 1, with values taken from
        ''' this class's tables.
        ''' </summary>
        Public Shared Function GetMaxCompanyPrefix( _
            ByVal PartitionValue As Integer) _
            As ULong

            Return CType(Math.Pow(10, GetCompanyPrefixLength(PartitionValue)), ULong) - 1UL

        End Function

        Public Shared Function GetCompanyPrefixNumBits( _
            ByVal PartitionValue As Integer) _
            As Integer


            ' The range check keeps the index inside the seven table entries.
            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixNumBitsTable(PartitionValue)

        End Function

        Public Shared Function GetCompanyPrefixLength( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return CompanyPrefixLengthTable(PartitionValue)

        End Function

        Public Shared Function GetMaxDocumentType( _
            ByVal PartitionValue As Integer) _
            As ULong

            Return CType(Math.Pow(10, GetDocumentTypeLength(PartitionValue)), ULong) - 1UL

        End Function

        Public Shared Function GetDocumentTypeNumBits( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)

        End Function

        Public Shared Function GetDocumentTypeLength( _
            ByVal PartitionValue As Integer) _
            As Integer

            VerifyPartitionValueIsInRange(PartitionValue)

            Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)

        End Function

        ' Validation of fields of this type

        Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
            ' Accepts one to seventeen digits, with leading zeros allowed. Empty text, signs,
            ' spaces and letters fail.
            Return Regex.IsMatch(SerialNumber, "^[0-9]{1,17}$")
        End Function

        ' SerialNumber encoding is actually Numeric encoding of 1 followed by the serial number
        ' But to keep things simpler... 
        ' EncodeSerialNumber takes a SerialNumber and adds an initial 1, then encodes
        ' DecodeSerialNumber decodes the numeric and removes the initial 1

        Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As ULong
            ' Putting 1 in front keeps leading zeros through the numeric form, so "007" is stored
            ' as 1007. The longest accepted serial, 17 digits, gives an 18-digit value, well
            ' within ULong's 20-digit range.
            SerialNumber = SerialNumber.Trim()
            If Not IsValidSerialNumber(SerialNumber) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If
            Return CType("1" & SerialNumber, ULong)

        End Function

        ''' <summary>
        ''' Reverses the encoder: 1007 becomes "1007", must start with 1, and loses it to give
        ''' "007". A stored value of exactly 1 leaves an empty remainder and is rejected, as is any
        ''' remainder longer than 17 digits.
        ''' </summary>
        Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber As ULong) As String
            ' Remove the initial 1 from the decoded numeric

            Dim EncodedString As String = EncodedSerialNumber.ToString()
            If String.IsNullOrEmpty(EncodedString) OrElse Not EncodedString.StartsWith("1") Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number Encoding", EncodedSerialNumber)
            End If

            Dim SerialNumber As String = EncodedString.Substring(1)
            If Not IsValidSerialNumber(SerialNumber) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If

            Return SerialNumber

        End Function

#End Region

#Region " Public Tables "

        ''' <summary>
        ''' Pairs the same partition-indexed bit widths and digit counts as GDTI96. The range check
        ''' guards the index.
        ''' </summary>
        Public Shared ReadOnly _
            CompanyPrefixNumBitsTable() As Integer = { _
            40, _
            37, _
            34, _
            30, _
            27, _
            24, _
            20}

        ' Length in decimal digits (rather than bits)
        Public Shared ReadOnly _
            CompanyPrefixLengthTable() As Integer = { _
            TotalDataDigits, _
            11, _
            10, _
             9, _
             8, _
             7, _
             6}

#End Region

    End Class

#End Region

#Region " Implementation "

#Region " GDTI96 Implementation "

    Partial Public Class GDTI96
        Inherits EPCTag

#Region " Protected Constructors "

        ''' <summary>
        ''' Builds the tag from a Gen2 PC word and an array of EPC data words through InitEPCTag, so
        ''' the public setters do not run. It passes 44, the same second value the public
        ''' constructor gives its base.
        ''' </summary>
        Protected Friend Sub New( _
            ByVal Gen2PC As UShort, ByVal EPCData() As UShort)

            InitEPCTag(EncodingLength, Gen2PC, EPCData, 44)

        End Sub

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' These overrides give the base class this type's shared scheme name and URI type strings.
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
        ''' Recovers the partition by subtracting the prefix's digit count from TotalDataDigits, so
        ''' a prefix that uses every data digit gives 0. A count larger than TotalDataDigits gives a
        ''' negative result, which cannot become a Byte, so the conversion fails.
        ''' </summary>
        Protected Shared Function LookupPartitionValue( _
            ByVal CompanyPrefixLength As Integer) _
            As Byte

            Return CType(TotalDataDigits - CompanyPrefixLength, Byte)

        End Function

        ''' <summary>
        ''' Every table lookup goes through this check. The range 0 through 6 matches the seven
        ''' table entries, and any other value raises EPCFieldOutOfRangeException carrying those
        ''' bounds.
        ''' </summary>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If (PartitionValue < 0) Or (PartitionValue > 6) Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", _
                    PartitionValue, CType(0, Byte), CType(6, Byte))
            End If
        End Sub

#End Region

    End Class

#End Region

#Region " GDTI113 Implementation "

    Partial Public Class GDTI113
        Inherits EPCTag

#Region " Protected Constructors "

        ''' <summary>
        ''' Builds a 113-bit tag from a PC word and data words, passing 58 to InitEPCTag as the
        ''' public constructor does to its base.
        ''' </summary>
        Protected Friend Sub New( _
            ByVal Gen2PC As UShort, ByVal EPCData() As UShort)

            InitEPCTag(EncodingLength, Gen2PC, EPCData, 58)

        End Sub

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' These overrides give the base class this type's shared scheme name and URI type strings.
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
        ''' Derives the partition the same way as GDTI96, with the names as they resolve in this
        ''' class.
        ''' </summary>
        Protected Shared Function LookupPartitionValue( _
            ByVal CompanyPrefixLength As Integer) _
            As Byte

            Return CType(TotalDataDigits - CompanyPrefixLength, Byte)

        End Function

        ''' <summary>
        ''' Guards the table index, 0 through 6, before any lookup.
        ''' </summary>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If (PartitionValue < 0) Or (PartitionValue > 6) Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", _
                    PartitionValue, CType(0, Byte), CType(6, Byte))
            End If
        End Sub

#End Region

    End Class

#End Region

    #Region " DoD96 Implementation "

    Partial Public Class DoD96
        Inherits EPCTag

#Region " Protected Constructors "

        ''' <summary>
        ''' The word-array form for DoD96 passes 47, as its public constructor does. This type has
        ''' no partition to derive or check.
        ''' </summary>
        Protected Friend Sub New( _
            ByVal Gen2PC As UShort, ByVal EPCData() As UShort)

            InitEPCTag(EncodingLength, Gen2PC, EPCData, 47)

        End Sub

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' These overrides give the base class the DoD96 scheme name and URI type strings.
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

#End Region

#End Region

End Namespace
