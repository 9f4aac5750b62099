' Defines the capability query: a one-byte selector of the requested data followed by any number
' of optional sub-parameters. Encoding writes the selector byte and then the list. Parsing reads
' the byte and then hands the rest of the declared body length to ParameterFactory.ParseAll. The
' list boundary is therefore derived from the header length rather than from the parameters
' themselves.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class GET_READER_CAPABILITIES
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "GET_READER_CAPABILITIES"
    Protected Friend Const _Type As UInt16 = 1

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public RequestedData As GetReaderCapabilitiesRequestedData
    ''' <summary>
    ''' Created empty by both public constructors so it can be added to and encoded without a null
    ''' check; the parsing constructor replaces it with the list returned by ParameterFactory.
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
    Public Sub New(ByVal MessageID As UInt32, ByVal RequestedData As GetReaderCapabilitiesRequestedData)
        MyBase.New(MessageID)
        Me.RequestedData = RequestedData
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
            ' One byte for RequestedData plus the encoded size of the sub-parameters; if the list
            ' contributes no bytes this is 1 and Length is 11.
            Return CType(1 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt32)
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' Position is recorded before the selector is read so that the bytes consumed can be
        ' subtracted from DataSize.
        Dim SavedPosition As Int64 = br.Position
        Dim sz As UInt32
        Me.RequestedData = br.ReadByte()
        ' Remaining body length for the sub-parameters; for example, a DataSize of 25 leaves 25 -
        ' 1 = 24 bytes for ParseAll.
        sz = DataSize - CType(br.Position - SavedPosition, UInt32)
        Me.SubParameters = ParameterFactory.ParseAll(br, sz)
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' The enum is written as a single byte, matching the single ReadByte on the parse side and
        ' the 1 counted in DataSize.
        bw.Write(CType(Me.RequestedData, Byte))
        bw.Write(Of Parameter)(Me.SubParameters)
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        ' The cast to [Enum] picks the WriteFieldTo overload for enum values.
        Misc.WriteFieldTo(xw, "RequestedData", CType(Me.RequestedData, [Enum]))
        Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", Me.SubParameters)
        Return
    End Sub
End Class
End Namespace
