Namespace LLRP
    ''' <summary>
    ''' Holds a message of a type that has no dedicated class. Its body is kept as raw bytes so it
    ''' can be shown and written back unchanged.
    ''' </summary>
    Public Class UNKNOWN_MESSAGE
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Name As String = "UNKNOWN"
#End Region

#Region "Fields"
        Protected ReadOnly EncodedType As UInt16

        'Body Fields
        Public Data(500) As Byte
#End Region
#Region "Constructors"
        ''' <summary>
        ''' This is the only constructor, so instances come only from parsing a stream.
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
                Return EncodedType
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                ' Follows the length of Data, which ParseDataFrom sets to the body length read
                ' from the stream.
                Return Misc.SizeOf(Me.Data)
            End Get
        End Property
#End Region
#Region "Abstracted Methods"
        ''' <summary>
        ''' Copies the whole body without interpreting it, reading exactly DataSize bytes into a new
        ''' array.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Parse the body
            Me.Data = br.ReadByteArray(DataSize)
        End Sub
        ''' <summary>
        ''' Writes the stored bytes back as they are, so re-encoding reproduces the parsed body.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Write the body data
            bw.Write(Me.Data)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "Data", Me.Data)
        End Sub
#End Region
    End Class
End Namespace
