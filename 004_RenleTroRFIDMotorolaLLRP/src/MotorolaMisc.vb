' Defines vendor-specific custom LLRP parameters, plus the byte-sized enums that their fields and
' related messages use. Each parameter class pairs a fixed subtype number and name with three
' overrides. ParseCustomDataFrom reads the fields from a BinaryReader, EncodeCustomDataInto writes
' them back in the same order and widths, and WriteCustomFieldsTo emits them as named XML fields.
' CustomDataSize reports how many bytes EncodeCustomDataInto writes, so it must be changed
' whenever a field is added, removed or resized. Flag bytes are packed with SetBit and unpacked
' with TestBit, and their spare bits are kept in a Reserved field so that a parse followed by an
' encode writes them back unchanged.
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

''' <summary>
''' Version 0.18 section 3.5
''' </summary>
Public Class MotoTagEventEntry
    Inherits MotoCustomParameter

    ''' <summary>
    ''' Each class in this file uses a distinct subtype: 124, 400 and 450 to 454.
    ''' </summary>
    Protected Friend Const _Name As String = "MotoTagEventEntry"
    Protected Friend Const _ParameterSubtype As UInteger = 124

    Public EventType As MotoEventType
    ''' <summary>
    ''' Microseconds is written as a full 8-byte value, which with the 1-byte EventType gives the 9
    ''' that CustomDataSize returns.
    ''' </summary>
    Public Microseconds As ULong

#Region "Constructors"
    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoTagEventEntry._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoTagEventEntry._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            Return 9
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        ' The event byte comes first, as in EncodeCustomDataInto. CType does not check the value,
        ' so a byte outside MotoEventType's four members still becomes an enum value.
        Me.EventType = CType(br.ReadByte(), MotoEventType)
        Me.Microseconds = br.ReadUInt64()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(CType(Me.EventType, Byte))
        bw.Write(Me.Microseconds)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "EventType", Me.EventType)
        WriteFieldTo(xw, "Microseconds", Me.Microseconds)
    End Sub

End Class

Public Enum MotoRequestedCapabilities As Byte
    All_Capabilities = 0
    General_Capabilities = 1
    Autonomous_Mode_Capabilities = 2
    Tag_Event_Generation_Capabilities = 3
    Filtering_Capabilities = 4
    Persistence_Capabilities = 5
    C1G2_V1_2_Capabilities = 6
End Enum

