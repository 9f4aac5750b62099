' Wraps a list of event log entry parameters and nothing else, so the whole custom body is that
' list. CustomDataSize is just the list's size, and parsing hands every body byte to
' ParseParameters. Encoding writes the list back, and the XML form names it EventLog.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoTagEventList
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoTagEventList"
	Protected Friend Const _ParameterSubtype As UInteger = CType(123, UInteger)

    ''' <summary>
    ''' Custom Tag Event Log Entry parameters.
    ''' </summary>
    Public SubParameters As List(Of Parameter)


    Public Sub New()
        ' Starts with an empty list, so callers can add entries without creating one.
        SubParameters = New List(Of Parameter)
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
            Return Misc.SizeOf(SubParameters)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Dim byteOffset As Long

        byteOffset = br.Position

            Dim bytesRead As UShort
            ' Nothing is read between taking the offset and this subtraction, so the difference is
            ' 0 and bytesRead equals CustomDataSize. For example, a 24-byte body gives all 24
            ' bytes to ParseParameters.
            bytesRead = CType(CustomDataSize - CType((br.Position - byteOffset), UShort), UShort)
            SubParameters = Parameter.ParseParameters(br, bytesRead)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "EventLog", SubParameters)
    End Sub
End Class
