Imports System.Text.RegularExpressions
Imports RenleTro.Utility

Namespace TDS
''' <summary>
''' Base for every tag encoding: it wraps the EPC words in a bit set of exactly NumBits bits. The
''' base returns Nothing for the scheme name, tag URI and identity strings, so ToString falls back
''' to the raw URI.
''' </summary>
<System.Serializable()> _
<RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<System.CLSCompliant(False)> _
Public Class EPCEncoding
    Inherits EPCMemory


    Public Const UrnPrefix As String = "urn"
    Public Const UrnEPCNamespaceId As String = "epc"
    Public Const UriEPCNamespacePrefix As String = "urn:epc:"
    Public Const UrnRawId As String = "raw"
    Public Const UriRawPrefix As String = "urn:epc:raw:"

    ''' <summary>
    ''' The accepted range is 1-496, the same range InitEPCEncoding enforces. Because the regex caps
    ''' the digits, Integer.Parse in ParseRawUri cannot overflow.
    ''' </summary>
    Public Const UriRawRegexPatternBitSize As String = "([1-9]|[1-9][0-9]|[1-3][0-9][0-9]|4[0-8][0-9]|49[0-6])" 'range is 1-496 (inclusive)
    Public Const UriRawRegexPatternAFI As String = "x[0-9A-Fa-f]{2}" 'range is x00 - xFF (inclusive)
    ''' <summary>
    ''' 124 hex digits at 4 bits each give 496 bits, matching the bit-size cap. The regex does not
    ''' tie the digit count to the bit count; InitEPCEncoding rejects a mismatch.
    ''' </summary>
    Public Const UriRawRegexPatternData As String = "x[0-9A-Fa-f]{1,124}" 'from 1 to 124 hex digits.
    Public Const UriRawRegexPatternEPCBody As String = UriRawRegexPatternBitSize + "\." + UriRawRegexPatternData 'in other words, assume this is EPCGlobal tag data
    ''' <summary>
    ''' In the non-EPC form an AFI segment sits between the bit size and the data.
    ''' </summary>
    Public Const UriRawRegexPatternNonEPCBody As String = UriRawRegexPatternBitSize + "\." + UriRawRegexPatternAFI + "\." + UriRawRegexPatternData
    Public Const UriRawRegexPatternEPC As String = "^" + UriRawPrefix + UriRawRegexPatternEPCBody + "$"
    Public Const UriRawRegexPatternNonEPC As String = "^" + UriRawPrefix + UriRawRegexPatternNonEPCBody + "$"
    ''' <summary>
    ''' The short forms leave out "urn:epc:". ParseRawUri adds that prefix before testing the full
    ''' patterns.
    ''' </summary>
    Public Const UriRawRegexPatternEPCShort As String = "^" + UrnRawId + ":" + UriRawRegexPatternEPCBody + "$"
    Public Const UriRawRegexPatternNonEPCShort As String = "^" + UrnRawId + ":" + UriRawRegexPatternNonEPCBody + "$"

    ''' <summary>
    ''' Set only by InitEPCEncoding. After the parameterless constructor it stays Nothing, and
    ''' NumBits, the string getters and field access throw until a derived class calls
    ''' InitEPCEncoding.
    ''' </summary>
    Private mBitSet As EPCBitSet


    'Visibility is protected to allow calls only from classes directly derived from this one.
    Protected Sub New()
        MyBase.New()
    End Sub

    'Constructor designed for EPCglobal tags.  Constructor calculates the tag's EPC bit size.
    Protected Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        ' The bit count covers every word the PC announces, e.g. 6 UInt16 words give 96 bits.
        Dim bitCount As Integer = Functions.GetNumWordsFromPC(Gen2PC) * Functions.BITS_PER_WORD
        InitEPCEncoding(bitCount, Gen2PC, EPCData)
    End Sub

    'Visibility is protected to allow calls only from classes directly derived from this one.
    'Advanced constructor designed for Non-EPCglobal tags that allows for a specific number of bits to be set in the EPC encoding
    'Please be careful when calling this constructor.  The number of bits set here is taken from the first N bits of EPCData, where N=iNumBits
    'and the array is read from element zero (EPCData(0)) up.
    Protected Sub New(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        ' NumBits may be shorter than the words hold, but it must still need the word count the PC
        ' announces, or InitEPCEncoding throws.
        InitEPCEncoding(NumBits, Gen2PC, EPCData)
    End Sub

    Public ReadOnly Property NumBits() As Integer
        Get
            Return mBitSet.Size
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _EncodingScheme
        End Get
    End Property

    Public Overrides Function GetBinString() As String
        Return mBitSet.GetBinString
    End Function

    Public Overrides Function GetHexString() As String
        Return mBitSet.GetHexString
    End Function

    Public Overrides Function GetHexStringFull() As String
        ' The PC comes first, ahead of the separator, so this string carries the PC that
        ' GetHexString leaves out.
        Return ProtocolControl.ToString("X4") + EPCDataSeparator + mBitSet.GetHexString
    End Function

    Public Function GetRawUriString() As String
        Dim afiStr As String = ""
        ' The AFI segment is written only for non-EPCglobal tags. This gives the bits/AFI/data
        ' layout that ParseRawUri reads back through the non-EPC pattern.
        If Not IsEPCglobal Then
            afiStr = Functions.LEGACY_AFI_URI_PREFIX + AFI.ToString("X2") + LENGTH_SEPARATOR
        End If
        Dim bodystr As String = afiStr + Functions.LEGACY_DATA_URI_PREFIX + mBitSet.GetHexString
        Dim wholestr As String = UriRawPrefix + NumBits.ToString + LENGTH_SEPARATOR + bodystr
        Return wholestr
    End Function

    Public Overridable Function GetGS1IdString() As String
        Return Nothing 'Assume the imlementing classes have overridden this method correctly
    End Function

    ''' <summary>
    ''' Get this tag's Pure Identity URI which acts only to uniquely identify an object (thus excluding non-URI encoded tags).
    ''' </summary>
    ''' <returns>A string containing the Pure Identity URI for the encoded object if possible, otherwise returns null.</returns>
    Public Overridable Function GetPureIdUriString() As String
        Return Nothing
    End Function

    Public Overridable Function GetEncodingString() As String
        Return Nothing 'Assume the imlementing classes have overridden this method correctly
    End Function

    Public Overridable Function GetTagUriString() As String
        Dim encStr As String = GetEncodingString()
        If encStr Is Nothing Then
            Return Nothing
        End If
        Return UriTagPrefix + encStr
    End Function

    ''' <summary>
    ''' GetRawUriString never returns Nothing, so on an initialized instance ToString always yields
    ''' a string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim retVal As String = GetTagUriString() 'try to return EPCTag uri first
        If retVal Is Nothing Then
            retVal = GetRawUriString() 'Raw Uri
        End If
        Return retVal
    End Function


    Public Overridable ReadOnly Property UriTagPrefix() As String
        Get
            Return Nothing
        End Get
    End Property

    'Parse a raw tag URI (such as "urn:epc:raw:96.x000000000000000000000000")
    'Warning: Can throw an EPCUriInvalidException
    Public Shared Function ParseRawUri(ByVal Uri As String) As EPCEncoding
        'Do we need to add the URI namespace to the start?
        If Regex.IsMatch(Uri, UriRawRegexPatternEPCShort) OrElse _
            Regex.IsMatch(Uri, UriRawRegexPatternNonEPCShort) Then
            ' After prefixing, only the two full patterns need testing below.
            Uri = UriEPCNamespacePrefix + Uri
        End If
        'Ensure string is in the proper format first
        If Regex.IsMatch(Uri, UriRawRegexPatternEPC) Then
            'Split at LENGTH_SEPARATOR
            Dim parts() As String = Uri.Split(LENGTH_SEPARATOR_ARRAY)
            Dim numBitsAndHexString() As String = parts(3).Split(EPC_DATA_SEPARATOR_ARRAY)
            'Ensure correct bit count
            Dim bitCount As Integer = Integer.Parse(numBitsAndHexString(0))
            'Get EPC Binary data from hex string
            Dim bs As EPCBitSet = EPCBitSet.ParseHex(numBitsAndHexString(1).Substring(Functions.LEGACY_DATA_URI_PREFIX.Length))
            ' The PC is built from the hex word count, with the toggle bit clear and AFI 0. If the
            ' given bit count needs a different word count, the constructor throws
            ' ArgumentException rather than EPCUriInvalidException.
            Dim pc As UInt16 = Functions.EncodeProtocolControl(bs.NumWords, False, 0)
            Dim wordArrayA() As UInt16 = bs.GetWords
            Dim retVal As EPCEncoding = New EPCEncoding(bitCount, pc, wordArrayA)
            Return retVal
        ElseIf Regex.IsMatch(Uri, UriRawRegexPatternNonEPC) Then
            'Split into major parts
            Dim parts2() As String = Uri.Split(LENGTH_SEPARATOR_ARRAY)
            Dim afiNumBitsNHexstr() As String = parts2(3).Split(EPC_DATA_SEPARATOR_ARRAY)
            'Ensure correct bit count
            Dim bitCount As Integer = Integer.Parse(afiNumBitsNHexstr(0))
            'Get EPC Binary data from hex string
            Dim AFI As Byte = Convert.ToByte(afiNumBitsNHexstr(1).Substring(Functions.LEGACY_AFI_URI_PREFIX.Length), 16)
            Dim bs As EPCBitSet = EPCBitSet.ParseHex(afiNumBitsNHexstr(2).Substring(Functions.LEGACY_DATA_URI_PREFIX.Length))
            ' The toggle bit is set here, and that is the bit EPCEncodingFactory.Create uses to
            ' choose the non-EPC factory.
            Dim pc As UInt16 = Functions.EncodeProtocolControl(bs.NumWords, True, AFI)
            Dim wordArrayB() As UInt16 = bs.GetWords
            Dim retVal As EPCEncoding = New EPCEncoding(bitCount, pc, wordArrayB)
            Return retVal
        Else
            'Throws exception if not properly formatted.
            Throw New EPCUriInvalidException("Raw Uri", Uri)
        End If

    End Function

    'Boolean version of ParseRawUri
    Public Shared Function TryParseRawUri(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
        ' Any exception, including ArgumentException from the constructor, yields False with Tag
        ' set to Nothing.
        Try
            Tag = EPCEncoding.ParseRawUri(Uri)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Checks run before any state is touched: bit range, then PC agreement, then array length. A
    ''' failure leaves the instance unchanged. The bit set is built from mEPCData, so it must come
    ''' after InitEPCMemory. EPCData must not be Nothing.
    ''' </summary>
    Protected Sub InitEPCEncoding(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        'Check NumBits and Gen2PC (they should be in agreement)
        If (NumBits < 1 Or NumBits > 496) Then 'range inclusive
            Dim msg As String = "{0} {1} {2} ({3}-{4})."
            msg = String.Format(msg, _
                    "Specified bit count is invalid:", _
                    NumBits, _
                    "must be in the range", 1, 496
                    )
            Throw New ArgumentOutOfRangeException("NumBits", msg)
        End If
        Dim numWordsFromPC As Integer = Functions.GetNumWordsFromPC(Gen2PC)
        ' This keeps the bit set from spanning more or fewer words than the PC, and so than
        ' EPCData.
        If Functions.WordsForNumBits(NumBits) <> numWordsFromPC Then
            Dim msg As String = "Specified bit count ({0}) and PC bits ({1:X}) do not agree."
            msg = String.Format(msg, NumBits, Gen2PC)
            Throw New ArgumentException(msg, "NumBits")
        End If

        'This code shouldn't need called if the rest of the code works perfectly, but it provides some necessary
        'debugging and data checking in case of a bug.
        If numWordsFromPC <> EPCData.Length Then
            Dim msg As String = "EPCData array length ({0}) does not match bit count of {1:G} bits in PC bits.  Something is wrong..."
            msg = String.Format(msg, EPCData.Length, Gen2PC)
            Throw New System.ArgumentException(msg, "iEPCData")
        End If

        'Perform acutal initialization
        InitEPCMemory(Gen2PC, EPCData)
        'Share the words, so the field setters reach GetEPCData and GetFullData
        mBitSet = New EPCBitSet(NumBits, mEPCData, False)

    End Sub

    'Property is protected to prevent direct access
    Protected Overridable ReadOnly Property _EncodingScheme() As String
        Get
            Return Nothing
        End Get
    End Property

    'Protected methods for subclasses
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer) As ULong
        ' Returns the raw bits with no range check. The range-checked and decoder overloads all
        ' read through this one.
        Dim retVal As ULong = mBitSet.GetBits(StartBit, EndBit)
        'It is usually done incorrectly here for subclasses to call something like "this.As96.SerialNumber = Whatever",
        'because it usually doesn't invoke the set accessor
        'eg: myEPC96.serialNumber = 5
        Return retVal
    End Function

    'see comment for GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer)
    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Value As ULong)
        mBitSet.SetBits(StartBit, EndBit, Value)
    End Sub

    'Out of bounds values
    'This is for out of range *decimal* values.  For out of range eg: hexadecimal numbers, use GetEPCField(FieldName, StartBit, EndBit).
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As ULong
        ' The check runs on read, so a stored value outside MinValue-MaxValue throws
        ' EPCFieldOutOfRangeException here.
        Dim retVal As ULong = GetEPCField(FieldName, StartBit, EndBit)
        CheckFieldValueOutOfRange(FieldName, retVal, MinValue, MaxValue)
        Return retVal
    End Function

    'see comment for GetEPCField
    'This is for out of range *decimal* values.  For out of range eg: hexadecimal numbers, use GetEPCField(FieldName, StartBit, EndBit).
    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong, ByVal Value As ULong)
        'Check whether the value exists
        CheckFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue)
        ' This is reached only after the range check passes, so a rejected value never changes the
        ' bits.
        SetEPCField(FieldName, StartBit, EndBit, Value)
    End Sub

    ''' <summary>
    ''' Non-throwing counterpart of the range-checked getter.
    ''' </summary>
    Protected Function IsEPCFieldInRange(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
        Dim retVal As ULong = GetEPCField(FieldName, StartBit, EndBit)
        Return IsFieldValueOutOfRange(FieldName, retVal, MinValue, MaxValue) = False
    End Function

    Protected Function IsFieldValueOutOfRange(ByVal Fieldname As String, ByVal Value As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
        ' Both bounds are inclusive: with MinValue 0 and MaxValue 999, 999 passes and 1000 is out
        ' of range.
        If Value < MinValue Or MaxValue < Value Then
            Return True 'If the value lies outside numeric bounds
        End If
        Return False
    End Function

    Protected Sub CheckFieldValueOutOfRange(ByVal FieldName As String, ByVal Value As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong)
        If IsFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue) Then
            ' Name is Nothing in the base class, so the exception carries a scheme only when a
            ' subclass overrides _EncodingScheme.
            Throw New EPCFieldOutOfRangeException(Name, FieldName, Value, MinValue, MaxValue)
        End If
    End Sub

    'Decoder framework functions
    'These functions handle field values encoded as decimal numeric strings of some sort.

    'Decodes the field as ID CHAR data.  Must invoke the base Number Component decoding function.
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As NumericDecoderDelegate) As String
        ' The decoder gets the raw bits with no range check applied.
        Dim numberComponentValue As ULong = GetEPCField(FieldName, StartBit, EndBit)
        Return Decoder.Invoke(numberComponentValue)
    End Function

    'Encodes the field as ID CHAR data.  Must invoke the base Number Component encoding function
    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As NumericEncoderDelegate, ByVal Value As String)
        Dim numberComponentValue As ULong = Encoder.Invoke(Value)
        SetEPCField(FieldName, StartBit, EndBit, numberComponentValue)
    End Sub

    'These functions handle field values encoded as dates
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As DateDecoderDelegate) As DateTime
        ' CUShort throws OverflowException if the field holds more than 65535, so date fields must
        ' fit in 16 bits.
        Dim rawValue As UInt16 = CUShort(GetEPCField(FieldName, StartBit, EndBit))
        Dim retVal As DateTime = Decoder.Invoke(rawValue)
        Return retVal
    End Function

    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As DateEncoderDelegate, ByVal Value As Date)
        Dim rawValue As UInt16 = Encoder.Invoke(Value)
        SetEPCField(FieldName, StartBit, EndBit, rawValue)
    End Sub

    'These functions handle field values encoded as times
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As TimeDecoderDelegate) As TimeSpan
        ' Same 16-bit limit as date fields; larger values throw OverflowException.
        Dim rawValue As UInt16 = CUShort(GetEPCField(FieldName, StartBit, EndBit))
        Dim retVal As TimeSpan = Decoder.Invoke(rawValue)
        Return retVal
    End Function

    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As TimeEncoderDelegate, ByVal Value As TimeSpan)
        Dim rawValue As UInt16 = Encoder.Invoke(Value)
        SetEPCField(FieldName, StartBit, EndBit, rawValue)
    End Sub


