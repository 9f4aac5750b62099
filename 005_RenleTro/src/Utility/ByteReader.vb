' Reads numbers and strings from an in-memory byte array, with a byte order for multi-byte
' integers that can be switched. The constructors wrap the array in a MemoryStream. Each integer
' Read override takes raw bytes through ReadBytes, reverses them when big-endian is chosen, and
' then converts them with BitConverter. The Peek, Array and List helpers call these overrides, so
' they follow whatever IsLittleEndian holds at the moment of each read.
Imports System.IO
Imports System.Text

Namespace Utility
Public Class ByteReader
    Inherits BinaryReader
    ''' <summary>
    ''' True by default, so bytes go to BitConverter in stream order; set False for big-endian data.
    ''' </summary>
    Protected mIsLittleEndian As Boolean = True
    Public Sub New(Data() As Byte)
        ' MemoryStream wraps the caller's array without copying it, so later changes to that array
        ' show up in later reads.
        MyBase.New(New MemoryStream(Data))
    End Sub
    Public Sub New(Data() As Byte, IsLittleEndian As Boolean)
        MyBase.New(New MemoryStream(Data))
        mIsLittleEndian = IsLittleEndian
    End Sub
    ''' <summary>
    ''' Can be changed between reads; it affects only the reads made after the change.
    ''' </summary>
    Public Property IsLittleEndian As Boolean
        Get
            Return mIsLittleEndian
        End Get
        Set(value As Boolean)
            mIsLittleEndian = value
        End Set
    End Property
    Public ReadOnly Property EndOfData As Boolean
        Get
            ' True once every byte has been consumed, and true from the start for an empty array.
            Return Me.BaseStream.Position = Me.BaseStream.Length
        End Get
    End Property
    Public ReadOnly Property Position As Int64
        Get
            Return Me.BaseStream.Position
        End Get
    End Property
    Public ReadOnly Property Length As Int64
        Get
            Return Me.BaseStream.Length
        End Get
    End Property
    ''' <summary>
    ''' Length minus Position, so it is 0 exactly when EndOfData is true.
    ''' </summary>
    Public ReadOnly Property BytesRemaining As Int64
        Get
            Return Length - Position
        End Get
    End Property
    ''' <summary>
    ''' Reads one byte and rewinds the stream to where it was, so the next read sees the same byte;
    ''' at end of data ReadByte throws instead.
    ''' </summary>
    Public Overridable Function PeekByte() As Byte
        Dim V As Byte
        Dim Start As Int64 = Me.BaseStream.Position
        V = Me.ReadByte
        Me.BaseStream.Position = Start
        Return V
    End Function
    Public Overridable Function PeekUInt16() As UInt16
        Dim V As UInt16
        Dim Start As Int64 = Me.BaseStream.Position
        ' Goes through the overridden ReadUInt16, so the peeked value uses the current byte order
        ' before the position is moved back two bytes.
        V = Me.ReadUInt16
        Me.BaseStream.Position = Start
        Return V
    End Function
    Public Overridable Function PeekUInt32() As UInt32
        Dim V As UInt32
        Dim Start As Int64 = Me.BaseStream.Position
        V = Me.ReadUInt32
        Me.BaseStream.Position = Start
        Return V
    End Function
    ''' <summary>
    ''' Count is a number of bytes, not characters: three bytes holding one three-byte UTF-8
    ''' character yield a one-char string. If the data ends early, only the bytes left are decoded.
    ''' </summary>
    Public Overloads Function ReadString(ByVal Count As UInt16, Optional Encoding As System.Text.Encoding = Nothing) As String
        If Encoding Is Nothing Then Encoding = Encoding.UTF8
        Dim B() As Byte = ReadBytes(Count)
        Return Encoding.GetString(B, 0, B.Length)
    End Function
    Public Overrides Function ReadInt16() As Short
        ' Near the end of data ReadBytes returns a shorter array, and BitConverter then throws
        ' rather than reading past it.
        Dim D() As Byte = ReadBytes(2)
        ' With big-endian data the bytes 00 01 are reversed to 01 00, which BitConverter on a
        ' little-endian machine reads as 1.
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToInt16(D, 0)
    End Function
    Public Overrides Function ReadInt32() As Integer
        Dim D() As Byte = ReadBytes(4)
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToInt32(D, 0)
    End Function
    Public Overrides Function ReadInt64() As Long
        Dim D() As Byte = ReadBytes(8)
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToInt64(D, 0)
    End Function
    Public Overrides Function ReadUInt16() As UInt16
        Dim D() As Byte = ReadBytes(2)
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToUInt16(D, 0)
    End Function
    Public Overrides Function ReadUInt32() As UInt32
        Dim D() As Byte = ReadBytes(4)
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToUInt32(D, 0)
    End Function
    Public Overrides Function ReadUInt64() As UInt64
        Dim D() As Byte = ReadBytes(8)
        ReverseBytesIfNecessary(D)
        Return BitConverter.ToUInt64(D, 0)
    End Function
    Public Function ReadInt16Array(ByVal count As Integer) As Short()
        ' DataOut(count - 1) gives exactly count slots, and a count of 0 gives an empty array.
        Dim DataOut(count - 1) As Short
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadInt16()
        Next
        Return DataOut
    End Function
    Public Function ReadInt32Array(ByVal count As Integer) As Integer()
        Dim DataOut(count - 1) As Integer
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadInt32()
        Next
        Return DataOut
    End Function
    Public Function ReadInt64Array(ByVal count As Integer) As Long()
        Dim DataOut(count - 1) As Long
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadInt64()
        Next
        Return DataOut
    End Function
    Public Function ReadUInt16Array(ByVal count As Integer) As UInt16()
        Dim DataOut(count - 1) As UInt16
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadUInt16()
        Next
        Return DataOut
    End Function
    Public Function ReadUInt32Array(ByVal count As Integer) As UInt32()
        Dim DataOut(count - 1) As UInt32
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadUInt32()
        Next
        Return DataOut
    End Function
    Public Function ReadUInt64Array(ByVal count As Integer) As UInt64()
        Dim DataOut(count - 1) As UInt64
        For i As Integer = 0 To count - 1
            DataOut(i) = ReadUInt64()
        Next
        Return DataOut
    End Function
    Public Function ReadCharList(ByVal count As Integer) As List(Of Char)
        ' ReadChar decodes with the reader's text encoding, so byte order does not apply and one
        ' char may take several bytes.
        Dim DataOut As New List(Of Char)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadChar())
        Next
        Return DataOut
    End Function
    Public Function ReadInt16List(ByVal count As Integer) As List(Of Short)
        Dim DataOut As New List(Of Short)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadInt16)
        Next
        Return DataOut
    End Function
    Public Function ReadInt32List(ByVal count As Integer) As List(Of Integer)
        Dim DataOut As New List(Of Integer)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadInt32)
        Next
        Return DataOut
    End Function
    Public Function ReadInt64List(ByVal count As Integer) As List(Of Int64)
        Dim DataOut As New List(Of Int64)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadInt64)
        Next
        Return DataOut
    End Function
    Public Function ReadByteList(ByVal count As Integer) As List(Of Byte)
        ' Single bytes have no order, so this list does not depend on IsLittleEndian.
        Dim DataOut As New List(Of Byte)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadByte)
        Next
        Return DataOut
    End Function
    Public Function ReadUInt16List(ByVal count As Integer) As List(Of UInt16)
        Dim DataOut As New List(Of UInt16)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadUInt16)
        Next
        Return DataOut
    End Function
    Public Function ReadUInt32List(ByVal count As Integer) As List(Of UInt32)
        Dim DataOut As New List(Of UInt32)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadUInt32)
        Next
        Return DataOut
    End Function
    Public Function ReadUInt64List(ByVal count As Integer) As List(Of UInt64)
        Dim DataOut As New List(Of UInt64)
        For i As Integer = 0 To count - 1
            DataOut.Add(ReadUInt64)
        Next
        Return DataOut
    End Function
    ''' <summary>
    ''' Reverses the caller's array in place, since an array passed ByVal still refers to the same
    ''' elements.
    ''' </summary>
    Private Sub ReverseBytesIfNecessary(ByVal Data() As Byte)
        If mIsLittleEndian = False Then
            Array.Reverse(Data)
        End If
    End Sub

End Class
End Namespace