Public Class MotoC1G2LLRPCapabilities
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2LLRPCapabilities"
    Protected Friend Const _ParameterSubtype As UInteger = 400

    Public Version As UInteger
    Public CanSupportBlockPermaLock As Boolean
    Public CanSupportTagRecommissioning As Boolean
    Public CanSupportWritingUserMemoryIndicatorBit As Boolean
    Public CanSupportNXPCustomCommands As Boolean
    Public CanSupportFujitsuCustomCommands As Boolean

    ''' <summary>
    ''' Reserved holds bits 2 to 0 of the flag byte, which no capability flag uses. Parsing fills it
    ''' and encoding writes it back, so those bits survive a binary round trip. It is not written to
    ''' XML.
    ''' </summary>
    Public Reserved As Byte

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' This constructor sets only the five flags. Version and Reserved stay 0, so bits 2 to 0 of
    ''' the encoded flag byte are clear.
    ''' </summary>
    Public Sub New( _
        ByVal CanSupportBlockPermaLock As Boolean, _
        ByVal CanSupportTagRecommissioning As Boolean, _
        ByVal CanSupportWritingUserMemoryIndicatorBit As Boolean, _
        ByVal CanSupportNXPCustomCommands As Boolean, _
        ByVal CanSupportFujitsuCustomCommands As Boolean _
        )
        Me.CanSupportBlockPermaLock = CanSupportBlockPermaLock
        Me.CanSupportTagRecommissioning = CanSupportTagRecommissioning
        Me.CanSupportWritingUserMemoryIndicatorBit = CanSupportWritingUserMemoryIndicatorBit
        Me.CanSupportNXPCustomCommands = CanSupportNXPCustomCommands
        Me.CanSupportFujitsuCustomCommands = CanSupportFujitsuCustomCommands
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2LLRPCapabilities._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2LLRPCapabilities._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' Version takes 4 bytes and the flag byte 1, giving 5.
            Return 5
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.Version = br.ReadUInt32()
        Dim B As Byte = br.ReadByte()
        Me.CanSupportBlockPermaLock = TestBit(B, 7)
        Me.CanSupportTagRecommissioning = TestBit(B, 6)
        Me.CanSupportWritingUserMemoryIndicatorBit = TestBit(B, 5)
        Me.CanSupportNXPCustomCommands = TestBit(B, 4)
        Me.CanSupportFujitsuCustomCommands = TestBit(B, 3)
        ' The &H7 mask keeps only bits 2 to 0 for Reserved; for example, B = &HA5 gives Reserved =
        ' 5, while bits 7 to 3 feed the five flags tested above.
        Me.Reserved = CType((B And &H7), Byte)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.Version)
        ' Starting from 0 means the only bits set are those of flags that are True and the masked
        ' Reserved bits.
        Dim B As Byte = 0
        SetBit(B, 7, Me.CanSupportBlockPermaLock)
        SetBit(B, 6, Me.CanSupportTagRecommissioning)
        SetBit(B, 5, Me.CanSupportWritingUserMemoryIndicatorBit)
        SetBit(B, 4, Me.CanSupportNXPCustomCommands)
        SetBit(B, 3, Me.CanSupportFujitsuCustomCommands)
        ' The &H7 mask stops Reserved from touching the flag bits: a Reserved of &HFF contributes
        ' only &H07.
        B = B Or (Me.Reserved And &H7)
        bw.Write(B)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "Version", Me.Version)
        WriteFieldTo(xw, "CanSupportBlockPermaLock", Me.CanSupportBlockPermaLock)
        WriteFieldTo(xw, "CanSupportTagRecommissioning", Me.CanSupportTagRecommissioning)
        WriteFieldTo(xw, "CanSupportWritingUserMemoryIndicatorBit", Me.CanSupportWritingUserMemoryIndicatorBit)
        WriteFieldTo(xw, "CanSupportNXPCustomCommands", Me.CanSupportNXPCustomCommands)
        WriteFieldTo(xw, "CanSupportFujitsuCustomCommands", Me.CanSupportFujitsuCustomCommands)
    End Sub

End Class

''' <summary>
''' Version 0.18 section 3.5
''' </summary>
Public Class MotoC1G2ExtendedPC
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2ExtendedPC"
    Protected Friend Const _ParameterSubtype As UInteger = 450

    ''' <summary>
    ''' XPC1 and XPC2 are two 16-bit words, read and written in this order, which is why
    ''' CustomDataSize is 4.
    ''' </summary>
    Public XPC1 As UShort
    Public XPC2 As UShort

#Region "Constructors"
    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2ExtendedPC._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2ExtendedPC._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            Return 4
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.XPC1 = br.ReadUInt16()
        Me.XPC2 = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.XPC1)
        bw.Write(Me.XPC2)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "XPC1", Me.XPC1)
        WriteFieldTo(xw, "XPC2", Me.XPC2)
    End Sub

End Class