#Region "Multi-Character value functions"
    '
    ' Multi-Character value decoders, used in partition types
    '
    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer) As Byte()
        Dim retVal() As Byte = mBitSet.GetBits(StartBit, EndBit, BitsPerChar)
        Return retVal
    End Function

    Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer, ByVal Decoder As MultiCharacterDecoderDelegate) As String
        Dim rawValue() As Byte = mBitSet.GetBits(StartBit, EndBit, BitsPerChar)
        Return Decoder.Invoke(rawValue)
    End Function

    Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer, ByVal Encoder As MultiCharacterEncoderDelegate, ByVal Value As String)
        Dim rawValue() As Byte = Encoder.Invoke(Value)
        ' Writes straight to the bit set, with no range check.
        mBitSet.SetBits(StartBit, EndBit, BitsPerChar, rawValue)
    End Sub
#End Region

    '
    ' Static utility functions
    '
    ' Create an array of non-PC UInt16's for this String
    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Int32) As UInt16()
        ' The upper bound is NumWords - 1, so 6 gives indices 0-5 and 0 gives an empty array.
        Return New UInt16(NumWords - 1) {}
    End Function

    '
    ' Decoder callbacks
    '
    'Used by those field decode functions with complex decoding procedures
    Protected Delegate Function NumericDecoderDelegate(ByVal EncodedValue As ULong) As String
    ''' <summary>
    ''' Date and time codecs use UInt16, which caps those fields at 16 bits.
    ''' </summary>
    Protected Delegate Function DateDecoderDelegate(ByVal EncodedValue As UInt16) As DateTime
    Protected Delegate Function TimeDecoderDelegate(ByVal Encodedvalue As UInt16) As TimeSpan
    Protected Delegate Function MultiCharacterDecoderDelegate(ByVal EncodedValue() As Byte) As String

    '
    ' Encoder callbacks
    '
    'Used by those field setting functions with complex encoding procedures
    Protected Delegate Function NumericEncoderDelegate(ByVal Value As String) As ULong
    Protected Delegate Function DateEncoderDelegate(ByVal Value As DateTime) As UInt16
    Protected Delegate Function TimeEncoderDelegate(ByVal Value As TimeSpan) As UInt16
    Protected Delegate Function MultiCharacterEncoderDelegate(ByVal Value As String) As Byte()
End Class
End Namespace
