' Provides the common frame for every message class: a 10-byte header made of a packed type word,
' a 32-bit total length and a 32-bit message ID, followed by a body defined by subclasses.
' Encoding writes the header and then calls EncodeDataInto. Parsing reads and validates the
' header, derives the body length and calls ParseDataFrom. XML output wraps WriteFieldsTo in an
' element named after the message. The header length is never stored but recomputed from DataSize,
' so each subclass must keep DataSize equal to what it writes.
Imports System.Xml

#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
<RenleTro.Diagnostics.DebuggerDisplayAttribute("{ToString(),nq}")> _
<CLSCompliant(False)> _
Public MustInherit Class Message
    '***************************************************************************************************************************************************
    '*  Header (Message Envelope)
    '***************************************************************************************************************************************************
    Public Const DefaultVersion As Byte = 1
    ''' <summary>
    ''' Two bytes of type word, four of length and four of message ID.
    ''' </summary>
    Public Const HeaderSize As UInt32 = 10
    Protected mReserved As Byte = 0
    Protected mVersion As Byte = DefaultVersion
    Protected mMessageID As UInt32 = 0
    Protected Shared mTraceEnabled As Boolean

    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Type() As UInt16
    Public MustOverride ReadOnly Property DataSize() As UInt32
    Protected MustOverride Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
    Protected MustOverride Sub EncodeDataInto(ByVal bw As BinaryWriter)
    Protected MustOverride Sub WriteFieldsTo(ByVal xw As XmlWriter)

    Public Sub New(ByVal MessageID As UInt32)
        Me.New()
        mMessageID = MessageID
    End Sub

    ''' <summary>
    ''' Runs implicitly for the subclass constructors that parse from a stream, which then fill the
    ''' header fields from the data.
    ''' </summary>
    Protected Sub New()
        ' Nothing
    End Sub

    '*******************************************************************************************
    '*  Public Properties
    '*******************************************************************************************
    Public ReadOnly Property Version() As Byte
        Get
            Return mVersion
        End Get
    End Property
    Public ReadOnly Property Length() As UInt32
        Get
            ' Recomputed on each call from DataSize, so after parsing it reflects the current
            ' fields rather than the length read from the stream.
            Return HeaderSize + DataSize
        End Get
    End Property
    Public Property MessageID() As UInt32
        Get
            Return mMessageID
        End Get
        Set(ByVal value As UInt32)
            mMessageID = value
        End Set
    End Property
    Public ReadOnly Property IsNotification() As Boolean
        Get
            ' Compares this message's type code with the constants of the report, keepalive and
            ' reader-event classes; any other type yields False.
            Return Type = RO_ACCESS_REPORT._Type OrElse Type = KEEPALIVE._Type OrElse Type = READER_EVENT_NOTIFICATION._Type
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************
    Public Sub ParseFrom(ByVal br As BinaryReader)
        ' The header must be read first, because the body length handed to ParseDataFrom is the
        ' header's total length minus the 10 header bytes.
        Dim MsgLength As UInt32
        Dim DataLength As UInt32
        Me.ParseHeaderFrom(br, MsgLength)
        DataLength = MsgLength - HeaderSize
        Me.ParseDataFrom(br, DataLength)
    End Sub


    Public Function Encode() As Byte()
        Dim bw As New BinaryWriter
        Me.EncodeInto(bw)
        Return bw.GetData()
    End Function


    Public Sub EncodeInto(ByVal bw As BinaryWriter)
        ' Header before body; the header already holds the length, which is taken from DataSize
        ' before any body byte is written.
        Me.EncodeHeaderInto(bw)
        Me.EncodeDataInto(bw)
    End Sub

    Public Function GetXml() As String
        Dim sb As New System.Text.StringBuilder
        Dim xw As XmlWriter
        Dim xs As New XmlWriterSettings
        xs.Encoding = System.Text.UTF8Encoding.UTF8
        xs.Indent = True
        ' A plain StringWriter reports UTF-16, so this wrapper makes the writer report UTF-8 and
        ' the XML declaration names UTF-8 to match.
        Dim utf8wr As New EncodingStringWriter(sb, System.Text.Encoding.UTF8)
        xw = XmlWriter.Create(utf8wr, xs)
        Me.WriteTo(xw)
        ' Closing flushes the XmlWriter into the StringBuilder before its text is read.
        xw.Close()
        Return sb.ToString()
    End Function

    Public Sub WriteTo(ByVal xw As XmlWriter)
        xw.WriteStartElement(Me.Name)
        xw.WriteAttributeString("Version", Me.Version.ToString())
        xw.WriteAttributeString("ID", Me.MessageID.ToString())
        Me.WriteFieldsTo(xw)
        xw.WriteEndElement()
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0} [Version={1}, Type={2}, Length={3}, ID={4}]", Me.Name, Me.Version, Me.Type, Me.Length, Me.MessageID)
    End Function

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef MsgLength As UInt32)
        Dim Length As UInt32
        Dim MessageID As UInt32
        Dim Reserved As Byte
        Dim Word0 As UInt16
        Dim Type As UInt16
        Dim Version As Byte
        Dim BytesRemaining As Int64
        ' Measured before any header byte is consumed, so it is compared below against the whole
        ' message length, header included.
        BytesRemaining = br.BytesRemaining
        If BytesRemaining < HeaderSize Then
            Throw New Exception
        End If
        Word0 = br.ReadUInt16()
        ' Reserved
        Reserved = ((Word0 >> 13) And &H7)
        If Reserved <> 0 Then
            Dim sMsg As String = String.Format("Header: Invalid {0:D}. Expected {1:D}", Reserved, 0)
            Throw New Exception(sMsg)
        End If
        ' The version is kept as read, without being compared to DefaultVersion.
        Version = ((Word0 >> 10) And &H7)
        Type = ((Word0 >> 0) And &H3FF)
        If Type <> Me.Type Then
            Dim sMsg As String = String.Format("Header: Invalid {0:D}. Expected {1:D}", Type, Me.Type)
            Throw New Exception(sMsg)
        End If
        ' The length covers the header and body together.
        Length = br.ReadUInt32()
        If BytesRemaining < Length Then
            Dim sMsg As String = String.Format("Header: Invalid length {1:D}. Remaining bytes {0:D}", BytesRemaining, Length)
            Throw New Exception(sMsg)
        End If
        MessageID = br.ReadUInt32()
        ' Instance fields are updated only after every check has passed, so a failed parse leaves
        ' them unchanged.
        Me.mReserved = Reserved
        Me.mVersion = Version
        Me.mMessageID = MessageID
        MsgLength = Length
        Return
    End Sub

    Protected Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
        Dim Word0 As UInt16 = 0
        ' Each field is masked to its bit width before shifting, so out-of-range values cannot
        ' spill into neighbouring fields; version 1 and type 20 encode as &H0414.
        Word0 = Word0 Or ((Me.mReserved And &H7) << 13)
        Word0 = Word0 Or ((Me.mVersion And &H7) << 10)
        Word0 = Word0 Or ((Me.Type And &H3FF) << 0)
        bw.Write(Word0)
        ' Length is computed here through DataSize, before EncodeDataInto runs.
        bw.Write(Me.Length)
        bw.Write(Me.mMessageID)
    End Sub

    Protected Friend Shared Function PeekMessageType(ByVal br As BinaryReader) As UInt16
        Dim Word0 As UInt16 = br.PeekUInt16()
        ' Only the low 10 bits form the type; the reserved and version bits are discarded.
        Dim Type As UInt16 = ((Word0 And &H3FF) >> 0)
        Return Type
    End Function

    Protected Friend Shared Sub PeekMessageInfo(ByVal br As BinaryReader, ByRef Reserved As Byte, ByRef Version As Byte, ByRef Type As UInt16, ByRef Length As UInt32, ByRef MessageID As UInt32)
        If br.BytesRemaining < HeaderSize Then
            Throw New Exception
        End If
        Dim Word0 As UInt16
        ' The position is saved so the header can be read and the stream put back where it was,
        ' leaving the header for a later full parse.
        Dim SavedOffset As Int64 = br.Position()
        Word0 = br.ReadUInt16()
        ' Reserved
        Reserved = ((Word0 >> 13) And &H7)
        ' Version
        Version = ((Word0 >> 10) And &H7)
        ' Type
        Type = ((Word0 >> 0) And &H3FF)
        ' Length
        Length = br.ReadUInt32()
        ' MessageID
        MessageID = br.ReadUInt32()
        ' Reset Stream
        br.Position() = SavedOffset
    End Sub

    ''' <summary>
    ''' Passes straight to ParameterFactory.ParseAll.
    ''' </summary>
    Protected Friend Shared Function ParseParameters(ByVal br As BinaryReader, ByVal Count As Int64) As List(Of Parameter)
        Return ParameterFactory.ParseAll(br, Count)
    End Function

    Private NotInheritable Class EncodingStringWriter
        Inherits System.IO.StringWriter
        Private mEncoding As System.Text.Encoding

        Public Sub New(ByVal sb As System.Text.StringBuilder, ByVal enc As System.Text.Encoding)
            MyBase.New(sb)
            mEncoding = enc
        End Sub

        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return mEncoding
            End Get
        End Property
    End Class

End Class
End Namespace
