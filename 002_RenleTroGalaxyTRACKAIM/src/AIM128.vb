Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS

Imports RenleTro.Utility

Imports RenleTro.GalaxyTRACK.AIM.MelleLio


''' -----------------------------------------------------------------------------
''' <summary>
''' Provides methods for encoding/decoding an <see cref="AIM128" />.
''' </summary>
''' -----------------------------------------------------------------------------
<CLSCompliant(False)> Public Class AIM128
    Inherits MelleLioTag
    Implements IComparable(Of AIM128)
    Implements IEquatable(Of AIM128)


    ''' <summary>
    ''' Overall bit-length of AIM-128 Tag.
    ''' </summary>
    Public Const NumBits As Integer = 128

    ''' <summary>
    ''' The (non-pure identity) RFID Tag Encoding Scheme abbreviation.
    ''' </summary>
    Public Const EncodingScheme As String = "AIM-128"

    ''' <summary>
    ''' URI Tag-Type for this EPC Tag Encoding Scheme.
    ''' </summary>
    Public Const UriTagType As String = "aim-128"

    ''' <summary>
    ''' The partial URI pattern for this EPC Tag Encoding Scheme.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:aim-128:"

#Region " Defines"

    ''' <summary>
    ''' The URI accepts filter values 0..2, the ones the tag data constructor accepts, while
    ''' ValidateFilterValue allows values up to 7.
    ''' </summary>
    Private Const RegexPattern_FilterValue As String = "[0-2]"
    Private Const RegexPattern_ProcCode As String = "([0-9]|[1-5][0-9]|6[0-3])"
    Private Const RegexPattern_PaintCount As String = "([0-9]|[1-2][0-9]|3[0-1])"
    Private Const RegexPattern_PartNumber As String = "[\x20-\x7F]{1,9}"
    ''' <summary>
    ''' Plant and station accept 1..31 in the URI, which matches their Min and Max constants;
    ''' zero is excluded.
    ''' </summary>
    Private Const RegexPattern_PlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Private Const RegexPattern_StationId As String = "([1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Years 2014..2031 match MinMfrDate and MaxMfrDate, and 2031 is the last year a 5-bit year
    ''' offset can hold.
    ''' </summary>
    Private Const RegexPattern_ManufactureDate As String = "(201[4-9]|202[0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' This accepts 1..16383, which matches MinSerialNumber..MaxSerialNumber (&amp;H3FFF, the
    ''' largest 14-bit value).
    ''' </summary>
    Private Const RegexPattern_SerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"

    ''' <summary>
    ''' The field order and the '.' separators must stay in step with GetEncodingString and with
    ''' the index positions used in ParseTagEncodingURI.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = RegexPattern_FilterValue & "\." _
                                                & RegexPattern_ProcCode & "\." _
                                                & RegexPattern_PaintCount & "\." _
                                                & RegexPattern_PartNumber & "\." _
                                                & RegexPattern_PlantCode & "\." _
                                                & RegexPattern_StationId & "\." _
                                                & RegexPattern_ManufactureDate & "\." _
                                                & RegexPattern_SerialNumber

    ''' <summary>
    ''' The full URI pattern for this EPC Tag Encoding Scheme.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" _
                                                & UriRegexPatternTagBody _
                                                & "$"

    ''' <summary>
    ''' "(?i)" makes only the tag-type prefix case-insensitive, and "(?-i)" turns case
    ''' sensitivity back on for the body, so part number letters keep their case.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" _
                                                & UriRegexPatternTagBody _
                                                & "$"

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The FilterValues for AIM-128.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Enum FilterValues As Byte
        ''' <summary>
        ''' Values 0..7 fit below the &amp;H8 bit that FilterValueToAFI sets. Only 0..2 are
        ''' accepted by the constructor that takes tag data.
        ''' </summary>
        SingleItem = 0
        Grouping = 1
        Pallet = 2
        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
        ''' <summary>The name the scanning screens use for a single molded part.</summary>
        Item = SingleItem
        ''' <summary>
        ''' What an AIM-96 tag converted to AIM-128 is filed as: a single item, since the program
        ''' reads the written tag back and the decoding constructor accepts only 0..2.
        ''' </summary>
        Other = SingleItem
    End Enum

#Region " Constants "

    ''' <summary>
    ''' Minimum Filter Value.
    ''' </summary>
    Public Const MinFilterValue As Byte = FilterValues.SingleItem

    ''' <summary>
    ''' Maximum Filter Value.
    ''' </summary>
    Public Const MaxFilterValue As Byte = FilterValues._Reserved_7

    ''' <summary>
    ''' Minimum Process Code.
    ''' </summary>
    Public Const MinProcessCode As Byte = &H0

    ''' <summary>
    ''' Maximum Process Code.
    ''' </summary>
    Public Const MaxProcessCode As Byte = &H3F

    ''' <summary>
    ''' Minimum Paint Count.
    ''' </summary>
    Public Const MinPaintCount As Byte = &H0

    ''' <summary>
    ''' Maximum Paint Count.
    ''' </summary>
    Public Const MaxPaintCount As Byte = &H1F

    ''' <summary>
    ''' Minimum Value for a Part Number Character.
    ''' </summary>
    Public Const MinPartNumberChar As Byte = &H20

    ''' <summary>
    ''' Maximum Value for a Part Number Character.
    ''' </summary>
    Public Const MaxPartNumberChar As Byte = &H7F

    ''' <summary>
    ''' Maximum number of Part Number Characters.
    ''' </summary>
    Public Const MaxPartNumberLength As Byte = 9

    ''' <summary>
    ''' Minimum Plant Code.
    ''' </summary>
    Public Const MinPlantCode As Byte = 1

    ''' <summary>
    ''' Maximum Plant Code.
    ''' </summary>
    Public Const MaxPlantCode As Byte = &H1F

    ''' <summary>
    ''' Minimun Station Id.
    ''' </summary>
    Public Const MinStationId As Byte = 1

    ''' <summary>
    ''' Maximun Station Id.
    ''' </summary>
    Public Const MaxStationId As Byte = &H1F

    ''' <summary>
    ''' Minimum Serial Number.
    ''' </summary>
    Public Const MinSerialNumber As UShort = 1

    ''' <summary>
    ''' Maximum Serial Number.
    ''' </summary>
    Public Const MaxSerialNumber As UShort = &H3FFF

    ''' <summary>
    ''' DateTime Format.
    ''' </summary>
    Public Const MfrDateFormat As String = "yyyy-MM-dd"

    ''' <summary>
    ''' Minimum Date.
    ''' </summary>
    Public Const MinMfrDate As DateTime = #1/1/2014#

    ''' <summary>
    ''' Maximun Date.
    ''' </summary>
    Public Const MaxMfrDate As DateTime = #12/31/2031#

#End Region

#Region " Constructor "

    Public Sub New(ByVal AIMTag As AIM128)

        ' The copy is rebuilt from the source's PC word and EPC data, so it goes through the
        ' same AFI check as decoded tag data.
        Me.New(AIMTag.ProtocolControl, AIMTag.GetEPCData)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a <see cref="AIM128" /> instance.
    ''' </summary>
    ''' 
    ''' <param name="FilterValue">
    ''' The <see cref="FilterValues" /> value.
    ''' </param>
    ''' 
    ''' <param name="ProcessCode">
    ''' The Process Code value.
    ''' </param>
    ''' 
    ''' <param name="PaintCount">
    ''' The Paint Count value.
    ''' </param>
    ''' 
    ''' <param name="PartNumber">
    ''' The Part Number value.
    ''' </param>
    ''' 
    ''' <param name="PlantCode">
    ''' The Plant Code value.
    ''' </param>
    ''' 
    ''' <param name="StationId">
    ''' The Station Id value.
    ''' </param>
    ''' 
    ''' <param name="MfrDate">
    ''' The Manufacture Date value.
    ''' </param>
    ''' 
    ''' <param name="SerialNumber">
    ''' The Serial Number value.
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal FilterValue As FilterValues, _
                   ByVal ProcessCode As Byte, _
                   ByVal PaintCount As Byte, _
                   ByVal PartNumber As String, _
                   ByVal PlantCode As Byte, _
                   ByVal StationId As Byte, _
                   ByVal MfrDate As DateTime, _
                   ByVal SerialNumber As UShort _
                   )

        ' The base class is built with the AFI first. The setters below then write each field
        ' in bit order, and the first value out of range throws before any later field is set.
        MyBase.New(NumBits:=NumBits, _
                      AFI:=FilterValueToAFI(FilterValue) _
                      )

        Me.FilterValue = FilterValue
        Me.ProcessCode = ProcessCode
        Me.PaintCount = PaintCount
        Me.PartNumber = PartNumber
        Me.PlantCode = PlantCode
        Me.StationId = StationId
        Me.MfrDate = MfrDate
        Me.SerialNumber = SerialNumber

    End Sub


    Public Sub New(ByVal FilterValue As FilterValues, _
                   ByVal ProcessCode As Byte, _
                   ByVal PaintCount As Byte, _
                   ByVal PartNumber As String, _
                   ByVal PlantCode As Byte, _
                   ByVal StationId As Byte, _
                   ByVal MfrDateString As String, _
                   ByVal SerialNumber As UShort _
                   )

        MyBase.New(NumBits:=NumBits, _
                      AFI:=FilterValueToAFI(FilterValue) _
                      )

        Try
            Me.FilterValue = FilterValue
            Me.ProcessCode = ProcessCode
            Me.PaintCount = PaintCount
            Me.PartNumber = PartNumber
            Me.PlantCode = PlantCode
            Me.StationId = StationId

            ' This default is only a placeholder, because the parse below either replaces it
            ' or throws.
            Dim MfrDateValue As Date = New DateTime()
            Try
                ' A null provider makes ParseExact use the current culture. Any parse failure
                ' is reported as an invalid Manufacture Date instead of the framework
                ' exception.
                MfrDateValue = DateTime.ParseExact(s:=MfrDateString, _
                                                   format:=MfrDateFormat, _
                                                   provider:=Nothing, _
                                                   style:=System.Globalization.DateTimeStyles.None _
                                                   )
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, "Manufacture Date", MfrDateString)
            End Try

            MfrDate = MfrDateValue
            Me.SerialNumber = SerialNumber


        Catch ex As Exception

            Throw ex

        End Try


    End Sub


#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the Filter Value for this EPC.
    ''' </summary>
    Public Property [FilterValue]() As FilterValues
        Get
            Dim result As FilterValues
            result = AFIToFilterValue(Me.AFI)
            ValidateFilterValue(result)
            Return result
        End Get

        Set(ByVal value As FilterValues)
            ValidateFilterValue(value)
            ' The filter value is kept only through the PC word. The getter reads it back from
            ' the AFI, so there is no separate field to keep in sync.
            Me.mProtocolControl = FilterValueToGen2PC(value)
        End Set
    End Property

    Public Property [Reserved_1]() As Byte
        Get
            Return (MyBase.GetEPCField("Reserved_1", _
                                       127, _
                                       122, _
                                       0, _
                                       0))
        End Get
        Set(ByVal value As Byte)
            MyBase.SetEPCField("Reserved_1", _
                               127, _
                               122, _
                               0, _
                               0, _
                               value)
        End Set
    End Property

    Public Property [ProcessCode]() As Byte
        Get
            Return (MyBase.GetEPCField("Process Code", _
                                       121, _
                                       116, _
                                       &H0, _
                                       &H3F))
        End Get
        Set(ByVal value As Byte)
            MyBase.SetEPCField("Process Code", _
                               121, _
                               116, _
                               &H0, _
                               &H3F, _
                               value)
        End Set
    End Property

    ''' <summary>
    ''' The setter is Protected, so outside code can set the paint count only through a
    ''' constructor.
    ''' </summary>
    Public Property [PaintCount]() As Byte
        Get
            Return (MyBase.GetEPCField("Paint Count", _
                                       115, _
                                       111, _
                                       &H0, _
                                       &H1F))
        End Get
        Protected Set(ByVal value As Byte)
            MyBase.SetEPCField("Paint Count", _
                               115, _
                               111, _
                               &H0, _
                               &H1F, _
                               value)
        End Set
    End Property

    Public Property [PartNumber]() As String
        Get
            ' Bits 110..48 are 63 bits, which is nine 7-bit characters. This is why part
            ' number characters are capped at &H7F and the length is capped at
            ' MaxPartNumberLength.
            Return (MyBase.GetEPCField("Part Number", _
                                       110, _
                                       48, _
                                       7, _
                                       AddressOf DecodePartNumber _
                                       ))
        End Get
        Set(ByVal value As String)
            MyBase.SetEPCField("Part Number", _
                               110, _
                               48, _
                               7, _
                               AddressOf EncodePartNumber, _
                               value)
        End Set
    End Property

    Public Property [Reserved_2]() As UShort
        Get
            Return CByte(MyBase.GetEPCField("Reserved_2", _
                                       47, _
                                       38, _
                                       0, _
                                       0))
        End Get
        Set(ByVal value As UShort)
            MyBase.SetEPCField("Reserved_2", _
                               47, _
                               38, _
                               0, _
                               0, _
                               value)
        End Set
    End Property

    Public Property [PlantCode]() As Byte
        Get
            Return (MyBase.GetEPCField("Plant Code", _
                                       37, _
                                       33, _
                                       MinPlantCode, _
                                       MaxPlantCode))
        End Get
        Set(ByVal value As Byte)
            MyBase.SetEPCField("Plant Code", _
                               37, _
                               33, _
                               MinPlantCode, _
                               MaxPlantCode, _
                               value)
        End Set
    End Property

    Public Property [StationId]() As Byte
        Get
            Return (MyBase.GetEPCField("Station Id", _
                       32, _
                       28, _
                       MinStationId, _
                       MaxStationId))
        End Get
        Set(ByVal value As Byte)
            MyBase.SetEPCField("Station Id", _
                       32, _
                       28, _
                       MinStationId, _
                       MaxStationId, _
                       value)
        End Set
    End Property

    Public Property [MfrDate]() As DateTime
        Get
            Return (MyBase.GetEPCField("Manufacture Date", _
                       27, _
                       14, _
                       AddressOf DecodeMfrDate))
        End Get
        Set(ByVal value As DateTime)
            MyBase.SetEPCField("Manufacture Date", _
                       27, _
                       14, _
                       AddressOf EncodeMfrDate, _
                       value)
        End Set
    End Property

    Public ReadOnly Property [YearValue]() As Byte
        Get
            ' This is the same 5-bit year offset stored in the Manufacture Date field, from 0
            ' to 31.
            Return (MfrDate.Year - 2000)
        End Get
    End Property

    Public ReadOnly Property [DayOfYear]() As UShort
        Get
            Return (MfrDate.DayOfYear)
        End Get
    End Property


    Public Property [SerialNumber]() As UShort
        Get
            Return (MyBase.GetEPCField("Serial Number", _
                       13, _
                       0, _
                       MinSerialNumber, _
                       MaxSerialNumber))
        End Get
        Set(ByVal value As UShort)
            MyBase.SetEPCField("Serial Number", _
                       13, _
                       0, _
                       MinSerialNumber, _
                       MaxSerialNumber, _
                       value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 47..0 are the last 48 bits: Reserved_2, Plant Code, Station Id, Manufacture Date
    ''' and Serial Number together.
    ''' </summary>
    Public ReadOnly Property [UniqueId]() As ULong
        Get
            Return (MyBase.GetEPCField("Unique Id", _
                       47, _
                       0))
        End Get
    End Property

    Public ReadOnly Property [ItemData]() As String
        Get
            Return ([String].Format("{0:D}.{1:D}.{2:D}", _
                       ProcessCode, _
                       PaintCount, _
                       PartNumber _
                       ))
        End Get
    End Property

    Public ReadOnly Property [UniqueData]() As String
        Get
            ' The date format must stay equal to MfrDateFormat, or the string constructor's
            ' ParseExact will reject this output when parsed back.
            Const Format As String = "{0:D}.{1:D}.{2:yyyy-MM-dd}.{3:D}"
            Return ([String].Format(Format, _
                                                PlantCode, _
                                                StationId, _
                                                MfrDate, _
                                                SerialNumber _
                                                ))
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the string that can be used to encode a EPC Tag.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        ' The "D" format prints the enum's numeric value. The resulting dotted string has the
        ' same field order and date format as the URI body that ParseTagEncodingURI reads.
        Return (String.Format("{0:D}.{1}.{2}", _
                              Me.FilterValue, Me.ItemData, Me.UniqueData))
    End Function

    Public Function GetDisplayString() As String
        Return (String.Format("{0}.{1}", _
                              Me.ItemData, Me.UniqueData))
    End Function


    ''' <summary>
    ''' Returns -1, 0, +1 if this tag is less, equal, greater than <paramref name="obj"/>, respectively.
    ''' </summary>
    Public Function CompareTo(ByVal obj As [Object]) As Integer
        ' An object that is not a MelleLioTag is passed to Compare as Nothing.
        Return (Compare(Me, TryCast(obj, MelleLioTag)))
    End Function

    ''' <summary>
    ''' Returns -1, 0, +1 if this tag is less, equal, greater than <paramref name="other"/>, respectively.
    ''' </summary>
    Public Function CompareTo(ByVal other As AIM128) As Integer Implements IComparable(Of AIM128).CompareTo
        Return (Compare(Me, other))
    End Function

    ''' <summary>
    ''' Indicates whether this tag is equal to <paramref name="other"/>.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As AIM128) As Boolean Implements IEquatable(Of AIM128).Equals
        Return (Compare(Me, other) = 0)
    End Function

    ''' <summary>
    ''' Returns -1, 0, +1 if <paramref name="v1"/> is less, equal, greater than <paramref name="v2"/>, respectively.
    ''' </summary>
    Public Shared Shadows Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        ' The order is decided by EPCMemory.Compare on the underlying tag memory, so Equals
        ' and CompareTo agree with each other.
        Return (EPCMemory.Compare(CType(v1, EPCMemory), CType(v2, EPCMemory)))
    End Function


    ''' <summary>
    ''' Indicates if values for all the fields are within range.
    ''' </summary>
    Public Function IsValid() As Boolean

        ' The checks run in bit order from the most significant field down, and the first
        ' failure stops the remaining checks.
        Dim result As Boolean
        result = True

        ' The reserved fields have a range of 0..0, so any nonzero bit in them makes the tag
        ' invalid.
        result = MyBase.IsEPCFieldInRange("Reserved_1", _
                                          127, _
                                          122, _
                                          0, _
                                          0)

        If result Then result = MyBase.IsEPCFieldInRange("Process Code", _
                                          121, _
                                          116, _
                                          &H0, _
                                          &H3F)
        If result Then result = MyBase.IsEPCFieldInRange("Paint Count", _
                                          115, _
                                          111, _
                                          &H0, _
                                          &H1F)
        ' The part number and date are read as raw bits and then run through the decoders,
        ' because their validity depends on more than a numeric range.
        If result Then result = IsPartNumberValid(MyBase.GetEPCField( _
                                       "Part Number", _
                                       110, _
                                       48, _
                                       7))

        If result Then result = MyBase.IsEPCFieldInRange("Reserved_2", _
                                          47, _
                                          38, _
                                          0, _
                                          0)
        If result Then result = MyBase.IsEPCFieldInRange("Plant Code", _
                                          37, _
                                          33, _
                                          MinPlantCode, _
                                          MaxPlantCode)
        If result Then result = MyBase.IsEPCFieldInRange("Station Id", _
                                          32, _
                                          28, _
                                          MinStationId, _
                                          MaxStationId)
        If result Then result = IsMfrDateValid(MyBase.GetEPCField( _
                                       "Manufacture Date", _
                                       27, _
                                       14))
        If result Then result = MyBase.IsEPCFieldInRange("Serial Number", _
                                          13, _
                                          0, _
                                          MinSerialNumber, _
                                          MaxSerialNumber)

        Return result
    End Function

    ''' <summary>
    ''' Decodes RFID tag data into an <see cref="AIM128" />.
    ''' </summary>
    ''' <param name="Data">The RFID tag data to be decoded.  This array contains the Gen2 Protocol Control (Gen2PC) word,
    ''' followed by the EPC bank (EPCData).</param>
    ''' <returns>
    ''' An <see cref="AIM128" /> instance if decoding succeeds.  A null reference
    ''' indicates an error condition.
    ''' </returns>
    Public Shared Function TryConvertTagDataToAIM128(ByVal Data() As UInt16) As AIM128
        If (Data Is Nothing) Then Return Nothing
        ' Nine words are expected: one PC word followed by eight EPC words, which is 128 bits.
        If (Data.Length <> 9) Then Return Nothing

        Dim Gen2_Pc_Word As UInt16
        Dim EPC_Data() As UInt16

        Gen2_Pc_Word = Data(0)
        EPC_Data = ArrayEx.GetSubset(Data, 1, 8)

        Return TryConvertTagDataToAIM128(Gen2_Pc_Word, EPC_Data)

    End Function


    Public Shared Function TryConvertTagDataToAIM128(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As AIM128
        If EPCData Is Nothing Then Return Nothing
        ' Exactly eight 16-bit words make up the 128-bit EPC bank; any other length returns
        ' Nothing without parsing.
        If EPCData.Length <> 8 Then Return Nothing

        ' TryCast returns Nothing when the factory decodes the data as some other encoding
        ' scheme.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), AIM128)

    End Function


    ''' <summary>
    ''' Decodes a hexadecimal tag string into an <see cref="AIM128" />.
    ''' </summary>
    ''' <param name="HexString">The hexadecimal tag string to be decoded.</param>
    ''' <returns>
    ''' An <see cref="AIM128" /> if successful, or a null reference upon failure.
    ''' </returns>
    Public Shared Function TryConvertTagHexToAIM128(ByVal HexString As String) As AIM128
        If String.IsNullOrEmpty(HexString) Then Return Nothing

        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), AIM128)

    End Function

    ''' <summary>
    ''' Decodes a raw URI into an <see cref="AIM128" />.
    ''' </summary>
    ''' <param name="RawURI">The raw URI to be decoded.</param>
    ''' <returns>
    ''' AN <see cref="AIM128" /> if successfule, or a null reference upon failure.
    ''' </returns>
    Public Shared Function TryConvertRawURItoAIM128(ByVal RawURI As String) As AIM128
        If String.IsNullOrEmpty(RawURI) Then Return Nothing

        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), AIM128)

    End Function


    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim [EPCEncoding] As EPCEncoding = Nothing
            ' The result is whatever the factory placed in the ByRef argument. Any exception
            ' is turned into Nothing.
            EPCEncodingFactory.TryParseHex(TagHex, EPCEncoding)
            Return [EPCEncoding]
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        Try
            ' This builds the hex form as four PC hex digits, a '.', and then 32 EPC hex
            ' digits, which is the form TryParseHex is given.
            Dim TagHex As String = String.Concat( _
                    Gen2PC.ToString("X4"), ".", _
                    ArrayEx.AsString(EPCData, "X4", "") _
                    )

            Dim [EPCEncoding] As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, EPCEncoding)
            Return [EPCEncoding]
        Catch
            Return Nothing
        End Try

    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim [EPCEncoding] As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, EPCEncoding)
            Return [EPCEncoding]
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIM128

        ' A short form that starts with "aim-128:" gets the common tag-type prefix added, so
        ' the full pattern below can validate both forms.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then Uri = UriMelleLioTagTypePrefix & Uri

        ' Now parse the full URI
        If (Regex.Match(Uri, UriRegexPatternTag).Success) Then

            Dim UriParts() As String
            ' Splitting "urn:mellelio:tag:aim-128:body" on ':' gives five parts, and index 4
            ' is the body. The body is then split on '.' into the eight fields, in the same
            ' order as UriRegexPatternTagBody.
            UriParts = Uri.Split( _
                New Char() {":"c} _
                )(4).Split( _
                    New Char() {"."c} _
                    )

            Dim [FilterValue] As FilterValues,
                [ProcessCode], [PaintCount], [PlantCode], [StationId] As Byte,
                [PartNumber], [MfrDate] As String,
                [SerialNumber] As UInt16

            ' These conversions cannot overflow because the full-URI regex has already limited
            ' every numeric field to its range.
            [FilterValue] = CByte(UriParts(0))
            [ProcessCode] = CByte(UriParts(1))
            [PaintCount] = CByte(UriParts(2))
            [PartNumber] = UriParts(3)
            [PlantCode] = CByte(UriParts(4))
            [StationId] = CByte(UriParts(5))
            [MfrDate] = UriParts(6)
            [SerialNumber] = CUShort(UriParts(7))


            Try
                Return New AIM128([FilterValue], [ProcessCode], [PaintCount], [PartNumber], [PlantCode], [StationId], [MfrDate], [SerialNumber])


            Catch ex As Exception
                Throw ex
            End Try


        Else

            Throw New EPCUriInvalidException(EncodingScheme, Uri)

        End If

    End Function

    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIM128) As Boolean

        Try

            ' Any failure, including a null string, a URI mismatch or a field out of range,
            ' returns False with Tag set to Nothing.
            Tag = ParseTagEncodingURI(Str)
            Return True

        Catch
            Tag = Nothing
            Return False

        End Try

    End Function

#End Region  ' Methods

#Region " Utilities "

    ''' <summary>
    ''' Encodes an AIM 128 Filter Value as an EPC Tag Generation 2 AIM Filter Value (AFI).
    ''' </summary>
    Public Shared Function [FilterValueToAFI](ByVal FilterValue As FilterValues) As Byte
        ' Bit 3 (&H8) is always set in the AFI, and the filter value occupies the low bits.
        ' For example, Pallet (2) becomes &HA.
        Return ([FilterValue] Or &H8)
    End Function

    ''' <summary>
    ''' Decodes an EPC Tag Generation 2 AIM Filter Value (AFI) as an AIM 128 Filter Value.
    ''' </summary>
    Public Shared Function [AFIToFilterValue](ByVal AFI As Byte) As FilterValues
        ' Clears bit 3, so this reverses FilterValueToAFI for filter values 0..7.
        Return CType(AFI And Not &H8, FilterValues)
    End Function


    ''' <summary>
    ''' Encodes an AIM 128 Filter Value as an Protocol Control (PC) Word
    ''' for computing the Cyclic Redundancy Code (CRC).
    ''' </summary>
    Public Shared Function [FilterValueToGen2PC](ByVal FilterValue As FilterValues) As UInt16
        ' The word count comes from NumBits so the PC length matches the eight EPC words. The
        ' NSI toggle is passed as True, which IsValidGen2PC requires.
        Dim WordLength As Integer = Functions.WordsForNumBits(NumBits)
        Return (Functions.EncodeProtocolControl(WordLength, True, FilterValueToAFI(FilterValue)))
    End Function

    ''' <summary>
    ''' Decodes a Protocol-Control (PC) word into a AIM 128 Filter Value.
    ''' </summary>
    Public Shared Function [Gen2PCToFilterValue](ByVal Gen2PC As UInt16) As FilterValues
        Return AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
    End Function

    ''' <summary>
    ''' Indicates Whether the encoded Gen2PC value meets AIM128 constraints.
    ''' Does not check to see if the filter value does meet these constraints.
    ''' </summary>
    Public Shared Function [IsValidGen2PC](ByVal Gen2PC As UInt16) As Boolean
        ' The PC must declare the same word count and have the NSI toggle bit set. Otherwise
        ' the PC is rejected whatever its AFI.
        Dim Len As Integer = Functions.GetNumWordsFromPC(Gen2PC)
        If Len <> Functions.WordsForNumBits(NumBits) Then Return False

        If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False

        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        Try
            AFIToFilterValue(AFI)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Must be used to validate Station Id.
    ''' </summary>
    Public Shared Function IsValidStationId(ByVal StationId As Byte) As Boolean
        ' The accepted range 1..31 is the same one used by the StationId property.
        If (StationId < MinStationId) Or (MaxStationId < StationId) Then Return False
        Return True
    End Function


#End Region

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property

    Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
        If (FilterValue < MinFilterValue) Or (MaxFilterValue < FilterValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Filter Value", FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub

    ''' <summary>
    ''' The part number is valid exactly when DecodePartNumber succeeds, so both follow the same
    ''' rules.
    ''' </summary>
    Protected Shared Function IsPartNumberValid(ByVal EncodedPartNumber() As Byte) As Boolean

        Dim result As Boolean = False
        Try
            DecodePartNumber(EncodedPartNumber)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Encode the Part Number string.
    ''' </summary>
    Protected Shared Function EncodePartNumber(ByVal PartNumber As String) As Byte()

        ' Do an initial check.

        If (String.IsNullOrEmpty(PartNumber)) Then
            Throw (New EPCFieldInvalidException(EncodingScheme, "Part Number", PartNumber, " is Empty"))
        End If

        If (PartNumber.Length > MaxPartNumberLength) Then
            Throw (New EPCFieldOutOfRangeException(EncodingScheme, "Part Number", PartNumber, 1, MaxPartNumberLength))
        End If

        If (Not Regex.IsMatch(PartNumber, "^" & RegexPattern_PartNumber & "$")) Then
            Throw (New EPCFieldInvalidException(EncodingScheme, "Part Number", PartNumber))
        End If

        ' Convert directly to Bytes, then pre-pad with zeros

        Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(PartNumber)
        If (Bytes.Length < 9) Then
            ' VB declares arrays by upper bound, so this pad holds 9 - Bytes.Length zero
            ' bytes. For example, "AB12" becomes five zero bytes followed by 41 42 31 32.
            Dim Pad(9 - Bytes.Length - 1) As Byte

            Bytes = ArrayEx.Concat(Pad, Bytes)
        End If

        Return Bytes

    End Function

    ''' <summary>
    ''' Decode the Part Number string.
    ''' </summary>
    Protected Shared Function DecodePartNumber(ByVal EncodedPartNumber() As Byte) As String

        If (EncodedPartNumber Is Nothing) Then
            Throw (New EPCFieldInvalidException(EncodingScheme, "Part Number", EncodedPartNumber, " is Empty"))
        End If

        If (EncodedPartNumber.Length > MaxPartNumberLength) Then
            Throw (New EPCFieldOutOfRangeException(EncodingScheme, "Part Number", EncodedPartNumber, 1, MaxPartNumberLength))
        End If

        ' Convert pre-padded sequence of bytes to a string
        ' using code-page mapped to this RFID Tag Encoding Scheme.

        Dim StringBuilder As String = ""
        Dim B As Byte
        Try

            For Each B In EncodedPartNumber
                ' Bytes outside &H20..&H7F are skipped, so the leading zero padding added by
                ' EncodePartNumber disappears on decode.
                If (MinPartNumberChar <= B) AndAlso (B <= MaxPartNumberChar) Then StringBuilder &= ChrW(B)
            Next

        Catch ex As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, "Part Number", EncodedPartNumber, "Part Number has Invalid Character(s)")
        End Try

        ' An all-padding field decodes to an empty string and fails here, so a part number
        ' must have at least one character.
        If (Not Regex.IsMatch(StringBuilder, "^" & RegexPattern_PartNumber & "$")) Then
            Throw New EPCFieldInvalidException(EncodingScheme, "Part Number", EncodedPartNumber, "Decoded Part Number is Invalid")
        End If

        Return StringBuilder

    End Function


    ''' <summary>
    ''' The date is valid exactly when DecodeMfrDate succeeds, including its check on the
    ''' 2014..2031 range.
    ''' </summary>
    Protected Shared Function IsMfrDateValid(ByVal EncodedMfrDate As UInt16) As Boolean

        Dim result As Boolean = False
        Try
            DecodeMfrDate(EncodedMfrDate)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Encode Manufacture Date.
    ''' </summary>
    Protected Shared Function EncodeMfrDate(ByVal MfrDate As DateTime) As UInt16

        If ((MfrDate < MinMfrDate) Or (MaxMfrDate < MfrDate)) Then

            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Manufacture Date", MfrDate, MinMfrDate, MaxMfrDate)

        End If

        Dim Year, DayOfYear As Integer

        Year = MfrDate.Year
        DayOfYear = MfrDate.DayOfYear

        ' The date packs into 14 bits as (Year - 2000) in the top 5 bits and DayOfYear in the
        ' low 9 bits. For example, 2015-03-01 is year offset 15 and day 60, giving 15 * 512 +
        ' 60 = 7740 (&H1E3C). The largest value, 2031-12-31, is 31 * 512 + 365 = 16237, which
        ' still fits below 16384.
        Return CUShort(((Year - 2000) << 9) Or DayOfYear)

    End Function

    ''' <summary>
    ''' Decode Manufacture Date.
    ''' </summary>
    Protected Shared Function DecodeMfrDate(ByVal EncodedMfrDate As UInt16) As DateTime

        Dim Result As DateTime

        Dim YearOffset, Year, DayOfYear As Integer


        ' This undoes EncodeMfrDate: shifting right by 9 recovers the 5-bit year offset, and
        ' masking with &H1FF recovers the 9-bit day of year.
        YearOffset = (EncodedMfrDate >> 9)
        Year = 2000 + YearOffset
        DayOfYear = (EncodedMfrDate And &H1FF)
        ' A 9-bit field can hold 0 and up to 511, so day zero and any day past the end of that
        ' year are rejected here before the date is built.
        If (DayOfYear < 1) OrElse (DayOfYear > CInt(IIf(DateTime.IsLeapYear(Year), 366, 365))) Then
            Dim ErrorMessage As String = "is Invalid: Invalid Day Of Year"
            Throw (New EPCFieldInvalidException(EncodingScheme, "Manufacture Date Encoding", EncodedMfrDate, ErrorMessage))
        End If

        ' Convert Year/DayOfYear into a date.

        Dim FirstOfYear As DateTime = New DateTime(Year, 1, 1)
        Result = FirstOfYear.AddDays(DayOfYear - 1)
        ' Decoded dates before MinMfrDate or after MaxMfrDate are rejected, so IsValid and the
        ' MfrDate getter only accept 2014 through 2031.
        If (Result.CompareTo(MinMfrDate) < 0) OrElse (Result.CompareTo(MaxMfrDate) > 0) Then
            Throw (New EPCFieldOutOfRangeException(EncodingScheme, "Manufacture Date", EncodedMfrDate, MinMfrDate, MaxMfrDate))
        End If

        Return Result

    End Function



    Protected Friend Sub New()

        ' The PC word must pass the AFI check in the next constructor, which throws for any
        ' AFI other than &H8..&HA, and announce the 8 data words.
        Me.New(&H4108, New UInt16() {0, 0, 0, 0, 0, 0, 0, 0})

    End Sub

    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

        ' Verify AFI

        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)

        ' Only AFIs &H8, &H9 and &HA are accepted. These are FilterValueToAFI of SingleItem,
        ' Grouping and Pallet, so tag data carrying a reserved filter value cannot build an
        ' AIM128.
        Select Case (AFI)

            Case &H8, &H9, &HA
                ' No-Op

            Case Else
                Dim Message As String = [String].Format("Invalid Gen2PC ({0:X4}) for EPC Tag (AFI = {1:X2}).", Gen2PC, AFI)
                Throw (New ArgumentException(Message, "Gen2PC"))

        End Select


        ' Initialize.
        Me.InitMelleLioTag(NumBits, Gen2PC, EPCData)

    End Sub

End Class
