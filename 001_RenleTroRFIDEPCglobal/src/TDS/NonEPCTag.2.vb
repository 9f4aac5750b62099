Namespace TDS

    ''' <summary>
    ''' Class for Generic Encodings.
    ''' May be used to represent Non-EPC tags, EPC tags not understood, and tags from unknown specifications.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)> _
    Public Class NonEPCTag
        Inherits EPCEncoding
#Region "Constructors"
        ''' <summary>
        ''' Creates a new Generic Encoding from an EPC Memory class.
        ''' </summary>
        ''' <param name="EPCMem">EPC Memory Class</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal EPCMem As EPCMemory)
            ' EPCMem is used while the base-constructor arguments are built, so Nothing throws
            ' NullReferenceException here.
            MyBase.New(EPCMem.ProtocolControl, EPCMem.GetEPCData())
        End Sub

        ''' <summary>
        ''' Creates a new Generic Encoding from a Tag Memory Protocol Control Value and EPC Data.
        ''' </summary>
        ''' <param name="Gen2PC">Protocol-Control value of the Tag Memory Bank.</param>
        ''' <param name="EPCData">16-bit words for the EPC Memory Bank.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            MyBase.New(Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' Create a new Generic Encoding for a specified number of bits, given a Gen2PC and EPC Data array.
        ''' </summary>
        ''' <param name="NumBits">Number of bits the EPC Encoding takes up.</param>
        ''' <param name="Gen2PC">0-15 Protocol Control Bits of the Tag Memory Bank or the first word of the EPC Memory Bank.</param>
        ''' <param name="EPCData">Array including the last 15 bits of the EPC Memory Bank indicator, the EPC itself, and part of the CRC.</param>
        ''' <remarks>Number of words in the array must match or exceed the NSI bits.</remarks>
        Public Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            MyBase.New(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' Creates a new Generic Encoding with a specified number of Words, AFI, and EPC Data in Words.
        ''' </summary>
        ''' <param name="NumWords">Length of the data written in Words.</param>
        ''' <param name="AFI">8-bit Application Family Identifier</param>
        ''' <param name="EPCData">EPC Data in an array of 16 bit Words</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal NumWords As Integer, ByVal AFI As Byte, _
            ByVal EPCData As UInt16())
            ' The PC length comes from NumWords as given, independently of the size of EPCData.
            MyBase.New(Functions.EncodeProtocolControl(NumWords, True, AFI), EPCData)
        End Sub

        ''' <summary>
        ''' Creates a new Generic Encoding with a specified AFI, and EPC Data Array.
        ''' </summary>
        ''' <param name="AFI">8-bit Application Family Identifier</param>
        ''' <param name="EPCData">EPC Data in an array of 16 bit Words.</param>
        ''' <remarks>A Generic Encoding created with this constructor has a Length Calculated from the EPC Data Array.</remarks>
        Public Sub New(ByVal AFI As Byte, ByVal EPCData As UInt16())
            ' The word count is taken from EPCData.Length, so the PC length always matches the
            ' data passed. Nothing for EPCData throws NullReferenceException.
            MyBase.New(Functions.EncodeProtocolControl(EPCData.Length, True, AFI), EPCData)
        End Sub

        ''' <summary>
        ''' Creates a Generic Encoding with a specified number of Words, AFI, and an array filled with zeroes.
        ''' </summary>
        ''' <param name="NumWords">Length of the data written in Words.</param>
        ''' <param name="AFI">8-bit Application Family Identifier</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal NumWords As Integer, ByVal AFI As Byte)
            ' The zero-filled array is sized from the same NumWords as the PC, so the two agree.
            MyBase.New(Functions.EncodeProtocolControl(NumWords, True, AFI), _
                EPCEncoding.CreateEPCDataArray(NumWords))
        End Sub

#End Region
#Region "EPCEncoding class properties and methods that this class must implement."
        ''' <summary>
        ''' Always returns Null string.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                ' There is no tag URI for this class, so callers building URIs must handle
                ' Nothing.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Always returns the Null String for this class.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetEncodingString() As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Always returns the Null string for this class.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetGS1IdString() As String
            Return Nothing
        End Function
#End Region


        Public Function CompareTo(ByVal obj As Object) As Integer
            Return Compare(Me, TryCast(obj, EPCTag))
        End Function

        Public Function CompareTo(ByVal other As UndefinedEPCTag) As Integer
            Return Compare(Me, CType(other, EPCEncoding))
        End Function

        Public Overloads Function Equals(ByVal other As UndefinedEPCTag) As Boolean
            Return Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' Shared and typed on EPCEncoding, so it compares with tags of any encoding through
        ''' EPCMemory.Compare.
        ''' </summary>
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function


#Region "Protected and Private Methods"
        ''' <summary>
        ''' Method used by inheriting classes after instantiation to fill in the EPC Tag.
        ''' </summary>
        ''' <param name="NumBits">Length of the EPC Encoding.</param>
        ''' <param name="Gen2PC">Protocol-Control value of the tag.</param>
        ''' <param name="EPCData">EPC Data</param>
        ''' <remarks></remarks>
        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, _
                                    ByVal EPCData As UInt16())
            ' This check runs before InitEPCEncoding, so a PC with a clear NSI toggle bit leaves
            ' the object uninitialised. {0:X4} shows the PC as four hex digits in the message.
            If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then
                Dim msg As String = String.Format( _
                    "Invalid Gen2PC {0:X4} for Non-EPC Tag (NSI bit = 0)", Gen2PC)
                Throw New ArgumentException(msg, "Gen2PC")
            End If

            MyBase.InitEPCEncoding(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return TagEncodingName
            End Get
        End Property

        ''' <summary>
        ''' For subclasses that create the object first and then fill it in with InitNonEPCTag.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

    End Class

End Namespace
