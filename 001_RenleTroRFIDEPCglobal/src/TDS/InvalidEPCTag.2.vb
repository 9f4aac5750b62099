Namespace TDS

    ''' <summary>
    ''' Class for EPC tags whose data could not be decoded as a valid EPC encoding.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)> _
    Public Class InvalidEPCTag
        Inherits EPCTag

        ''' <summary>
        ''' Holds the exception from a failed decode, or Nothing when the tag was built without one.
        ''' </summary>
        Private mEx As Exception = Nothing

#Region "Constructors"
        ''' <summary>
        ''' Creates a new invalid EPC tag with a specified number of bits and header.
        ''' </summary>
        ''' <param name="NumBits">Length of the EPC Encoding.</param>
        ''' <param name="Header">8-bit EPC header value.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
            MyBase.New(NumBits, Header)
        End Sub
#End Region
#Region "Properties and methods"
        ''' <summary>
        ''' Returns the message of the exception that made this tag invalid, or Nothing if there was none.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ExMsg() As String
            Get
                If mEx IsNot Nothing Then
                    Return mEx.Message
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Always returns the Null String for this class.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetEncodingString() As String
            ' An invalid tag has no URI form, so both string forms are Nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Always returns the Null String for this class.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function
#End Region

        Public Function CompareTo(ByVal obj As Object) As Integer
            ' Any object that is not an EPCEncoding is passed on as Nothing.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Function CompareTo(ByVal other As InvalidEPCTag) As Integer
            Return Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As InvalidEPCTag) As Boolean
            ' This is an overload; Equals(Object) and GetHashCode are not affected by it.
            Return Compare(Me, other) = 0
        End Function

        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#Region "Class Initialization"
        ''' <summary>
        ''' Creates a new instance of this class from data read from an RFID tag.
        ''' </summary>
        ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
        ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
        ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' No exception is passed, so ExMsg returns Nothing for a tag built this way.
            Me.New(Gen2PC, EPCData, CType(Nothing, Exception))
        End Sub

        ''' <summary>
        ''' Creates a new instance of this class from data read from an RFID tag, with the exception that made it invalid.
        ''' </summary>
        ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
        ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
        ''' <param name="ex">Exception raised while decoding the tag.</param>
        ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16(), ByVal ex As Exception)
            ' The length comes from the PC's word count times 16: 6 words gives 96 bits.
            Me.New(Functions.GetNumWordsFromPC(Gen2PC) * 16, Gen2PC, EPCData, ex)
        End Sub

        ''' <summary>
        ''' Creates a new instance of this class for a specified number of bits from data read from an RFID tag.
        ''' </summary>
        ''' <param name="NumBits">Length of the EPC Encoding.</param>
        ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
        ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
        ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
        Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' No exception is passed, so ExMsg returns Nothing for a tag built this way.
            Me.New(NumBits, Gen2PC, EPCData, CType(Nothing, Exception))
        End Sub

        ''' <summary>
        ''' Creates a new instance of this class for a specified number of bits from data read from an RFID tag,
        ''' with the exception that made it invalid.
        ''' </summary>
        ''' <param name="NumBits">Length of the EPC Encoding.</param>
        ''' <param name="Gen2PC">16-Bit PC value of the Tag Memory Bank of the tag.</param>
        ''' <param name="EPCData">Array of 16-bit values starting with the first word of the EPC Memory Bank.</param>
        ''' <param name="ex">Exception raised while decoding the tag.</param>
        ''' <remarks>Calls can only be made by classes encapsulated by this namespace.</remarks>
        Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16(), ByVal ex As Exception)
            ' No header is passed here, unlike the constructors of the standard encodings. The
            ' exception is stored only after InitEPCTag returns.
            InitEPCTag(NumBits, Gen2PC, EPCData)
            mEx = ex
        End Sub
#End Region
#Region "Private and Protected methods"
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return TagEncodingName
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                ' There is no tag or pure identity URI type for an invalid tag.
                Return Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property
#End Region

    End Class

End Namespace
