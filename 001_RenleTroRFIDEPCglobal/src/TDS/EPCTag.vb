Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS


Namespace TDS
    '<summary>A base class for all EPC tags</summary>
    <CLSCompliant(False)> Public Class EPCTag
        Inherits EPCEncoding

        '<summary>Standard prefix for all URI-formatted EPC tag types</summary>
        Public Const UriEPCTagTypePrefix As String = "urn:epc:tag:"

        '<summary>Standard prefix for all URI-formatted PURE-ID types</summary>
        Public Const UriPureIdTypePrefix As String = "urn:epc:id:"


        '<summary>A regular expression pattern for characters that are valid in the *type* part of an EPC tag URI.</summary>
        Public Const UriEPCTagTypeRegexPattern As String = "[a-z]+-[0-9]+"

        '<summary>A regular expression pattern for characters that are valid in the *body* part of an EPC tag URI.</summary>
        Public Const UriEPCTagBodyRegexPattern As String = ".+"

        '<summary>A regular expression pattern that follows the EPCglobal TDS EPC tag encoding rules</summary>
        Public Const UriEPCTagEncodingRegexPattern As String = "^" + UriEPCTagTypePrefix + UriEPCTagTypeRegexPattern + ":" + UriEPCTagBodyRegexPattern + "$"

        '<summary>A regular expression pattern for an *abbreviated* EPC tag URI that excludes the standard tag type prefix</summary>
        Public Const UriEPCTagEncodingRegexPatternTagShort As String = "^" + UriEPCTagTypeRegexPattern + ":" + UriEPCTagBodyRegexPattern + "$"

        '<summary>A regular expression pattern for a single GS1 alphanumeric character.</summary>
        Protected Const RegexPattern_GS1AlphanumChar As String = "[!""%-/0-9:-?A-Z_a-z]"



        '<summary>Deliberately hidden, for use by derived classes only</summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        '<summary>Deliberately hidden, for use by derived classes only</summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            MyBase.New()
            Me.InitEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        '<summary>Deliberately hidden, for use by derived classes only</summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal EPCData() As UInt16)
            Dim PC As UInt16 = Functions.EncodeProtocolControl( _
                Functions.WordsForNumBits(NumBits), _
                False, _
                CByte(&HE0))
            InitEPCTag(NumBits, PC, EPCData)
        End Sub

        '<summary>Deliberately hidden, for use by derived classes only</summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
            Dim PC As UInt16 = Functions.EncodeProtocolControl( _
                 Functions.WordsForNumBits(NumBits), _
                 False, _
                 CByte(&HE0))
            Dim Data() As UInt16 = CreateEPCDataArray(Functions.WordsForNumBits(NumBits), Header)
            InitEPCTag(NumBits, PC, Data)

        End Sub

        '<summary>Returns True if the tag contents is a valid description for a physical tag
        '  <br/>(binary encodings only).</summary><remarks></remarks>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Dim ReturnVal As Boolean
                Try
                    Me.ValidateAllFields()
                    ReturnVal = True
                Catch
                    ReturnVal = False
                End Try
                Return ReturnVal
            End Get
        End Property

        '<summary>Reads and returns the Header from word 0 of the EPC data array</summary>
        Public ReadOnly Property Header() As Byte
            Get
                If mEPCData.Length < 1 Then
                    Throw New Exception("Header value has not been set yet.")
                End If
                Dim ReturnVal As Byte
                ReturnVal = CByte(CUShort(mEPCData(0)) >> 8)
                Return ReturnVal
            End Get
        End Property

        '<summary>The standard URI prefix for this tag (ex: 'urn:epc:tag:sgtin-96:')</summary>
        '<remarks>The first part of the complete tag URI that describes this tag type, excluding the tag body.</remarks>
        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Dim UriType As String = _UriEPCTagType

                If UriType Is Nothing Then
                    Return Nothing
                End If

                Return (UriEPCTagTypePrefix + UriType + ":")
            End Get
        End Property

        '<summary>The standard URI prefix for this PURE-ID tag type (ex: 'urn:epc:id:sgtin:')</summary>
        '<remarks>Override _UriPureIdType to supply the PURE-ID type of a derived class.</remarks>
        Public Overridable ReadOnly Property UriPureIdPrefix() As String
            Get
                Dim UriType As String = _UriPureIdType

                If UriType Is Nothing Then
                    Return Nothing
                End If

                Return (UriPureIdTypePrefix + UriType + ":")

            End Get
        End Property

        '<summary>Create a new tag from the given EPCMemory type</summary>
        Public Overloads Shared Function Create(ByVal EPCMem As EPCMemory) As EPCTag
            Return EPCTag.Create(EPCMem.ProtocolControl, EPCMem.GetEPCData)
        End Function
        '<summary>Create a new tag from the given data components</summary>
        Public Overloads Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCTag
            Dim NumBits As Integer = Functions.GetNumWordsFromPC(Gen2PC) * 16
            Return New EPCTag(NumBits, Gen2PC, EPCData)
        End Function
        '<summary>Non-throwing version of Create</summary>
        Public Overloads Shared Function TryCreate(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As EPCTag) As Boolean
            Dim ReturnVal As Boolean
            Try
                Tag = Create(Gen2PC, EPCData)
                ReturnVal = True
            Catch
                Tag = Nothing
                ReturnVal = False
            End Try
            Return ReturnVal
        End Function

        '<summary>Create a new tag from the given *bit-level* data components</summary>
        Public Overloads Shared Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCTag
            Return New EPCTag(NumBits, Gen2PC, EPCData)
        End Function
        '<summary>Non-throwing version of *bit-level* Create</summary>
        Public Overloads Shared Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As EPCTag) As Boolean
            Dim ReturnVal As Boolean
            Try
                Tag = Create(NumBits, Gen2PC, EPCData)
                ReturnVal = True
            Catch
                Tag = Nothing
                ReturnVal = False
            End Try
            Return ReturnVal
        End Function


        '<summary>Determines if the given [GS1Alphanum] matches the EPCglobal-defined character set for 
        '  <br/>GS1 alphanumeric.</summary>
        '<returns>- True if the string contains only valid [GS1Alphanum] chars.
        '  <br/>  - False if the string contains *any* invalid chars.</returns>
        '<param name="GS1Alphanum">The string to be tested.
        '  <br/>(Leading and trailing whitespace is *not* ignored at this level.)
        '</param>
        '<remarks></remarks>
        Public Shared Function IsValidGS1Alphanum(ByVal GS1Alphanum As String) As Boolean
            Return Regex.IsMatch(GS1Alphanum, "^" + RegexPattern_GS1AlphanumChar + "+$")
        End Function

        '<summary>Encodes the given [GS1Alphanum] into a byte array according to the EPCglobal TDS specification</summary>
        '<param name="GS1Alphanum">This parameter *must* follow the character set defined by 
        '  <br/><see ref="RegexPattern_GS1AlphanumChar"/>.
        '  <br/>Leading and trailing whitespace is removed before encoding.</param>
        '<returns>Returns a byte array for inclusion in a complete tag body.</returns>
        '<remarks></remarks>
        '<exception>Throws an exception if the given string is *not* valid</exception>
        Public Shared Function EncodeGS1Alphanum(ByVal GS1Alphanum As String) As Byte()
            GS1Alphanum = GS1Alphanum.Trim()

            If Not IsValidGS1Alphanum(GS1Alphanum) Then
                Throw New Exception("Input is not a legal GS1Alphanum input string.")
            End If

            Return System.Text.Encoding.ASCII.GetBytes(GS1Alphanum)
        End Function

        '<summary>Decodes the given [GS1Alphanum] from a byte array according to the EPCglobal TDS specification.</summary>
        '<param name="EncodedGS1Alpha">A byte array that holds an encoded Alphanumeric value.
        '<br/>If there are trailing zeroes in the array, they will be ignored.
        '</param>
        '<returns>Returns a GS1-compliant string of allowed "Alphanumeric" characters.</returns>
        '<remarks></remarks>
        Public Shared Function DecodeGS1Alphanum(ByVal EncodedGS1Alpha() As Byte) As String
            If EncodedGS1Alpha Is Nothing Then
                Return ""
            End If

            'Strip trailing zeroes first.
            Dim EndIndex As Integer = EncodedGS1Alpha.Length
            While (EndIndex > 0) AndAlso (EncodedGS1Alpha((EndIndex - 1)) = 0)
                EndIndex -= 1
            End While

            'Handle special no-data cases:
            ' - everything was zeroes or the array was empty
            If EndIndex = 0 Then
                Return ""
            End If

            '=== Trim to field end.
            ReDim Preserve EncodedGS1Alpha(EndIndex - 1)
            Dim ReturnStr As String

            '=== Return a string from it
            ReturnStr = System.Text.Encoding.ASCII.GetString(EncodedGS1Alpha, 0, EncodedGS1Alpha.Length)

            If Not IsValidGS1Alphanum(ReturnStr) Then
                Throw New Exception("Decoded is not a legal GS1Alphanum input string.")
            End If

            Return ReturnStr
        End Function

        '<summary>Initialize the class from a common set of values</summary>
        Protected Sub InitEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            If Functions.GetNSIToggleBitFromPC(Gen2PC) Then
                Dim errMsg As String
                errMsg = String.Format("Bad PC passed to NonStandardInformation tag. NSI Toggle bit expected to be 1; PC is {0:X4}", Gen2PC)
                Throw New ArgumentException(errMsg, "Gen2PC")
            End If

            Me.InitEPCEncoding(NumBits, Gen2PC, EPCData)

            Dim NumWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
            If NumWords < 1 Then
                Dim errMsg As String
                errMsg = String.Format("Bad PC passed to GS1 tag. NumWords should be positive integer; PC is {0:X4} ({1:X4} detected) ", Gen2PC, NumWords, 1)
                Throw New ArgumentException(errMsg, "Gen2PC")
            End If
        End Sub

        '<summary>Initialize the class and validate the header against an expected value</summary>
        Protected Sub InitEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte)
            Me.InitEPCTag(NumBits, Gen2PC, EPCData)
            If Me.Header <> ExpectedHeaderByte Then
                Dim errMsg As String
                errMsg = String.Format("Header ({0:X2}) did not match expected value ({1}).", Me.Header, ExpectedHeaderByte)
                Throw New ArgumentException(errMsg, "EPCData")
            End If
            Me.ValidateAllFields()
        End Sub

        '<summary>Returns the UriEPCTagType part of the URI for this object type.
        '  (see UriTagPrefix)</summary><remarks></remarks>
        Protected Overridable ReadOnly Property _UriEPCTagType() As String
            Get
                Return Nothing
            End Get
        End Property

        '<summary>Returns the UriPureIdType part of the URI for this object type.
        '  (see UriPureIdPrefix)</summary><remarks></remarks>
        Protected Overridable ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property

        '<summary>Ensure that all fields of a derived class are properly validated.
        '  Throws an exception if the encoding string cannot be produced.</summary>
        '<remarks></remarks>
        Protected Overridable Sub ValidateAllFields()
            Dim SimpleEncodingStr As String = Me.GetEncodingString()
        End Sub

        '<summary>Creates a new array with the given EPC Header value in the high byte of the 1st word.</summary>
        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte) As UInt16()
            Dim ReturnVal() As UInt16 = New UInt16(NumWords - 1) {}
            If NumWords > 0 Then
                ReturnVal(0) = CUShort(Header) << 8
            End If
            Return ReturnVal
        End Function

    End Class
End Namespace
