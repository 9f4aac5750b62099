' Converts a mask parameter with type code 332 between binary and XML. Its data is a byte packing
' MemoryBank and Reserved, then a UInt16 Pointer, then a BitVector mask read by ReadBitVector and
' written by the writer. The constructors differ only in whether the caller passes a ready
' BitVector or a bit count and byte array that get wrapped in a new one.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2TagInventoryMask
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
		End Sub


		Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Pointer As UInt16, _
					ByVal MaskBitCount As UInt16, ByVal TagMask As Byte())
			Me.New()
			Me.MemoryBank = MemoryBank
			Me.Pointer = Pointer
			' MaskBitCount and TagMask go straight to BitVector. Nothing here ties the count to
			' the array length.
			Me.TagMask = New BitVector(MaskBitCount, TagMask)
		End Sub


		Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Pointer As UInt16, _
					ByVal TagMask As BitVector)
			Me.New()
			Me.MemoryBank = MemoryBank
			Me.Pointer = Pointer
			Me.TagMask = TagMask
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2TagInventoryMask"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 332
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' Three fixed bytes, the packed byte and two for Pointer, plus whatever
				' Misc.SizeOf reports for the mask.
				Return (3 + Misc.SizeOf(Me.TagMask))
			End Get
		End Property


#End Region
#Region "Fields"
		Public MemoryBank As C1G2MemoryBank

		Public Reserved As Byte

		Public Pointer As UInt16

		Public TagMask As BitVector


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Dim b As Byte = br.ReadByte
			' MemoryBank is bits 7-6, as in C1G2TargetTag, and Reserved is bits 3-2. Bits 5-4 and
			' 1-0 are ignored.
			Me.MemoryBank = CType(((b >> 6) _
							And &H3), C1G2MemoryBank)
			Me.Reserved = CType(((b >> 2) _
							And &H3), Byte)
			' Pointer sits between the packed byte and the mask. The mask is read without
			' consulting DataSize.
			Me.Pointer = br.ReadUInt16
			Me.TagMask = br.ReadBitVector
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			' Both fields are masked, so a MemoryBank of 5 is written as 1. Bits other than 7-6 and
			' 3-2 stay zero.
			Dim b As Byte = 0
			b = CType((b _
						Or ((CType(Me.MemoryBank, Byte) _
								And &H3) << 6)), Byte)
			b = CType((b _
						Or ((Me.Reserved _
								And &H3) << 2)), Byte)
			bw.Write(b)
			bw.Write(Me.Pointer)
			bw.Write(Me.TagMask)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			' MemoryBank reaches XML as its byte value through CByte. Reserved is not written.
			Misc.WriteFieldTo(xw, "MemoryBank", CByte(Me.MemoryBank))
			Misc.WriteFieldTo(xw, "Pointer", Me.Pointer)
			Misc.WriteFieldTo(xw, "TagMask", Me.TagMask)
		End Sub


#End Region
	End Class

End Namespace
