' Defines the LLRP binary parameters for Class 1 Gen 2 tags: a one-byte inventory-state action, a
' tag spec holding child parameters, a target-tag filter, and access operations for read, write,
' kill, lock, lock payload and block erase. Each class derives from TLVParameter and supplies a
' name, a type code, a payload size and three overrides. ParseDataFrom reads the payload fields,
' EncodeDataInto writes them in the same order, and WriteFieldsTo emits them as XML for
' diagnostics. Constructors that take a BinaryReader hand it to the inherited ParseFrom. DataSize
' must always equal the number of bytes EncodeDataInto writes.
Option Explicit On
Option Strict On
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP.DataType

Namespace LLRP


    ' ***************************************  
    ' *      TagInventoryStateAwareSingulation
    ' **************************************** 

    Public Class C1G2TagInventoryStateAwareSingulationAction
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2TagInventoryStateAwareSingulationAction"
        ''' <summary>
        ''' Type code returned by the Type property; each class in this namespace carries its own.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = &H151

        Public I As C1G2TagInventoryStateAwareI
        Public S As C1G2TagInventoryStateAwareS

        Public Sub New(ByVal I As C1G2TagInventoryStateAwareI, ByVal S As C1G2TagInventoryStateAwareS)
            Me.I = I
            Me.S = S
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As System.UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As System.UInt16
            Get
                Return CType(1, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As System.UInt16)
            Dim m As Byte = br.ReadByte()
            I = CType(CByte((m >> 6) And &H3), C1G2TagInventoryStateAwareI)
            S = CType(CByte((m >> 4) And &H3), C1G2TagInventoryStateAwareS)
        End Sub

        ''' <summary>
        ''' Each value is masked to two bits before shifting, so an out-of-range enum value loses
        ''' its high bits instead of overflowing CByte; for example I = 1 and S = 3 give &amp;H40 Or
        ''' &amp;H30 = &amp;H70.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim m As Byte = 0
            m = CByte(m Or CByte((CType(I, Byte) And &H3) << 6))
            m = CByte(m Or CByte((CType(S, Byte) And &H3) << 4))
            bw.Write(m)
        End Sub

        ''' <summary>
        ''' Enums are passed as System.Enum, so the XML gets the member name rather than the number.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "I", CType(I, System.Enum))
            Misc.WriteFieldTo(xw, "S", CType(S, System.Enum))
        End Sub

    End Class

    ' ***************************************  
    ' *      AirProtocolTagSpec
    ' ***************************************

    ''' <summary>
    ''' Abstract base class for all tag specification sub parameters.
    ''' </summary>
    Public MustInherit Class TagSpec
        Inherits TLVParameter
        ''' <summary>
        ''' Lets subclasses be built in code and then have their fields set, without parsing.
        ''' </summary>
        Protected Sub New()
        End Sub
        ''' <summary>
        ''' Parsing path for subclasses that call it; C1G2TagSpec's reader constructor calls
        ''' ParseFrom itself and implicitly uses the parameterless base constructor instead, so
        ''' parsing happens once.
        ''' </summary>
        Protected Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
    End Class

    ''' <summary>
    ''' Tag spec whose payload is just a list of child parameters, so its size and encoding come
    ''' entirely from those children.
    ''' </summary>
    Public Class C1G2TagSpec
        Inherits TagSpec
        Protected Friend Const _Name As String = "C1G2TagSpec"
        Protected Friend Const _Type As UInt16 = &H152

        ''' <summary>
        ''' Child parameters in wire order; both DataSize and EncodeDataInto read this list.
        ''' </summary>
        Public SubParameters As List(Of Parameter)

