' Holds a number limited to 0 through 3, a two-bit field, with conversions to and from Byte and
' Integer that pass through that range check.
Imports System

Namespace LLRP
	Public Class TwoBit
		Protected mValue As Byte

		Public Sub New(ByVal Value As Byte)
			Me.Value = Value
		End Sub

		Public Property Value() As Byte
			Get
				Return mValue
			End Get
			Set(ByVal value As Byte)
				If value > 3 Then Throw New ArgumentOutOfRangeException("Value", "Value cannot be greater than 3")
				mValue = value
			End Set
		End Property


		Public Shared Widening Operator CType(ByVal tb As TwoBit) As Byte
			Return tb.Value
		End Operator
		Public Shared Narrowing Operator CType(ByVal Value As Byte) As TwoBit
			Return New TwoBit(Value)
		End Operator
		Public Shared Narrowing Operator CType(ByVal Value As Integer) As TwoBit
			' CByte rejects Integers outside 0–255 before the setter's check runs, so 300 fails in
			' CByte, while 5 fails in the setter.
			Return New TwoBit(CByte(Value))
		End Operator
	End Class
End Namespace
