Namespace LLRP
    ''' <summary>
    ''' Request with a one-byte flags field (a reset flag plus seven reserved bits) followed by
    ''' sub-parameters that fill the rest of the body.
    ''' </summary>
    Public Class SET_READER_CONFIG
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Name As String = "SET_READER_CONFIG"
        Protected Friend Const _Type As UInt16 = &H3
#End Region

#Region "Enumerations"
#End Region

#Region "Fields"
        'Body fields
        Public ResetToFactoryDefault As Boolean

        '7 dont cares
        Public Reserved As Byte = 0
        ''' <summary>
        ''' Created empty by the public constructors and replaced by ParseDataFrom.
        ''' </summary>
        Public SubParameters As List(Of Parameter)
#End Region
#Region "Constructors"
        'Constructors
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
            Me.SubParameters = New List(Of Parameter)
        End Sub

        Public Sub New(ByVal MessageID As UInt32, ByVal ResetToFactoryDefault As Boolean)
            MyBase.New(MessageID)
            Me.ResetToFactoryDefault = ResetToFactoryDefault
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
                ' One byte holds the reset flag and the reserved bits, and the sub-parameters make
                ' up the rest.
                Return 1US + Misc.SizeOf(SubParameters) 'Existing Parameters
            End Get
        End Property

#End Region
#Region "Abstracted Methods"
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            'Declare Variables
            Dim Buffer As Byte

            'Mark current position
            Dim start As Long = br.Position

            'Parse the body fields
            Buffer = br.ReadByte
            ' The flag comes from bit 7 of the byte. Reserved keeps the other seven bits through
            ' the &H7F mask, so a byte of &H85 gives Reserved 5.
            Me.ResetToFactoryDefault = TestBit(Buffer, 7)
            Me.Reserved = Buffer And &H7F

            Dim BytesParsed As UInt32 = br.Position - start
            ' Only the single fixed byte has been consumed, so DataSize minus 1 is passed on as
            ' parameter bytes.
            Dim ParamLength As UInt32 = DataSize - BytesParsed
            Me.SubParameters = ParameterFactory.ParseAll(br, ParamLength)
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Declare Variables
            Dim Buffer As Byte

            'Write the body data
            Buffer = 0
            ' Buffer starts at 0, so only the flag bit and the masked reserved bits can end up
            ' set.
            SetBit(Buffer, 7, Me.ResetToFactoryDefault)
            ' The mask keeps Reserved out of the top bit. A Reserved value of &HFF contributes
            ' only &H7F, leaving that bit to SetBit.
            Buffer = Buffer Or (Me.Reserved And &H7F)
            bw.Write(Buffer)

            'Write the subparameters
            bw.Write(Me.SubParameters)
        End Sub

        ''' <summary>
        ''' Reserved is shown as the seven-bit value that was parsed or assigned, separately from
        ''' the flag.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "ResetToFactoryDefault", Me.ResetToFactoryDefault)
            WriteFieldTo(xw, "Reserved", Me.Reserved)
            WriteFieldTo(xw, "Parameters", Me.SubParameters)
        End Sub

#End Region
    End Class
End Namespace
