' Defines the reply to the version query, whose body holds two 16-bit version numbers followed by
' a status parameter. The overrides for parsing, encoding and XML output all walk the fields in
' that same order. DataSize adds the four bytes of the two versions to the status size, so the
' header length matches what is written.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class GET_SUPPORTED_VERSION_RESPONSE
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "GET_SUPPORTED_VERSION_RESPONSE"
    Protected Friend Const _Type As UInt16 = 56

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public CurrentVersion As UInt16
    ''' <summary>
    ''' Together with CurrentVersion, these are the four fixed bytes at the start of the body.
    ''' </summary>
    Public SupportedVersion As UInt16
    ''' <summary>
    ''' Follows the version fields on the wire; unlike them, it has a variable size.
    ''' </summary>
    Public LLRPStatus As LLRPStatus

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        ' Leaves both versions at 0 and the status as Nothing until they are set.
        MyBase.New(MessageID)
        Return
    End Sub

    Protected Friend Sub New(ByVal br As BinaryReader)
        Me.ParseFrom(br)
        Return
    End Sub

    '*******************************************************************************************
    '*  Public Properties
    '*******************************************************************************************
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
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            ' The two UInt16 fields give the 4; for example, a status of 8 bytes makes a body of
            ' 12 and a Length of 22.
            Return CType(4 + Misc.SizeOf(Me.LLRPStatus), UInt16)
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' Reads in wire order; swapping these two reads would exchange the meanings of the two
        ' version values.
        Me.CurrentVersion = br.ReadUInt16()
        Me.SupportedVersion = br.ReadUInt16()
        Me.LLRPStatus = New LLRPStatus(br)
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.CurrentVersion)
        bw.Write(Me.SupportedVersion)
        bw.Write(DirectCast(Me.LLRPStatus, Parameter))
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        Misc.WriteFieldTo(xw, "CurrentVersion", Me.CurrentVersion)
        Misc.WriteFieldTo(xw, "SupportedVersion", Me.SupportedVersion)
        Misc.WriteFieldTo(xw, "LLRPStatus", Me.LLRPStatus)
        Return
    End Sub
End Class
End Namespace
