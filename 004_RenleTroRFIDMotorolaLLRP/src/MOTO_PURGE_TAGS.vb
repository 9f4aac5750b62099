Imports System, System.Collections.Generic
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

'/ <summary>
'/ Purge Tags (MOTO_PURGE_TAGS) message
'/ 
'/ Version: 1.7
'/ Diff: September 09, 2008
'/
'/ 3.2.5.19 Purge Tags - Command
'/ This Motorola specific message is used to flush all the tags seen, if PurgeEventListOnly is false.
'/ It can also flush the events in the reader’s Tag Event List if PurgeEventListOnly is true. 
'/ The reader SHALL return a Purge Tags Response message in response to this command. The Purge Tags
'/ message has the following format:
'/ <MOTO_PURGE_TAGS> ::=
''/  MSB (most significant bit) LSB (least significant bit)
'/ 0 1 2 3 4 5 6 7 MSB-- Octet 0--LSB
'/                 MSB-- Octet 1--LSB
'/                 MSB-- Octet 2--LSB
'/                 MSB-- Octet 3--LSB
'/                 MSB-- Octet 4--LSB
'/                 MSB-- Octet 5--LSB
'/                 MSB-- Octet 6--LSB
'/                 MSB-- Octet 7--LSB
'/                 MSB-- Octet 8--LSB
'/  Ver.(1.2) | Mes_Type=MOTO_CUST (1023) | Message Length
'/                    Message ID
'/                   MOTO VID (161) 
'/ |    Custom Msg Subtype = 3 (Purge)    |P|6 Reserved Bits|
'/
'/ Repeat N times
'/     &lt;Parameter&gt;
'/
'/ </summary>
Public Class MOTO_PURGE_TAGS
    Inherits MOTO_CUSTOM_MESSAGE
    Protected Friend Const _Name As String = "MOTO_PURGE_TAGS"
    '/ <summary>
    '/ Message-subtype : 3
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H3
#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    ''' <summary>
    ''' The single-argument constructor leaves PurgeEventListOnly False, the form that flushes
    ''' all seen tags.
    ''' </summary>
    Public Sub New(ByVal MessageID As UInteger, ByVal PurgeEventListOnly As Boolean)
        MyBase.New(MessageID)
        Me.PurgeEventListOnly = PurgeEventListOnly
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        ' The field initializers for Reserved and SubParameters have already run when this
        ' body starts, so anything ParseFrom assigns to them is kept.
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    Public PurgeEventListOnly As Boolean
    ''' <summary>
    ''' Only six bits of this byte reach the wire; the masks in parse and encode enforce that.
    ''' </summary>
    Public Reserved As Byte = &O0

    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public SubParameters As New List(Of Parameter)
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    '/ <summary>
    '/ Returns the byte-size of the custom parameter "data" portion
    '/ </summary>
    '/ <remarks>
    '/ MOTO_LLRP_COMMON.VID : (UInt32) 4 bytes   'Standard UInt32 Size
    '/ MOTO_LLRP_COMMON.Msg_subtype: (Byte) 1 byte   'Standard Byte Size
    '/ Byte: (Byte) 1 byte -> Contains MSB: PurgeEventListOnly 1 bit | 6 Bits: Reserved
    '/ Parameter: 2 bytes -> Contains 6 bit parameter type and 10 bit buffer length
    '/ This parameter is present in the normal LLRP Frame
    '/ </remarks>
    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The flag byte; CUSTOM_MESSAGE adds the VID and subtype. Each sub-parameter adds its
            ' own encoded length, e.g. one 8-byte parameter gives 9.
            Return 1 + SizeOf(Of Parameter)(Me.SubParameters)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        Dim StartPosition As Long
        Dim Data As Byte
        Dim ParamSize As UInteger
        StartPosition = br.Position
        Data = br.ReadByte()
        Me.PurgeEventListOnly = TestBit(Data, &H7) 'Octet 4 00x ... :  Read only MSB
        ' Bits 1 to 6 become Reserved and bit 0 is dropped, so decoding then re-encoding
        ' always writes bit 0 as zero. For example, Data &HFF gives PurgeEventListOnly True
        ' and Reserved 63.
        Me.Reserved = (Data >> &H1) And &O77     'Octet 4 x00 ... :  Ignore the MSB

        ' The remainder is measured from the stream position rather than fixed at one byte, so
        ' it stays right if more fixed fields are read above. For example, CustomDataSize 13
        ' with one byte consumed leaves 12 bytes for sub-parameters.
        ParamSize = CustomDataSize - (br.Position - StartPosition)
        ' This replaces the empty list made by the field initializer.
        Me.SubParameters = ParseParameters(br, ParamSize)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Dim b As Byte
        b = &H0
        SetBit(b, &H7, Me.PurgeEventListOnly)
        ' Reserved is masked to six bits before the shift so it cannot reach bit 7 and flip
        ' PurgeEventListOnly, and cannot overflow CByte. Unmasked, Reserved 64 would shift to
        ' 128 and 128 to 256.
        b = b Or CByte((Me.Reserved And &O77) << &H1)

        ' The flag byte goes first, then the sub-parameters, the same order
        ' ParseCustomDataFrom reads them.
        bw.Write(b)
        bw.Write(Of Parameter)(Me.SubParameters)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, NameOf(PurgeEventListOnly), PurgeEventListOnly)
        ' XML carries Reserved as stored and only the binary form masks it, so a value above
        ' 63 shows in XML but not on the wire.
        WriteFieldTo(xw, NameOf(Reserved), Me.Reserved)
        WriteFieldTo(Of Parameter)(xw, NameOf(SubParameters), Me.SubParameters)
    End Sub
