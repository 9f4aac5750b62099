' Carries a one-byte parameter with type code 334 whose only field is Action, read and written as
' a single byte and reported to XML.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2TagInventoryStateUnawareFilterAction
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
		End Sub
		''' <summary>
		''' The parameterless constructor leaves Action at the enum's zero value.
		''' </summary>
		Public Sub New(ByVal Action As C1G2StateUnawareAction)
			Me.New()
			Me.Action = Action
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2TagInventoryStateUnawareFilterAction"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 334
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				' Matches the single byte that EncodeDataInto writes and ParseDataFrom reads.
				Return 1
			End Get
		End Property


#End Region
#Region "Fields"
		Public Action As C1G2StateUnawareAction


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			' Any byte value is accepted. A value with no named C1G2StateUnawareAction member
			' stays as its raw number and is written back as is.
			Me.Action = CType(br.ReadByte, C1G2StateUnawareAction)
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(CType(Me.Action, Byte))
		End Sub

#Region "XML"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
			Misc.WriteFieldTo(xw, "Action", Me.Action)
		End Sub


#End Region
#End Region
	End Class
End Namespace
