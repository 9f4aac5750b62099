' Models a 96-bit AIM tag whose fields are packed at fixed bit positions in the EPC words, while
' the filter value lives apart from them in the AFI of the Gen2 protocol control word. Each field
' property reads or writes its bit range with limits through the base class's GetEPCField and
' SetEPCField, and IsValid re-checks those same ranges. The constructors set the AFI first and
' then fill the fields; ParseTagEncodingURI splits a matched URI into the eight fields and feeds
' the string-date constructor, while GetEncodingString rebuilds the same dotted body from the
' properties. The shared TryConvert functions go through EPCEncodingFactory and return Nothing
' instead of throwing.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
<CLSCompliant(False)> _
Public Class AIM96
	Inherits MelleLio.MelleLioTag
	Implements IComparable(Of AIM96)
	Implements IEquatable(Of AIM96)
	
	Public Const NumBits As Integer = 96
	Public Const EncodingScheme As String = "AIM-96"
	Public Const UriTagType As String = "aim-96"
	
	Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:aim-96:"
	
	Private Const RegexPattern_FilterValue As String = "[0-2]"
	Private Const RegexPattern_ProcCode As String = "[0-7]"
	Private Const RegexPattern_PaintCount As String = "([0-9]|[1-2][0-9]|3[0-1])"
	''' <summary>
	''' Four to nine digits: at most nine keeps the value within MaxPartNumberValue, and ItemData
	''' pads to at least four digits so its output still matches.
	''' </summary>
	Private Const RegexPattern_PartNumber As String = "[0-9]{4,9}"
	Private Const RegexPattern_PlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])"
	Private Const RegexPattern_StationId As String = "([1-9]|[1-2][0-9]|3[0-1])"
	''' <summary>
	''' Years 2014 to 2031 match MinMfrDate and MaxMfrDate; the pattern does not check a day against
	''' its month, so 2015-02-31 matches and is left to Date.ParseExact in the constructor to
	''' reject.
	''' </summary>
	Private Const RegexPattern_ManufactureDate As String = "(201[4-9]|202[0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
	''' <summary>
	''' Accepts 1 to 16383 with no leading zeros, the full 14-bit range of the Serial Number field
	''' without zero.
	''' </summary>
	Private Const RegexPattern_SerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"
	
	''' <summary>
	''' Eight dot-separated fields in the order filter, proc code, paint count, part number, plant
	''' code, station id, date, serial number, the same order GetEncodingString writes them and
	''' ParseTagEncodingURI reads them.
	''' </summary>
	Public Const UriRegexPatternTagBody As String = _
		RegexPattern_FilterValue & "\." & _
		RegexPattern_ProcCode & "\." & _
		RegexPattern_PaintCount & "\." & _
		RegexPattern_PartNumber & "\." & _
		RegexPattern_PlantCode & "\." & _
		RegexPattern_StationId & "\." & _
		RegexPattern_ManufactureDate & "\." & _
		RegexPattern_SerialNumber
	
	''' <summary>
	''' (?i) makes only the prefix case-insensitive; (?-i) restores case sensitivity for the body,
	''' and the anchors require the whole string to match.
	''' </summary>
	Public Const UriRegexPatternTag As String = _
		"^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
	
	''' <summary>
	''' This is the short form without the urn:mellelio:tag: prefix, e.g.
	''' aim-96:0.2.3.123456.5.7.2015-02-01.42.
	''' </summary>
	Public Const UriRegexPatternTagShort As String = _
		"^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"
	
	Public Const MinFilterValue As Byte = 0
	Public Const MaxFilterValue As Byte = 7
	Public Const MinProcCode As Byte = 0
	Public Const MaxProcCode As Byte = 7
	Public Const MinPaintCount As Byte = 0
	Public Const MaxPaintCount As Byte = 31
	
	''' <summary>
	''' Values of the 3-bit Proc Code field at bits 87 to 85; the reserved names fill out the eight
	''' values the field can hold.
	''' </summary>
	Public Enum ProcessCodes As Byte
		Raw = 0
		Routed = 1
		Painted = 2
		MultiPassPainted = 3
		_Reserved_4
		_Reserved_5
		_Reserved_6
		_Reserved_7
	End Enum
	''' <summary>
	''' FilterValueToAFI maps 0 to 2 onto AFI 0x08 to 0x0A, the only AFIs the Gen2PC constructor
	''' accepts.
	''' </summary>
	Public Enum FilterValues As Byte
		SingleItem = 0
		Grouping = 1
		Pallet = 2
		_Reserved_3 
		_Reserved_4
		_Reserved_5
		_Reserved_6
		_Reserved_7
	End Enum
	
	''' <summary>
	''' Rebuilds from the other tag's protocol control word and EPC words through the Gen2PC
	''' constructor, so the same AFI check applies.
	''' </summary>
	Public Sub New(ByVal AIMTag As AIM96)
		Me.New(AIMTag.ProtocolControl, AIMTag.GetEPCData)
	End Sub
	
	Public Sub New(
				ByVal FilterValue As FilterValues,
				ByVal ProcCode As ProcessCodes,
				ByVal PaintCount As Byte,
				ByVal PartNumber As UInt32,
				ByVal PlantCode As Byte,
				ByVal StationId As Byte,
				ByVal MfrDate As Date,
				ByVal SerialNumber As UInt16 )
		
		' The base constructor gets the AFI from the filter value before any field is set; each
		' property setter then places its value in its bit range.
		MyBase.New(AIM96.NumBits, AIM96.FilterValueToAFI(FilterValue) )
		' The FilterValue setter rewrites the whole protocol control word, not just the AFI.
		Me.FilterValue = FilterValue
		Me.ProcCode = ProcCode
		Me.PaintCount = PaintCount
		Me.PartNumber = PartNumber
		Me.PlantCode = PlantCode
		Me.StationId = StationId
		Me.MfrDate = MfrDate
		Me.SerialNumber = SerialNumber
		
	End Sub
	
	Public Sub New(
				ByVal FilterValue As FilterValues,
				ByVal ProcCode As ProcessCodes,
				ByVal PaintCount As Byte,
				ByVal PartNumber As UInt32,
				ByVal PlantCode As Byte,
				ByVal StationId As Byte,
				ByVal MfrDateString As String,
				ByVal SerialNumber As UInt16 )
		
		MyBase.New( AIM96.NumBits, AIM96.FilterValueToAFI(FilterValue) )
			
		Try
			Me.FilterValue = FilterValue
			Me.ProcCode = ProcCode
			Me.PaintCount = PaintCount
			Me.PartNumber = PartNumber
			Me.PlantCode = PlantCode
			Me.StationId = StationId
			Dim MfrDate As Date = Nothing
			Try
				' Only the exact yyyy-MM-dd form is accepted; any parse failure is reported as an
				' EPCFieldInvalidException carrying the original string.
				MfrDate = Date.ParseExact(MfrDateString, MfrDateFormat, Nothing, Globalization.DateTimeStyles.None)
			Catch ex As Exception
				Throw New EPCFieldInvalidException( _
					AIM96.EncodingScheme, _
					"Manufacture Date", _
					MfrDateString )
			End Try
			Me.MfrDate = MfrDate
			Me.SerialNumber = SerialNumber
		Catch ex As Exception
			Throw ex
		End Try
		
	End Sub
	
	
	Public Property FilterValue As FilterValues 
		Get
			' The filter value is not stored in the EPC words; it is read back out of the AFI,
			' e.g. AFI 0x0A And 0xF7 gives 2, Pallet.
			Dim val As FilterValues = AIM96.AFIToFilterValue( MyBase.AFI )
			AIM96.ValidateFilterValue( val )
			Return val
		End Get
		Set ( ByVal value As FilterValues )
			AIM96.ValidateFilterValue( value )
			' Builds a whole new PC word from the 96-bit word count, the toggle bit and the AFI,
			' replacing whatever PC the tag had.
			mProtocolControl = AIM96.FilterValueToGen2PC( value )
		End Set
	End Property
	
	Public Property Reserved_1 As Byte
		Get
			' Bits 95 to 88 with both limits 0, so only zero is in range; IsValid checks the same
			' limits.
			Return Me.GetEPCField( "Reserved_1", 95, 88, 0, 0 )
		End Get
		Set ( ByVal value As Byte )
			Me.SetEPCField( "Reserved_1", 95, 88, 0, 0, value )
		End Set
	End Property
	
	Public Property ProcCode As ProcessCodes
		Get
			' Arguments are field name, high bit, low bit, minimum and maximum; the raw number
			' comes back as a ProcessCodes value.
			Return Me.GetEPCField( "Proc Code", 87, 85, 0, 7 )
		End Get
		Set ( ByVal value As ProcessCodes )
			Me.SetEPCField( "Proc Code", 87, 85, 0, 7, value )
		End Set
	End Property
	
	Public Property PaintCount As Byte
		Get
			Return Me.GetEPCField( "Paint Count", 84, 80, 0, 31 )
		End Get
		Protected Set ( ByVal value As Byte )
			Me.SetEPCField( "Paint Count", 84, 80, 0, 31, value )
		End Set
	End Property
	
	Public Const MinPartNumberValue As UInt32 = 0
	Public Const MaxPartNumberValue As UInt32 = 999999999
	Public Property PartNumber As UInt32
		Get
			' The 32 bits at 79 to 48 could hold up to 4294967295, but the limit passed is the
			' nine-digit 999999999.
			Return Me.GetEPCField( "Part Number", 79, 48, 0, 999999999 )
		End Get
		Set ( ByVal value As UInt32 )
			Me.SetEPCField( "Part Number", 79, 48, 0, 999999999, value )
		End Set
	End Property
	
	Public Const MinPlantCode As Byte = 1
	Public Const MaxPlantCode As Byte = 31
	Public Property Reserved_2 As UInt16
		Get
			' The ten bits 47 to 38 have limits 0 and 0; they still fall inside the 48 bits
			' UniqueId reads.
			Return Me.GetEPCField( "Reserved_2", 47, 38, 0, 0 )
		End Get
		Set ( ByVal value As UInt16 )
			Me.SetEPCField( "Reserved_2", 47, 38, 0, 0, value )
		End Set
	End Property
	
	Public Const MinStationId As Byte = 1
	Public Const MaxStationId As Byte = 31
	Public Property PlantCode As Byte
		Get
			' Five bits at 37 to 33; zero fits the bits but is below the minimum of 1.
			Return Me.GetEPCField( "Plant Code", 37, 33, 1, 31 )
		End Get
		Set ( ByVal value As Byte )
			Me.SetEPCField( "Plant Code", 37, 33, 1, 31, value )
		End Set
	End Property
	
	Public Const MinMfrDate As Date = #1/1/2014#
	Public Const MaxMfrDate As Date = #12/31/2031#
	Public Const MfrDateFormat As String = "yyyy-MM-dd"
	Public Property StationId As Byte
		Get
			' Five bits at 32 to 28, also limited to 1 to 31.
			Return Me.GetEPCField( "Station Id", 32, 28, 1, 31 )
		End Get
		Set ( ByVal value As Byte )
			Me.SetEPCField( "Station Id", 32, 28, 1, 31, value )
		End Set
	End Property
	
	Public Property MfrDate As Date
		Get
			' The 14 bits at 27 to 14 go through DecodeMfrDate and EncodeMfrDate, which pack a
			' year offset and a day of year.
			Return Me.GetEPCField( _
				"Manufacture Date", _
				27, _
				14, _
				New EPCEncoding.DateDecoderDelegate( AddressOf DecodeMfrDate ) )
		End Get
		Set ( ByVal value As Date )
			Me.SetEPCField( _
				"Manufacture Date", _
				27, _
				14, _
				New EPCEncoding.DateEncoderDelegate( AddressOf EncodeMfrDate ), _
				value )
		End Set
	End Property
	
	Public ReadOnly Property YearValue As Byte
		Get
			' The same year offset stored above the day in the date field, e.g. 2015 gives 15.
			Return Me.MfrDate.Year - 2000
		End Get
	End Property
	
	Public ReadOnly Property DayOfYear As UInt16
		Get
			' Day number 1 to 366, the value kept in the low nine bits of the date field.
			Return Me.MfrDate.DayOfYear
		End Get
	End Property
	
	Public Const MinSerialNumber As UInt16 = 1
	Public Const MaxSerialNumber As UInt16 = 16383
	Public Property SerialNumber As UInt16
		Get
			' Fourteen bits at 13 to 0 hold at most 16383, so the upper limit is the full width
			' and only zero is excluded.
			Return Me.GetEPCField( _
				"Serial Number", _
				13, _
				0, _
				1, _
				16383 )
		End Get
		Set ( ByVal value As UInt16 )
			Me.SetEPCField( "Serial Number", 13, 0, 1, 16383, value )
		End Set
	End Property
	
	Public ReadOnly Property UniqueId As UInt64
		Get
			' Raw bits 47 to 0 as one number, covering Reserved_2, Plant Code, Station Id, the
			' date code and Serial Number; no limits are passed.
			Return Me.GetEPCField( "Unique Id", 47, 0 )
		End Get
	End Property
	
	
	Public ReadOnly Property ItemData As String
		Get
			' The part number keeps at least the 4 digits the URI pattern needs.
			Return String.Format( "{0:D}.{1:D}.{2:D4}", _
									Me.ProcCode, _
									Me.PaintCount, _
									Me.PartNumber )
		End Get
	End Property
	
	Public ReadOnly Property UniqueData As String
		Get
			' The date uses the same yyyy-MM-dd form as MfrDateFormat, so the constructor can
			' parse it back.
			Return String.Format( "{0:D}.{1:D}.{2:yyyy-MM-dd}.{3:D}", _
									Me.PlantCode, _
									Me.StationId, _
									Me.MfrDate, _
									Me.SerialNumber )
		End Get
	End Property
	
	
	Public Overrides Function GetEncodingString() As String
		' Gives the URI tag body, e.g. filter 0, proc 2, paint 3, part 123456, plant 5, station 7,
		' 2015-02-01 and serial 42 give 0.2.3.123456.5.7.2015-02-01.42.
		Return String.Format( "{0:D}.{1}.{2}", _
								Me.FilterValue, _
								Me.ItemData, _
								Me.UniqueData )
	End Function
	
	Public Function GetDisplayString() As String
		' Same text as GetEncodingString without the leading filter value.
		Return String.Format( "{0}.{1}", _
								Me.ItemData, _
								Me.UniqueData )
	End Function
	
	
	Public Overloads Function CompareTo( ByVal obj As Object ) As Integer
		' An object that is not a MelleLioTag reaches EPCMemory.Compare as Nothing.
		Return Compare( Me, TryCast( obj, MelleLio.MelleLioTag ) )
	End Function
	
	Public Overloads Function CompareTo( ByVal other As AIM96 ) As Integer _
		Implements IComparable(Of AIM96).CompareTo
		
		Return Compare( Me, other )
	End Function
	
	Public Overloads Function Equals( ByVal other As AIM96 ) As Boolean _
		Implements IEquatable(Of AIM96).Equals
		
		' Equality is Compare returning 0, so two tags are equal exactly when EPCMemory.Compare
		' treats them as the same.
		Return Compare( Me, other ) = 0
	End Function
	
	
	''' <summary>
	''' Shadows the base Compare; both tags go to EPCMemory.Compare as MelleLioTag values.
	''' </summary>
	Public Shadows Shared Function Compare( _
				ByVal v1 As MelleLio.MelleLioTag, ByVal v2 As MelleLio.MelleLioTag ) As Integer
		Return EPCMemory.Compare( v1, v2 )
	End Function
	
	''' <summary>
	''' Checks each field in bit order from 95 down to 0 and stops at the first failure through
	''' AndAlso; the filter value is not checked here because it sits in the PC word.
	''' </summary>
	Public Function IsValid() As Boolean
		Dim bResult As Boolean = True
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Reserved_1", 		95, 88, 	0, 		0 )
			
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Proc Code", 		87, 85, 	0, 		7 )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Paint Count", 		84, 80, 	0, 		31 )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Part Number",	 	79, 48, 	0, 		999999999 )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Reserved_2", 		47, 38, 	0, 		0 )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Plant Code", 		37, 33, 	1, 		31 )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Station Id", 		32, 28, 	1, 		31 )
		
		' The date field is decoded rather than range-checked, so an impossible day of year or a
		' year before 2014 fails as well.
		bResult = bResult AndAlso _
			AIM96.IsMfrDateValid( _
				Me.GetEPCField( _
					"Manufacture Date", _
					27, _
					14 ) )
		
		bResult = bResult AndAlso _
			Me.IsEPCFieldInRange( "Serial Number", 	13, 0, 	1, 		16383 )
		
		Return bResult
	End Function
	
	
	
	Public Shared Function TryConvertTagDataToAIM96( ByVal Data As UInt16() ) As AIM96
		
		If Data Is Nothing Then
			Return Nothing
		End If
		
		' Seven words are one PC word plus the six 16-bit words that hold the 96 EPC bits.
		If Data.Length <> 7 Then
			Return Nothing
		End If
		
		Dim PC As UInt16 = Data(0)
		' Word 0 is the PC; the subset from index 1 is the EPC.
		Dim EPC As UInt16() = Utility.ArrayEx.GetSubset( Data, 1, 6 )
		Return AIM96.TryConvertTagDataToAIM96( PC, EPC )
	
	End Function
	
	Public Shared Function TryConvertTagDataToAIM96( _
				ByVal Gen2PC As UInt16, _
				ByVal EPCData As UInt16() ) As AIM96
		
		If EPCData Is Nothing Then
			Return Nothing
		End If
		
		If EPCData.Length <> 6 Then
			Return Nothing
		End If
		
		' TryCast gives Nothing when the factory recognizes the data as some other encoding.
		Return TryCast( TryConvertTagDataToEPCEncoding(Gen2PC,EPCData), AIM96 )
			
	End Function
	
	Public Shared Function TryConvertTagHexToAIM96( ByVal HexString As String) As AIM96
		If String.IsNullOrEmpty(HexString) Then
			Return Nothing
		End If
		Return TryCast( TryConvertTagHexToEPCEncoding(HexString), AIM96 )
	End Function
	
	Public Shared Function TryConvertRawURItoAIM96( ByVal RawURI As String ) As AIM96
		If String.IsNullOrEmpty(RawURI) Then
			Return Nothing
		End If
		return TryCast( TryConvertRawURIToEPCEncoding(RawURI), AIM96 )
	End Function
	
	
	Public Shared Function TryConvertTagHexToEPCEncoding( ByVal TagHex As String) As EPCEncoding
		Try
			Dim Result As EPCEncoding = Nothing
			' Any exception from the factory becomes Nothing, and Result also stays Nothing when
			' TryParseHex does not set it.
			EPCEncodingFactory.TryParseHex( TagHex, Result )
			return Result
		Catch ex As Exception
			return Nothing
		End Try
	End Function
	
	Public Shared Function TryConvertTagDataToEPCEncoding( _
				ByVal Gen2PC As UInt16, _
				ByVal EPCData As UInt16() ) As EPCEncoding

		Try
			' Joins the PC as four hex digits, a dot, then each EPC word as four hex digits with
			' no separator, e.g. PC 0x3108 and six words give 3108. followed by 24 hex digits.
			Dim PCandEPC As String = String.Concat( _
				Gen2PC.ToString("X4"), ".", _
				Utility.ArrayEx.AsString( EPCData, "X4", "" ) )
				
			Dim Result As EPCEncoding = Nothing
			EPCEncodingFactory.TryParseHex( PCandEPC, Result )
			
			Return Result
		Catch
			Return Nothing
		End Try

	End Function
	
	Public Shared Function TryConvertRawURIToEPCEncoding( ByVal RawURI As String ) As EPCEncoding

		Try
			Dim Result As EPCEncoding = Nothing
			EPCEncodingFactory.TryParseRawUri(RawURI, Result)
			return Result
		Catch ex As Exception
			return Nothing
		End Try

	End Function
	
	Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIM96
		' Only a string starting with aim-96: matches the short pattern, so a full URI passes
		' through unchanged.
		If Regex.IsMatch( Uri, AIM96.UriRegexPatternTagShort ) Then
			Uri = AIM96.UriMelleLioTagTypePrefix + Uri
		End If
		
		If Regex.Match( Uri, AIM96.UriRegexPatternTag ).Success Then
			' Index 4 is the body after urn, mellelio, tag and aim-96. The body has no colons
			' because the date uses hyphens.
			Dim FieldList As String() = Uri.Split(":"c)( 4 ).Split("."c)
			
			' The regex has already limited each field to digits within range, so these implicit
			' conversions from text do not overflow their types.
			Dim FilterValue As FilterValues = FieldList(0)
			Dim ProcCode	As ProcessCodes = FieldList(1)
			Dim PaintCount	As Byte 		= FieldList(2)
			Dim PartNumber	As UInt32 		= FieldList(3)
			Dim PlantCode	As Byte 		= FieldList(4)
			Dim StationId	As Byte 		= FieldList(5)
			' The date stays text so the string constructor parses it with ParseExact.
			Dim MfrDate		As String		= FieldList(6)
			Dim SerialNum	As UInt16 		= FieldList(7)
			
			Try
				Return New AIM96( _
					FilterValue, ProcCode, PaintCount, PartNumber, PlantCode, _
					StationId, MfrDate, SerialNum )
			Catch ex As Exception
				Throw ex
			End Try
			
		Else
			' Raised for any string that is neither the short nor the full form.
			Throw New EPCUriInvalidException(AIM96.EncodingScheme, Uri )
		End If
	End Function
	
	Public Shared Function TryParseTagEncodingURI( _
			ByVal Str As String, ByRef Tag As AIM96 ) As Boolean
		Try
			' Every exception from parsing, including range and date errors, becomes False with
			' Tag set to Nothing.
			Tag = AIM96.ParseTagEncodingURI( Str )
			Return True
		Catch ex As Exception
			Tag = Nothing
			Return False
		End Try
	End Function
	
	Public Shared Function FilterValueToAFI( _
					ByVal FilterValue As FilterValues ) As Byte
		' Sets bit 3 on the filter value, e.g. Pallet (2) gives 0x0A.
		Dim AFI As Byte = &h08 Or CByte(FilterValue)
		Return AFI
	End Function
	
	Public Shared Function AFIToFilterValue( _
					ByVal AFI As Byte ) As FilterValues
		' Clears bit 3 only, so 0x08 to 0x0A map back to 0 to 2 and other bits pass through
		' unchanged.
		Return CByte(AFI And &hF7)
	End Function
	
	Public Shared Function FilterValueToGen2PC( _
					ByVal FilterValue As FilterValues ) As UInt16
		Dim NumWords As Integer = Functions.WordsForNumBits(AIM96.NumBits) 
		' The PC word combines the word count for 96 bits, the toggle bit set, and the AFI.
		Dim Result As UInt16 = Functions.EncodeProtocolControl( _
									NumWords, _
									True, _
									AIM96.FilterValueToAFI( FilterValue ) )
		Return Result
	End Function
	
	
	Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
		Return AIM96.AFIToFilterValue( Functions.GetAFIFromPC(Gen2PC) )
	End Function
	
	Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
		Dim NumWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
		If NumWords <> Functions.WordsForNumBits(AIM96.NumBits) Then
			Return False
		End If
		
		' Under the Gen2 PC layout the toggle bit must be set for the low byte to be read as an
		' AFI.
		Dim bNsiToggle As Boolean = Functions.GetNSIToggleBitFromPC(Gen2PC)
		If bNsiToggle = False Then
			Return False
		End If
		
		Dim Afi As Byte = Functions.GetAFIFromPC(Gen2PC)
		' Only AFIs 0x08 to 0x0A, the three defined filter values, are accepted.
		If Afi < &h08 OrElse &h0A < Afi Then
			Return False
		End If
		Try
			Dim FilterValue As FilterValues = AFIToFilterValue(Afi)
		Catch ex As Exception
			Return False
		End Try
		
		Return True
	End Function
	
	
	Public Shared Function IsValidStationId( ByVal StationId As Byte ) As Boolean
		If StationId < AIM96.MinStationId Or AIM96.MaxStationId < StationId Then
			Return False
		End If
		
		Return True
	End Function
	
	
	Protected Overrides ReadOnly Property _EncodingScheme As String
		Get
			' These overrides hand the base class the scheme name and URI tag type constants.
			Return AIM96.EncodingScheme
		End Get
	End Property
	
	Protected Overrides ReadOnly Property _UriTagType As String
		Get
			Return AIM96.UriTagType
		End Get
	End Property
	
	
	Protected Shared Sub ValidateFilterValue( ByVal FilterValue As FilterValues )
		Dim val As Byte = FilterValue
		' Throws EPCFieldOutOfRangeException carrying the limits from MinFilterValue and
		' MaxFilterValue.
		If val < 0 Or 7 < val Then
			Throw New EPCFieldOutOfRangeException( _
					AIM96.EncodingScheme, _
					"Filter Value", _
					FilterValue, _
					AIM96.MinFilterValue, AIM96.MaxFilterValue )
		End If
	End Sub
	
	
	Protected Shared Function IsMfrDateValid( _
				ByVal EncodedMfrDate As UInt16 ) As Boolean
		' True exactly when DecodeMfrDate returns without throwing, so both the day check and the
		' 2014 to 2031 range apply.
		Dim Result As Boolean = False
		Try
			AIM96.DecodeMfrDate( EncodedMfrDate )
			Result = True
		Catch ex As Exception
			Result = False
		End Try
		Return Result
	End Function
	
	Protected Shared Function EncodeMfrDate( ByVal MfrDate As Date ) As UInt16
		' Checked before packing because the bits above the day hold offsets only up to 31, i.e.
		' 2031.
		If MfrDate < AIM96.MinMfrDate Or AIM96.MaxMfrDate < MfrDate Then
			Throw New EPCFieldOutOfRangeException( _
									AIM96.EncodingScheme, _
									"Manufacture Date", _
									MfrDate, _
									AIM96.MinMfrDate, _
									AIM96.MaxMfrDate )
		Else
			Dim YearVal As Integer = MfrDate.Year
			Dim DayCount As Integer = MfrDate.DayOfYear
			' Year offset goes above the low nine bits that hold the day, e.g. 2015-02-01 is (15
			' << 9) Or 32 = 7712.
			Dim Result As UInt16 = ((YearVal - 2000) << 9) Or DayCount
			Return Result
		End If
	End Function
	
	Protected Shared Function DecodeMfrDate( _
				ByVal EncodedMfrDate As UInt16 ) As Date
		
		Dim MfrDate As Date
		Dim DayCount As Integer
		
		' Reverses EncodeMfrDate: 7712 >> 9 gives 15, so the year is 2015.
		Dim YearVal As Integer = CInt(EncodedMfrDate >> 9)
		Dim Year As Integer = 2000 + YearVal
		
		' Low nine bits: 7712 And 0x1FF gives 32.
		DayCount = EncodedMfrDate And &h01FF
		
		' Rejects day zero, day 366 outside leap years, and any larger value the 9 bits can hold
		' (up to 511).
		If DayCount < 1 OrElse DayCount > CInt(IIf(Date.IsLeapYear(Year),366,365)) Then
			Throw New EPCFieldInvalidException( _
					AIM96.EncodingScheme, _
					"Manufacture Date Encoding", _
					EncodedMfrDate, _
					"is Invalid: Invalid Day Of Year" )
		End If
		
		Dim FirstOfYear As New Date(Year,1,1)
		With FirstOfYear
			' Day 32 is 31 days after 1 January, so 2015-01-01 plus 31 days gives 2015-02-01.
			MfrDate = .AddDays(DayCount-1)
		End With
		
		' An offset of 0 to 13 decodes to a real date before 2014 and is rejected here.
		If MfrDate.CompareTo(AIM96.MinMfrDate) < 0 _
		   OrElse MfrDate.CompareTo(AIM96.MaxMfrDate) > 0 Then
			
			Throw New EPCFieldOutOfRangeException( _
									AIM96.EncodingScheme, _
									"Manufacture Date", _
									EncodedMfrDate, _
									AIM96.MinMfrDate, _
									AIM96.MaxMfrDate )
		End If
		
		Return MfrDate
	End Function
	
	
	Protected Friend Sub New()
		' 12552 is 0x3108: under the Gen2 PC layout a length of 6 words, the toggle bit set and
		' AFI 0x08, filter SingleItem. With every EPC word zero, Plant Code, Station Id, Serial
		' Number and the date fall below their minimums, so IsValid is False until the fields are
		' set.
		Me.New( _
			12552,
			{
				0,
				0,
				0,
				0,
				0,
				0
			})
	End Sub
	
	Protected Friend Sub New( _
				ByVal Gen2PC As UInt16, _
				ByVal EPCData As UInt16() )
		
		' The AFI is checked before InitMelleLioTag, so a PC for another tag type is rejected
		' before the tag is initialized.
		Dim Afi As Byte = Functions.GetAFIFromPC(Gen2PC)
		
		Select Case Afi
		Case &h08,&h09,&h0A
		Case Else
			Dim msg As String = String.Format( _
				"Invalid Gen2PC ({0:X4}) for EPC Tag (AFI = {1:X2}).", _
				Gen2PC, Afi )
			Throw New ArgumentException( msg, "Gen2PC" )
		End Select
		
		Me.InitMelleLioTag(AIM96.NumBits, Gen2PC, EPCData)
	End Sub
	
	
End Class
