' Wraps tag memory that is kept as raw words without a decoded scheme, and can hold the exception
' that explains why. Every constructor that takes data ends in the four-argument one, which
' initializes memory through InitEPCTag and stores the exception. The shorter forms pass Nothing
' for a missing exception or derive the bit count from the protocol-control word. The encoding, ID
' and URI type members all return Nothing.
Namespace TDS
<CLSCompliant(False)> _
Public Class InvalidEPCTag
    Inherits EPCTag

#Region "Constructors"
    Public Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
        MyBase.New(NumBits, Header)
    End Sub

    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        Me.New(Gen2PC, EPCData, Nothing)
    End Sub

    ''' <summary>
    ''' The bit count is the word count read from Gen2PC times 16, so a PC that reports 6 words
    ''' gives 96 bits.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByVal ex As Exception)
        'Automatically determine the NumBits from the Gen2PC
        Me.New(Functions.GetNumWordsFromPC(Gen2PC) * 16, Gen2PC, EPCData, ex)
    End Sub

    Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        Me.New(NumBits, Gen2PC, EPCData, Nothing)
    End Sub

    ''' <summary>
    ''' Unlike the GSRN96 memory constructor, this one passes no header to InitEPCTag.
    ''' </summary>
    Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByVal ex As Exception)
        'Initialize the memory
        Me.InitEPCTag(NumBits, Gen2PC, EPCData)

        'If the exception is nothing, then no exception was raised and the field remains nothing
        Me._Ex = ex
    End Sub
#End Region

#Region "Private Data Members"
    Private _Ex As Exception = Nothing
#End Region

#Region "Properties"
    Public ReadOnly Property ExMsg() As String
        Get
            ' Returns Nothing when the tag was built without an exception.
            Return If(Me._Ex IsNot Nothing, Me._Ex.Message, Nothing)
        End Get
    End Property
#End Region

#Region "Methods"
    Public Overrides Function GetEncodingString() As String
        Return Nothing
    End Function

    Public Overrides Function GetGS1IdString() As String
        Return Nothing
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Overloads Function CompareTo(ByVal other As InvalidEPCTag) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As InvalidEPCTag) As Boolean
        Return Compare(Me, other) = ReturnValueEquals
    End Function

    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
#End Region

#Region "Shadowed Methods"

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingSchemeStr
        End Get
    End Property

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
#End Region

#Region "Constants"

    Private Const EncodingSchemeStr As String = "invalid"

#End Region
End Class
End Namespace
