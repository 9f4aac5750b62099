' Holds a default spec block that goes on the wire as a flag byte, one ROSpec, then a list of
' AccessSpec parameters, in that order. Parsing reads the flag byte, parses the ROSpec in place,
' and gives whatever is left of CustomDataSize to the AccessSpec list. Encoding writes the same
' three parts in the same order, and CustomDataSize sums their sizes so the two stay in step. The
' parameterless constructor starts with an empty AccessSpec list but leaves ROSpec unset.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoDefaultSpec
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoDefaultSpec"
	Protected Friend Const _ParameterSubtype As UInteger = CType(102, UInteger)

    ''' <summary>
    ''' Enable or disable the usage of Default Spec for Autonomous mode
    ''' </summary>
    Public UseDefaultSpecForAutonomousMode As Boolean ' [b7]
    Public Reserved As Byte ' [b6..0]
    Public ROSpec As ROSpec
    ''' <summary>
    ''' Generally defines what operations will be performed on the air.
    ''' </summary>
    Public AccessSpec As List(Of AccessSpec)


    Public Sub New()
        AccessSpec = New List(Of AccessSpec)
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
            Return CType(1, UShort) + _
                         Misc.SizeOf(CType(ROSpec, Parameter)) + _
                         Misc.SizeOf(AccessSpec)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Dim byteOffset As Long

            Dim c1 As Byte
            ' The start position is taken before the flag byte, so the later subtraction counts
            ' the flag byte and the ROSpec together.
            byteOffset = br.Position
            c1 = br.ReadByte()
            UseDefaultSpecForAutonomousMode = Misc.TestBit(c1, 7)
            Reserved = CType((c1 >> 0) And &H7F, Byte)

            ROSpec = New ROSpec()
            CType(ROSpec, Parameter).ParseFrom(br)

            Dim bytesRead As UShort
            ' Whatever the ROSpec did not consume is left for the AccessSpec list. With
            ' CustomDataSize 60 and a 40-byte ROSpec, the position has moved 41 bytes and 19
            ' remain.
            bytesRead = CType(CustomDataSize - CType((br.Position - byteOffset), UShort), UShort)
            Dim t1 As List(Of Parameter)
            t1 = Parameter.ParseParameters(br, bytesRead)
            AccessSpec = Misc.AddParameters(Of AccessSpec)(t1, 1, 0, 0)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim c1 As Byte
        Misc.SetBit(c1, 7, UseDefaultSpecForAutonomousMode)
        c1 = c1 Or CType((Reserved And &H7F) << 0, Byte)

        bw.Write(c1)
        ' These are written in the same order the parser reads them; reordering the writes would
        ' shift every later field on the reading side.
        bw.Write(CType(ROSpec, Parameter))
        bw.Write(AccessSpec)

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        Misc.WriteFieldTo(xw, "UseDefaultSpecForAutonomousMode", UseDefaultSpecForAutonomousMode)
        Misc.WriteFieldTo(xw, "ROSpec", ROSpec)
        Misc.WriteFieldTo(xw, "AccessSpec", AccessSpec)

    End Sub
End Class
