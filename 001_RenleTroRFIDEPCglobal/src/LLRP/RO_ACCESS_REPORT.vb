Namespace LLRP
    ''' <summary>
    ''' Report whose body has no fixed fields. It is a sequence of parameters split into three typed
    ''' groups: tag reports, RF survey reports and custom parameters.
    ''' </summary>
    Public Class RO_ACCESS_REPORT
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Name As String = "RO_ACCESS_REPORT"
        Protected Friend Const _Type As UInt16 = &H3D
#End Region

#Region "Fields"
        'Body fields
        Public TagReportData As List(Of TagReportData)
        ''' <summary>
        ''' The groups are kept separate. Encoding writes them in declaration order, and parsing
        ''' splits them back in that same order.
        ''' </summary>
        Public RFSurveyReportData As List(Of RFSurveyReportData)
        Public CustomParameters As List(Of CustomParameter)
#End Region
#Region "Constructors"

        ''' <summary>
        ''' All three lists start empty, so DataSize and encoding work on a freshly built report.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
            Me.TagReportData = New List(Of TagReportData)
            Me.RFSurveyReportData = New List(Of RFSurveyReportData)
            Me.CustomParameters = New List(Of CustomParameter)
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
                ' The sum over all three lists, since the parameters make up the whole body.
                Return Misc.SizeOf(Me.TagReportData) + Misc.SizeOf(Me.RFSurveyReportData) + Misc.SizeOf(Me.CustomParameters)
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Parse the body
            Dim BytesToParse As UInt32 = DataSize
            Dim Parameters As List(Of Parameter)
            Dim x As Integer

            'Now check for parameters
            Parameters = ParameterFactory.ParseAll(br, BytesToParse)

            'Retrieve each specific parameter
            x = 0
            ' x is the index in Parameters where the next group starts. Each call is given x, and
            ' x then advances by the number taken, so the next group begins after it. For example,
            ' with 3 tag reports and 1 RF survey, tags start at 0, the survey at 3 and custom
            ' parameters at 4.
            Me.TagReportData = AddParameters(Of TagReportData)(Parameters, x, 0, Integer.MaxValue)
            x += Me.TagReportData.Count
            Me.RFSurveyReportData = AddParameters(Of RFSurveyReportData)(Parameters, x, 0, Integer.MaxValue)
            x += Me.RFSurveyReportData.Count
            Me.CustomParameters = AddParameters(Of CustomParameter)(Parameters, x, 0, Integer.MaxValue)
        End Sub
        ''' <summary>
        ''' The order tag reports, RF surveys, custom parameters must stay the same as the grouping
        ''' in ParseDataFrom.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Write the body data
            bw.Write(Me.TagReportData)
            bw.Write(Me.RFSurveyReportData)
            bw.Write(Me.CustomParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "TagReportData", Me.TagReportData)
            WriteFieldTo(xw, "RFSurveyReportData", Me.RFSurveyReportData)
            WriteFieldTo(xw, "CustomParameters", CustomParameters)
        End Sub
#End Region
    End Class
End Namespace
