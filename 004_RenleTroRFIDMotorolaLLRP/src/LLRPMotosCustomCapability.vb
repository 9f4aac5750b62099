' Six vendor-specific LLRP custom parameters, each derived from MotoCustomParameter, convert
' between typed fields, a binary payload and XML. Each class reports a fixed name, subtype and
' payload size, and overrides three hooks: parse the payload, encode it, and write its fields to
' XML. The BinaryReader constructor passes the reader to the inherited ParseFrom. Five classes
' share one layout: a 32-bit Version, then flag bits plus reserved bits. MotoGeneralGetParams
' carries a single enum byte. Reserved values are carried through binary parse and encode but are
' not written to XML.
#Region "Using directives"
Imports System
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP
#End Region

#Region "Capability Area"
Public Class MotoAutonomousCapabilities : Inherits MotoCustomParameter
	''' <summary>
	''' Name and ParameterSubtype return these constants, so every instance of the class reports the
	''' same identity; the subtype 100 is what marks the payload as this parameter.
	''' </summary>
	Protected Friend Const _Name As String = "MotoAutonomouseCapabilities"
	Protected Friend Const _ParameterSubtype As UInt32 = 100

#Region "Constructors" 
	''' <summary>
	''' Leaves every field at its default, so callers can fill the public fields afterwards.
	''' </summary>
	Public Sub New()
	End Sub 'New

	Public Sub New(Version As UInt32, CanSupportAutonomousMode As [Boolean])
		Me.Version = Version
		Me.CanSupportAutonomousMode = CanSupportAutonomousMode
	End Sub 'New

	''' <summary>
	''' Builds the object from wire data by handing the reader to the inherited ParseFrom.
	''' </summary>
	Protected Friend Sub New(br As BinaryReader)

		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	Public Version As UInt32 = 0
	Public CanSupportAutonomousMode As [Boolean] = False
	''' <summary>
	''' Holds the three bits at positions 4–6 of the flag byte so they survive a parse and re-encode
	''' unchanged.
	''' </summary>
	Public Reserved As Byte = 0
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			' Four bytes for Version plus one flag byte; this must equal the byte count
			' EncodeCustomDataInto writes.
			Return 5
		End Get
	End Property
#End Region


#Region "Public Methods"
	''' <summary>
	''' Reads exactly CustomDataSize bytes in wire order: Version first, then the flag byte; the
	''' CustomDataSize argument is not consulted.
	''' </summary>
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		Version = br.ReadUInt32()
		Dim tmp As Byte = br.ReadByte()
		CanSupportAutonomousMode = Misc.TestBit(tmp, 7)
		' Shifts bits 4–6 down and masks them; for flag byte &HD0 (1101 0000), &HD0 >> 4 = &H0D
		' and &H0D And 7 = 5, so Reserved becomes 5.
		Reserved = CByte(tmp >> 4) And &H7
	End Sub 'ParseCustomDataFrom


	''' <summary>
	''' Writes the same layout ParseCustomDataFrom reads, so the two must stay in step with each
	''' other and with CustomDataSize.
	''' </summary>
	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		bw.Write(Version)

		Dim tmp As Byte = 0
		Misc.SetBit(tmp, 7, CanSupportAutonomousMode)
		' Masks Reserved to three bits before shifting, so a value above 7 cannot spill into the
		' flag bit; Reserved = 5 gives &H50.
		tmp = tmp Or CByte((Reserved And &H7) << 4)

		bw.Write(tmp)
	End Sub 'EncodeCustomDataInto


	''' <summary>
	''' Only Version and the flag reach the XML; Reserved appears in binary form only.
	''' </summary>
	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		Misc.WriteFieldTo(xw, "Version", Version)
		Misc.WriteFieldTo(xw, "CanSupportAutonomousMode", CanSupportAutonomousMode)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

Public Class MotoTagEventsGenerationCapabilities : Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoTagEventsGenerationCapabilities"
	Protected Friend Const _ParameterSubtype As UInt32 = 120

#Region "Constructors" 
	Public Sub New()
	End Sub 'New

	Public Sub New(Version As UInt32, CanSelectEventTypeToMonitorAndReport As [Boolean], CanSelectReportingFormat As [Boolean])
		Me.Version = Version
		Me.CanSelectEventTypeToMonitorAndReport = CanSelectEventTypeToMonitorAndReport
		Me.CanSelectReportingFormat = CanSelectReportingFormat
	End Sub 'New

	''' <summary>
	''' Builds the object from wire data by handing the reader to the inherited ParseFrom.
	''' </summary>
	Protected Friend Sub New(br As BinaryReader)

		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	Public Version As UInt32 = 0
	Public CanSelectEventTypeToMonitorAndReport As [Boolean] = False
	Public CanSelectReportingFormat As [Boolean] = False
	Public Reserved As UInt16 = 0
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			' Version (4 bytes) plus one byte holding both flags and the reserved bits.
			Return 5
		End Get
	End Property
