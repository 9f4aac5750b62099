Namespace LLRP
    ''' <summary>
    ''' Response whose body is an LLRPStatus followed by any number of parameters that fill the rest
    ''' of the body.
    ''' </summary>
    Public Class GET_READER_CONFIG_RESPONSE
        Inherits Message

#Region "Constants"

        'Header info
        Protected Friend Const _Name As String = "GET_READER_CONFIG_RESPONSE"
        Protected Friend Const _Type As UInt16 = &HC
#End Region

#Region "Fields"
        'Body fields
        Public LLRPStatus As LLRPStatus
        ''' <summary>
        ''' Created empty by the MessageID constructor. LLRPStatus has no default and stays Nothing
        ''' until it is assigned.
        ''' </summary>
        Public SubParameters As List(Of Parameter)
#End Region
#Region "Constructors"
        'Constructors
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
            Me.SubParameters = New List(Of Parameter)
        End Sub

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

        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                ' The status size plus the parameter sizes. There are no other fixed fields.
                Return Misc.SizeOf(Me.LLRPStatus) + Misc.SizeOf(SubParameters)
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        ''' <summary>
        ''' The status must be parsed first, because the parameter length is worked out from how far
        ''' it moved the reader.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Mark current position
            Dim start As Long = br.Position

            'Parse the body fields
            LLRPStatus = New LLRPStatus(br)

            'Now check for parameters
            Dim BytesParsed As UInt32 = br.Position - start
            ' The status has no fixed length here, so its size is measured from the reader's
            ' movement and subtracted. For example, DataSize 30 with a status that consumed 8
            ' bytes leaves 22 bytes of parameters.
            Dim ParamLength As UInt32 = DataSize - BytesParsed
            Me.SubParameters = ParameterFactory.ParseAll(br, ParamLength)
        End Sub
        ''' <summary>
        ''' The status is written before the parameters because ParseDataFrom expects it first.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Write the body data
            bw.Write(LLRPStatus)

            'Write the SubParameters
            bw.Write(Me.SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "LLRPStatus", LLRPStatus)
            WriteFieldTo(xw, "Parameters", Me.SubParameters)
        End Sub

#End Region
    End Class
End Namespace
