' Describes one mode table entry, a fixed 28-byte parameter with type code 329. It has only a
' parameterless constructor, so its fields are filled by parsing or set directly. The data is a
' UInt32 ModeIdentifier, one byte packing DRValue, EPCHAGTCConformance and Reserved, three enum
' bytes, then five UInt32 values. ParseDataFrom and EncodeDataInto walk these in the same order,
' and WriteFieldsTo mirrors it minus Reserved.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2UHFRFModeTableEntry
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2UHFRFModeTableEntry"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 329
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' 4 bytes for ModeIdentifier, 1 packed byte, 3 single-byte enums and 5 UInt32
				' values at 4 bytes each: 4 + 1 + 3 + 20 = 28.
				Return 28
			End Get
		End Property


#End Region
#Region "Fields"
		Public ModeIdentifier As UInt32

		Public DRValue As C1G2DRValue

		Public EPCHAGTCConformance As Byte

		Public Reserved As Byte

		Public MValue As C1G2MValue

		Public ForwardLinkModulation As C1G2ForwardLinkModulation

		Public SpectralMaskIndicator As C1G2SpectralMaskIndicator

		Public BDRValue As UInt32

		Public PIEValue As UInt32

		Public MinTariValue As UInt32

		Public MaxTariValue As UInt32

		Public StepTariValue As UInt32


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Me.ModeIdentifier = br.ReadUInt32
			' DRValue is bit 7, EPCHAGTCConformance bit 6 and Reserved bits 5-1. Bit 0 feeds no
			' field and is written back as zero. A byte of &HC2 gives DRValue 1, conformance 1 and
			' Reserved 1.
			Dim b As Byte = br.ReadByte
			Me.DRValue = CType(((b >> 7) _
							And &H1), C1G2DRValue)
			Me.EPCHAGTCConformance = CType(((b >> 6) _
							And &H1), Byte)
			Me.Reserved = CType(((b >> 1) _
							And &H1F), Byte)
			' The three enum bytes are cast without validation, so unnamed values are kept as raw
			' numbers.
			Me.MValue = CType(br.ReadByte, C1G2MValue)
			Me.ForwardLinkModulation = CType(br.ReadByte, C1G2ForwardLinkModulation)
			Me.SpectralMaskIndicator = CType(br.ReadByte, C1G2SpectralMaskIndicator)
			Me.BDRValue = br.ReadUInt32
			Me.PIEValue = br.ReadUInt32
			Me.MinTariValue = br.ReadUInt32
			Me.MaxTariValue = br.ReadUInt32
			Me.StepTariValue = br.ReadUInt32
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.ModeIdentifier)
			Dim b As Byte = 0
			b = CType((b _
						Or ((CType(Me.DRValue, Byte) _
								And &H1) << 7)), Byte)
			' Each field is masked to its width before shifting. An EPCHAGTCConformance of 2 is
			' written as 0, and a Reserved above 31 loses its high bits.
			b = CType((b _
						Or ((Me.EPCHAGTCConformance _
								And &H1) << 6)), Byte)
			b = CType((b _
						Or ((Me.Reserved _
								And &H1F) << 1)), Byte)
			bw.Write(b)
			bw.Write(CType(Me.MValue, Byte))
			bw.Write(CType(Me.ForwardLinkModulation, Byte))
			bw.Write(CType(Me.SpectralMaskIndicator, Byte))
			bw.Write(Me.BDRValue)
			bw.Write(Me.PIEValue)
			bw.Write(Me.MinTariValue)
			bw.Write(Me.MaxTariValue)
			bw.Write(Me.StepTariValue)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "ModeIdentifier", Me.ModeIdentifier)
			Misc.WriteFieldTo(xw, "DRValue", Me.DRValue)
			Misc.WriteFieldTo(xw, "EPCHAGTCConformance", Me.EPCHAGTCConformance)
			Misc.WriteFieldTo(xw, "MValue", Me.MValue)
			Misc.WriteFieldTo(xw, "ForwardLinkModulation", Me.ForwardLinkModulation)
			Misc.WriteFieldTo(xw, "SpectralMaskIndicator", Me.SpectralMaskIndicator)
			Misc.WriteFieldTo(xw, "BDRValue", Me.BDRValue)
			Misc.WriteFieldTo(xw, "PIEValue", Me.PIEValue)
			Misc.WriteFieldTo(xw, "MinTariValue", Me.MinTariValue)
			Misc.WriteFieldTo(xw, "MaxTariValue", Me.MaxTariValue)
			Misc.WriteFieldTo(xw, "StepTariValue", Me.StepTariValue)
		End Sub


#End Region
	End Class

End Namespace
