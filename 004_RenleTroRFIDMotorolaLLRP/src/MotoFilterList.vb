' Wraps a filtering switch and a list of filter sub-parameters of any Parameter type. The body
' starts with a 32-bit word holding the EnableFiltering flag in its top bit and 31 reserved bits.
' The sub-parameters follow and take up every byte left in CustomDataSize. Encoding writes the
' word and then the list, matching the parse order, and the XML form lists the sub-parameters
' under the name Filters.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoFilterList
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoFilterList"
	Protected Friend Const _ParameterSubtype As UInteger = CType(255, UInteger)

    ''' <summary>
    ''' Enable or disable filtering.
    ''' </summary>
    Public EnableFiltering As Boolean ' [b31]
    Public Reserved As UInteger ' [b30..0]
    ''' <summary>
    ''' Filters to be performed on the air.
    ''' </summary>
    Public SubParameters As List(Of Parameter)


    Public Sub New()
        SubParameters = New List(Of Parameter)
    End Sub

    Public Sub New(ByVal EnableFiltering As Boolean)
        Me.EnableFiltering = EnableFiltering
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
            Return CType(4, UShort) + _
                         Misc.SizeOf(SubParameters)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Dim wordOffset As Long

            Dim c1 As UInteger
            wordOffset = br.Position
            c1 = br.ReadUInt32()
            EnableFiltering = Misc.TestBit(c1, 31)
            ' The mask &H7FFFFFFF keeps the low 31 bits, so a word of &H80000002 gives
            ' EnableFiltering True and Reserved 2.
            Reserved = CType((c1 >> 0) And &H7FFFFFFF, UInteger)

            Dim bytesRead As UShort
            ' This holds the bytes still left, not those read. After the 4-byte word, a
            ' CustomDataSize of 20 leaves 16 bytes for ParseParameters.
            bytesRead = CType(CustomDataSize - CType((br.Position - wordOffset), UShort), UShort)
            SubParameters = Parameter.ParseParameters(br, bytesRead)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim c1 As UInteger
        Misc.SetBit(c1, 31, EnableFiltering)
        ' Masking Reserved with &H7FFFFFFF keeps it from setting bit 31, which belongs to
        ' EnableFiltering.
        c1 = c1 Or CType((Reserved And &H7FFFFFFF) << 0, UInteger)

        bw.Write(c1)
        bw.Write(SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "EnableFiltering", EnableFiltering)
        Misc.WriteFieldTo(xw, "Filters", SubParameters)
    End Sub
End Class