#End Region
End Class

'/ <summary>
'/ Purge Tags Response (MOTO_PURGE_TAGS_RESPONSE) message
'/ Version: 1.7
'/
'/ 3.2.5.20 Purge Tags - Response
'/ This is a Motorola specific response message returned by the reader to the Purge Tags message.
'/ It has no parameters. The Purge Tags Response message has the following format:
'/ <MOTO_PURGE_TAGS_RESPONSE >     ::=
''/  MSB (most significant bit) LSB (least significant bit)
'/ 0 1 2 3 4 5 6 7 MSB-- Octet 0--LSB
'/                 MSB-- Octet 1--LSB
'/                 MSB-- Octet 2--LSB
'/                 MSB-- Octet 3--LSB
'/                 MSB-- Octet 4--LSB
'/                 MSB-- Octet 5--LSB
'/                 MSB-- Octet 6--LSB
'/                 MSB-- Octet 7--LSB
'/                 MSB-- Octet 8--LSB    
'/  Ver.(1.2) | Mes_Type=MOTO_CUST (1023) | Message Length
'/                 Message ID
'/                MOTO VID (161) 
'/ |	   Custom Msg Subtype = 4	     
''/ This parameter is present in the normal LLRP Frame
'/ LLRPStatus LLRPStatus;
'/ </summary>
Public Class MOTO_PURGE_TAGS_RESPONSE
    Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_PURGE_TAGS_RESPONSE"
    '/ <summary>
    '/ Message-subtype : 4 (OXO4: Purge Tags Response)
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H4

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public LLRPStatus As LLRPStatus
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    '/ <summary>
    '/ Returns the byte-size of the custom parameter "data" portion
    '/ </summary>
    '/ <remarks>
    '/ MOTO_LLRP_COMMON.LLRPStatus: (LLRPStatus) Parameter Size
    '/        This parameter is present in the normal LLRP Frame
    '/ </remarks>
    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The custom data is the status parameter alone, with no fixed bytes added.
            Return SizeOf(LLRPStatus)
        End Get
    End Property

    ''' <summary>
    ''' CustomDataSize is not consulted here; the status parameter's own encoding decides how
    ''' many bytes are read.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        Me.LLRPStatus = New LLRPStatus
        Me.LLRPStatus.ParseFrom(br)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' LLRPStatus is still Nothing after New(MessageID), so it must be assigned before
        ' encoding; this call dereferences it.
        Me.LLRPStatus.EncodeInto(bw)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(Of LLRPStatus)(xw, NameOf(LLRPStatus), Me.LLRPStatus)
    End Sub
#End Region
End Class
