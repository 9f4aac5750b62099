' Defines LLRP parameter classes for reader event notifications, status and error reports, vendor
' custom parameters, and C1G2 capability and RF mode tables. Each class can be read from a binary
' stream, written back to one, and dumped as XML fields. Every concrete class reports a fixed Name
' and Type code, computes DataSize for its body, and overrides ParseDataFrom, EncodeDataInto and
' WriteFieldsTo, which the inherited TLVParameter or TVParameter plumbing invokes. Classes with
' nested parameters read their fixed fields first, then hand the remaining byte count to
' ParameterFactory.ParseAll. EncodeDataInto writes fields in the same order ParseDataFrom reads
' them, so DataSize, parsing and encoding must be changed together.
Imports System.IO
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace LLRP

#Region "Reader Event Notification Data"
	''' <summary>
	''' Reader exception report: a message string followed by zero or more nested parameters of any
	''' type that ParameterFactory can build.
	''' </summary>
	Public Class ReaderExceptionEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "ReaderExceptionEvent"
		Protected Friend Const _Type As UInt16 = 252

		Public Message As String
		''' <summary>
		''' The public constructor starts this empty; the BinaryReader constructor leaves it for
		''' ParseDataFrom to assign from the parsed list.
		''' </summary>
		Public SubParameters As List(Of Parameter) ' 0-N

		Public Sub New()
			SubParameters = New List(Of Parameter)
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			' The inherited ParseFrom reads the parameter from the stream and reaches this class's
			' ParseDataFrom override, so the fields are filled before the constructor returns.
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' Recomputed on every call from the current contents: encoded message size plus
				' the encoded size of each nested parameter, both as measured by Misc. It must
				' match what EncodeDataInto writes.
				Return Misc.SizeOf(Message) + Misc.SizeOf(Of Parameter)(SubParameters)
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				' The start position is recorded before the variable-length string, so the bytes
				' the string consumed can be subtracted from DataSize.
				Dim p0 As Int64 = .Position
				Message = .ReadString
				' Whatever remains of the body belongs to nested parameters. For example, DataSize
				' 20 with a message that took 8 bytes leaves 12 bytes for ParseAll.
				Dim encodedParamsLength As UInt16 = CUShort(DataSize - CUShort(.Position - p0))
				SubParameters = ParameterFactory.ParseAll(br, encodedParamsLength)
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(Message)
				' Nested parameters follow the message, matching the order ParseDataFrom expects.
				.Write(Of Parameter)(SubParameters)
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "Message", Message)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub

	End Class

	''' <summary>
	''' TV-encoded parameter whose whole body is one 16-bit ID, so DataSize is the constant 2.
	''' </summary>
	Public Class OpSpecID
		Inherits TVParameter
		Protected Friend Const _Name As String = "OpSpecID"
		Protected Friend Const _Type As UInt16 = 17

		Public ID As UInt16

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				Return 2
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			ID = br.ReadUInt16
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			bw.Write(ID)
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "OpSpecID", CObj(ID))
		End Sub

	End Class

	''' <summary>
	''' RF survey event with a fixed 7-byte body and no nested parameters.
	''' </summary>
	Public Class RFSurveyEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "RFSurveyEvent"
		Protected Friend Const _Type As UInt16 = 253

		Public EventType As RFSurveyEventType
		Public ROSpecID As UInt32
		Public SpecIndex As UInt16

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				' 1 byte EventType + 4 bytes ROSpecID + 2 bytes SpecIndex = 7.
				Return 7
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			' EventType is stored in one byte on the wire and widened into the enum; any byte
			' value is taken as is.
			EventType = br.ReadByte
			ROSpecID = br.ReadUInt32
			SpecIndex = br.ReadUInt16
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			' Narrowed back to a single byte to keep the 7-byte layout that DataSize reports.
			bw.Write(CType(EventType, Byte))
			bw.Write(ROSpecID)
			bw.Write(SpecIndex)
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "EventType", EventType)
			Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
			Misc.WriteFieldTo(xw, "SpecIndex", SpecIndex)
		End Sub

	End Class

	''' <summary>
	''' AI spec event: the same 7-byte prefix as RFSurveyEvent (event type, ROSpecID, SpecIndex),
	''' followed by zero or more nested parameters.
	''' </summary>
	Public Class AISpecEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "AISpecEvent"
		Protected Friend Const _Type As UInt16 = 254

		Public EventType As AISpecEventType
		Public ROSpecID As UInt32
		Public SpecIndex As UInt16
		Public SubParameters As List(Of Parameter) ' 0-N

		Public Sub New()
			SubParameters = New List(Of Parameter)
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				' The fixed 7-byte prefix plus the encoded size of every nested parameter.
				Return 7 + Misc.SizeOf(Of Parameter)(SubParameters)
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				Dim p0 As Int64 = .Position
				EventType = .ReadByte
				ROSpecID = .ReadUInt32
				SpecIndex = .ReadUInt16
				' After the three fixed reads, Position - p0 is 7. For example, DataSize 19 leaves
				' 12 bytes of nested parameters, and DataSize 7 leaves 0.
				Dim encodedParamsLength As UInt16 = CUShort(DataSize - CUShort(.Position - p0))
				SubParameters = ParameterFactory.ParseAll(br, encodedParamsLength)
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(CType(EventType, Byte))
				.Write(ROSpecID)
				.Write(SpecIndex)
				.Write(Of Parameter)(SubParameters)
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "EventType", EventType)
			Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
			Misc.WriteFieldTo(xw, "SpecIndex", SpecIndex)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub

	End Class

	''' <summary>
	''' Antenna event with a fixed 3-byte body: a 1-byte event type and a 2-byte antenna ID.
	''' </summary>
	Public Class AntennaEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "AntennaEvent"
		Protected Friend Const _Type As UInt16 = 255

		Public EventType As AntennaEventType
		Public AntennaID As UInt16

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				Return 3
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			' Read order is byte then UInt16, mirrored by EncodeDataInto; swapping either side
			' breaks round-tripping.
			EventType = br.ReadByte
			AntennaID = br.ReadUInt16
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			bw.Write(CType(EventType, Byte))
			bw.Write(AntennaID)
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "EventType", EventType)
			Misc.WriteFieldTo(xw, "AntennaID", AntennaID)
		End Sub

	End Class

	''' <summary>
	''' Connection attempt event whose body is a single status enum carried as a 16-bit value,
	''' giving DataSize 2.
	''' </summary>
	Public Class ConnectionAttemptEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "ConnectionAttemptEvent"
		Protected Friend Const _Type As UInt16 = 256

		Public Status As ConnectionAttemptStatusType

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				Return 2
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			Status = br.ReadUInt16
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			' The enum is cast to UInt16 so exactly the 2 bytes reported by DataSize are written.
			bw.Write(CType(Status, UInt16))
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "Status", Status)
		End Sub

	End Class

	''' <summary>
	''' Connection close event with no body: DataSize is 0 and parse, encode and XML output add
	''' nothing beyond what the base class handles.
	''' </summary>
	Public Class ConnectionCloseEvent
		Inherits TLVParameter
		Protected Friend Const _Name As String = "ConnectionCloseEvent"
		Protected Friend Const _Type As UInt16 = 257

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				Return 0
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
		End Sub

	End Class
#End Region


#Region "LLRP Status Parameters"
	''' <summary>
	''' Status report: a 16-bit status code, an error description string, and zero or more nested
	''' parameters.
	''' </summary>
	Public Class LLRPStatus
		Inherits TLVParameter
		Protected Friend Const _Name As String = "LLRPStatus"
		Protected Friend Const _Type As UInt16 = 287

		Public StatusCode As LLRP.StatusCode
		Public ErrorDescription As String
		Public SubParameters As List(Of Parameter) ' 0-N

		Public Sub New()
			SubParameters = New List(Of Parameter)
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' 2 bytes for StatusCode, plus the encoded description, plus all nested
				' parameters.
				Return 2 + Misc.SizeOf(ErrorDescription) + Misc.SizeOf(Of Parameter)(SubParameters)
			End Get
		End Property

		Public Overrides Function ToString() As String
			' Appends the status code and description to the base text, e.g. "<base>, LLRPStatus:
			' statuscode=<code>, errdesc=<text>".
			Return String.Format("{0}, " + _Name + ": statuscode={1}, errdesc={2}", MyBase.ToString, StatusCode, ErrorDescription)
		End Function

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				Dim p0 As Int64 = .Position
				StatusCode = .ReadUInt16
				ErrorDescription = .ReadString
				' Subtracts the 2-byte code and the variable-length description from DataSize;
				' what is left is parsed as nested parameters.
				Dim encodedParamsLength As UInt16 = CUShort(DataSize - CUShort(.Position - p0))
				SubParameters = ParameterFactory.ParseAll(br, encodedParamsLength)
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(CType(StatusCode, UInt16))
				.Write(ErrorDescription)
				.Write(Of Parameter)(SubParameters)
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "StatusCode", StatusCode)
			Misc.WriteFieldTo(xw, "ErrorDescription", ErrorDescription)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub

	End Class

	''' <summary>
	''' Field-level error with a fixed 4-byte body: a 2-byte field number and a 2-byte status code.
	''' </summary>
	Public Class FieldError
		Inherits TLVParameter
		Protected Friend Const _Name As String = "FieldError"
		Protected Friend Const _Type As UInt16 = 288

		Public FieldNum As UInt16
		Public ErrorCode As StatusCode

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				Return 4
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				FieldNum = .ReadUInt16
				' The raw UInt16 is assigned into the StatusCode enum without range checking.
				ErrorCode = .ReadUInt16
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(FieldNum)
				.Write(CType(ErrorCode, UInt16))
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "FieldNum", FieldNum)
			Misc.WriteFieldTo(xw, "ErrorCode", ErrorCode)
		End Sub

	End Class
	''' <summary>
	''' Parameter-level error: a 4-byte prefix (the offending parameter's numeric type and a status
	''' code), followed by zero or more nested parameters.
	''' </summary>
	Public Class ParameterError
		Inherits TLVParameter
		Protected Friend Const _Name As String = "ParameterError"
		Protected Friend Const _Type As UInt16 = 289

		''' <summary>
		''' A raw type number, not a Parameter instance, so it is written and read as a plain
		''' UInt16.
		''' </summary>
		Public ParameterType As UInt16
		Public ErrorCode As StatusCode
		Public SubParameters As List(Of Parameter) ' 0-N

		Public Sub New()
			SubParameters = New List(Of Parameter)
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				Return 4 + Misc.SizeOf(Of Parameter)(SubParameters)
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				Dim p0 As Int64 = .Position
				Me.ParameterType = .ReadUInt16
				ErrorCode = .ReadUInt16
				' The 4-byte prefix is subtracted, so DataSize 4 gives ParseAll a length of 0.
				Dim encodedParamsLength As UInt16 = CUShort(DataSize - CUShort(.Position - p0))
				SubParameters = ParameterFactory.ParseAll(br, encodedParamsLength)
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(ParameterType)
				.Write(CType(ErrorCode, UInt16))
				.Write(Of Parameter)(SubParameters)
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "ParameterType", ParameterType)
			Misc.WriteFieldTo(xw, "ErrorCode", ErrorCode)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub

	End Class
