' Defines the request message that carries one ROSpec parameter and converts it between bytes,
' object and XML. The base Message class runs each path. Encoding writes the 10-byte header and
' then calls EncodeDataInto. Parsing reads and checks the header and then calls ParseDataFrom.
' DataSize must equal exactly the bytes EncodeDataInto writes, because the header's length field
' is computed as HeaderSize plus DataSize.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class ADD_ROSPEC
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "ADD_ROSPEC"
    ''' <summary>
    ''' Type code packed into the low 10 bits of the header's first word; parsing throws when an
    ''' incoming header carries any other code.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 20

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public ROSpec As ROSpec

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        Return
    End Sub
    Public Sub New(ByVal MessageID As UInt32, ByVal ROSpec As ROSpec)
        MyBase.New(MessageID)
        Me.ROSpec = ROSpec
        Return
    End Sub

    ''' <summary>
    ''' Builds the message from a stream: ParseFrom reads and validates the header, then fills
    ''' ROSpec from the body.
    ''' </summary>
    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
        Return
    End Sub

    '*******************************************************************************************
    '*  Public Properties
    '*******************************************************************************************
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type() As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            Return Misc.SizeOf(Me.ROSpec)
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' The body is only the ROSpec parameter, so the declared DataSize is not needed to bound
        ' this read.
        Me.ROSpec = New ROSpec(br)
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' The cast selects the writer overload that takes a Parameter.
        bw.Write(DirectCast(Me.ROSpec, Parameter))
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        Misc.WriteFieldTo(xw, "ROSpec", Me.ROSpec)
        Return
    End Sub
End Class
End Namespace