#End Region


#Region "Public Methods"
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		Version = br.ReadUInt32()
		Dim tmp As Byte = br.ReadByte()
		CanSelectEventTypeToMonitorAndReport = Misc.TestBit(tmp, 7)
		CanSelectReportingFormat = Misc.TestBit(tmp, 6)
		' Takes bits 2–3 only; flag byte &H0C yields (&H0C >> 2) And 3 = 3.
		Reserved = CByte(tmp >> 2) And &H3
	End Sub 'ParseCustomDataFrom


	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		bw.Write(Version)

		Dim tmp As Byte = 0
		Misc.SetBit(tmp, 7, CanSelectEventTypeToMonitorAndReport)
		Misc.SetBit(tmp, 6, CanSelectReportingFormat)
		' Masks Reserved to two bits before shifting, mirroring the parse, so only values 0–3
		' survive; Reserved = 3 adds &H0C.
		tmp = tmp Or CByte((Reserved And &H3) << 2)

		bw.Write(tmp)
	End Sub 'EncodeCustomDataInto


	''' <summary>
	''' Reserved is not written, so XML output alone cannot restore it.
	''' </summary>
	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		Misc.WriteFieldTo(xw, "Version", Version)
		Misc.WriteFieldTo(xw, "CanSelectEventTypeToMonitorAndReport", CanSelectEventTypeToMonitorAndReport)
		Misc.WriteFieldTo(xw, "CanSelectReportingFormat", CanSelectReportingFormat)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

Public Class MotoLocationCapabilities : Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoLocationCapabilities"
	Protected Friend Const _ParameterSubtype As UInt32 = 130

#Region "Constructors" 
	Public Sub New()
	End Sub 'New

	Public Sub New(Version As UInt32, CanSupportFindSpecificItem As [Boolean])
		Me.Version = Version
		Me.CanSupportFindSpecificItem = CanSupportFindSpecificItem
	End Sub 'New

	Protected Friend Sub New(br As BinaryReader)

		' Builds the object from wire data by handing the reader to the inherited ParseFrom.
		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	Public Version As UInt32 = 0
	Public CanSupportFindSpecificItem As [Boolean] = False
	Public Reserved As UInt32 = 0
	''' <summary>
	''' An extra byte that follows the 32-bit flag word on the wire; it is stored and re-emitted as
	''' is.
	''' </summary>
	Public Undocumented_Reserved As Byte = 0
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			' Four bytes of Version, a 32-bit flag word and one trailing byte: 4 + 4 + 1 = 9.
			Return 9
		End Get
	End Property
#End Region


#Region "Public Methods"
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		Version = br.ReadUInt32()
		' The flag lives in a full 32-bit word here, unlike the single flag byte the other
		' capability classes read.
		Dim tmp As UInt32 = br.ReadUInt32()
		CanSupportFindSpecificItem = Misc.TestBit(tmp, 31)
		' Keeps the 23 bits above bit 7; for word &H80001234, the flag comes from bit index 31,
		' and (&H80001234 >> 8) And &H7FFFFF = &H12.
		Reserved = (tmp >> 8) And &H7FFFFF
		' Read after the flag word, so changing the order here would misalign the bytes that
		' follow.
		Undocumented_Reserved = br.ReadByte()
	End Sub 'ParseCustomDataFrom


	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		bw.Write(Version)

		Dim tmp As UInt32 = 0
		Misc.SetBit(tmp, 31, CanSupportFindSpecificItem)
		' The 23-bit mask keeps Reserved from reaching bit 31 after the shift; Reserved = &H12
		' contributes &H1200.
		tmp = tmp Or CULng(Reserved And &H7FFFFF) << 8

		bw.Write(tmp)
		' Written last to mirror the read order in ParseCustomDataFrom.
		bw.Write(Undocumented_Reserved)
	End Sub 'EncodeCustomDataInto


	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		Misc.WriteFieldTo(xw, "Version", Version)
		Misc.WriteFieldTo(xw, "CanSupportFindSpecificItem", CanSupportFindSpecificItem)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

Public Class MotoFilterCapabilities : Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoFilterCapabilities"
	Protected Friend Const _ParameterSubtype As UInt32 = 200

#Region "Constructors" 
	Public Sub New()
	End Sub 'New

	Public Sub New(Version As UInt32, CanFilterTagsBasedOnRSSI As [Boolean], CanFilterTagsBasedOnTimeOfTheDay As [Boolean], CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead As [Boolean])
		Me.Version = Version
		Me.CanFilterTagsBasedOnRSSI = CanFilterTagsBasedOnRSSI
		Me.CanFilterTagsBasedOnTimeOfTheDay = CanFilterTagsBasedOnTimeOfTheDay
		Me.CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead = CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead
	End Sub 'New

	''' <summary>
	''' Builds the object from wire data by handing the reader to the inherited ParseFrom.
	''' </summary>
	Protected Friend Sub New(br As BinaryReader)

		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	Public Version As UInt32 = 0
	Public CanFilterTagsBasedOnRSSI As [Boolean] = False
	Public CanFilterTagsBasedOnTimeOfTheDay As [Boolean] = False
	Public CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead As [Boolean] = False
	Public Reserved As Byte = 0
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			Return 5
		End Get
	End Property