''' <summary>
''' Version 0.18 section 4.3
''' </summary>
Public Class MotoC1G2Recommission
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2Recommission"
    Protected Friend Const _ParameterSubtype As UInteger = 451

    Public OpSpecID As UShort
    ''' <summary>
    ''' KillPassword is declared as UInt32, while the constructor takes a UInteger; in Visual Basic
    ''' these are the same type.
    ''' </summary>
    Public KillPassword As UInt32
    Public Operation As MotoC1G2RecommissionOperationType

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New( _
        ByVal OpSpecID As UShort, _
        ByVal KillPassword As UInteger, _
        ByVal Operation As MotoC1G2RecommissionOperationType _
        )
        Me.OpSpecID = OpSpecID
        Me.KillPassword = KillPassword
        Me.Operation = Operation
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2Recommission._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2Recommission._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' OpSpecID (2 bytes), KillPassword (4) and Operation (1) give 7, in the order that
            ' both the parse and encode methods use.
            Return 7
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.OpSpecID = br.ReadUInt16()
        Me.KillPassword = br.ReadUInt32()
        ' An Operation byte with no matching member is still accepted, because CType does not
        ' validate enum values.
        Me.Operation = CType(br.ReadByte(), MotoC1G2RecommissionOperationType)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.OpSpecID)
        bw.Write(Me.KillPassword)
        bw.Write(CType(Me.Operation, Byte))
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
        WriteFieldTo(xw, "KillPassword", Me.KillPassword)
        WriteFieldTo(xw, "Operation", Me.Operation)
    End Sub

End Class

''' <summary>
''' Each combined member equals the Or of the members it names: Functions_1_And_4 is 1 Or 4 = 5, and
''' Functions_2_And_4 is 2 Or 4 = 6. Same_As_2 (3) and Same_As_6 (7) are 2 and 6 with bit 1 added.
''' This is not a Flags enum, so no other combinations have names.
''' </summary>
Public Enum MotoC1G2RecommissionOperationType As Byte
    Recommission_Undoing_And_Disabling_Block_Permalock_Functions = 1
    Recommission_Disabling_User_Memory = 2
    Same_As_2 = 3
    Recommission_Unlocking_Memory_And_Making_Kill_And_Access_Passwords_Permanently_Unreadable = 4
    Functions_1_And_4 = 5
    Functions_2_And_4 = 6
    Same_As_6 = 7
End Enum

''' <summary>
''' Version 0.18 section 4.4
''' </summary>
Public Class MotoC1G2RecommissionOpSpecResult
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2RecommissionOpSpecResult"
    Protected Friend Const _ParameterSubtype As UInteger = 452

    Public Result As MotoC1G2RecommissionOpSpecResultType
    Public OpSpecID As UShort

#Region "Constructors"
    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2RecommissionOpSpecResult._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2RecommissionOpSpecResult._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' Result (1 byte) plus OpSpecID (2) gives 3. Result comes before OpSpecID here,
            ' whereas MotoC1G2Recommission starts with OpSpecID, so field order must be kept per
            ' class.
            Return 3
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.Result = CType(br.ReadByte(), MotoC1G2RecommissionOpSpecResultType)
        Me.OpSpecID = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(CType(Me.Result, Byte))
        bw.Write(Me.OpSpecID)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "Result", Me.Result)
        WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
    End Sub

End Class

''' <summary>
''' Result codes are carried as a single byte, with 0 meaning success.
''' </summary>
Public Enum MotoC1G2RecommissionOpSpecResultType As Byte
    Success = 0
    Zero_Kill_Password_Error = 1
    Insufficient_Power_To_Perform_Kill_Operation = 2
    Non_Specific_Tag_Error = 3
    No_Response_From_Tag = 4
    Non_Specific_Reader_Error = 5
End Enum

