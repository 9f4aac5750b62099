' Defines the request that names one ROSpec by its 32-bit ID, with a fixed-size body. Encoding
' writes the header, whose length field comes from DataSize, and then EncodeDataInto writes the
' ID. Parsing runs the same two steps in the same order after the header's type code has been
' checked.
#Disable Warning CLS1 ' CLS - Type not CLS-Compliant

Namespace LLRP
Public Class DELETE_ROSPEC
    Inherits Message
    '*******************************************************************************************
    '*  Types
    '*******************************************************************************************
    Protected Friend Const _Name As String = "DELETE_ROSPEC"
    ''' <summary>
    ''' Distinct from the codes of the neighbouring ROSpec messages; the header check relies on it
    ''' to reject any other message read into this class.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 21

    '*******************************************************************************************
    '*  Fields
    '*******************************************************************************************
    Public ROSpecID As UInt32

    '*******************************************************************************************
    '*  Constructors
    '*******************************************************************************************
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        Return
    End Sub
    Public Sub New(ByVal MessageID As UInt32, ByVal ROSpecID As UInt32)
        MyBase.New(MessageID)
        ' ROSpecID is stored as given; the one-argument constructor leaves it at 0.
        Me.ROSpecID = ROSpecID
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
            ' Exactly the four bytes of ROSpecID, so Length is 10 + 4 = 14 for every instance.
            Return 4
        End Get
    End Property

    '*******************************************************************************************
    '*  Public Methods
    '*******************************************************************************************

    '*******************************************************************************************
    '*  Protected Methods
    '*******************************************************************************************
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        ' Field order here must match EncodeDataInto, which writes the same single UInt32.
        Me.ROSpecID = br.ReadUInt32()
        Return
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(Me.ROSpecID)
        Return
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
        ' Called from WriteTo between the start and end of the message element, so this is the
        ' only content written after the Version and ID attributes.
        Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
        Return
    End Sub
End Class
End Namespace
