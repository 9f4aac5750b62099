' Packs three persistence switches into one byte: SaveConfiguration in bit 7, SaveTagReports in
' bit 6, SaveTagReportsWithEventList in bit 5, and the low five bits as Reserved. Every field
' defaults to False or 0, so the parameterless constructor yields a zero byte. Parsing and
' encoding use the same bit positions, CustomDataSize is fixed at 1, and only the three switches
' appear in the XML output.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoPersistenceSaveParams
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoPersistenceSaveParams"
	Protected Friend Const _ParameterSubtype As UInteger = CType(350, UInteger)

    ''' <summary>
    ''' Save reader configuration parameter set to persistent storage.
    ''' </summary>
    Public SaveConfiguration As Boolean = False ' 0 or 1
    ''' <summary>
    ''' Save reader tag reports parameter set to persistent storage.
    ''' </summary>
    Public SaveTagReports As Boolean = False ' 0 or 1
    ''' <summary>
    ''' Save the new tag reports with EPC event list to persistent storage.
    ''' </summary>
    Public SaveTagReportsWithEventList As Boolean = False ' 0 or 1
    ''' <summary>
    ''' Only its low five bits are ever encoded; any higher bits are masked away.
    ''' </summary>
    Public Reserved As Byte = CType(0, Byte)


    Public Sub New()
    End Sub

    Public Sub New(ByVal SaveConfiguration As Boolean, ByVal SaveTagReports As Boolean, ByVal SaveTagReportsWithEventList As Boolean)

        Me.SaveConfiguration = SaveConfiguration
        Me.SaveTagReports = SaveTagReports
        Me.SaveTagReportsWithEventList = SaveTagReportsWithEventList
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
            Dim c1 As Byte
            c1 = br.ReadByte()
            SaveConfiguration = Misc.TestBit(c1, 7)
            SaveTagReports = Misc.TestBit(c1, 6)
            SaveTagReportsWithEventList = Misc.TestBit(c1, 5)
            ' A byte of &HA3 gives SaveConfiguration True, SaveTagReports False,
            ' SaveTagReportsWithEventList True and Reserved 3, because &H1F keeps only bits 4 to
            ' 0.
            Reserved = CType((c1 >> 0) And &H1F, Byte)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim c1 As Byte
        Misc.SetBit(c1, 7, SaveConfiguration)
        Misc.SetBit(c1, 6, SaveTagReports)
        Misc.SetBit(c1, 5, SaveTagReportsWithEventList)
        ' c1 starts at zero, so each SetBit above adds one flag bit. Masking Reserved with &H1F
        ' stops it from touching bits 5 to 7.
        c1 = c1 Or CType((Reserved And &H1F) << 0, Byte)

        bw.Write(c1)

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "SaveConfiguration", SaveConfiguration)
        Misc.WriteFieldTo(xw, "SaveTagReports", SaveTagReports)
        Misc.WriteFieldTo(xw, "SaveTagReportsWithEventList", SaveTagReportsWithEventList)

    End Sub
End Class
