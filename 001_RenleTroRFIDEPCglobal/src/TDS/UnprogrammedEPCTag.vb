Namespace TDS
    ''' <summary>Implementation of the Unprogrammed Tag Class.
    ''' </summary>
    ''' <remarks>Note that the Unprogrammed Tag is defined outside of the EPC Tag Data
    ''' standard. Thus, it is implemented to match the standard as closely as possible.
    ''' The class is defined to mirror other 'Tag classes'
    ''' and to use the existing EPC parsing capabilities.</remarks>
    <CLSCompliant(False)> _
    Public Class UnprogrammedEPCTag
        Inherits EPCTag


        ''' <summary>
        ''' NumBits must lie between 8 and MaxEPCDataBits. The header is passed as Nothing, which is
        ''' 0 for a Byte.
        ''' </summary>
        Public Sub New(ByVal NumBits As Integer)
            MyBase.New(NumBits, Nothing)
            ' This check runs after MyBase.New, because the base constructor call must come first,
            ' so an out-of-range length throws only afterwards.
            If NumBits < 8 OrElse MaxEPCDataBits < NumBits Then
                Dim ErrorMessage As String = "{0} ({1}) is out-of-range: [{2}, {3}]"
                ErrorMessage = String.Format(ErrorMessage, "NumBits", NumBits, 8, MaxEPCDataBits)
                Throw New ArgumentOutOfRangeException("NumBits", ErrorMessage)
            End If

        End Sub


        ''' <summary>
        ''' A blank tag has no fields to format, so both text forms are Nothing.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return Nothing
        End Function

        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function

#Region " IComparable "
        ''' <summary>
        ''' Arguments that are not an EPCEncoding reach Compare as Nothing.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer
            Return Me.Compare(Me, TryCast(obj, EPCEncoding))
        End Function
#End Region 'IComparable

#Region " IComparable of Type "
        Public Function CompareTo(ByVal other As UnprogrammedEPCTag) As Integer
            Return Compare(Me, other)
        End Function


        Public Function Equals(ByVal other As UnprogrammedEPCTag) As Boolean
            Return (Me.CompareTo(other) = 0)
        End Function


        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function
#End Region 'IComparable of Type

        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' The bit length is the PC word's word count times 16; 4 words gives 64 bits.
            Me.New(Functions.GetNumWordsFromPC(Gen2PC) * 16, Gen2PC, EPCData)
        End Sub

        Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            MyBase.New()
            ' Header 0 matches the Nothing header that the public constructor passes.
            InitEPCTag(NumBits, Gen2PC, EPCData, 0)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property

        ''' <summary>
        ''' An unprogrammed tag has no tag or pure identity URI type.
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
