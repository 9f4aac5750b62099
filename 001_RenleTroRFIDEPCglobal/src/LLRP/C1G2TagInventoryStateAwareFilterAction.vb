' Carries a parameter with type code 333 made of two single bytes, Target then Action, each stored
' as an enum. DataSize is fixed at 2, and parsing reads exactly those two bytes without looking at
' the DataSize it is given.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2TagInventoryStateAwareFilterAction
		Inherits TLVParameter


#Region "Construct"
		Public Sub New()
		End Sub


		Public Sub New(ByVal Target As C1G2StateAwareTarget, ByVal Action As C1G2StateAwareAction)
			Me.New()
			Me.Target = Target
			Me.Action = Action
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2TagInventoryStateAwareFilterAction"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 333
		Public Overrides ReadOnly Property Type() As UInt16
			Get
				Return _Type
			End Get
		End Property


		Public Overrides ReadOnly Property DataSize() As UInt16
			Get
				Return 2
			End Get
		End Property


#End Region
#Region "Fields"
		Public Target As C1G2StateAwareTarget

		Public Action As C1G2StateAwareAction


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			' CType to an enum does not validate. A byte that matches no named member is kept as
			' that raw number and written back unchanged.
			Me.Target = CType(br.ReadByte, C1G2StateAwareTarget)
			Me.Action = CType(br.ReadByte, C1G2StateAwareAction)
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(CType(Me.Target, Byte))
			bw.Write(CType(Me.Action, Byte))
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			' Both fields go to XML as enum values, in the same order as on the wire.
			Misc.WriteFieldTo(xw, "Target", Me.Target)
			Misc.WriteFieldTo(xw, "Action", Me.Action)
		End Sub


#End Region
	End Class

End Namespace
