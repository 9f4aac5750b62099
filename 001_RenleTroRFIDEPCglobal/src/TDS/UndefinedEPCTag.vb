Namespace TDS
    ''' The Undefined Tag class is not implemented as per the - Exceptions Level 1.3
    ''' -rule. That is, the Encoding Scheme is not fixed and there can be may different
    ''' Undefined Tag schemes with different Headers.
    ''' However, all such schemes share a common Pure Identity URI format and thus this
    ''' class implements the EPCTag abstract class.
    <CLSCompliant(False)> _
    Public Class UndefinedEPCTag
        Inherits EPCTag


        ''' <summary>
        ''' Only for headers with no defined scheme; defined headers belong to their own tag
        ''' classes.
        ''' </summary>
        Public Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
            MyBase.New(NumBits, Header)
            ' The check runs after MyBase.New, so a rejected header still goes through base
            ' construction before the exception.
            If EPCTagFactory.IsDefinedHeaderByte(Header) Then
                Dim ErrorMessage As String = String.Format("Header ({0:X2}) is a defined EPC Header ({1})", Header, EPCTagFactory.GetEncodingScheme(Header))
                Throw New ArgumentException(ErrorMessage, "Header")
            End If

        End Sub


        ''' <summary>
        ''' No field layout is known for an undefined header, so there is no encoding or GS1 string.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return Nothing
        End Function

        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function

#Region " IComparable "
        Public Function CompareTo(ByVal obj As Object) As Integer
            Return Me.Compare(Me, TryCast(obj, EPCEncoding))
        End Function
#End Region 'IComparable

#Region " IComparable of Type "
        Public Function CompareTo(ByVal other As UndefinedEPCTag) As Integer
            Return Compare(Me, other)
        End Function


        Public Function Equals(ByVal other As UndefinedEPCTag) As Boolean
            Return (Me.CompareTo(other) = 0)
        End Function


        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function
#End Region 'IComparable of Type

        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' The bit length comes from the word count in the PC word, so 6 words gives 96 bits.
            Me.New(Functions.GetNumWordsFromPC(Gen2PC) * 16, Gen2PC, EPCData)
        End Sub

        Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            MyBase.New()
            ' No expected header is passed here, unlike the other tag classes, because any
            ' undefined header is accepted.
            InitEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return TagEncodingName
            End Get
        End Property

        ''' <summary>
        ''' Undefined headers have no tag or pure identity URI type.
        ''' </summary>
        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property

    End Class
End Namespace
