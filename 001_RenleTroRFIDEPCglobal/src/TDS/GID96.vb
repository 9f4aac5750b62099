' Models a GID tag whose EPC data holds three unsigned numbers: general manager number, object
' class and serial number. None of the three is kept in a field of this class; each property reads
' or writes its slice of the tag data through the base class's GetEPCField and SetEPCField. An
' instance is built from three numbers, from raw Gen2 PC and EPC words, or by parsing a tag URI.
' The GS1 id string and the encoding string both join the three values with dots, and comparison
' goes through EPCMemory.Compare.
Imports System.Text.RegularExpressions

Namespace TDS

<CLSCompliant(False)> _
Public Class GID96
    Inherits EPCTag

    Public Sub New(ByVal GeneralManagerNumber As ULong, ByVal ObjectClass As ULong, ByVal SerialNumber As ULong)
        MyBase.New(&H1035, &H60)

        ' These assignments go through the property setters, so each value lands in the tag data
        ' via SetEPCField.
        Me.GeneralManagerNumber = GeneralManagerNumber
        Me.ObjectClass = ObjectClass
        Me.SerialNumber = SerialNumber
    End Sub

    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        ' Wraps PC and EPC words already read from a tag; the fields are then read lazily through
        ' the properties.
        MyBase.InitEPCTag(&H1035, Gen2PC, EPCData, &H60)
    End Sub

#Region "Public properties, methods and/or shared methods"

#Region "Data part properties"
    Public Property GeneralManagerNumber() As ULong
        Get
            Return Me.GetEPCField(&H51BE, 0, &H1C, 8, 8)
        End Get
        Set(ByVal Value As ULong)
            Me.SetEPCField(&H51BE, 0, &H1C, 8, 8, Value)
        End Set
    End Property

    Public Property ObjectClass() As ULong
        Get
            Return Me.GetEPCField(&H51FB, 0, &H1C, 8, 8)
        End Get
        Set(ByVal Value As ULong)
            Me.SetEPCField(&H51FB, 0, &H1C, 8, 8, Value)
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            Return Me.GetEPCField(&H3872, 0, &H2C, &H18, &H3C)
        End Get
        Set(ByVal Value As ULong)
            Me.SetEPCField(&H3872, 0, &H2C, &H18, &H3C, Value)
        End Set
    End Property
#End Region


    Public Overrides Function GetEncodingString() As String
        Return Me.GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        ' For example, fields 5, 12 and 300 give "5.12.300".
        Return Me.GeneralManagerNumber.ToString & "." & Me.ObjectClass.ToString & "." & Me.SerialNumber.ToString
    End Function

#Region "Interface implementations"
    Public Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an EPCEncoding becomes Nothing through TryCast and is compared
        ' as such.
        Return GID96.Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As GID96) As Integer
        Return GID96.Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As GID96) As Boolean
        Return GID96.Compare(Me, other) = 0
    End Function
#End Region

#End Region

#Region "Shared parts"

    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        ' Only the part after the last colon is checked for three dot-separated digit runs; the
        ' scheme name is not matched against "gid-96". "urn:epc:tag:gid-96:5.12.300" splits to
        ' "5.12.300", then to 5, 12 and 300.
        If Regex.Match(Uri, "^urn:epc:tag:[a-z,0-9,-]+:(\d*\.){2}\d*$").Success Then
            Dim t() As String = Uri.Split(":"c)
            Dim v() As String = t(t.Length - 1).Split("."c)
            Dim p1, p2, p3 As ULong

            p1 = CULng(v(0))
            p2 = CULng(v(1))
            p3 = CULng(v(2))

            Return New GID96(p1, p2, p3)
        Else
            Throw New EPCUriInvalidException("TagEncodingNotSupported", Uri)
        End If
    End Function

#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return "gid-96"
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return "tag"
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return "id:gid"
        End Get
    End Property

#End Region

End Class

End Namespace
