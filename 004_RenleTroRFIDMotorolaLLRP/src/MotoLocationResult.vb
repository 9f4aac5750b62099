' Carries one signed 16-bit RelativeDistance as the entire custom body, so CustomDataSize is a
' fixed 2. The value is read and written with the reader's and writer's own Int16 calls, so its
' byte order is whatever those use. It is also the only field written to XML.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP


Public Class MotoLocationResult
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoLocationResult"
	Protected Friend Const _ParameterSubtype As UInteger = CType(271, UInteger)

    ''' <summary>
    ''' The field is signed, so a negative distance round-trips as it is.
    ''' </summary>
    Public RelativeDistance As Short


    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        CType(Me, Parameter).ParseFrom(br)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return _ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            Return 2 + _
                        0
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        RelativeDistance = br.ReadInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(RelativeDistance)

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "RelativeDistance", RelativeDistance)

    End Sub
End Class
