' Defines the LLRP messages that enable, disable, stop and list ROSpecs and AccessSpecs, add and
' delete AccessSpecs, and carry a client request operation, each paired with its response class.
' Every class derives from Message and supplies a fixed name and a fixed type code. Each also
' overrides three hooks: ParseDataFrom reads the payload, EncodeDataInto writes it and
' WriteFieldsTo renders it as XML. Outgoing messages are built through the MessageID constructors
' and filled in by the caller, while incoming ones come from the BinaryReader constructor, which
' hands the stream to the base ParseFrom. DataSize reports the payload byte count, so it has to
' change together with EncodeDataInto.
Imports System.IO
Imports System.Xml

Namespace LLRP

	''' <summary>
	''' Reply whose whole payload is a single LLRPStatus parameter; the other status-only replies in
	''' this file have the same members and differ only in name and type code.
	''' </summary>
	Public Class STOP_ROSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "STOP_ROSPEC_RESPONSE"
		''' <summary>
		''' Wire type code returned by Type; &amp;H21 is 33 decimal, and the US suffix keeps the
		''' literal a UInt16.
		''' </summary>
		Protected Friend Const _Type As UInt16 = &H21US
		''' <summary>
		''' Holds the decoded status after parsing; the MessageID constructor leaves it Nothing for
		''' the caller to assign.
		''' </summary>
		Public LLRPStatus As LLRPStatus
		
		''' <summary>
		''' Outgoing path: sets only the message ID, so the status field starts empty.
		''' </summary>
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		''' <summary>
		''' Decoding path: the base is created without an ID and then ParseFrom reads from br, so
		''' every field is taken from the stream rather than from arguments.
		''' </summary>
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		''' <summary>
		''' Payload length is exactly the encoded size of the one status parameter as measured by
		''' Misc.SizeOf.
		''' </summary>
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		''' <summary>
		''' DataSize is not consulted here; the LLRPStatus constructor consumes its own bytes from
		''' br.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		''' <summary>
		''' Writes the same single field that ParseDataFrom reads, keeping encode and decode
		''' symmetric.
		''' </summary>
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Request whose payload is nothing but a 32-bit ROSpec identifier; &amp;H18 below is 24
	''' decimal.
	''' </summary>
	Public Class ENABLE_ROSPEC
		Inherits Message
		Protected Friend Const _Name As String = "ENABLE_ROSPEC"
		Protected Friend Const _Type As UInt16 = &H18US
		''' <summary>
		''' Stays 0 when the single-argument constructor is used, so that 0 is encoded unless the
		''' caller assigns an ID.
		''' </summary>
		Public ROSpecID As UInt32
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		''' <summary>
		''' Sets both the message ID and the target ROSpec in one step.
		''' </summary>
		Public Sub New(ByVal MessageID As UInt32, ByVal ROSpecID As UInt32)
			MyBase.New(MessageID)
			Me.ROSpecID = ROSpecID
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		''' <summary>
		''' Four bytes for the lone UInt32 field, whatever its value: a ROSpecID of 7 and one of
		''' 4000000000 both give 4.
		''' </summary>
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 4
			End Get
		End Property
		
		''' <summary>
		''' Reads exactly four bytes and ignores the DataSize argument, since the layout is fixed.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			ROSpecID = br.ReadUInt32()
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			' Has to remain a UInt32 write so the byte count agrees with the 4 reported by
			' DataSize.
			bw.Write(ROSpecID)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			' Uses the non-generic WriteFieldTo overload because the field is a plain number, not
			' a parameter object.
			Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to ENABLE_ROSPEC; &amp;H22 is 34 decimal.
	''' </summary>
	Public Class ENABLE_ROSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "ENABLE_ROSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H22US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Same four-byte ROSpecID layout as ENABLE_ROSPEC, told apart only by its name and type code
	''' &amp;H19, 25 decimal.
	''' </summary>
	Public Class DISABLE_ROSPEC
		Inherits Message
		Protected Friend Const _Name As String = "DISABLE_ROSPEC"
		Protected Friend Const _Type As UInt16 = &H19US
		Public ROSpecID As UInt32
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal ROSpecID As UInt32)
			MyBase.New(MessageID)
			Me.ROSpecID = ROSpecID
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 4
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			ROSpecID = br.ReadUInt32()
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(ROSpecID)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to DISABLE_ROSPEC; &amp;H23 is 35 decimal.
	''' </summary>
	Public Class DISABLE_ROSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "DISABLE_ROSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H23US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Request with an empty payload (&amp;H1A, 26 decimal): DataSize is 0 and all three hooks do
	''' nothing, so only what the base Message produces is written.
	''' </summary>
	Public Class GET_ROSPECS
		Inherits Message
		Protected Friend Const _Name As String = "GET_ROSPECS"
		Protected Friend Const _Type As UInt16 = &H1AUS
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 0
			End Get
		End Property
		
		''' <summary>
		''' Nothing to read, because the declared payload length for this message is zero.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
		End Sub
		
	End Class

	''' <summary>
	''' Reply carrying a status followed by a variable-length parameter list. This class and
	''' GET_ACCESSSPECS_RESPONSE are the two here whose parse must measure how much payload is left;
	''' &amp;H24 is 36 decimal.
	''' </summary>
	Public Class GET_ROSPECS_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "GET_ROSPECS_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H24US
		Public LLRPStatus As LLRPStatus
		''' <summary>
		''' Typed as the general Parameter, so any parameter kind ParameterFactory returns can
		''' appear; entries are encoded in list order.
		''' </summary>
		Public SubParameters As List(Of Parameter)
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
			' Only the outgoing path creates an empty list here; the decoding path gets its list
			' from ParameterFactory.ParseAll instead.
			SubParameters = New List(Of Parameter)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				' Status size plus the combined size of every list entry, narrowed to UInt32 by
				' CUInt; an 8-byte status with two 20-byte parameters gives 48.
				Return CUInt(Misc.SizeOf(LLRPStatus) + Misc.SizeOf(Of Parameter)(SubParameters))
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			' Records where the payload starts so the bytes consumed by the status can be measured
			' afterwards.
			Dim pos0 As Long = br.Position
			LLRPStatus = New LLRPStatus(br)
			' Remaining budget for the list: with DataSize 48 and a status that consumed 8 bytes,
			' size1 is 40 and ParseAll works within those 40 bytes.
			Dim size1 As UInt32 = (DataSize - CUInt((br.Position - pos0)))
			' Must follow the status parse, because size1 depends on how far the status read
			' advanced the stream.
			SubParameters = ParameterFactory.ParseAll(br, size1)
		End Sub
		
		''' <summary>
		''' Status first, then each parameter in list order, the same order ParseDataFrom reads them
		''' back.
		''' </summary>
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
			bw.Write(Of Parameter)(SubParameters)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
			' The generic overload over Parameter renders the list under the single field name
			' SubParameters.
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub
		
	End Class

	''' <summary>
	''' Request whose payload is one AccessSpec parameter; &amp;H28 is 40 decimal.
	''' </summary>
	Public Class ADD_ACCESSSPEC
		Inherits Message
		Protected Friend Const _Name As String = "ADD_ACCESSSPEC"
		Protected Friend Const _Type As UInt16 = &H28US
		Public AccessSpec As AccessSpec
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpec As AccessSpec)
			MyBase.New(MessageID)
			' The spec object is stored by reference and is not copied here, so later edits to it
			' show up when the message is encoded.
			Me.AccessSpec = AccessSpec
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				' Payload size is whatever Misc.SizeOf reports for the AccessSpec.
				Return Misc.SizeOf(AccessSpec)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			' The AccessSpec constructor reads its own bytes from br; DataSize is not passed on.
			AccessSpec = New AccessSpec(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(AccessSpec)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of AccessSpec)(xw, "AccessSpec", AccessSpec)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to ADD_ACCESSSPEC; &amp;H32 is 50 decimal.
	''' </summary>
	Public Class ADD_ACCESSSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "ADD_ACCESSSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H32US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Names the AccessSpec to remove by a UInt32 ID read and written as one value; &amp;H29 is 41
	''' decimal.
	''' </summary>
	Public Class DELETE_ACCESSSPEC
		Inherits Message
		Protected Friend Const _Name As String = "DELETE_ACCESSSPEC"
		Protected Friend Const _Type As UInt16 = &H29US
		Public AccessSpecID As UInt32
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpecID As UInt32)
			MyBase.New(MessageID)
			Me.AccessSpecID = AccessSpecID
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				' AccessSpecID is a UInt32, hence a fixed 4 bytes.
				Return 4
			End Get
		End Property
		
		''' <summary>
		''' Fixed four-byte read, independent of the DataSize argument.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			AccessSpecID = br.ReadUInt32()
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(AccessSpecID)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to DELETE_ACCESSSPEC; &amp;H33 is 51 decimal.
	''' </summary>
	Public Class DELETE_ACCESSSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "DELETE_ACCESSSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H33US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Same four-byte AccessSpecID layout as DELETE_ACCESSSPEC under type code &amp;H2A, 42
	''' decimal.
	''' </summary>
	Public Class ENABLE_ACCESSSPEC
		Inherits Message
		Protected Friend Const _Name As String = "ENABLE_ACCESSSPEC"
		Protected Friend Const _Type As UInt16 = &H2AUS
		Public AccessSpecID As UInt32
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpecID As UInt32)
			MyBase.New(MessageID)
			Me.AccessSpecID = AccessSpecID
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 4
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			AccessSpecID = br.ReadUInt32()
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(AccessSpecID)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to ENABLE_ACCESSSPEC; &amp;H34 is 52 decimal.
	''' </summary>
	Public Class ENABLE_ACCESSSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "ENABLE_ACCESSSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H34US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Four-byte AccessSpecID payload again, under type code &amp;H2B, 43 decimal.
	''' </summary>
	Public Class DISABLE_ACCESSSPEC
		Inherits Message
		Protected Friend Const _Name As String = "DISABLE_ACCESSSPEC"
		Protected Friend Const _Type As UInt16 = &H2BUS
		Public AccessSpecID As UInt32
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpecID As UInt32)
			MyBase.New(MessageID)
			Me.AccessSpecID = AccessSpecID
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 4
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			AccessSpecID = br.ReadUInt32()
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(AccessSpecID)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
		End Sub
		
	End Class

	''' <summary>
	''' Status-only reply to DISABLE_ACCESSSPEC; &amp;H35 is 53 decimal.
	''' </summary>
	Public Class DISABLE_ACCESSSPEC_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "DISABLE_ACCESSSPEC_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H35US
		Public LLRPStatus As LLRPStatus
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return Misc.SizeOf(LLRPStatus)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			LLRPStatus = New LLRPStatus(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(LLRPStatus)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
		End Sub
		
	End Class

	''' <summary>
	''' Empty-payload request like GET_ROSPECS, with type code &amp;H2C, 44 decimal.
	''' </summary>
	Public Class GET_ACCESSSPECS
		Inherits Message
		Protected Friend Const _Name As String = "GET_ACCESSSPECS"
		Protected Friend Const _Type As UInt16 = &H2CUS
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return 0
			End Get
		End Property
		
		''' <summary>
		''' No bytes to consume, because DataSize is 0.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
		End Sub
		
	End Class

	''' <summary>
	''' Status followed by a parameter list, parsed the same way as GET_ROSPECS_RESPONSE; &amp;H36
	''' is 54 decimal.
	''' </summary>
	Public Class GET_ACCESSSPECS_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "GET_ACCESSSPECS_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H36US
		Public LLRPStatus As LLRPStatus
		Public SubParameters As List(Of Parameter)
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
			' The outgoing path starts with an empty list so DataSize and EncodeDataInto have a
			' list to walk before any entry is added.
			SubParameters = New List(Of Parameter)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				Return CUInt(Misc.SizeOf(LLRPStatus) + Misc.SizeOf(Of Parameter)(SubParameters))
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			' Start of the payload, kept so the status's consumed length can be subtracted from
			' DataSize.
			Dim pos0 As Long = br.Position
			LLRPStatus = New LLRPStatus(br)
			' When the status uses the whole payload, say 12 declared and 12 consumed, size1 is 0
			' and ParseAll is given a size of 0.
			Dim size1 As UInt32 = (DataSize - CUInt((br.Position - pos0)))
			SubParameters = ParameterFactory.ParseAll(br, size1)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			' Write order mirrors the read order in ParseDataFrom: status, then the list.
			bw.Write(LLRPStatus)
			bw.Write(Of Parameter)(SubParameters)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
			Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
		End Sub
		
	End Class

	''' <summary>
	''' Request whose payload is one TagReportData parameter; &amp;H2D is 45 decimal.
	''' </summary>
	Public Class CLIENT_REQUEST_OP
		Inherits Message
		Protected Friend Const _Name As String = "CLIENT_REQUEST_OP"
		Protected Friend Const _Type As UInt16 = &H2DUS
		Public TagReportData As TagReportData
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Public Sub New(ByVal MessageID As UInt32, ByVal TagReportData As TagReportData)
			MyBase.New(MessageID)
			Me.TagReportData = TagReportData
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				' Payload length equals the encoded size of the tag report, as Misc.SizeOf
				' computes it.
				Return Misc.SizeOf(TagReportData)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			' The TagReportData constructor consumes its own bytes; DataSize is not used.
			TagReportData = New TagReportData(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(TagReportData)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of TagReportData)(xw, "TagReportData", TagReportData)
		End Sub
		
	End Class

	''' <summary>
	''' Reply whose payload is a single ClientRequestResponse parameter rather than an LLRPStatus;
	''' &amp;H37 is 55 decimal.
	''' </summary>
	Public Class CLIENT_REQUEST_OP_RESPONSE
		Inherits Message
		Protected Friend Const _Name As String = "CLIENT_REQUEST_OP_RESPONSE"
		Protected Friend Const _Type As UInt16 = &H37US
		Public ClientRequestResponse As ClientRequestResponse
		
		Public Sub New(ByVal MessageID As UInt32)
			MyBase.New(MessageID)
		End Sub
		
		Protected Friend Sub New(ByVal br As BinaryReader)
			MyBase.New()
			ParseFrom(br)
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
		
		Public Overrides ReadOnly Property DataSize() As UInt32
			Get
				' Payload length is the encoded size of that one response parameter.
				Return Misc.SizeOf(ClientRequestResponse)
			End Get
		End Property
		
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
			' Decoding is left entirely to the ClientRequestResponse constructor reading from br.
			ClientRequestResponse = New ClientRequestResponse(br)
		End Sub
		
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(ClientRequestResponse)
		End Sub
		
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(Of ClientRequestResponse)(xw, "ClientRequestResponse", ClientRequestResponse)
		End Sub
		
	End Class

End Namespace
