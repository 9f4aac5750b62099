Namespace LLRP
    ''' <summary>
    ''' Message whose body is a single LLRPStatus, handled the same way as the response messages
    ''' that carry only a status.
    ''' </summary>
    Public Class ERROR_MESSAGE
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Name As String = "ERROR_MESSAGE"
        Protected Friend Const _Type As UInt16 = &H64
#End Region

#Region "Fields"
        'Body Fields
        Public LLRPStatus As LLRPStatus
#End Region
#Region "Constructors"
        ''' <summary>
        ''' No status is created here. LLRPStatus remains Nothing until it is assigned.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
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

        ''' <summary>
        ''' The whole body is the status, so its size is the body length.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Return Misc.SizeOf(Me.LLRPStatus)
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        ''' <summary>
        ''' DataSize is not consulted. LLRPStatus reads its own extent, so any bytes past the status
        ''' are not consumed by this method.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Parse the body
            Me.LLRPStatus = New LLRPStatus(br)
        End Sub
        ''' <summary>
        ''' Mirrors ParseDataFrom by writing the single status element.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Write the body data
            bw.Write(Me.LLRPStatus)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "LLRPStatus", Me.LLRPStatus)
        End Sub
#End Region
    End Class
End Namespace