#End Region


#Region "Custom"
	''' <summary>
	''' Base for vendor-defined parameters. All of them share Type 1023 and are told apart by
	''' VendorIdentifier and ParameterSubtype. Subclasses provide Name, the identifiers, and the
	''' vendor body through the three custom hooks.
	''' </summary>
	Public MustInherit Class CustomParameter
		Inherits TLVParameter
		Protected Friend Const _Type As UInt16 = 1023

		Public MustOverride ReadOnly Property VendorIdentifier As UInt32
		Public MustOverride ReadOnly Property ParameterSubtype As UInt32
		Public MustOverride ReadOnly Property CustomDataSize As UInt16
		Public MustOverride ReadOnly Property VendorName As String
		Public MustOverride ReadOnly Property [Namespace] As String

		Public Sub New()
		End Sub

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' 4 bytes VendorIdentifier + 4 bytes ParameterSubtype + the subclass body. For
				' example, CustomDataSize 6 gives DataSize 14.
				Return 8 + CustomDataSize
			End Get
		End Property

		''' <summary>
		''' Reads past the 2-byte type and 2-byte length header to get the vendor and subtype, then
		''' restores Position. The stream is left where it was, so a caller can inspect these values
		''' before deciding how to parse the parameter.
		''' </summary>
		Public Shared Sub PeekParameterInfo(br As BinaryReader, ByRef VendorIdentifier As UInt32, ByRef ParameterSubtype As UInt32)
			If br.BytesRemaining < 8 Then Throw New Exception("Need 8+ BytesRemaining to PeekParameterInfo().")
			With br
				Dim p0 As Int64 = .Position
				Dim pType As UInt16 = .ReadUInt16
				Dim pLen As UInt16 = .ReadUInt16
				VendorIdentifier = .ReadUInt32
				ParameterSubtype = .ReadUInt32
				' Without the rewind, a parser started after the peek would begin mid-parameter
				' and misread the header.
				.Position = p0 ' rewind
			End With
		End Sub

		Protected MustOverride Sub ParseCustomDataFrom(br As BinaryReader, ByVal CustomDataSize As UInt16)
		Protected MustOverride Sub EncodeCustomDataInto(bw As BinaryWriter)
		Protected MustOverride Sub WriteCustomFieldsTo(xw As XmlWriter)

		Public Overrides Function ToString() As String
			Return MyBase.ToString + String.Format(": VendorIdentifier={0}, ParameterSubtype={1}", VendorIdentifier, ParameterSubtype)
		End Function

		''' <summary>
		''' Shared helper that lets subclasses read an EPCData parameter from the current stream
		''' position.
		''' </summary>
		Protected Shared Function ParseEPCData(br As BinaryReader) As EPCData
			Return New EPCData(br)
		End Function

		''' <summary>
		''' Vendor and subtype are written before the subclass body, accounting for the 8 fixed
		''' bytes in DataSize.
		''' </summary>
		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(VendorIdentifier)
				.Write(ParameterSubtype)
				EncodeCustomDataInto(bw)
			End With
		End Sub

		''' <summary>
		''' Common identifying fields come first in the XML, then whatever the subclass adds.
		''' </summary>
		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "VendorIdentifier", VendorIdentifier)
			Misc.WriteFieldTo(xw, "ParameterSubtype", ParameterSubtype)
			WriteCustomFieldsTo(xw)
		End Sub

	End Class
#End Region


#Region "LLRP Capabilities"
	''' <summary>
	''' Abstract grouping base with no Name or Type of its own. Its BinaryReader constructor runs
	''' ParseFrom, which resolves to the concrete subclass's overrides.
	''' </summary>
	Public MustInherit Class AirProtocolLLRPCapabilities
		Inherits TLVParameter

		Protected Sub New()
			MyBase.New()
		End Sub

		Protected Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

	End Class

	''' <summary>
	''' C1G2 capability report with a 3-byte body: one flag byte, then a 2-byte maximum
	''' select-filter count.
	''' </summary>
	Public Class C1G2LLRPCapabilities
		Inherits AirProtocolLLRPCapabilities
		Protected Friend Const _Name As String = "C1G2LLRPCapabilities"
		Protected Friend Const _Type As UInt16 = 327

		Public CanSupportBlockErase As Boolean
		Public CanSupportBlockWrite As Boolean
		''' <summary>
		''' Only the low six bits of this byte are meaningful; see the &amp;H3F masks below.
		''' </summary>
		Public Reserved As Byte ' u6
		Public MaxNumSelectFiltersPerQuery As UInt16

		Public Sub New()
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				Return 3
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				Dim bitfield As Byte = .ReadByte
				' The two flags sit in bits 7 and 6, outside the six bits masked for Reserved.
				CanSupportBlockErase = Misc.TestBit(bitfield, 7)
				CanSupportBlockWrite = Misc.TestBit(bitfield, 6)
				' Keeps the low six bits, e.g. &HC5 And &H3F = 5 for Reserved.
				Reserved = (bitfield >> 0) And &H3F
				MaxNumSelectFiltersPerQuery = .ReadUInt16
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				Dim bitfield As Byte = &H0
				Misc.SetBit(bitfield, 7, CanSupportBlockErase)
				Misc.SetBit(bitfield, 6, CanSupportBlockWrite)
				' Masking keeps Reserved out of the flag bits; a Reserved of &HFF contributes only
				' &H3F.
				bitfield = bitfield Or ((Reserved And &H3F) << 0)
				.Write(bitfield)

				.Write(MaxNumSelectFiltersPerQuery)
			End With
		End Sub

		''' <summary>
		''' Reserved is parsed and encoded but not written to XML.
		''' </summary>
		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(xw, "CanSupportBlockErase", CanSupportBlockErase)
			Misc.WriteFieldTo(xw, "CanSupportBlockWrite", CanSupportBlockWrite)
			Misc.WriteFieldTo(xw, "MaxNumSelectFiltersPerQuery", MaxNumSelectFiltersPerQuery)
		End Sub

	End Class

#End Region


#Region "Modulation / Tari / Etc"
	''' <summary>
	''' Abstract grouping base for RF mode tables. The BinaryReader constructor parses through the
	''' concrete subclass's overrides.
	''' </summary>
	Public MustInherit Class UHFRFModeTable
		Inherits TLVParameter

		Protected Sub New()
			MyBase.New()
		End Sub

		Protected Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

	End Class

	''' <summary>
	''' Mode table whose body consists only of nested parameters.
	''' </summary>
	Public Class C1G2UHFRFModeTable
		Inherits UHFRFModeTable
		Protected Friend Const _Name As String = "C1G2UHFRFModeTable"
		Protected Friend Const _Type As UInt16 = 328

		Public SubParameters As List(Of Parameter) ' 1-N

		Public Sub New()
			SubParameters = New List(Of Parameter)
		End Sub

		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type As UInt16
			Get
				Return _Type
			End Get
		End Property

		Public Overrides ReadOnly Property DataSize As UInt16
			Get
				' With no fixed fields, DataSize is just the sum of the nested parameters' encoded
				' sizes.
				Return Misc.SizeOf(Of Parameter)(SubParameters)
			End Get
		End Property

		Protected Overrides Sub ParseDataFrom(br As BinaryReader, ByVal DataSize As UInt16)
			With br
				Dim p0 As Int64 = .Position
				' p0 is taken immediately before this line, so the subtraction removes 0 and
				' ParseAll receives the full DataSize.
				Dim encodedParamsLength As UInt16 = CUShort(DataSize - CUShort(.Position - p0))
				SubParameters = ParameterFactory.ParseAll(br, encodedParamsLength)
			End With
		End Sub

		Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
			With bw
				.Write(Of Parameter)(SubParameters)
			End With
		End Sub

		Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub

	End Class
#End Region


	''' <summary>
	''' Abstract grouping base with no Name or Type; its BinaryReader constructor parses through the
	''' concrete subclass's ParseFrom overrides.
	''' </summary>
	Public MustInherit Class AirProtocolInventoryCommandSettings
		Inherits TLVParameter

		Protected Sub New()
			MyBase.New()
		End Sub

		Protected Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
	End Class

End Namespace
