' Defines the reply to the capability query: a status parameter followed by a list of capability
' sub-parameters. Parsing reads the status first and measures how many bytes it consumed. It then
' passes only the remaining body length to ParameterFactory.ParseAll. Encoding and XML output keep
' the same status-then-list order, and DataSize sums both parts so the header length covers them.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class GET_READER_CAPABILITIES_RESPONSE
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "GET_READER_CAPABILITIES_RESPONSE"
    Protected Friend Const _Type As UInt16 = 11

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public LLRPStatus As LLRPStatus
    ''' <summary>
    ''' Initialised empty by the public constructor; after parsing, it holds whatever
    ''' ParameterFactory returned for the remaining bytes.
    ''' </summary>
    Public SubParameters As List(Of Parameter)

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        Me.SubParameters = New List(Of Parameter)()
        Return
    End Sub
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
            ' Must equal the bytes written by EncodeDataInto, since Message adds HeaderSize to it
            ' for the header's length field.
            Return CType(Misc.SizeOf(Me.LLRPStatus) + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt32)
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' The status has its own length, so the stream position before and after it gives the size
        ' it actually took.
        Dim SavedPosition As Int64 = br.Position
        Dim sz As UInt32
        Me.LLRPStatus = New LLRPStatus(br)
        ' For example, with a DataSize of 40 and a status that took 8 bytes, sz is 32, and that is
        ' the byte count given to ParseAll for the sub-parameters.
        sz = DataSize - CType(br.Position - SavedPosition, UInt32)
        Me.SubParameters = ParameterFactory.ParseAll(br, sz)
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(DirectCast(Me.LLRPStatus, Parameter))
        bw.Write(Of Parameter)(Me.SubParameters)
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        Misc.WriteFieldTo(xw, "LLRPStatus", Me.LLRPStatus)
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", Me.SubParameters)
        Return
    End Sub
End Class
End Namespace
