Imports System, System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

'/ <summary>
'/ Tag Event Notify (MOTO_TAG_EVENT_NOTIFY) message
'/ Version: 1.7
'/
'/ 3.2.5.23 Tag Notify - Event
'/ The reader uses this motorola specific event message to inform the client through a LLRP connection 
'/ that one or more tags have ENTERED or LEFT its field. 
'/ Tags will be reported in this message only if they have passed basic animation steps for the current 
'/ power level. If entries in the tag table do not meet/pass animation criteria, they will stay in the 
'/ tag table until some aging criteria are satisfied in which case these entries will be flushed from the table.
'/ The Tag Notify - Event message is used only when the EnableEventsAndReports parameter is True.
'/ The reader SHALL send a Tag Notify - Event message that identifies tags that have ENTERED or LEFT the field.
'/ The Tag Notify - Event message has the following format:
'/ <MOTO_TAG_EVENT_NOTIFY> ::=
''/  MSB (most significant bit) LSB (least significant bit)
'/                 Message ID
'/ 0 1 2 3 4 5 6 7 MSB-- Octet 0--LSB
'/                 MSB-- Octet 1--LSB
'/                 MSB-- Octet 2--LSB
'/                 MSB-- Octet 3--LSB
'/                 MSB-- Octet 4--LSB
'/                 MSB-- Octet 5--LSB
'/                 MSB-- Octet 6--LSB
'/                 MSB-- Octet 7--LSB
'/                 MSB-- Octet 8--LSB
'/  Ver.(1.2) | Mes_Type=MOTO_CUST (1023) | Message Length    '/ 
''/                 Message ID
'/                 MOTO VID (161) 
'/ |     Custom Msg Subtype = 5           |          Byte 8 Reserved (Undefined)
''/      Tag Event Notify Message has no data.
'/ This message has no "wire format."  It simply indicates that the Tag Event List in the reader has 
'/ an event in it.  The message is used in the EVENT_NOTIFY sequence as a motorola customized "Trigger." 
'/ In addition to the three parameters present in the LLRP standard defined Event Notify message. 
'/ see 3.2.4.8 Event Notify 
'/
'/ </summary>
Public Class MOTO_TAG_EVENT_NOTIFY : Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_TAG_EVENT_NOTIFY"
    '/ <summary>
    '/ Message-subtype : 5
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H5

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

    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The size is constant, because the class has no fields that could vary it.
            Return 1 ' Reserved Byte (1 Byte); CUSTOM_MESSAGE adds the VID and subtype
        End Get
    End Property

    ''' <summary>
    ''' Only the reserved byte is read, because the message has no fields to fill. It only signals
    ''' that the reader's Tag Event List holds an event.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        br.ReadByte()
    End Sub

    ''' <summary>
    ''' Only the reserved byte, as zero, is written, because there are no fields of its own to encode.
    ''' </summary>
    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(CByte(0))
    End Sub

    ''' <summary>
    ''' There are no custom fields to emit into XML.
    ''' </summary>
    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
    End Sub
#End Region
End Class
