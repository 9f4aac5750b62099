' Carries a fixed-size parameter with type code 335 made of two 16-bit values, ModeIndex then
' Tari. Both are read and written in that order and also written out as XML fields.
Imports System.IO
Imports System.Xml
Namespace LLRP
	Public Class C1G2RFControl
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
		End Sub


		''' <summary>
		''' The parameterless constructor leaves both values at zero.
		''' </summary>
		Public Sub New(ByVal ModeIndex As UInt16, ByVal Tari As UInt16)
			Me.New()
			Me.ModeIndex = ModeIndex
			Me.Tari = Tari
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2RFControl"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 335
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' Two UInt16 fields of two bytes each. This must stay in step with what
				' EncodeDataInto writes.
				Return 4
			End Get
		End Property


#End Region
#Region "Fields"
		Public ModeIndex As UInt16

		Public Tari As UInt16


#End Region
#Region "Parsing"
		''' <summary>
		''' DataSize is not consulted. Exactly four bytes are read, whatever length was passed in.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Me.ModeIndex = br.ReadUInt16
			Me.Tari = br.ReadUInt16
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.ModeIndex)
			bw.Write(Me.Tari)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "ModeIndex", Me.ModeIndex)
			Misc.WriteFieldTo(xw, "Tari", Me.Tari)
		End Sub


#End Region
	End Class

End Namespace