#Region "Contructors"
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' SubParameters is not created here; ParseDataFrom assigns it from ParseAll.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Sums the encoded sizes of the children, so the header length follows whatever is
                ' in the list at encode time.
                Return Misc.SizeOf(Of Parameter)(SubParameters)
            End Get
        End Property

        ''' <summary>
        ''' Nothing is read between capturing startLoc and computing len, so len equals DataSize and
        ''' the whole payload goes to ParseAll; C1G2Lock uses the same pattern after its fixed
        ''' fields.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            Dim startLoc As Long = br.Position
            Dim len As UInt16 = CType(DataSize - CType(br.Position - startLoc, UInt16), UInt16)
            SubParameters = ParameterFactory.ParseAll(br, len)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Uses the writer overload for parameter lists; its output length must match
            ' Misc.SizeOf over the same list, or the header length written for this parameter is
            ' wrong.
            bw.Write(SubParameters)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Filter entry that pairs a memory bank, a bit pointer and a mask/data pair of bit vectors
    ''' with a match flag.
    ''' </summary>
    Public Class C1G2TargetTag
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2TargetTag"
        Protected Friend Const _Type As UInt16 = &H153

#Region "Fields"
        Public MemoryBank As C1G2MemoryBank
        Public Match As Boolean
        ''' <summary>
        ''' Low five bits of the flag byte, kept so a parsed parameter is written back with the same
        ''' bits.
        ''' </summary>
        Public Reserved As Byte
        Public Pointer As UInt16
        ''' <summary>
        ''' TagMask and TagData are BitVectors, and each carries its own bit count on the wire.
        ''' </summary>
        Public TagMask As BitVector
        Public TagData As BitVector
#End Region


#Region "Constructors"
        ''' <summary>
        ''' Leaves TagMask and TagData unset until the caller assigns them.
        ''' </summary>
        Public Sub New()
            ' for reflection instanciation
        End Sub

        ''' <summary>
        ''' Builds both bit vectors from a bit count and a byte array, so the caller gives the bit
        ''' length separately from the bytes.
        ''' </summary>
        Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Match As Boolean, ByVal Pointer As UInt16, ByVal MaskBitCount As UInt16, ByVal TagMask As Byte(), ByVal DataBitCount As UInt16, ByVal TagData As Byte())
            Me.New()
            Me.MemoryBank = MemoryBank
            Me.Match = Match
            Me.Pointer = Pointer
            Me.TagMask = New BitVector(MaskBitCount, TagMask)
            Me.TagData = New BitVector(DataBitCount, TagData)
        End Sub
        Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Match As Boolean, ByVal Pointer As UInt16, ByVal TagMask As BitVector, ByVal TagData As BitVector)
            Me.New()
            Me.MemoryBank = MemoryBank
            Me.Match = Match
            Me.Pointer = Pointer
            Me.TagMask = TagMask
            Me.TagData = TagData
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        ''' <summary>
        ''' Three fixed bytes (the flag byte plus the two-byte Pointer) followed by the encoded
        ''' sizes of both bit vectors.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(3 + Misc.SizeOf(Me.TagMask) + Misc.SizeOf(Me.TagData), UInt16)
            End Get
        End Property

        ''' <summary>
        ''' Flag byte layout: bits 7-6 memory bank, bit 5 match, bits 4-0 reserved; for example
        ''' &amp;HE5 gives bank 3, Match True and Reserved 5.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim m As Byte = br.ReadByte()
            MemoryBank = CType(CByte((m >> 6) And &H3), C1G2MemoryBank)
            Match = Misc.TestBit(m, 5)
            Reserved = CByte(m And &H1F)
            Pointer = br.ReadUInt16()
            TagMask = br.ReadBitVector()
            TagData = br.ReadBitVector()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim m As Byte = 0
            m = CByte(m Or CByte((CType(MemoryBank, Byte) And &H3) << 6))
            ' Sets bit 5 from Match between the bank bits and the reserved bits, matching the
            ' layout ParseDataFrom reads.
            Misc.SetBit(m, 5, Match)
            m = CByte(m Or CByte(Reserved And &H1F))
            bw.Write(m)
            bw.Write(Pointer)
            bw.Write(TagMask)
            bw.Write(TagData)
        End Sub
#End Region

#Region "Diagnostic"
        ''' <summary>
        ''' MemoryBank is written as its raw byte, and Reserved is not written at all.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "MemoryBank", CType(MemoryBank, Byte))
            Misc.WriteFieldTo(xw, "Match", Match)
            Misc.WriteFieldTo(xw, "Pointer", Pointer)
            Misc.WriteFieldTo(xw, "TagMask", TagMask)
            Misc.WriteFieldTo(xw, "TagData", TagData)
        End Sub
