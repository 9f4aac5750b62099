' Represents one filter parameter with type code 331 and converts it between its binary form and
' XML. Its data starts with a single flag byte, with TruncateAction in the top two bits and
' Reserved in the low six. Nested parameters follow; ParameterFactory.ParseAll reads them and they
' are written back as a list, so DataSize counts both parts.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2Filter
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
			' Starts with the enum's zero value and an empty, non-null list, so a filter built
			' without arguments can be sized and encoded straight away.
			Me.TruncateAction = CType(0, C1G2TruncateAction)
			Me.SubParameters = New List(Of Parameter)
		End Sub


		Public Sub New(ByVal TruncateAction As C1G2TruncateAction)
			Me.New()
			Me.TruncateAction = TruncateAction
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2Filter"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 331
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				Return (1 + Misc.SizeOf(Of Parameter)(Me.SubParameters))
			End Get
		End Property


#End Region
#Region "Fields"
		Public TruncateAction As C1G2TruncateAction

		Public Reserved As Byte

		Public SubParameters As List(Of Parameter)


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Dim StartPos As Long = br.Position
			Dim b As Byte = br.ReadByte
			Me.TruncateAction = CType(((b >> 6) _
							And &H3), C1G2TruncateAction)
			Me.Reserved = CType((b _
							And &H3F), Byte)
			' Subparameters get whatever the flag byte left of DataSize. A DataSize of 20 leaves
			' 19 bytes for ParseAll.
			Dim DataBytes As UInt16 = (DataSize - CType((br.Position - StartPos), UInt16))
			Me.SubParameters = ParameterFactory.ParseAll(br, DataBytes)
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim b As Byte = 0
			b = CType((b _
						Or ((CType(Me.TruncateAction, Byte) _
								And &H3) << 6)), Byte)
			b = CType((b _
						Or (Me.Reserved _
								And &H3F)), Byte)
			bw.Write(b)
			bw.Write(Me.SubParameters)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "TruncateAction", Me.TruncateAction)
			Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub


#End Region
	End Class

End Namespace
