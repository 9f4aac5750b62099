' Encodes a parameter with type code 336 that holds Session, TagPopulation and TagTransitTime plus
' nested parameters. The binary layout is one byte with Session in bits 7-6 and Reserved in bits
' 5-0, then a UInt16, a UInt32 and the nested parameters. ParseDataFrom, EncodeDataInto and
' DataSize all follow this order.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2SingulationControl
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
			Me.SubParameters = New List(Of Parameter)
		End Sub


		Public Sub New(ByVal Session As Byte, ByVal TagPopulation As UInt16, _
					ByVal TagTransitTime As UInt32)
			Me.New()
			Me.Session = Session
			Me.TagPopulation = TagPopulation
			Me.TagTransitTime = TagTransitTime
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2SingulationControl"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 336
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' The fixed part is 7 bytes: the packed byte, 2 for TagPopulation and 4 for
				' TagTransitTime.
				Return (7 + Misc.SizeOf(Of Parameter)(Me.SubParameters))
			End Get
		End Property


#End Region
#Region "Fields"
		Public Session As Byte

		Public Reserved As Byte

		Public TagPopulation As UInt16

		Public TagTransitTime As UInt32

		Public SubParameters As List(Of Parameter)


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Dim StartPos As Long = br.Position
			Dim b As Byte = br.ReadByte
			Me.Session = CType(((b >> 6) _
							And &H3), Byte)
			Me.Reserved = CType(((b >> 0) _
							And &H3F), Byte)
			Me.TagPopulation = br.ReadUInt16
			Me.TagTransitTime = br.ReadUInt32
			' After the fixed fields the position has moved 7 bytes, so a DataSize of 15 leaves 8
			' bytes for ParseAll to read as subparameters.
			Dim DataBytes As UInt16 = (DataSize - CType((br.Position - StartPos), UInt16))
			Me.SubParameters = ParameterFactory.ParseAll(br, DataBytes)
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim b As Byte = 0
			' Session is masked to two bits before shifting. A Session of 5 is written as 1, so
			' any value above 3 does not survive a round trip.
			b = CType((b _
						Or ((Me.Session _
								And &H3) << 6)), Byte)
			b = CType((b _
						Or ((Me.Reserved _
								And &H3F) << 0)), Byte)
			bw.Write(b)
			bw.Write(Me.TagPopulation)
			bw.Write(Me.TagTransitTime)
			bw.Write(Me.SubParameters)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "Session", Me.Session)
			Misc.WriteFieldTo(xw, "TagPopulation", Me.TagPopulation)
			Misc.WriteFieldTo(xw, "TagTransitTime", Me.TagTransitTime)
			Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub


#End Region
	End Class

End Namespace
