' Represents tag memory whose protocol-control word marks it as non-EPC, built on EPCEncoding
' rather than EPCTag. Constructors either take a protocol-control word as given or encode one with
' Functions.EncodeProtocolControl from a word count, True and an AFI byte. They then pass it to
' the base constructor together with the data words. Subclasses use the protected parameterless
' constructor followed by InitNonEPCTag, which rejects a PC whose NSI toggle bit is clear before
' it initializes memory. No encoding, ID or URI text is produced.
Namespace TDS
<CLSCompliant(False)> _
Public Class NonEPCTag
    Inherits EPCEncoding

#Region "Constructors"
    Public Sub New(ByVal EPCMem As EPCMemory)
        MyBase.New(EPCMem.ProtocolControl, EPCMem.GetEPCData)
    End Sub

    Public Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        MyBase.New(Gen2PC, EPCData)
    End Sub

    Public Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        MyBase.New(NumBits, Gen2PC, EPCData)
    End Sub

    Public Sub New(ByVal NumWords As Integer, ByVal AFI As Byte, ByVal EPCData() As UShort)
        MyBase.New(Functions.EncodeProtocolControl(NumWords, True, AFI), EPCData)
    End Sub

    Public Sub New(ByVal AFI As Byte, ByVal EPCData() As UShort)
        ' The word count encoded into the PC is EPCData.Length, so the PC matches the array
        ' supplied.
        MyBase.New(Functions.EncodeProtocolControl(EPCData.Length, True, AFI), EPCData)
    End Sub

    Public Sub New(ByVal NumWords As Integer, ByVal AFI As Byte)
        ' Creates the data array of NumWords words itself with CreateEPCDataArray.
        MyBase.New(Functions.EncodeProtocolControl(NumWords, True, AFI), CreateEPCDataArray(NumWords))
    End Sub

    Protected Sub New()
        'This default constructor is used by custom non-epc tags
        MyBase.New()
    End Sub
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property UriTagPrefix() As String
        Get
            Return Nothing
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
        Return Compare(Me, TryCast(obj, EPCTag))
    End Function

    Public Overloads Function CompareTo(ByVal other As UndefinedEPCTag) As Integer
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As UndefinedEPCTag) As Boolean
        Return Compare(Me, other) = ReturnValueEquals
    End Function

    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' The check runs before InitEPCEncoding, so a clear NSI toggle bit throws ArgumentException
    ''' and leaves memory uninitialized.
    ''' </summary>
    Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        'Initializes a NonEPCTag while enforcing non-epc tag specifics

        'Perform the following validations
        'The NSIBit in Gen2PC is true
        If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
            ' {0:X} prints the whole PC word in hexadecimal, not just the toggle bit.
            Dim message As String = String.Format("NSI toggle bit in Gen2PC is {0:X}. This is not a valid NonEPC tag", Gen2PC)
            Throw New ArgumentException(message, "Gen2PC")
        End If

        MyBase.InitEPCEncoding(NumBits, Gen2PC, EPCData) 'Initialize the underlying data due to our input
    End Sub
#End Region

#Region "Shadows Methods"
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingSchemeStr
        End Get
    End Property

#End Region

#Region "Constants"
    Private Const EncodingSchemeStr As String = "nonEPC"
#End Region

End Class
End Namespace
