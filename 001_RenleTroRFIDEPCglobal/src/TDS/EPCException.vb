' Base exception for EPCglobal errors: it stores the given encoding scheme name, with a fixed
' message and an HResult of 557.
Namespace TDS
Public Class EPCException
    Inherits Exception
    Protected mEncodingScheme As String

    Public Sub New(ByVal EncodingScheme As String)
        MyBase.New("An EPCglobal exception occured.")
        Me.HResult = 557
        mEncodingScheme = EncodingScheme
    End Sub
    Public ReadOnly Property EncodingScheme() As String
        Get
            Return mEncodingScheme
        End Get
    End Property
End Class
End Namespace
