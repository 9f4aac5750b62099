' Defines the version query, a message with an empty body. Only the 10-byte header is encoded, and
' parsing reads nothing after the header. The XML element carries just the Version and ID
' attributes that WriteTo writes.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class GET_SUPPORTED_VERSION
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "GET_SUPPORTED_VERSION"
    ''' <summary>
    ''' Type code checked by ParseHeaderFrom against incoming headers and packed into the first
    ''' header word on encoding.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 46

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        ' Sets the 3-bit version field of the header explicitly; EncodeHeaderInto masks it with
        ' &H7, so values up to 7 survive encoding.
        Me.mVersion = 1
        Return
    End Sub

    ''' <summary>
    ''' The version here comes from the header that is read, not from the value 1 set by the public
    ''' constructor.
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
            ' No body bytes, so Length is HeaderSize alone: 10.
            Return 0
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' Nothing
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' Nothing
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        ' Nothing
        Return
    End Sub
End Class
End Namespace