#End Region


#Region "Public Methods"
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		Version = br.ReadUInt32()
		Dim tmp As Byte = br.ReadByte()
		CanFilterTagsBasedOnRSSI = Misc.TestBit(tmp, 7)
		CanFilterTagsBasedOnTimeOfTheDay = Misc.TestBit(tmp, 6)
		CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead = Misc.TestBit(tmp, 5)
		' Only bit 4 is kept as Reserved; flag byte &HF0 gives three flags set and Reserved =
		' (&HF0 >> 4) And 1 = 1.
		Reserved = CByte(tmp >> 4) And &H1
	End Sub 'ParseCustomDataFrom


	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		bw.Write(Version)

		Dim tmp As Byte = 0
		Misc.SetBit(tmp, 7, CanFilterTagsBasedOnRSSI)
		Misc.SetBit(tmp, 6, CanFilterTagsBasedOnTimeOfTheDay)
		Misc.SetBit(tmp, 5, CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead)
		' The one-bit mask keeps Reserved from overwriting the flags at bit indices 5–7.
		tmp = tmp Or CByte((Reserved And &H1) << 4)

		bw.Write(tmp)
	End Sub 'EncodeCustomDataInto


	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		Misc.WriteFieldTo(xw, "Version", Version)
		Misc.WriteFieldTo(xw, "CanFilterTagsBasedOnRSSI", CanFilterTagsBasedOnRSSI)
		Misc.WriteFieldTo(xw, "CanFilterTagsBasedOnTimeOfTheDay", CanFilterTagsBasedOnTimeOfTheDay)
		Misc.WriteFieldTo(xw, "CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead", CanFilterTagsBasedOnTheUTCTimestampOfTheTagRead)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

Public Class MotoPersistenceCapabilities : Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoPersistenceCapabilities"
	Protected Friend Const _ParameterSubtype As UInt32 = 300

