' Defines LLRP parameter classes for history timestamps, tag counts, access report IDs and reader
' event notifications, each mapping its wire body to public fields. Every class supplies Name and
' Type from its own constants, a DataSize for its body, and three overrides: ParseDataFrom reads
' the body field by field from a BinaryReader, EncodeDataInto writes the same fields in the same
' order to a BinaryWriter, and WriteFieldsTo emits them to an XmlWriter. The BinaryReader
' constructor hands the reader to the inherited ParseFrom, while the parameterless constructor
' builds an instance for the caller to fill. Container parameters pass nested parameters to
' ParameterFactory and rely on SizeOf and the writer's overloads for single parameters and lists.
Imports System.IO

Namespace LLRP

#Region "History Reports"
    ''' <summary>
    ''' Holds a UTC time as a raw microsecond count in a TV parameter whose body is a single UInt64,
    ''' so DataSize is always the UInt64 size.
    ''' </summary>
    Public Class FirstSeenTimestampUTC
        Inherits TVParameter
        ''' <summary>
        ''' _Name and _Type are Protected Friend constants, so code in the assembly can get the name
        ''' and type code without building an instance.
        ''' </summary>
        Protected Friend Const _Name As String = "FirstSeenTimestampUTC"
        Protected Friend Const _Type As UInt16 = 2

        ''' <summary>
        ''' Kept exactly as read from or written to the wire; Timestamp converts it on demand, so
        ''' changing this field is the only way to change the stored time.
        ''' </summary>
        Public Microseconds As UInt64

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Parses straight from the reader through the inherited ParseFrom; the fields get their
        ''' values only in ParseDataFrom.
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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt64
            End Get
        End Property

        ''' <summary>
        ''' Computed on every read from Microseconds through MicrosecondsToTimestamp; nothing is
        ''' cached, so it always follows the current field value.
        ''' </summary>
        Public ReadOnly Property Timestamp() As Date
            Get
                Return MicrosecondsToTimestamp(Microseconds)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Reads exactly one UInt64 and ignores the DataSize argument, since this body has a
            ' fixed size.
            Microseconds = br.ReadUInt64
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' XML gets the converted Date rather than the raw count, unlike the Uptime classes,
            ' which write Microseconds directly.
            WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub
    End Class

    ''' <summary>
    ''' Same UInt64 body as FirstSeenTimestampUTC but with type 3 and no Date conversion; the count
    ''' stays a plain number.
    ''' </summary>
    Public Class FirstSeenTimestampUptime
        Inherits TVParameter
        Protected Friend Const _Name As String = "FirstSeenTimestampUptime"
        Protected Friend Const _Type As UInt16 = 3

        Public Microseconds As UInt64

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt64
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Microseconds = br.ReadUInt64
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' The element is named Timestamp but its value is the raw microsecond count, not a
            ' Date.
            WriteFieldTo(xw, "Timestamp", Microseconds)
        End Sub
    End Class


    ''' <summary>
    ''' Matches FirstSeenTimestampUTC with type 4: the same body, Date conversion and XML output.
    ''' </summary>
    Public Class LastSeenTimestampUTC
        Inherits TVParameter
        Protected Friend Const _Name As String = "LastSeenTimestampUTC"
        Protected Friend Const _Type As UInt16 = 4

        Public Microseconds As UInt64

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt64
            End Get
        End Property

        Public ReadOnly Property Timestamp() As Date
            Get
                Return MicrosecondsToTimestamp(Microseconds)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Microseconds = br.ReadUInt64
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub
    End Class

    ''' <summary>
    ''' Matches FirstSeenTimestampUptime with type 5; the raw count goes to XML.
    ''' </summary>
    Public Class LastSeenTimestampUptime
        Inherits TVParameter
        Protected Friend Const _Name As String = "LastSeenTimestampUptime"
        Protected Friend Const _Type As UInt16 = 5

        Public Microseconds As UInt64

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt64
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Microseconds = br.ReadUInt64
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "Timestamp", Microseconds)
        End Sub
    End Class

    ''' <summary>
    ''' Carries a single UInt16 count under type 8, so counts range from 0 to 65535 and the body
    ''' always takes the UInt16 size.
    ''' </summary>
    Public Class TagSeenCount
        Inherits TVParameter
        Protected Friend Const _Name As String = "TagSeenCount"
        Protected Friend Const _Type As UInt16 = 8

        Public TagCount As UInt16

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt16
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            TagCount = br.ReadUInt16
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(TagCount)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' The XML element is Count, not the field name TagCount.
            WriteFieldTo(xw, "Count", TagCount)
        End Sub
    End Class
#End Region

#Region "Access Reports"
    ''' <summary>
    ''' TV parameter of type 15 whose whole body is one UInt16 OpSpecID.
    ''' </summary>
    Public Class ClientRequestOpSpecResult
        Inherits TVParameter
        Protected Friend Const _Name As String = "ClientRequestOpSpecResult"
        Protected Friend Const _Type As UInt16 = 15

        Public OpSpecID As UInt16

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt16
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            OpSpecID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(OpSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "OpSpecID", OpSpecID)
        End Sub
    End Class

    Public Class AccessSpecID
        Inherits TVParameter
        Protected Friend Const _Name As String = "AccessSpecID"
        Protected Friend Const _Type As UInt16 = 16

        ''' <summary>
        ''' A UInt32 body, so DataSize returns the UInt32 size and parse and encode use 32-bit reads
        ''' and writes.
        ''' </summary>
        Public AccessSpecID As UInt32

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return SizeOf_UInt32
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            AccessSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(AccessSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' Passes _Name as the field name, so the XML element for the value carries the class
            ' name AccessSpecID.
            WriteFieldTo(xw, _Name, AccessSpecID)
        End Sub
    End Class
#End Region

#Region "Event Notifications"
    ''' <summary>
    ''' TLV container of type 242 whose body is nothing but a sequence of nested parameters of
    ''' whatever types ParameterFactory returns.
    ''' </summary>
    Public Class RFSurveyReportData
        Inherits TLVParameter
        Protected Friend Const _Name As String = "RFSurveyReportData"
        Protected Friend Const _Type As UInt16 = 242

        Public SubParameters As List(Of Parameter)

        Public Sub New()
            ' Creates an empty list so DataSize and EncodeDataInto have a list to work on for a
            ' newly built instance.
            SubParameters = New List(Of Parameter)
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ' The list is not created here; it gets its value only when parsing reaches
            ' ParseDataFrom.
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
                ' Body size is the combined size of the nested parameters as SizeOf computes it,
                ' so it changes with every parameter added to or removed from the list.
                Return SizeOf(SubParameters)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim PositionStart As Long = br.Position()
            ' PositionStart is taken just before this line and nothing is read in between, so the
            ' difference is 0 and Remaining equals DataSize; for DataSize 30, ParseAll gets a
            ' budget of 30 bytes.
            Dim Remaining As UInt16 = CType(DataSize - CType(br.Position - PositionStart, UInt16), UInt16)

            ' The returned list replaces the field outright, so any earlier contents are dropped.
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Written in list order, so parsing and then encoding keeps the nested parameters in
            ' the order they arrived.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 243 with four fixed fields followed by one nested timestamp parameter;
    ''' ParseDataFrom, EncodeDataInto and DataSize must all keep the same fields in the same order
    ''' for a round trip.
    ''' </summary>
    Public Class FrequencyRSSILevelEntry
        Inherits TLVParameter
        Protected Friend Const _Name As String = "FrequencyRSSILevelEntry"
        Protected Friend Const _Type As UInt16 = 243

        Public Frequency As UInt32
        Public Bandwidth As UInt32
        Public AverageRSSI As Byte
        Public PeakRSSI As Byte
        ''' <summary>
        ''' Typed as the generic Parameter because it holds whatever ParameterFactory.ParseOne
        ''' returns, so callers must check its concrete type before reading a time from it.
        ''' </summary>
        Public Timestamp As Parameter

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' Sums two UInt32 fields, two Byte fields and the nested Timestamp's size, then
                ' narrows the total to UInt16.
                Return CType(SizeOf_UInt32 + SizeOf_UInt32 + SizeOf_Byte + SizeOf_Byte + SizeOf(Timestamp), UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Frequency = br.ReadUInt32
            Bandwidth = br.ReadUInt32
            AverageRSSI = br.ReadByte
            PeakRSSI = br.ReadByte

            ' Read last because it follows the four fixed fields on the wire; only one parameter
            ' is read, and DataSize is not consulted here.
            Timestamp = ParameterFactory.ParseOne(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Frequency)
            bw.Write(Bandwidth)
            bw.Write(AverageRSSI)
            bw.Write(PeakRSSI)

            bw.Write(Timestamp)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "Frequency", Frequency)
            WriteFieldTo(xw, "Bandwidth", Bandwidth)
            WriteFieldTo(xw, "AverageRSSI", AverageRSSI)
            WriteFieldTo(xw, "PeakRSSI", PeakRSSI)

            WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 244 whose body is only a list of EventNotificationState entries.
    ''' </summary>
    Public Class ReaderEventNotificationSpec
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ReaderEventNotificationSpec"
        Protected Friend Const _Type As UInt16 = 244

        Public EventNotificationState As List(Of EventNotificationState)

        Public Sub New()
            ' Starts with an empty list so a new spec can have entries added and be encoded
            ' without further setup.
            EventNotificationState = New List(Of EventNotificationState)
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ' As with the other containers, the list is assigned only in ParseDataFrom, not by
            ' this constructor.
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
                ' Body size is SizeOf over the same typed list that EncodeDataInto writes.
                Return SizeOf(EventNotificationState)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim PositionStart As Long = br.Position()
            Dim SubParameters As List(Of Parameter)
            ' As in RFSurveyReportData, nothing is read after PositionStart, so Remaining is the
            ' full DataSize.
            Dim Remaining As UInt16 = CType(DataSize - CType(br.Position - PositionStart, UInt16), UInt16)

            SubParameters = ParameterFactory.ParseAll(br, Remaining)
            ' ParseAll yields generic Parameter objects; AddParameters returns the typed list
            ' built from them with the arguments shown, and that list replaces
            ' EventNotificationState entirely.
            EventNotificationState = AddParameters(Of EventNotificationState)(SubParameters, 0, 0, Integer.MaxValue)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(EventNotificationState)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "EventNotificationState", EventNotificationState)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 245 pairing a 16-bit event type with an on/off flag packed into the top bit of
    ''' one byte.
    ''' </summary>
    Public Class EventNotificationState
        Inherits TLVParameter
        Protected Friend Const _Name As String = "EventNotificationState"
        Protected Friend Const _Type As UInt16 = 245

        Public EventType As NotificationEventType
        ''' <summary>
        ''' True when bit 7 of the flags byte is set.
        ''' </summary>
        Public NotificationState As Boolean
        ''' <summary>
        ''' Holds the low 7 bits of the flags byte so a parsed entry writes back the same byte; it
        ''' is not written to XML.
        ''' </summary>
        Public Reserved As Byte

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Convenience constructor for building a spec entry; Me.New() runs first, then the two
        ''' fields are set, which leaves Reserved at 0.
        ''' </summary>
        Public Sub New(ByVal EventType As NotificationEventType, ByVal NotificationState As Boolean)
            Me.New()
            Me.EventType = EventType
            Me.NotificationState = NotificationState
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
                Return CType(SizeOf_UInt16 + SizeOf_Byte, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Read as 16 bits and cast to the enum without a check, so codes the enum does not
            ' name still parse and are kept as numbers.
            EventType = CType(br.ReadUInt16(), NotificationEventType)
            Dim Flags As Byte = br.ReadByte()

            ' Bit 7 of the flags byte is the notification state and bits 6 to 0 are kept as
            ' Reserved. For example, 0x82 gives NotificationState True and Reserved 2.
            Reserved = CType(Flags And &H7F, Byte)
            NotificationState = TestBit(Flags, 7)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Written as UInt16 so the event type keeps the two bytes DataSize counts for it.
            bw.Write(CType(EventType, UInt16))

            ' Starts from zero so only the state bit and the Reserved bits end up set.
            Dim Flags As Byte = &H0
            SetBit(Flags, 7, NotificationState)
            ' Reserved is masked to 7 bits below bit 7, so it can never overwrite the state bit.
            ' Keeping the parsed Reserved value lets the byte re-encode unchanged.
            Flags = CType(Flags Or CType(Reserved And &H7F, Byte), Byte)

            bw.Write(Flags)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' Reserved is left out of the XML; only the event type and the state appear.
            WriteFieldTo(xw, "EventType", EventType)
            WriteFieldTo(xw, "NotificationState", NotificationState)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 246: a leading timestamp parameter followed by any number of further nested
    ''' parameters.
    ''' </summary>
    Public Class ReaderEventNotificationData
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ReaderEventNotificationData"
        Protected Friend Const _Type As UInt16 = 246

        Public Timestamp As Parameter
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            ' Gives a new instance an empty list; Timestamp stays Nothing until the caller sets
            ' it.
            SubParameters = New List(Of Parameter)
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ' The list and the timestamp are assigned only during ParseDataFrom, not by this
            ' constructor.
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
                ' Adds the timestamp size to the list size and narrows the total to UInt16.
                Return CType(SizeOf(Timestamp) + SizeOf(SubParameters), UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim PositionStart As Long = br.Position()

            ' Must be parsed first because it precedes the nested parameters; the bytes it takes
            ' are what the next line subtracts.
            Timestamp = ParameterFactory.ParseOne(br)

            ' Unlike the other containers, bytes have been read since PositionStart, so the budget
            ' shrinks: for DataSize 40 and a timestamp that took 12 bytes, ParseAll gets 28.
            Dim Remaining As UInt16 = CType(DataSize - CType(br.Position - PositionStart, UInt16), UInt16)
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Timestamp)
            ' Encode order matches parse order: the timestamp first, then the list.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "Timestamp", Timestamp)
            WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 247 with two UInt16 fields, read, written and shown in XML in the same order.
    ''' </summary>
    Public Class HoppingEvent
        Inherits TLVParameter
        Protected Friend Const _Name As String = "HoppingEvent"
        Protected Friend Const _Type As UInt16 = 247

        Public HopTableID As UInt16
        Public NextChannelIndex As UInt16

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(SizeOf_UInt16 + SizeOf_UInt16, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            HopTableID = br.ReadUInt16()
            NextChannelIndex = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(HopTableID)
            bw.Write(NextChannelIndex)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "HopTableID", HopTableID)
            WriteFieldTo(xw, "NextChannelIndex", NextChannelIndex)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 248: a UInt16 port number followed by one flags byte laid out like
    ''' EventNotificationState's.
    ''' </summary>
    Public Class GPIEvent
        Inherits TLVParameter
        Protected Friend Const _Name As String = "GPIEvent"
        Protected Friend Const _Type As UInt16 = 248

        Public GPIPortNumber As UInt16
        Public GPIEvent As Boolean
        Public Reserved As Byte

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(SizeOf_UInt16 + SizeOf_Byte, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            GPIPortNumber = br.ReadUInt16()
            Dim Flags As Byte = br.ReadByte()
            ' Same layout as EventNotificationState: bit 7 is the GPI event flag and bits 6 to 0
            ' are Reserved. For example, 0x81 gives GPIEvent True and Reserved 1.
            GPIEvent = TestBit(Flags, 7)
            Reserved = CType(Flags And &H7F, Byte)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(GPIPortNumber)

            ' Starts from zero so only the event bit and the Reserved bits end up set.
            Dim Flags As Byte = &H0
            SetBit(Flags, 7, GPIEvent)
            ' Only the low 7 bits of Reserved are written, below bit 7, so the event flag bit
            ' stays separate.
            Flags = CType(Flags Or CType(Reserved And &H7F, Byte), Byte)

            bw.Write(Flags)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "GPIPortNumber", GPIPortNumber)
            ' Reserved is not written to XML.
            WriteFieldTo(xw, "GPIEvent", GPIEvent)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 249: a one-byte event type followed by two UInt32 IDs, in that order for parse,
    ''' encode and XML.
    ''' </summary>
    Public Class ROSpecEvent
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ROSpecEvent"
        Protected Friend Const _Type As UInt16 = 249

        Public EventType As ROSpecEventType
        Public ROSpecID As UInt32
        Public PreemptingROSpecID As UInt32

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(SizeOf_Byte + SizeOf_UInt32 + SizeOf_UInt32, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' The event type takes a single byte on the wire, so it is read with ReadByte and cast
            ' to the enum without a check; values the enum does not name are kept as numbers.
            EventType = CType(br.ReadByte, ROSpecEventType)
            ROSpecID = br.ReadUInt32
            PreemptingROSpecID = br.ReadUInt32
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' Cast back to Byte so the body keeps the one-byte event type that DataSize counts.
            bw.Write(CType(EventType, Byte))
            bw.Write(ROSpecID)
            bw.Write(PreemptingROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "EventType", EventType)
            WriteFieldTo(xw, "ROSpecID", ROSpecID)
            WriteFieldTo(xw, "PreemptingROSpecID", PreemptingROSpecID)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 250 with a single byte body; no range check is made, so any value from 0 to 255
    ''' parses and encodes unchanged.
    ''' </summary>
    Public Class ReportBufferLevelWarningEvent
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ReportBufferLevelWarningEvent"
        Protected Friend Const _Type As UInt16 = 250

        Public ReportBufferPercentageFull As Byte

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return CType(SizeOf_Byte, UInt16)
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ReportBufferPercentageFull = br.ReadByte()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ReportBufferPercentageFull)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            WriteFieldTo(xw, "ReportBufferPercentageFull", ReportBufferPercentageFull)
        End Sub
    End Class

    ''' <summary>
    ''' TLV of type 251 with no fields; the parameter's presence alone carries the event.
    ''' </summary>
    Public Class ReportBufferOverflowErrorEvent
        Inherits TLVParameter
        Protected Friend Const _Name As String = "ReportBufferOverflowErrorEvent"
        Protected Friend Const _Type As UInt16 = 251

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

        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                ' This parameter carries no body (Length adds the header), so parse and encode
                ' read and write nothing.
                Return 0
            End Get
        End Property

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        End Sub

        ''' <summary>
        ''' Writes no XML fields because the class has none.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        End Sub
    End Class
#End Region

End Namespace
