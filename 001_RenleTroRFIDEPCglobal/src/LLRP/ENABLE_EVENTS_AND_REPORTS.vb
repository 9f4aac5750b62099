Namespace LLRP
    ''' <summary>
    ''' Bodiless message. Like the other header-only types, it sends nothing beyond its type code
    ''' and message ID.
    ''' </summary>
    Public Class ENABLE_EVENTS_AND_REPORTS
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Name As String = "ENABLE_EVENTS_AND_REPORTS"
        ''' <summary>
        ''' Type code exposed through the Type property. This is the only value that differs from
        ''' the other empty messages.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = &H40
#End Region

#Region "Fields"
        'Body fields
#End Region
#Region "Constructors"

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Parses from a stream through the inherited ParseFrom. The message ID is read from the
        ''' stream instead of being passed in.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

#End Region
#Region "Abstracted Properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return Me._Type
            End Get
        End Property

        ''' <summary>
        ''' Zero because EncodeDataInto writes nothing. The two must change together if a body field
        ''' is ever added.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Return 0
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'No Body fields to parse
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'No Body fields to write
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            'No Fields to write
        End Sub
#End Region
    End Class
End Namespace
