' Carries one custom parameter whose whole body is a single byte. The top bit is the
' AutonomousModeState flag and the low seven bits are kept as Reserved. Parsing and encoding use
' that same layout, CustomDataSize reports 1, and the XML output shows only the flag.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoAutonomousState
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoAutonomousState"
	Protected Friend Const _ParameterSubtype As UInteger = CType(101, UInteger)

    Public AutonomousModeState As Boolean ' [b7]
    Public Reserved As Byte ' [b6..0]


    Public Sub New()
    End Sub

    Public Sub New(ByVal AutonomousModeState As Boolean)

        Me.AutonomousModeState = AutonomousModeState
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
            AutonomousModeState = Misc.TestBit(c1, 7)
            ' Masking with &H7F drops the flag bit, so a byte of &H85 gives AutonomousModeState
            ' True and Reserved 5.
            Reserved = CType((c1 >> 0) And &H7F, Byte)

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim c1 As Byte
        Misc.SetBit(c1, 7, AutonomousModeState)
        ' Reserved is masked before the OR, so a value above &H7F cannot disturb the flag bit;
        ' Reserved &HFF is written as &H7F.
        c1 = c1 Or CType((Reserved And &H7F) << 0, Byte)

        bw.Write(c1)

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "AutonomousModeState", AutonomousModeState)

    End Sub
End Class
