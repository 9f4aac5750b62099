' Selects the tag report format with a single byte holding a MotoReportFormat value, so
' CustomDataSize is a fixed 1. Parsing casts that byte to the enum, encoding casts it back to
' Byte, and the XML form passes it as System.Enum. All three must keep the one-byte width in step.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoTagReportMode
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoTagReportMode"
	Protected Friend Const _ParameterSubtype As UInteger = CType(122, UInteger)

    Public ReportFormat As MotoReportFormat


    Public Sub New()
    End Sub

    Public Sub New(ByVal ReportFormat As MotoReportFormat)

        Me.ReportFormat = ReportFormat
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
            Return 1 + _
                        0
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        ' The enum cast does not check the byte, so a value with no named MotoReportFormat member
        ' is kept as it is.
        ReportFormat = CType(br.ReadByte(), MotoReportFormat)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' Casting to Byte writes exactly the one byte that ParseCustomDataFrom reads back and
        ' CustomDataSize counts.
        bw.Write(CType(ReportFormat, Byte))

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "ReportFormat", CType(ReportFormat, System.Enum))

    End Sub
End Class
