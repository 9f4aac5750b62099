' Motorola custom message with subtype 2 that carries no payload after the vendor header. Its size
' is zero, and its parse, binary-encode and XML-write hooks all do nothing. Instances are either
' created with a message ID or read from a stream through the inherited ParseFrom.
Imports RenleTro.RFID.EPCglobal.LLRP
Imports System.Xml

Public Class MOTO_GET_TAG_EVENT_REPORT
    Inherits MOTO_CUSTOM_MESSAGE

#Region "Constructors"

    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub

    ''' <summary>
    ''' Runs the base's parameterless constructor, so no message ID is passed in here.
    ''' </summary>
    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub

#End Region

#Region "Properties"
    Protected Friend Const _Name As String = "MOTO_GET_TAG_EVENT_REPORT"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' The value the base class checks the subtype byte against while parsing.
    ''' </summary>
    Protected Friend Const _MessageSubtype As Byte = 2

    Public Overrides ReadOnly Property MessageSubtype() As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property
#End Region

    Public Overrides ReadOnly Property CustomDataSize() As UInt16
        Get
            Return &H0
        End Get
    End Property

    ''' <summary>
    ''' Nothing follows the subtype byte, so this ignores CustomDataSize and reads nothing.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom( _
           ByVal br As EPCglobal.LLRP.BinaryReader, _
           ByVal CustomDataSize As UInt32 _
    )

    End Sub

    Protected Overrides Sub EncodeCustomDataInto( _
            ByVal bw As BinaryWriter _
    )

    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)

    End Sub

End Class
