' Singleton factory that lets NonEPCTagFactory recognize and build AIM-128 tags. Register hands
' NonEPCTagFactory the one shared instance, which then answers AFI and URI checks and builds tags
' from PC and EPC words or from a URI. Building from words keeps a tag only when its own IsValid
' check passes.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
<CLSCompliant(False)> _
Public Class AIM128Factory
	Inherits NonEPCTagSubFactory
	
	Protected Shared mInstance As New AIM128Factory()
	Public Shared ReadOnly Property Instance As AIM128Factory
		Get
			return mInstance
		End Get
	End Property
	
	Public Shared Sub Register()
		NonEPCTagFactory.Register(mInstance)
	End Sub
	
	Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
		Select Case CInt(AFI)
		Case 8,9,10
			Return True
		Case Else
			Return False
		End Select
	End Function
	
	Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
		' Same field layout as the AIM-96 URI pattern except the fourth field, which takes 1 to 9
		' characters from 0x20 to 0x7F instead of 4 to 9 digits.
		Return Regex.IsMatch( Uri, "^(?i)urn:mellelio:tag:aim-128:(?-i)[0-2]\.([0-9]|[1-5][0-9]|6[0-3])\.([0-9]|[1-2][0-9]|3[0-1])\.[\x20-\x7F]{1,9}\.([1-9]|[1-2][0-9]|3[0-1])\.([1-9]|[1-2][0-9]|3[0-1])\.(201[4-9]|202[0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])\.([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])$" )
	End Function

	Public Overrides Function Create( ByVal Gen2PC As UInt16, _
										ByVal EPCData As UInt16() ) As NonEPCTag
		Return Create(-1, Gen2PC, EPCData)
	End Function
	
	Public Overrides Function Create( ByVal NumBits As Integer, _
						ByVal Gen2PC As UInt16, _
						ByVal EPCData As UInt16() ) As NonEPCTag
		' NumBits is ignored; an invalid tag gives Nothing rather than an exception.
		Dim Result As New AIM128( Gen2PC, EPCData )
		If Result.IsValid = False Then
			Result = Nothing
		End If
		Return Result
	End Function
	
	Public Overrides Function ParseTagEncodingUri( ByVal Uri As String ) As NonEPCTag
		Return AIM128.ParseTagEncodingURI(Uri)
	End Function
	
	Protected Sub New()
	End Sub
	
End Class