''' <summary>
''' Version 0.18 section 4.5
''' </summary>
Public Class MotoC1G2BlockPermalock
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2BlockPermalock"
    Protected Friend Const _ParameterSubtype As UInteger = 453

    Public OpSpecID As UShort
    Public AccessPassword As UInteger
    Public MemoryBank As C1G2MemoryBank
    Public ReadLock As Boolean
    Public Reserved As Byte
    Public BlockPointer As UShort
    Public ReadBlockRange As UShort
    ''' <summary>
    ''' Mask is a variable-length list. Its encoded size comes from SizeOf and is added to the 11
    ''' fixed bytes in CustomDataSize.
    ''' </summary>
    Public Mask As List(Of UShort)

#Region "Constructors"
    Public Sub New()
        ' Starting with an empty list means that a new instance hands SizeOf and the writer a list
        ' object rather than Nothing.
        Mask = New List(Of UShort)
    End Sub

    Public Sub New( _
        ByVal OpSpecID As UShort, _
        ByVal AccessPassword As UInteger, _
        ByVal MemoryBank As C1G2MemoryBank, _
        ByVal ReadLock As Boolean, _
        ByVal BlockPointer As UShort, _
        ByVal ReadBlockRange As UShort, _
        ByVal Mask As List(Of UShort) _
        )
        Me.OpSpecID = OpSpecID
        Me.AccessPassword = AccessPassword
        Me.MemoryBank = MemoryBank
        Me.ReadLock = ReadLock
        Me.BlockPointer = BlockPointer
        Me.ReadBlockRange = ReadBlockRange
        ' The caller's list object itself is stored, not a copy, so later changes the caller makes
        ' to that list change what this parameter encodes.
        Me.Mask = Mask
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2BlockPermalock._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2BlockPermalock._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' The fixed part is OpSpecID 2 + AccessPassword 4 + packed byte 1 + BlockPointer 2 +
            ' ReadBlockRange 2 = 11; Mask adds whatever SizeOf reports for it.
            Return 11 + SizeOf(Me.Mask)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.OpSpecID = br.ReadUInt16()
        Me.AccessPassword = br.ReadUInt32()
        Dim B As Byte = br.ReadByte()
        ' The packed byte holds MemoryBank in bits 7 to 6, ReadLock in bit 5 and Reserved in bits
        ' 4 to 0. For example, B = &HA3 gives MemoryBank 2 (&HA3 >> 6) and Reserved 3 (&HA3 And
        ' &H1F).
        Me.MemoryBank = CType((B >> 6) And &H3, C1G2MemoryBank)
        Me.ReadLock = TestBit(B, 5)
        Me.Reserved = CType((B And &H1F), Byte)
        Me.BlockPointer = br.ReadUInt16()
        Me.ReadBlockRange = br.ReadUInt16()
        ' Mask is read last, matching its place after the 11 fixed bytes in EncodeCustomDataInto;
        ' ReadListOfUInt16 decides how many values it takes.
        Me.Mask = br.ReadListOfUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.OpSpecID)
        bw.Write(Me.AccessPassword)
        Dim B As Byte = 0
        ' Shift binds more tightly than Or, so the masked bank value lands in bits 7 to 6: bank 2
        ' becomes &H80. The &H3 mask drops any higher bits, so a bank value of 5 would be encoded
        ' as 1, which is &H40.
        B = B Or CType(CType(Me.MemoryBank, Integer) And &H3, Byte) << 6
        SetBit(B, 5, Me.ReadLock)
        ' The &H1F mask keeps Reserved in bits 4 to 0, so it cannot overwrite ReadLock or the bank
        ' bits.
        B = B Or (Me.Reserved And &H1F)
        bw.Write(B)
        bw.Write(Me.BlockPointer)
        bw.Write(Me.ReadBlockRange)
        bw.Write(Me.Mask)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
        WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
        WriteFieldTo(xw, "MemoryBank", Me.MemoryBank)
        WriteFieldTo(xw, "ReadLock", Me.ReadLock)
        WriteFieldTo(xw, "BlockPointer", Me.BlockPointer)
        WriteFieldTo(xw, "ReadBlockRange", Me.ReadBlockRange)
        WriteFieldTo(xw, "Mask", Me.Mask, Nothing)
    End Sub

End Class

''' <summary>
''' Version 0.18 section 4.6
''' </summary>
Public Class MotoC1G2BlockPermalockOpSpecResult
    Inherits MotoCustomParameter

    Protected Friend Const _Name As String = "MotoC1G2BlockPermalockOpSpecResult"
    Protected Friend Const _ParameterSubtype As UInteger = 454

    Public Result As MotoC1G2BlockPermaLockOpSpecResultType
    Public OpSpecID As UShort
    Public Status As List(Of UShort)