#Region "Constructors" 
	Public Sub New()
	End Sub 'New

	Public Sub New(Version As UInt32, CanSaveReaderConfiguration As [Boolean], CanSaveReadTags As [Boolean], CanSaveEventsAssociatedWithTags As [Boolean])
		Me.Version = Version
		Me.CanSaveReaderConfiguration = CanSaveReaderConfiguration
		Me.CanSaveReadTags = CanSaveReadTags
		Me.CanSaveEventsAssociatedWithTags = CanSaveEventsAssociatedWithTags
	End Sub 'New

	''' <summary>
	''' Builds the object from wire data by handing the reader to the inherited ParseFrom.
	''' </summary>
	Protected Friend Sub New(br As BinaryReader)

		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	Public Version As UInt32 = 0
	Public CanSaveReaderConfiguration As [Boolean] = False
	Public CanSaveReadTags As [Boolean] = False
	Public CanSaveEventsAssociatedWithTags As [Boolean] = False
	Public Reserved As Byte = 0
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			' Version (4 bytes) plus one flag byte, matching what EncodeCustomDataInto writes.
			Return 5
		End Get
	End Property
#End Region


#Region "Public Methods"
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		Version = br.ReadUInt32()
		Dim tmp As Byte = br.ReadByte()
		CanSaveReaderConfiguration = Misc.TestBit(tmp, 7)
		CanSaveReadTags = Misc.TestBit(tmp, 6)
		CanSaveEventsAssociatedWithTags = Misc.TestBit(tmp, 5)
		' Same packing as MotoFilterCapabilities: three flags at indices 7, 6 and 5, and reserved
		' bit 4.
		Reserved = CByte(tmp >> 4) And &H1
	End Sub 'ParseCustomDataFrom


	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		bw.Write(Version)

		Dim tmp As Byte = 0
		Misc.SetBit(tmp, 7, CanSaveReaderConfiguration)
		Misc.SetBit(tmp, 6, CanSaveReadTags)
		Misc.SetBit(tmp, 5, CanSaveEventsAssociatedWithTags)
		' Restores bit 4 from Reserved so a parsed value re-encodes to the same byte.
		tmp = tmp Or CByte((Reserved And &H1) << 4)

		bw.Write(tmp)
	End Sub 'EncodeCustomDataInto


	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		Misc.WriteFieldTo(xw, "Version", Version)
		Misc.WriteFieldTo(xw, "CanSaveReaderConfiguration", CanSaveReaderConfiguration)
		Misc.WriteFieldTo(xw, "CanSaveReadTags", CanSaveReadTags)
		Misc.WriteFieldTo(xw, "CanSaveEventsAssociatedWithTags", CanSaveEventsAssociatedWithTags)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

''' <summary>
''' Unlike the capability classes, this one has no Version field; its whole payload is one enum
''' value.
''' </summary>
Public Class MotoGeneralGetParams : Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoGeneralGetParams"
	Protected Friend Const _ParameterSubtype As UInt32 = 51

#Region "Constructors" 
	Public Sub New()
	End Sub 'New

	Public Sub New(RequestedData As MotoRequestedConfigurations)
		Me.RequestedData = RequestedData
	End Sub 'New

	Protected Friend Sub New(br As BinaryReader)

		[ParseFrom](br)
	End Sub 'New
#End Region


#Region "Parameter fields"
	''' <summary>
	''' Has no initializer, so it stays at the enum's zero value until set.
	''' </summary>
	Public RequestedData As MotoRequestedConfigurations
#End Region


#Region "Accessors"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Public Overrides ReadOnly Property ParameterSubtype() As UInt32
		Get
			Return _ParameterSubtype
		End Get
	End Property

	Public Overrides ReadOnly Property CustomDataSize() As UInt16
		Get
			' The enum travels as a single byte; this must match the one byte EncodeCustomDataInto
			' writes.
			Return 1
		End Get
	End Property
#End Region


#Region "Public Methods"
	Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
		' The byte is cast straight to the enum with no range check, so a byte with no named
		' member is still kept as a numeric value.
		RequestedData = CType(br.ReadByte(), MotoRequestedConfigurations)
	End Sub 'ParseCustomDataFrom


	Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
		' The value must fit in one byte; if the enum's underlying type is wider, a value above
		' 255 makes CByte throw an OverflowException.
		bw.Write(CByte(RequestedData))
	End Sub 'EncodeCustomDataInto


	Protected Overrides Sub WriteCustomFieldsTo(xw As XmlWriter)
		' Passes the enum value itself to Misc.WriteFieldTo, which determines how it is rendered.
		Misc.WriteFieldTo(xw, "RequestedData", RequestedData)
	End Sub 'WriteCustomFieldsTo
#End Region
End Class

#End Region