#End Region

    End Class

    ' ***************************************  
    ' *      AirProtocolSpec
    ' ***************************************

    ''' <summary>
    ''' Abstract base class for all Operation Specific sub parameters.
    ''' </summary>
    Public MustInherit Class OpSpec
        Inherits TLVParameter
        ''' <summary>
        ''' Parameterless base constructor for operation specs built in code.
        ''' </summary>
        Protected Sub New()
        End Sub
        ''' <summary>
        ''' Parsing base constructor; the concrete op specs call ParseFrom from their own reader
        ''' constructors instead.
        ''' </summary>
        Protected Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
    End Class


    ''' <summary>
    ''' Read operation that addresses a word range in one memory bank and is identified by OpSpecID.
    ''' </summary>
    Public Class C1G2Read
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2Read"
        Protected Friend Const _Type As UInt16 = &H155

#Region "Fields"
        Public OpSpecID As UInt16
        Public AccessPassword As UInt32
        Public MemoryBank As C1G2MemoryBank
        ''' <summary>
        ''' Only two bits of Reserved (bits 5-4 of the flag byte) go onto the wire in this class.
        ''' </summary>
        Public Reserved As Byte
        Public WordPointer As UInt16
        ''' <summary>
        ''' WordPointer and WordCount count 16-bit words, not bytes.
        ''' </summary>
        Public WordCount As UInt16
#End Region


#Region "Constructors"
        Public Sub New()
            ' for reflection instanciation
        End Sub

        Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UInt16, ByVal WordCount As UInt16)
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MemoryBank = MemoryBank
            Me.WordPointer = WordPointer
            Me.WordCount = WordCount
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region


#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        ''' <summary>
        ''' 2 (OpSpecID) + 4 (AccessPassword) + 1 (flag byte) + 2 (WordPointer) + 2 (WordCount) =
        ''' 11.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(11, UInt16)
            End Get
        End Property

        ''' <summary>
        ''' Fields are read in the same order EncodeDataInto writes them; the low nibble of the flag
        ''' byte is dropped.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.OpSpecID = br.ReadUInt16()
            Me.AccessPassword = br.ReadUInt32()
            Dim m As Byte = br.ReadByte()
            MemoryBank = CType(CByte((m >> 6) And &H3), C1G2MemoryBank)
            ' Unlike C1G2TargetTag, Reserved here holds just bits 5-4 of the flag byte.
            Reserved = CByte((m >> 4) And &H3)
            Me.WordPointer = br.ReadUInt16()
            Me.WordCount = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.OpSpecID)
            bw.Write(Me.AccessPassword)
            Dim m As Byte = 0
            m = CByte(m Or CByte((CType(MemoryBank, Byte) And &H3) << 6))
            ' Reserved is masked to two bits, so larger values set in code are truncated on the
            ' wire.
            m = CByte(m Or CByte((Reserved And &H3) << 4))
            bw.Write(m)
            bw.Write(Me.WordPointer)
            bw.Write(Me.WordCount)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
            Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
            Misc.WriteFieldTo(xw, "MemoryBank", CType(MemoryBank, Byte))
            Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
            Misc.WriteFieldTo(xw, "WordCount", Me.WordCount)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Write operation that sends a list of 16-bit words starting at WordPointer in one memory
    ''' bank.
    ''' </summary>
    Public Class C1G2Write
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2Write"
        Protected Friend Const _Type As UInt16 = &H156

#Region "Fields"
        Public OpSpecID As UInt16
        Public AccessPassword As UInt32
        Public MemoryBank As C1G2MemoryBank
        Public Reserved As Byte
        Public WordPointer As UInt16
        ''' <summary>
        ''' Words to write; their count is not stored separately in this class and comes from the
        ''' list itself.
        ''' </summary>
        Public WriteData As List(Of UInt16)
#End Region


#Region "Constructors"
        ''' <summary>
        ''' Starts WriteData as an empty list so DataSize and EncodeDataInto have a list to work on.
        ''' </summary>
        Public Sub New()
            ' for reflection instanciation
            Me.WriteData = New List(Of UInt16)
        End Sub

        ''' <summary>
        ''' Replaces the empty list with the caller's list object, so later changes the caller makes
        ''' to that list show up here.
        ''' </summary>
        Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UInt16, ByVal WriteData As List(Of UInt16))
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MemoryBank = MemoryBank
            Me.WordPointer = WordPointer
            Me.WriteData = WriteData
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' 9 fixed bytes (2 OpSpecID + 4 password + 1 flag byte + 2 WordPointer) plus the
                ' encoded size of WriteData.
                Return CType(9 + Misc.SizeOf(Me.WriteData), UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.OpSpecID = br.ReadUInt16()
            Me.AccessPassword = br.ReadUInt32()
            Dim m As Byte = br.ReadByte()
            MemoryBank = CType(CByte((m >> 6) And &H3), C1G2MemoryBank)
            Reserved = CByte((m >> 4) And &H3)
            Me.WordPointer = br.ReadUInt16()
            ' Reads the word list in the format that the writer overload at encode time produces.
            Me.WriteData = br.ReadListOfUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.OpSpecID)
            bw.Write(Me.AccessPassword)
            Dim m As Byte = 0
            m = CByte(m Or CByte((CType(MemoryBank, Byte) And &H3) << 6))
            m = CByte(m Or CByte((Reserved And &H3) << 4))
            bw.Write(m)
            bw.Write(Me.WordPointer)
            bw.Write(Me.WriteData)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
            Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
            Misc.WriteFieldTo(xw, "MemoryBank", CType(MemoryBank, Byte))
            Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
            ' "X4" formats each word as four hex digits in the XML output.
            Misc.WriteFieldTo(xw, "WriteData", Me.WriteData, "X4")
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Kill operation that carries only an OpSpecID and a 32-bit kill password.
    ''' </summary>
    Public Class C1G2Kill
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2Kill"
        Protected Friend Const _Type As UInt16 = &H157

#Region "Fields"
        Public OpSpecID As UInt16
        Public KillPassword As UInt32
#End Region


#Region "Constructors"
        Public Sub New()
            ' for reflection instanciation
        End Sub

        Public Sub New(ByVal OpSpecID As UInt16, ByVal KillPassword As UInt32)
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.KillPassword = KillPassword
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        ''' <summary>
        ''' 2 bytes of OpSpecID plus 4 bytes of KillPassword.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(6, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.OpSpecID = br.ReadUInt16()
            Me.KillPassword = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.OpSpecID)
            bw.Write(Me.KillPassword)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
            Misc.WriteFieldTo(xw, "KillPassword", Me.KillPassword)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Lock operation whose fixed fields are followed by child parameters, which are expected to be
    ''' lock payloads but are parsed generically.
    ''' </summary>
    Public Class C1G2Lock
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2Lock"
        Protected Friend Const _Type As UInt16 = &H158

#Region "Fields"
        Public OpSpecID As UInt16
        Public AccessPassword As UInt32
        Public SubParameters As List(Of Parameter)
#End Region


#Region "Constructors"
        Public Sub New()
            ' for reflection instanciation
            Me.SubParameters = New List(Of Parameter)
        End Sub

        ''' <summary>
        ''' Leaves SubParameters empty; callers add the payloads after construction.
        ''' </summary>
        Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32)
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Six fixed bytes (OpSpecID and AccessPassword) plus the sizes of all children.
                Return CType(6 + Misc.SizeOf(Of Parameter)(Me.SubParameters), UInt16)
            End Get
        End Property

        ''' <summary>
        ''' The bytes consumed by the fixed fields are measured from startLoc, and the rest of
        ''' DataSize goes to ParseAll; for example DataSize 14 leaves 14 - 6 = 8 bytes for children,
        ''' so DataSize must be at least 6.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim startLoc As Long = br.Position
            Me.OpSpecID = br.ReadUInt16()
            Me.AccessPassword = br.ReadUInt32()
            Dim len As UInt16 = CType(DataSize - CType(br.Position - startLoc, UInt16), UInt16)
            SubParameters = ParameterFactory.ParseAll(br, len)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.OpSpecID)
            bw.Write(Me.AccessPassword)
            ' Children are written after the fixed fields, in list order, matching how
            ' ParseDataFrom reads them.
            bw.Write(Me.SubParameters)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
            Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
            Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", Me.SubParameters)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Single lock instruction: one byte for the privilege and one byte for the data field it
    ''' applies to.
    ''' </summary>
    Public Class C1G2LockPayload
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2LockPayload"
        Protected Friend Const _Type As UInt16 = &H159