#Region "Constructors"
    Public Sub New()
        ' As with Mask, an empty list gives a new instance a Status object to size and encode.
        Status = New List(Of UShort)
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return MotoC1G2BlockPermalockOpSpecResult._Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return MotoC1G2BlockPermalockOpSpecResult._ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' The fixed bytes are Result 1 + OpSpecID 2 = 3, and the Status list adds its own
            ' size.
            Return 3 + SizeOf(Status)
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        Me.Result = CType(br.ReadByte(), MotoC1G2BlockPermaLockOpSpecResultType)
        Me.OpSpecID = br.ReadUInt16()
        ' Status is read last, and its length is decided by ReadListOfUInt16 rather than by any
        ' earlier field.
        Me.Status = br.ReadListOfUInt16()
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(CType(Me.Result, Byte))
        bw.Write(Me.OpSpecID)
        bw.Write(Me.Status)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "Result", Me.Result)
        WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
        WriteFieldTo(xw, "Status", Me.Status, Nothing)
    End Sub

End Class

''' <summary>
''' The numbering differs from MotoC1G2RecommissionOpSpecResultType, so the same byte means
''' different things in the two results. For example, No_Response_From_Tag is 3 here but 4 there.
''' </summary>
Public Enum MotoC1G2BlockPermaLockOpSpecResultType As Byte
    Success = 0
    Insufficient_Power_To_Perform_Lock_Operation = 1
    Non_Specific_Tag_Error = 2
    No_Response_From_Tag = 3
    Non_Specific_Reader_Error = 4
End Enum

''' <summary>
''' In each request and response pair here, the response value is one above its request: 3 and 4, 6
''' and 7, 8 and 9, 10 and 11.
''' </summary>
Public Enum MessageSubtype As Byte
    MOTO_GET_TAG_EVENT_REPORT = 2
    MOTO_PURGE_TAGS = 3
    MOTO_PURGE_TAGS_RESPONSE = 4
    MOTO_TAG_EVENT_NOTIFY = 5
    MOTO_UPDATE_RADIO_FIRMWARE = 6
    MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE = 7
    MOTO_UPDATE_RADIO_CONFIG = 8
    MOTO_UPDATE_RADIO_CONFIG_RESPONSE = 9
    MOTO_GET_RADIO_UPDATE_STATUS = 10
    MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE = 11
End Enum

''' <summary>
''' MotoTagEventEntry reads this value from a single byte and writes it back as one.
''' </summary>
Public Enum MotoEventType As Byte
    Unknown_State = 0
    New_Tag_Visible = 1
    Tag_Not_Visible = 2
    Tag_Visibility_Changed = 3
End Enum

''' <summary>
''' Continue is a Visual Basic keyword, so it must be written in brackets to be used as a member
''' name.
''' </summary>
Public Enum MotoFilterRuleType As Byte
    Inclusive = 0
    Exclusive = 1
    [Continue] = 2
End Enum

''' <summary>
''' These four values are stored as a single byte, numbered from 0.
''' </summary>
Public Enum MotoMatch As Byte
    Within_Range = 0
    Outside_Range = 1
    Greater_Than_Lower_Limit = 2
    Less_Than_Upper_Limit = 3
End Enum

''' <summary>
''' Byte-sized selector numbered from 0, with Never as its 0 value.
''' </summary>
Public Enum MotoReportEventType As Byte
    Never = 0
    Immediate = 1
    Moderated = 2
End Enum

''' <summary>
''' Reprot_Events is the member name as declared, so code must refer to it with that spelling.
''' </summary>
Public Enum MotoReportFormat As Byte
    No_Reporting = 0
    Report_Notification = 1
    Reprot_Events = 2
End Enum

''' <summary>
''' Member 0 is the all-inclusive choice, like All_Capabilities in MotoRequestedCapabilities.
''' </summary>
Public Enum MotoRequestedConfigurations As Byte
    All_Configurations = 0
    Autonomous_Mode_State = 1
    Filter_List = 2
    Persistency_Parameters = 3
    Default_Spec_For_Autonomous_Mode = 4
End Enum

''' <summary>
''' A two-valued byte selector in which 0 and 1 choose between the two time formats.
''' </summary>
Public Enum MotoTimeFormat As Byte
    Time_Of_The_Day = 0
    UTC_Timestamp = 1
End Enum
