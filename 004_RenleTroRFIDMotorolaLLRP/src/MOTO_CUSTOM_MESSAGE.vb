' Base for Motorola vendor-specific LLRP custom messages, fixing the vendor identifier, vendor
' name and namespace for every subclass. When parsing, it reads a four-byte vendor identifier and
' a one-byte subtype and checks both against the values this object reports, throwing on a
' mismatch. It then hands the bytes left in the message body to the subclass's
' ParseCustomDataFrom.
Imports RenleTro.RFID.EPCglobal.LLRP

Public MustInherit Class MOTO_CUSTOM_MESSAGE
    Inherits EPCglobal.LLRP.CUSTOM_MESSAGE
    Protected Friend Const _VendorIdentifier As UInt32 = &HA1
    Protected Friend Const _VendorName As String = "Motorola"
    Protected Friend Const _Namespace As String = "Motorola"

#Region "Constructors"

    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub

    ''' <summary>
    ''' Lets subclasses that build themselves from a reader start without a message ID.
    ''' </summary>
    Protected Sub New()

    End Sub

#End Region

#Region "Parsing/Encoding"


    Public Overrides ReadOnly Property VendorIdentifier() As UInt32
        Get
            Return _VendorIdentifier
        End Get

    End Property

    ''' <summary>
    ''' <see cref="VendorName"/>
    ''' </summary>
    Public Overrides ReadOnly Property VendorName() As String
        Get
            Return _VendorName
        End Get
    End Property

    ''' <summary>
    ''' <see cref="[Namespace]"/>
    ''' </summary>
    Public Overrides ReadOnly Property [Namespace]() As String
        Get
            Return _Namespace
        End Get
    End Property

    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        Dim ReadStart As Int64 = br.Position
        Dim mv As UInt32
        mv = br.ReadUInt32()
        ' Compared against the overridable property, so a subclass could report a different
        ' identifier.
        If mv <> Me.VendorIdentifier Then
            Dim ex As String = _
        String.Format("Expected MSB = {1} = {0} ", mv, Me.VendorIdentifier)
            Throw New Exception(ex)
        End If
        Dim msb As Byte
        msb = br.ReadByte()
        ' MessageSubtype comes from the concrete subclass, so a message can only be parsed by its
        ' own type.
        If msb <> Me.MessageSubtype Then
            Dim ex As String = _
                String.Format("Expected MSB = {1} = {0} ", msb, Me.MessageSubtype)
            Throw New Exception(ex)
        End If
        ' Bytes consumed since ReadStart: 4 for the identifier plus 1 for the subtype, so a
        ' DataSize of 12 leaves 7 for the subclass.
        Dim AmountOfDataAlreadyRead As UInt16 = CUShort(br.Position - ReadStart)
        Dim CustomDataSize As UInt32 = DataSize - AmountOfDataAlreadyRead
        ParseCustomDataFrom(br, CustomDataSize)
    End Sub
#End Region

End Class
