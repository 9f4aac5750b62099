Namespace LLRP
    ''' <summary>
    ''' Base for vendor-specific messages that share one type code. The body starts with a 4-byte
    ''' vendor identifier and a 1-byte subtype, written by this class, followed by subclass data
    ''' whose length the subclass reports through CustomDataSize.
    ''' </summary>
    Public MustInherit Class CUSTOM_MESSAGE
        Inherits Message

#Region "Constants"
        'Header info
        Protected Friend Const _Type As UInt16 = &H3FF

        'Fixed fields
        Protected Friend Const _FixedDataSize As UInt16 = 5
#End Region

#Region "Methods"
        ''' <summary>
        ''' Reads the vendor identifier and subtype of a message whose header starts at the reader's
        ''' position, without consuming anything. It skips a 16-bit field, the 32-bit length and the
        ''' 32-bit message ID, reads the vendor identifier at offset 10 and the subtype at offset
        ''' 14, then rewinds. A caller can use this to choose a subclass before doing the real
        ''' parse.
        ''' </summary>
        Public Shared Sub PeekCustomMessageInfo(ByVal br As BinaryReader, ByRef VendorIdentifier As UInt32, ByRef MessageSubtype As Byte)
            'Peek at the minimum info needed to create an entry
            Dim start As Long = br.Position
            Dim tmp16 As UInt16
            Dim tmp32 As UInt32

            ' These header fields are read only to move the position forward. Their values are
            ' thrown away.
            tmp16 = br.ReadUInt16
            tmp32 = br.ReadUInt32 'Length
            tmp32 = br.ReadUInt32 'MessageID
            VendorIdentifier = br.ReadUInt32
            MessageSubtype = br.ReadByte

            ' Rewinding puts the reader back at the header, so the full parse that follows starts
            ' from the beginning.
            br.Position = start
        End Sub

        Public Overrides Function ToString() As String
            ' Adds the two vendor fields to the base description so custom messages can be told
            ' apart in logs.
            Return MyBase.ToString + String.Format(" - [VendorIdentifier={0}, MessageSubtype={1}]", VendorIdentifier, MessageSubtype)
        End Function
#End Region

#Region "Child Properties"
        Public MustOverride ReadOnly Property VendorIdentifier() As UInt32
        Public MustOverride ReadOnly Property MessageSubtype() As Byte
        Public MustOverride ReadOnly Property CustomDataSize() As UInt16
        Public MustOverride ReadOnly Property VendorName() As String
        Public MustOverride ReadOnly Property [Namespace]() As String
#End Region

#Region "Child Methods"
        Protected MustOverride Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt32)
        Protected MustOverride Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Protected MustOverride Sub WriteCustomFieldsTo(ByVal xw As System.Xml.XmlWriter)
#End Region

#Region "Constructors"
        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Parameterless form for subclasses that fill the instance by parsing instead of from a
        ''' message ID.
        ''' </summary>
        Protected Friend Sub New()
            MyBase.New()
        End Sub
#End Region

#Region "Abstracted Properties"
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return Me._Type
            End Get
        End Property

        ''' <summary>
        ''' Five fixed bytes (vendor identifier plus subtype) plus the subclass payload. For
        ''' example, a CustomDataSize of 12 gives a DataSize of 17.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Return Me._FixedDataSize + CustomDataSize
            End Get
        End Property

#End Region

#Region "Abstracted Methods"
        ''' <summary>
        ''' Shared helper for subclasses whose custom data contains a status.
        ''' </summary>
        Protected Shared Function ParseLLRPStatus(ByVal br As BinaryReader) As LLRPStatus
            Return New LLRPStatus(br)
        End Function

        ''' <summary>
        ''' The order is fixed: vendor identifier, subtype, then subclass data, matching the offsets
        ''' PeekCustomMessageInfo reads. This class does not override ParseDataFrom, so reading
        ''' these fields back is left to each subclass.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            'Encode the VSC
            bw.Write(Me.VendorIdentifier)
            bw.Write(Me.MessageSubtype)

            'Encode child classes custom fields
            EncodeCustomDataInto(bw)
        End Sub

        ''' <summary>
        ''' The vendor fields come before the subclass fields in the XML as well, in the same order
        ''' as the binary form.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            xw.WriteElementString("VendorID", VendorIdentifier.ToString)
            xw.WriteElementString("MessageSubtype", MessageSubtype.ToString)

            'Have the child class write its fields now
            WriteCustomFieldsTo(xw)
        End Sub
#End Region
    End Class
End Namespace
