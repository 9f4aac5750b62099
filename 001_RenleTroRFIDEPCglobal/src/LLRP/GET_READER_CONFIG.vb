Namespace LLRP
    ''' <summary>
    ''' Request with a fixed seven-byte body (AntennaID, RequestedData, GPIPortNum, GPOPortNum)
    ''' followed by a variable list of sub-parameters that fills the rest of the body.
    ''' </summary>
    Public Class GET_READER_CONFIG
        Inherits Message

#Region "Constants"

        'Header info
        Protected Friend Const _Name As String = "GET_READER_CONFIG"
        Protected Friend Const _Type As UInt16 = &H2
#End Region

#Region "Fields"
        'Body fields
        Public AntennaID As UInt16      '16-bit unsigned integer
        ''' <summary>
        ''' Parsed from a single byte, and DataSize counts it as one byte, so encoding must also
        ''' emit exactly one byte for it.
        ''' </summary>
        Public RequestedData As GetReaderConfigRequestedData        '8-bit unsigned integer
        Public GPIPortNum As UInt16     '16-bit unsigned integer
        Public GPOPortNum As UInt16     '16-bit unsigned integer
        ''' <summary>
        ''' Holds any extra parameters. The public constructors start it empty, and ParseDataFrom
        ''' replaces it with whatever the stream holds.
        ''' </summary>
        Public SubParameters As List(Of Parameter)
#End Region
#Region "Constructors"
        'Constructors
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
            Me.SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' Sets every fixed field. SubParameters starts empty for the caller to fill before
        ''' encoding.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32, ByVal AntennaID As UInt16, ByVal RequestedData As GetReaderConfigRequestedData, ByVal GPIPortNum As UInt16, ByVal GPOPortNum As UInt16)
            MyBase.New(MessageID)
            Me.AntennaID = AntennaID
            Me.RequestedData = RequestedData
            Me.GPIPortNum = GPIPortNum
            Me.GPOPortNum = GPOPortNum
            Me.SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' Every field, including SubParameters, is assigned by ParseDataFrom, so nothing is
        ''' initialised here.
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

        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                ' 2 + 1 + 2 + 2 = 7 fixed bytes, plus whatever the sub-parameters add.
                Return 7US + Misc.SizeOf(SubParameters)
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        ''' <summary>
        ''' The field order here must match EncodeDataInto, because the fields carry no tags of
        ''' their own.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Mark current position
            Dim start As Long = br.Position

            'Parse the body fields
            Me.AntennaID = br.ReadUInt16
            Me.RequestedData = br.ReadByte
            Me.GPIPortNum = br.ReadUInt16
            Me.GPOPortNum = br.ReadUInt16

            'Now check for parameters
            Dim BytesParsed As UInt32 = br.Position - start
            ' Whatever the fixed fields did not consume is passed to ParameterFactory as parameter
            ' bytes. For example, DataSize 19 minus 7 bytes parsed leaves 12 bytes of parameters,
            ' and DataSize 7 leaves 0.
            Dim ParamLength As UInt32 = DataSize - BytesParsed
            Me.SubParameters = ParameterFactory.ParseAll(br, ParamLength)
        End Sub
        ''' <summary>
        ''' The write order mirrors ParseDataFrom: antenna, requested data, GPI port, GPO port, then
        ''' parameters.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Write the body data
            bw.Write(Me.AntennaID)
            bw.Write(Me.RequestedData)
            bw.Write(Me.GPIPortNum)
            bw.Write(Me.GPOPortNum)

            'Write the SubParameters
            bw.Write(Me.SubParameters)
        End Sub

        ''' <summary>
        ''' The XML uses the same field order as the binary body, with the parameters listed last.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "AntennaID", Me.AntennaID)
            WriteFieldTo(xw, "RequestedData", Me.RequestedData)
            WriteFieldTo(xw, "GPIPortNum", Me.GPIPortNum)
            WriteFieldTo(xw, "GPOPortNum", Me.GPOPortNum)
            WriteFieldTo(xw, "Parameters", Me.SubParameters)
        End Sub

#End Region
    End Class
End Namespace