#Region "Fields"
        Public Privilege As C1G2LockPrivilege
        Public DataField As C1G2LockDataField
#End Region


#Region "Constructors"
        Public Sub New()
            ' for reflection instanciation
        End Sub

        Public Sub New(ByVal Privilege As C1G2LockPrivilege, ByVal DataField As C1G2LockDataField)
            Me.New()
            Me.Privilege = Privilege
            Me.DataField = DataField
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' One byte each for Privilege and DataField.
                Return CType(2, UInt16)
            End Get
        End Property

        ''' <summary>
        ''' Raw bytes are cast straight to the enums, so a byte value that names no member is kept
        ''' as-is.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.Privilege = CType(br.ReadByte(), C1G2LockPrivilege)
            Me.DataField = CType(br.ReadByte(), C1G2LockDataField)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CType(Me.Privilege, Byte))
            bw.Write(CType(Me.DataField, Byte))
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Privilege", CType(Me.Privilege, System.Enum))
            Misc.WriteFieldTo(xw, "DataField", CType(Me.DataField, System.Enum))
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Block erase operation with the same 11-byte layout as C1G2Read: OpSpecID, password, flag
    ''' byte, WordPointer and WordCount.
    ''' </summary>
    Public Class C1G2BlockErase
        Inherits OpSpec
        Protected Friend Const _Name As String = "C1G2BlockErase"
        Protected Friend Const _Type As UInt16 = &H15A

#Region "Fields"
        Public OpSpecID As UInt16
        Public AccessPassword As UInt32
        Public MemoryBank As C1G2MemoryBank
        Public Reserved As Byte
        Public WordPointer As UInt16
        Public WordCount As UInt16
#End Region


#Region "Constructors"
        Public Sub New()
            ' for reflection instanciation
        End Sub

        Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UInt16, ByVal WordCount As UInt16)
            Me.New()
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MemoryBank = MemoryBank
            Me.WordPointer = WordPointer
            Me.WordCount = WordCount
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
#End Region

#Region "Parameter Disk IO"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return CType(_Type, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' 2 + 4 + 1 + 2 + 2 = 11 bytes, the same as C1G2Read.
                Return CType(11, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Me.OpSpecID = br.ReadUInt16()
            Me.AccessPassword = br.ReadUInt32()
            Dim m As Byte = br.ReadByte()
            MemoryBank = CType(CByte((m >> 6) And &H3), C1G2MemoryBank)
            ' Reserved is limited to bits 5-4 of the flag byte, as in C1G2Read and C1G2Write.
            Reserved = CByte((m >> 4) And &H3)
            Me.WordPointer = br.ReadUInt16()
            Me.WordCount = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Me.OpSpecID)
            bw.Write(Me.AccessPassword)
            Dim m As Byte = 0
            m = CByte(m Or CByte((CType(MemoryBank, Byte) And &H3) << 6))
            ' Reserved is masked to two bits before shifting into bits 5-4, matching what
            ' ParseDataFrom reads back.
            m = CByte(m Or CByte((Reserved And &H3) << 4))
            bw.Write(m)
            bw.Write(Me.WordPointer)
            bw.Write(Me.WordCount)
        End Sub
#End Region

#Region "Diagnostic"
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
            Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
            Misc.WriteFieldTo(xw, "MemoryBank", CType(MemoryBank, Byte))
            Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
            Misc.WriteFieldTo(xw, "WordCount", Me.WordCount)
        End Sub
#End Region

    End Class

End Namespace
