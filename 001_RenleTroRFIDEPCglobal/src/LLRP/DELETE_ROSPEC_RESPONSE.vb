' Defines the reply to the ROSpec-delete request, carrying only an LLRPStatus parameter in its
' body. The shared Message logic frames it: on the way out it writes the header, with the length
' derived from DataSize, and then the status. On the way in it validates the header and then
' builds the status from the stream that follows.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class DELETE_ROSPEC_RESPONSE
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "DELETE_ROSPEC_RESPONSE"
    ''' <summary>
    ''' Compared by ParseHeaderFrom with the type code in the incoming header word; a different code
    ''' makes parsing throw.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 31

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public LLRPStatus As LLRPStatus

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        ' The status is not created here; it remains Nothing until the caller assigns one.
        MyBase.New(MessageID)
        Return
    End Sub
    Protected Friend Sub New(ByVal br As BinaryReader)
        ' ParseFrom must run before the fields are usable, because it is what sets the header
        ' values and the status.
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
            ' The header length depends on this value, so it must match the bytes the status
            ' writes in EncodeDataInto.
            Return Misc.SizeOf(Me.LLRPStatus)
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' The status parameter reads its own extent from the stream, so DataSize is not used here.
        Me.LLRPStatus = New LLRPStatus(br)
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(DirectCast(Me.LLRPStatus, Parameter))
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        Misc.WriteFieldTo(xw, "LLRPStatus", Me.LLRPStatus)
        Return
    End Sub
End Class
End Namespace
