' Collects binary data in an in-memory stream, writing every multi-byte integer in a byte order
' chosen at construction or later through IsLittleEndian. Each Short, Integer, Long and unsigned
' integer Write turns the value into BitConverter bytes, passes them through ReverseIfBigEndian
' and writes the bytes raw. Bytes, chars, booleans and SBytes go straight to BinaryWriter. Array
' and List overloads loop back into these writes, so every element follows the same byte order.
' Data copies out everything written so far.
Imports System.IO
Imports System.Text


Namespace Utility
Public Class ByteWriter : Inherits BinaryWriter

    Protected mIsLittleEndian As Boolean

    Public Sub New()
        MyBase.New(New MemoryStream())
        mIsLittleEndian = True
    End Sub

    Public Sub New(ByVal IsLittleEndian As Boolean)
        MyBase.New(New MemoryStream())
        mIsLittleEndian = IsLittleEndian
    End Sub

    ''' <summary>
    ''' MemoryStream(Byte()) wraps the given array at a fixed size, so writes overwrite it from the
    ''' start and cannot grow it past its length.
    ''' </summary>
    Public Sub New(ByVal Data As Byte())
        MyBase.New(New MemoryStream(Data))
        mIsLittleEndian = True
    End Sub

    Public Sub New(ByVal Data As Byte(), ByVal IsLittleEndian As Boolean)
        MyBase.New(New MemoryStream(Data))
        mIsLittleEndian = IsLittleEndian
    End Sub

    Public Property IsLittleEndian() As Boolean
        Get
            Return mIsLittleEndian
        End Get
        Set(ByVal value As Boolean)
            mIsLittleEndian = value
        End Set
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            ' ToArray returns a new copy of the stream contents, so changing the result does not
            ' affect the writer.
            Return DirectCast(BaseStream, MemoryStream).ToArray()
        End Get
    End Property

#Region "Write"

    Public Overrides Sub Write(ByVal value As Boolean)
        MyBase.Write(value)
    End Sub

    Public Overrides Sub Write(ByVal value As Byte)
        MyBase.Write(value)
    End Sub

    Public Overrides Sub Write(ByVal buffer As Byte())
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal buffer As Byte(), ByVal index As Integer, ByVal count As Integer)
        MyBase.Write(buffer, index, count)
    End Sub

    Public Overrides Sub Write(ByVal ch As Char)
        MyBase.Write(ch)
    End Sub

    Public Overrides Sub Write(ByVal chars As Char())
        MyBase.Write(chars)
    End Sub

    Public Overrides Sub Write(ByVal chars As Char(), ByVal index As Integer, ByVal count As Integer)
        MyBase.Write(chars, index, count)
    End Sub

    Public Overrides Sub Write(ByVal value As Integer)
        ' BitConverter gives host byte order; on a little-endian host 0x01020304 yields 04 03 02
        ' 01, and big-endian mode reverses it to 01 02 03 04.
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

    Public Overrides Sub Write(ByVal value As Long)
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

    Public Overrides Sub Write(ByVal value As SByte)
        MyBase.Write(value)
    End Sub

    Public Overrides Sub Write(ByVal value As Short)
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

    ''' <summary>
    ''' 将指定的string值以指定的编码方式写到当前流中。
    ''' </summary>
    ''' <param name="value">一个 String 值。</param>
    ''' <param name="Encoding">写入流时使用的编码方式，默认为 UTF8。</param>
    Public Overloads Sub Write(ByVal value As String, Optional ByVal Encoding As System.Text.Encoding = Nothing)
        ' A missing encoding falls back to UTF-8.
        If Encoding Is Nothing Then
            Encoding = System.Text.Encoding.UTF8
        End If
        ' Only the encoded bytes are written, with no length prefix as BinaryWriter.Write(String)
        ' would add, so "AB" in UTF-8 adds exactly two bytes and a reader must know the length
        ' some other way.
        Me.Write(Encoding.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As UInteger)
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

    Public Overrides Sub Write(ByVal value As ULong)
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

    Public Overrides Sub Write(ByVal value As UShort)
        Dim b As Byte() = BitConverter.GetBytes(value)
        ReverseIfBigEndian(b)
        MyBase.Write(b)
    End Sub

#Region "数组"

    Public Overloads Sub Write(ByVal values As Short())
        ' Each element goes through the single-value Write, so {1, 2} in big-endian mode becomes
        ' 00 01 00 02.
        For Each value As Short In values
            Me.Write(value)
        Next
    End Sub

    Public Overloads Sub Write(ByVal values As Integer())
        For Each value As Integer In values
            Me.Write(value)
        Next
    End Sub

    Public Overloads Sub Write(ByVal values As Long())
        For Each value As Long In values
            Me.Write(value)
        Next
    End Sub

    Public Overloads Sub Write(ByVal values As UShort())
        For Each value As UShort In values
            Me.Write(value)
        Next
    End Sub

    Public Overloads Sub Write(ByVal values As UInteger())
        For Each value As UInteger In values
            Me.Write(value)
        Next
    End Sub

    Public Overloads Sub Write(ByVal values As ULong())
        For Each value As ULong In values
            Me.Write(value)
        Next
    End Sub

#End Region

#Region "泛型List(Of T)"

    Public Overloads Sub Write(ByVal values As List(Of Byte))
        ' Byte lists reach Write(Byte()) and are copied as-is; the other lists reach the array
        ' overloads and are written element by element in the chosen byte order.
        Me.Write(values.ToArray())
    End Sub

    Public Overloads Sub Write(ByVal values As List(Of UShort))
        Me.Write(values.ToArray())
    End Sub

    Public Overloads Sub Write(ByVal values As List(Of UInteger))
        Me.Write(values.ToArray())
    End Sub

    Public Overloads Sub Write(ByVal values As List(Of ULong))
        Me.Write(values.ToArray())
    End Sub

#End Region

#End Region

#Region "Private"

    ''' <summary>
    ''' Reverses the array in place, so callers must pass a buffer they own.
    ''' </summary>
    Private Sub ReverseIfBigEndian(ByVal b As Byte())
        If Not mIsLittleEndian Then
            Array.Reverse(b)
        End If
    End Sub

#End Region

End Class
End Namespace
