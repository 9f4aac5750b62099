' Wraps a StringWriter, a text writer that builds text in memory, so that its Encoding property
' reports a chosen encoding instead of StringWriter's default of UTF-16.
Imports System.IO
Imports System.Text


Namespace Utility
Public Class StringWriterWithEncoding
    Inherits StringWriter

    Private mEncoding As System.Text.Encoding

    Public Sub New(ByVal Encoding As System.Text.Encoding)
        mEncoding = Encoding
    End Sub

    Public Sub New(ByVal sb As System.Text.StringBuilder, ByVal Encoding As System.Text.Encoding)
        MyBase.New(sb)
        mEncoding = Encoding
    End Sub

    Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
        Get
            ' Code that reads Encoding, such as an XML declaration, picks up this value.
            Return mEncoding
        End Get
    End Property

End Class
End Namespace
