' Configures how three kinds of tag event are reported: new tags, tags going invisible, and
' visibility changes. Each kind is a pair made of a one-byte MotoReportEventType setting and a
' 16-bit moderation timeout. The three pairs sit back to back, giving a fixed nine-byte body.
' Parsing, encoding and the XML writer all walk the pairs in the same order (new tag, invisible,
' then visibility change), so the field order in each method must match the others.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

Public Class MotoTagEventSelector
    Inherits MotoCustomParameter
	Protected Friend Const _Name As String = "MotoTagEventSelector"
	Protected Friend Const _ParameterSubtype As UInteger = CType(121, UInteger)

    ''' <summary>
    ''' New tag event reporting setting.
    ''' </summary>
    Public ReportNewTagEvent As MotoReportEventType
    ''' <summary>
    ''' New tag event moderation timeout in milliseconds.
    ''' </summary>
    Public NewTagEventModeratedTimeout As UShort
    ''' <summary>
    ''' Tag invisible event reporting setting.
    ''' </summary>
    Public ReportTagInvisibleEvent As MotoReportEventType
    ''' <summary>
    ''' Tag invisible event moderation timeout in milliseconds.
    ''' </summary>
    Public TagInvisibleEventModeratedTimeout As UShort
    ''' <summary>
    ''' Tag visibility change event reporting setting.
    ''' </summary>
    Public ReportTagVisibilityChangeEvent As MotoReportEventType
    ''' <summary>
    ''' Tag visibility change event moderation timeout in milliseconds.
    ''' </summary>
    Public TagVisibilityEventModeratedTimeout As UShort


    Public Sub New()
    End Sub

    Public Sub New(ByVal ReportNewTagEvent As MotoReportEventType, ByVal NewTagEventModeratedTimeout As UShort, ByVal ReportTagInvisibleEvent As MotoReportEventType, ByVal TagInvisibleEventModeratedTimeout As UShort, ByVal ReportTagVisibilityChangeEvent As MotoReportEventType, ByVal TagVisibilityEventModeratedTimeout As UShort)

        Me.ReportNewTagEvent = ReportNewTagEvent
        Me.NewTagEventModeratedTimeout = NewTagEventModeratedTimeout
        Me.ReportTagInvisibleEvent = ReportTagInvisibleEvent
        Me.TagInvisibleEventModeratedTimeout = TagInvisibleEventModeratedTimeout
        Me.ReportTagVisibilityChangeEvent = ReportTagVisibilityChangeEvent
        Me.TagVisibilityEventModeratedTimeout = TagVisibilityEventModeratedTimeout
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        CType(Me, Parameter).ParseFrom(br)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property ParameterSubtype() As UInteger
        Get
            Return _ParameterSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize() As UShort
        Get
            ' One byte per report setting and two per timeout, three times over: 1 + 2 + 1 + 2 + 1
            ' + 2 = 9. The trailing 0 only closes the chain.
            Return 1 + _
                         2 + _
                         1 + _
                         2 + _
                         1 + _
                         2 + _
                        0
        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UShort)
        ' CType to an enum does not check the value, so any byte is accepted here, including one
        ' with no named MotoReportEventType member.
        ReportNewTagEvent = CType(br.ReadByte(), MotoReportEventType)
        ' Each timeout follows its own setting byte directly, so the six fields start at body
        ' offsets 0, 1, 3, 4, 6 and 7.
        NewTagEventModeratedTimeout = br.ReadUInt16()
        ReportTagInvisibleEvent = CType(br.ReadByte(), MotoReportEventType)
        TagInvisibleEventModeratedTimeout = br.ReadUInt16()
        ReportTagVisibilityChangeEvent = CType(br.ReadByte(), MotoReportEventType)
        TagVisibilityEventModeratedTimeout = br.ReadUInt16()

    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' The cast to Byte keeps each setting at one byte. This matches the ReadByte used when
        ' parsing and the 1s counted in CustomDataSize.
        bw.Write(CType(ReportNewTagEvent, Byte))
        bw.Write(NewTagEventModeratedTimeout)
        bw.Write(CType(ReportTagInvisibleEvent, Byte))
        bw.Write(TagInvisibleEventModeratedTimeout)
        bw.Write(CType(ReportTagVisibilityChangeEvent, Byte))
        bw.Write(TagVisibilityEventModeratedTimeout)

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        ' The settings are passed as System.Enum rather than as their numeric value, while the
        ' timeouts go in as plain UShort.
        Misc.WriteFieldTo(xw, "ReportNewTagEvent", CType(ReportNewTagEvent, System.Enum))
        Misc.WriteFieldTo(xw, "NewTagEventModeratedTimeout", NewTagEventModeratedTimeout)
        Misc.WriteFieldTo(xw, "ReportTagInvisibleEvent", CType(ReportTagInvisibleEvent, System.Enum))
        Misc.WriteFieldTo(xw, "TagInvisibleEventModeratedTimeout", TagInvisibleEventModeratedTimeout)
        Misc.WriteFieldTo(xw, "ReportTagVisibilityChangeEvent", CType(ReportTagVisibilityChangeEvent, System.Enum))
        Misc.WriteFieldTo(xw, "TagVisibilityEventModeratedTimeout", TagVisibilityEventModeratedTimeout)

    End Sub
End Class
