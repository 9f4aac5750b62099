' The tag report parameters (LLRP 1.0.1 section 13.2.3): the TV fields a TagReportData carries,
' the report specs that ask for them, and the EPC in its 96-bit and variable-length forms.
Imports System.Xml

Namespace LLRP

    ''' <summary>
    ''' TV parameter with type code 1 and a fixed two-byte body. DataSize, ParseDataFrom and
    ''' EncodeDataInto all assume exactly one UInt16, so changing the field's type means changing
    ''' all three together.
    ''' </summary>
    Public Class AntennaID
        Inherits TVParameter
        Protected Friend Const _Name As String = "AntennaID"
        Protected Friend Const _Type As UInt16 = 1

        Public AntennaID As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ByVal AntennaID As UInt16)
            Me.AntennaID = AntennaID
        End Sub

        ''' <summary>
        ''' Builds the parameter straight from the reader through the base class's ParseFrom. The
        ''' ParseDataFrom override below is where this class reads its own field.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' Must stay equal to the bytes EncodeDataInto writes, which is one UInt16 here.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 2
            End Get
        End Property

        ''' <summary>
        ''' The DataSize argument is ignored because the body length is fixed; exactly two bytes are
        ''' consumed whatever the caller passes.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            AntennaID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(AntennaID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "AntennaID", AntennaID)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 6 whose one-byte body holds a signed value.
    ''' </summary>
    Public Class PeakRSSI
        Inherits TVParameter
        Protected Friend Const _Name As String = "PeakRSSI"
        Protected Friend Const _Type As UInt16 = 6

        Public PeakRSSI As SByte

        Public Sub New()
        End Sub

        Public Sub New(ByVal PeakRSSI As SByte)
            Me.PeakRSSI = PeakRSSI
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The byte is read unsigned (0..255) and folded into the SByte range before
            ' conversion, because CSByte on a value above 127 would overflow. For 0xC5 (197): (197
            ' + 128) Mod 256 = 69, and 69 - 128 = -59. For 0x7F (127): 255 Mod 256 = 255, and 255
            ' - 128 = 127.
            PeakRSSI = CSByte(((CInt(br.ReadByte()) + 128) Mod 256) - 128)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(PeakRSSI)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "PeakRSSI", PeakRSSI)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 7 and a two-byte body, read and written as one UInt16.
    ''' </summary>
    Public Class ChannelIndex
        Inherits TVParameter
        Protected Friend Const _Name As String = "ChannelIndex"
        Protected Friend Const _Type As UInt16 = 7

        Public ChannelIndex As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ByVal ChannelIndex As UInt16)
            Me.ChannelIndex = ChannelIndex
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 2
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ChannelIndex = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ChannelIndex)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ChannelIndex", ChannelIndex)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 9. Unlike the other TV fields here, its body is a UInt32, so
    ''' DataSize is 4.
    ''' </summary>
    Public Class ROSpecID
        Inherits TVParameter
        Protected Friend Const _Name As String = "ROSpecID"
        Protected Friend Const _Type As UInt16 = 9

        Public ROSpecID As UInt32

        Public Sub New()
        End Sub

        Public Sub New(ByVal ROSpecID As UInt32)
            Me.ROSpecID = ROSpecID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 4
            End Get
        End Property

        ''' <summary>
        ''' Reads a fixed four bytes and ignores the DataSize argument, matching the constant
        ''' DataSize above.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 10 and a two-byte body holding one UInt16.
    ''' </summary>
    Public Class InventoryParameterSpecID
        Inherits TVParameter
        Protected Friend Const _Name As String = "InventoryParameterSpecID"
        Protected Friend Const _Type As UInt16 = 10

        Public InventoryParameterSpecID As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ByVal InventoryParameterSpecID As UInt16)
            Me.InventoryParameterSpecID = InventoryParameterSpecID
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 2
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            InventoryParameterSpecID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(InventoryParameterSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "InventoryParameterSpecID", InventoryParameterSpecID)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 14 and a two-byte body holding one UInt16.
    ''' </summary>
    Public Class SpecIndex
        Inherits TVParameter
        Protected Friend Const _Name As String = "SpecIndex"
        Protected Friend Const _Type As UInt16 = 14

        Public SpecIndex As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ByVal SpecIndex As UInt16)
            Me.SpecIndex = SpecIndex
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 2
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            SpecIndex = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(SpecIndex)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "SpecIndex", SpecIndex)
        End Sub
    End Class

    ''' <summary>
    ''' TV parameter with type code 13 for an EPC of exactly 96 bits: six 16-bit words, which gives
    ''' the fixed DataSize of 12.
    ''' </summary>
    Public Class EPC96
        Inherits TVParameter
        Protected Friend Const _Name As String = "EPC96"
        Protected Friend Const _Type As UInt16 = 13

        ''' <summary>The 96-bit EPC as six words, most significant first.</summary>
        Public EPCAsWords As UInt16() = New UInt16(5) {}

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The array is stored as given, with no copy and no length check. It must hold exactly six
        ''' words, or the bytes written by EncodeDataInto will not match the 12 that DataSize
        ''' reports.
        ''' </summary>
        Public Sub New(ByVal EPCAsWords As UInt16())
            Me.EPCAsWords = EPCAsWords
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 12
            End Get
        End Property

        ''' <summary>
        ''' A fresh six-word array is allocated before reading, so an array handed to the
        ''' constructor is not overwritten. DataSize is ignored and exactly 12 bytes are consumed.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            EPCAsWords = New UInt16(5) {}
            For i As Integer = 0 To 5
                EPCAsWords(i) = br.ReadUInt16()
            Next
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The whole array is written, so the number of bytes written follows the array's
            ' actual length rather than DataSize.
            bw.Write(EPCAsWords)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EPC", EPCAsWords)
        End Sub
    End Class

    ''' <summary>
    ''' TLV parameter with type code 241 for an EPC of any length. Unlike EPC96, its size follows
    ''' the stored bit vector.
    ''' </summary>
    Public Class EPCData
        Inherits TLVParameter
        Protected Friend Const _Name As String = "EPCData"
        Protected Friend Const _Type As UInt16 = 241

        ''' <summary>The EPC as a bit vector (bit count, then the bytes).</summary>
        Public EPC As New BitVector()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Goes through the EPCAsWords setter, so the words become a bit vector of 16 bits per
        ''' word.
        ''' </summary>
        Public Sub New(ByVal EPCAsWords As UInt16())
            Me.EPCAsWords = EPCAsWords
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>The EPC's words, most significant first; an odd last byte fills the high half of its word.</summary>
        Public Property EPCAsWords() As UInt16()
            Get
                ' Rounds the byte count up to whole words. Five bytes give (5 + 1) \ 2 = 3 words.
                ' An empty vector gives Words(-1), an empty array.
                Dim Words((EPC.Data.Length + 1) \ 2 - 1) As UInt16
                For i As Integer = 0 To EPC.Data.Length - 1
                    ' Even-indexed bytes go into the high half of their word and odd-indexed bytes
                    ' into the low half. For bytes 12 34 56 this gives words 0x1234 and 0x5600.
                    Words(i \ 2) = Words(i \ 2) Or CUShort(CUShort(EPC.Data(i)) << If(i Mod 2 = 0, 8, 0))
                Next
                Return Words
            End Get
            Set(ByVal Value As UInt16())
                ' The setter records 16 bits per word, so six words give a 96-bit vector. CUShort
                ' overflows for more than 4095 words, since 4096 × 16 = 65536. The bytes stored
                ' are whatever this BinaryWriter produces for the words.
                Dim w As New BinaryWriter()
                w.Write(Value)
                EPC = New BitVector(CUShort(Value.Length * 16), w.GetData())
            End Set
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' The 2 covers the bit-count field that precedes the EPC bytes in the encoding.
                Return CUShort(2 + EPC.ByteCount)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The DataSize argument is not used here; the bit vector's own count decides how many
            ' bytes are read.
            EPC = br.ReadBitVector()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(EPC)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            ' The XML shows whole words built by the EPCAsWords getter. When the bit count is not
            ' a multiple of 16, the shown value includes the zero padding of the last word.
            Misc.WriteFieldTo(xw, "EPC", EPCAsWords)
        End Sub
    End Class

    ''' <summary>
    ''' TLV parameter with type code 240 that has no fixed fields. Its whole body is a list of
    ''' sub-parameters.
    ''' </summary>
    Public Class TagReportData
        Inherits TLVParameter
        Protected Friend Const _Name As String = "TagReportData"
        Protected Friend Const _Type As UInt16 = 240

        ' The EPC (EPCData or EPC96), the fields the TagReportContentSelector asks for, and op results.
        Public SubParameters As New List(Of Parameter)

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>Nothing but its sub-parameters.</summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' The 0 is the fixed-field size, kept in the same form as ROReportSpec (3) and
                ' TagReportContentSelector (2).
                Return CUShort(0 + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)

            ' The entire body is handed to ParameterFactory.ParseAll, which turns it into the
            ' sub-parameter list.
            SubParameters = ParameterFactory.ParseAll(br, CUShort(DataSize - 0))
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    ''' <summary>
    ''' TLV parameter with type code 237: a one-byte trigger, a two-byte N, then sub-parameters.
    ''' </summary>
    Public Class ROReportSpec
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ROReportSpec"
        Protected Friend Const _Type As UInt16 = 237

        Public ROReportTrigger As ROReportTriggerType
        Public N As UInt16
        Public SubParameters As New List(Of Parameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal ROReportTrigger As ROReportTriggerType, ByVal N As UInt16)
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>The trigger byte and N, then the TagReportContentSelector and any custom parameters.</summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' 3 counts the trigger byte plus the UInt16 N. For example, a 10-byte
                ' sub-parameter list gives DataSize 13.
                Return CUShort(3 + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The enum cast does not check the range, so a trigger byte that no
            ' ROReportTriggerType member names is kept as a raw value.
            ROReportTrigger = CType(br.ReadByte(), ROReportTriggerType)
            N = br.ReadUInt16()
            ' Only what follows the three fixed bytes goes to ParseAll: DataSize 13 leaves 10
            ' bytes. A DataSize below 3 makes the difference negative, and CUShort then throws an
            ' overflow.
            SubParameters = ParameterFactory.ParseAll(br, CUShort(DataSize - 3))
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The write order (trigger, N, sub-parameters) must match the read order in
            ' ParseDataFrom.
            bw.Write(CByte(ROReportTrigger))
            bw.Write(N)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROReportTrigger", ROReportTrigger)
            Misc.WriteFieldTo(xw, "N", N)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    ''' <summary>
    ''' TLV parameter with type code 238: a word of enable flags, then sub-parameters.
    ''' </summary>
    Public Class TagReportContentSelector
        Inherits TLVParameter
        Protected Friend Const _Name As String = "TagReportContentSelector"
        Protected Friend Const _Type As UInt16 = 238

        Public EnableROSpecID As Boolean
        Public EnableSpecIndex As Boolean
        Public EnableInventoryParameterSpecID As Boolean
        Public EnableAntennaID As Boolean
        Public EnableChannelIndex As Boolean
        Public EnablePeakRSSI As Boolean
        Public EnableFirstSeenTimestamp As Boolean
        Public EnableLastSeenTimestamp As Boolean
        Public EnableTagSeenCount As Boolean
        Public EnableAccessSpecID As Boolean
        Public SubParameters As New List(Of Parameter)

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>One word of flags, ROSpecID in bit 15 down to AccessSpecID in bit 6, then the air protocol memory selectors.</summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CUShort(2 + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Each flag is one bit, counted from the top of the word. For example, 0x9400 sets
            ' EnableROSpecID (0x8000), EnableAntennaID (0x1000) and EnablePeakRSSI (0x400). The
            ' six low bits (0x3F) are read but not kept.
            Dim Bits As UInt16 = br.ReadUInt16()
            EnableROSpecID = (Bits And &H8000US) <> 0
            EnableSpecIndex = (Bits And &H4000US) <> 0
            EnableInventoryParameterSpecID = (Bits And &H2000US) <> 0
            EnableAntennaID = (Bits And &H1000US) <> 0
            EnableChannelIndex = (Bits And &H800US) <> 0
            EnablePeakRSSI = (Bits And &H400US) <> 0
            EnableFirstSeenTimestamp = (Bits And &H200US) <> 0
            EnableLastSeenTimestamp = (Bits And &H100US) <> 0
            EnableTagSeenCount = (Bits And &H80US) <> 0
            EnableAccessSpecID = (Bits And &H40US) <> 0
            ' Everything after the two-byte flag word becomes the sub-parameter list. A DataSize
            ' below 2 overflows in CUShort.
            SubParameters = ParameterFactory.ParseAll(br, CUShort(DataSize - 2))
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Starting from zero and setting only the mapped bits means the six low bits are
            ' always written as 0. Each mask here must match its mask in ParseDataFrom.
            Dim Bits As UInt16 = 0
            If EnableROSpecID Then Bits = Bits Or &H8000US
            If EnableSpecIndex Then Bits = Bits Or &H4000US
            If EnableInventoryParameterSpecID Then Bits = Bits Or &H2000US
            If EnableAntennaID Then Bits = Bits Or &H1000US
            If EnableChannelIndex Then Bits = Bits Or &H800US
            If EnablePeakRSSI Then Bits = Bits Or &H400US
            If EnableFirstSeenTimestamp Then Bits = Bits Or &H200US
            If EnableLastSeenTimestamp Then Bits = Bits Or &H100US
            If EnableTagSeenCount Then Bits = Bits Or &H80US
            If EnableAccessSpecID Then Bits = Bits Or &H40US
            bw.Write(Bits)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EnableROSpecID", EnableROSpecID)
            Misc.WriteFieldTo(xw, "EnableSpecIndex", EnableSpecIndex)
            Misc.WriteFieldTo(xw, "EnableInventoryParameterSpecID", EnableInventoryParameterSpecID)
            Misc.WriteFieldTo(xw, "EnableAntennaID", EnableAntennaID)
            Misc.WriteFieldTo(xw, "EnableChannelIndex", EnableChannelIndex)
            Misc.WriteFieldTo(xw, "EnablePeakRSSI", EnablePeakRSSI)
            Misc.WriteFieldTo(xw, "EnableFirstSeenTimestamp", EnableFirstSeenTimestamp)
            Misc.WriteFieldTo(xw, "EnableLastSeenTimestamp", EnableLastSeenTimestamp)
            Misc.WriteFieldTo(xw, "EnableTagSeenCount", EnableTagSeenCount)
            Misc.WriteFieldTo(xw, "EnableAccessSpecID", EnableAccessSpecID)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    ''' <summary>
    ''' TLV parameter with type code 239 whose body is only a one-byte trigger, hence DataSize 1.
    ''' </summary>
    Public Class AccessReportSpec
        Inherits TLVParameter
        Protected Friend Const _Name As String = "AccessReportSpec"
        Protected Friend Const _Type As UInt16 = 239

        Public AccessReportTrigger As AccessReportTriggerType

        Public Sub New()
        End Sub

        Public Sub New(ByVal AccessReportTrigger As AccessReportTriggerType)
            Me.AccessReportTrigger = AccessReportTrigger
        End Sub

        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The cast is unchecked, so an unknown trigger byte survives as its raw number and is
            ' written back unchanged.
            AccessReportTrigger = CType(br.ReadByte(), AccessReportTriggerType)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(AccessReportTrigger))
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "AccessReportTrigger", AccessReportTrigger)
        End Sub
    End Class

End Namespace
