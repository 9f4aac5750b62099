' Helpers for XmlSerializer. XmlSerialize writes an object's runtime type to a TextWriter without
' the default namespace attributes, and its string form collects the output in a nested
' StringWriterWithEncoding that reports UTF-8. XmlDeserialize reads from a TextReader, or from a
' string wrapped in a StringReader, into a given type. GetClassName trims the namespace from a
' type's name.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization


Namespace Utility
Public Module XmlHelper

    ''' <summary>
    ''' Keeps the text after the last dot of Type.ToString, so "RenleTro.Utility.ByteWriter" gives
    ''' "ByteWriter"; a nested type keeps its outer name joined by "+".
    ''' </summary>
    Public Function GetClassName(ByVal Obj As Object) As String
        Dim FullName As String = Obj.GetType().ToString()
        Dim Bits As String() = FullName.Split(New Char() {"."c})
        Dim ClassName As String = Bits(Bits.Length - 1)
        Return ClassName
    End Function

    Public Function GetClassName(ByVal T As Type) As String
        ' This uses the same split as the object overload, but takes the Type directly, so it
        ' works without an instance.
        Dim FullName As String = T.ToString()
        Dim Bits As String() = FullName.Split(New Char() {"."c})
        Dim ClassName As String = Bits(Bits.Length - 1)
        Return ClassName
    End Function

    Public Sub XmlSerialize(Of TObj)(ByVal TextWriter As System.IO.TextWriter, ByVal Obj As TObj)
        ' Uses the runtime type rather than TObj, so a derived object serializes with all its own
        ' members; a Nothing object fails here.
        Dim XmlSerializer As New XmlSerializer(Obj.GetType())
        Dim Ns As New XmlSerializerNamespaces()
        ' Mapping the empty prefix to the empty namespace stops the serializer from adding the
        ' default xsi and xsd namespace declarations to the root element.
        Ns.Add("", "")
        XmlSerializer.Serialize(TextWriter, Obj, Ns)
    End Sub

    Public Function XmlSerialize(Of TObj)(ByVal Obj As TObj) As String
        ' Inside this module the name resolves to the nested class below, whose parameterless
        ' constructor picks UTF-8, so the XML declaration reads utf-8 even though the returned
        ' string is held in memory as UTF-16.
        Dim StringWriterWithEncoding As New StringWriterWithEncoding()
        XmlSerialize(Of TObj)(StringWriterWithEncoding, Obj)
        Return StringWriterWithEncoding.ToString()
    End Function

    Public Class StringWriterWithEncoding
        Inherits StringWriter

        Protected mStringBuilder As System.Text.StringBuilder
        Protected mEncoding As System.Text.Encoding

        Public Sub New()
            Me.New(New System.Text.StringBuilder(), System.Text.Encoding.UTF8)
        End Sub

        Public Sub New(ByVal sb As System.Text.StringBuilder)
            Me.New(sb, System.Text.Encoding.UTF8)
        End Sub

        Public Sub New(ByVal Encoding As System.Text.Encoding)
            Me.New(New System.Text.StringBuilder(), Encoding)
        End Sub

        Public Sub New(ByVal StringBuilder As System.Text.StringBuilder, ByVal Encoding As System.Text.Encoding)
            MyBase.New(StringBuilder)
            ' Keeping the builder lets StringBuilder and Text expose what has been written so far
            ' without going through ToString.
            mStringBuilder = StringBuilder
            mEncoding = Encoding
        End Sub

        Public ReadOnly Property StringBuilder() As System.Text.StringBuilder
            Get
                Return mStringBuilder
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return mStringBuilder.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return mEncoding
            End Get
        End Property

    End Class

    Public Function XmlDeserialize(ByVal TextReader As System.IO.TextReader, ByVal Type As System.Type) As Object
        Dim XmlSerializer As New XmlSerializer(Type)
        Dim Obj As Object
        ' The result is an untyped Object, which the caller must cast to the type that was passed
        ' in.
        Obj = XmlSerializer.Deserialize(TextReader)
        Return Obj
    End Function

    Public Function XmlDeserialize(ByVal XmlString As String, ByVal Type As System.Type) As Object
        Return XmlDeserialize(New StringReader(XmlString), Type)
    End Function

    Public Function XmlDeserialize(Of TObj As New)(ByVal TextReader As System.IO.TextReader) As TObj
        Dim XmlSerializer As New XmlSerializer(GetType(TObj))
        Dim Obj As TObj
        ' The serializer is built for TObj itself, so this cast only fails if the serializer
        ' returns some other type.
        Obj = DirectCast(XmlSerializer.Deserialize(TextReader), TObj)
        Return Obj
    End Function

    Public Function XmlDeserialize(Of TObj As New)(ByVal XmlString As String) As TObj
        Return XmlDeserialize(Of TObj)(New StringReader(XmlString))
    End Function

End Module
End Namespace
