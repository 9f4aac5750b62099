' Holds an inventory command with type code 330 that extends AirProtocolInventoryCommandSettings.
' It is read and written as one flag byte followed by a list of nested parameters. The flag byte
' carries TagInventoryStateAware, through Misc.TestBit and Misc.SetBit, and a four-bit Reserved
' value. DataSize adds that single byte to the size of SubParameters.
Imports System.IO
Imports System.Xml

Namespace LLRP
	Public Class C1G2InventoryCommand
		Inherits AirProtocolInventoryCommandSettings


#Region "Construct"
		Public Sub New()
			Me.SubParameters = New List(Of Parameter)
		End Sub


		Public Sub New(ByVal TagInventoryStateAware As Boolean)
			Me.New()
			Me.TagInventoryStateAware = TagInventoryStateAware
		End Sub


#End Region
#Region "Parse"
		Protected Friend Sub New(ByVal br As BinaryReader)
			Me.ParseFrom(br)
		End Sub


#End Region
#Region "Properties"
		Protected Friend Const _Name As String = "C1G2InventoryCommand"
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property


		Protected Friend Const _Type As UInt16 = 330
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
		Public TagInventoryStateAware As Boolean

		Public Reserved As Byte

		Public SubParameters As List(Of Parameter)


#End Region
#Region "Parsing"
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
			Dim StartPos As Long = br.Position
			Dim b As Byte = br.ReadByte
			Me.TagInventoryStateAware = Misc.TestBit(b, &H7)
			' Reserved takes bits 6-3, shifted down three and masked with &HF, so a byte of &H78
			' gives 15.
			Me.Reserved = CType(((b >> 3) _
							And &HF), Byte)
			' Measures how far the flag byte moved the stream position instead of assuming one
			' byte, and hands the rest of DataSize to ParseAll as nested parameters.
			Dim DataBytes As UInt16 = (DataSize - CType((br.Position - StartPos), UInt16))
			Me.SubParameters = ParameterFactory.ParseAll(br, DataBytes)
		End Sub


#End Region
#Region "Encoding"
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim b As Byte = 0
			Misc.SetBit(b, &H7, Me.TagInventoryStateAware)
			b = CType((b _
						Or ((Me.Reserved _
								And &HF) << 3)), Byte)
			bw.Write(b)
			bw.Write(Me.SubParameters)
		End Sub


#End Region
#Region "Xml"
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
			Misc.WriteFieldTo(xw, "TagInventoryStateAware", Me.TagInventoryStateAware)
			Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub


#End Region
	End Class

End Namespace
