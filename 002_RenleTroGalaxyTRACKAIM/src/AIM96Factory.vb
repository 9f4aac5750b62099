' Singleton factory that lets NonEPCTagFactory recognize and build AIM-96 tags. Register hands it
' the shared instance, and the overrides answer AFI and URI checks and build tags from PC and EPC
' words or a URI, leaning on AIM96's constants and parsing.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
<CLSCompliant(False)> _
Public Class AIM96Factory
	Inherits NonEPCTagSubFactory
	
	Protected Shared mInstance As New AIM96Factory()
	Public Shared ReadOnly Property Instance As AIM96Factory
		Get
			return mInstance
		End Get
	End Property
		
	Public Shared Sub Register()
		NonEPCTagFactory.Register(mInstance)
	End Sub
	
	Public Overrides Function IsValidAFI( ByVal AFI As Byte ) As Boolean
		Select Case AFI
		Case &h08, &h09, &h0A
			Return True
		Case Else
			Return False
		End Select
	End Function
	
	Public Overrides Function IsValidTagEncoding( ByVal Uri As String ) As Boolean
		Return Regex.IsMatch( Uri, AIM96.UriRegexPatternTag )
	End Function
	
	Public Overrides Function Create( ByVal Gen2PC As UInt16, _
										ByVal EPCData As UInt16() ) As NonEPCTag
		Return Create(-1, Gen2PC, EPCData)
	End Function
	
	Public Overrides Function Create( ByVal NumBits As Integer, _
						ByVal Gen2PC As UInt16, _
						ByVal EPCData As UInt16() ) As NonEPCTag
		' The constructor throws ArgumentException for an AFI outside 0x08 to 0x0A; a tag past it
		' is kept only if its rendered URI matches the full AIM-96 pattern, so out-of-range fields
		' give Nothing. NumBits is ignored.
		Dim Result As New AIM96(Gen2PC, EPCData)
		If Me.IsValidTagEncoding(Result.GetTagUriString()) = False Then
			Result = Nothing
		End If
		Return Result
	End Function

	Public Overrides Function ParseTagEncodingUri( ByVal Uri As String ) As NonEPCTag
		Return AIM96.ParseTagEncodingURI(Uri)
	End Function
	
	Protected Sub New()
	End Sub
	

End Class
