Imports RenleTro.RFID.EPCglobal.LLRP

Namespace LLRP
#Region "Binary Reader / Writer"
    ''' <summary>
    ''' Builds an LLRP message in a growing in-memory stream. Numbers are written big-endian,
    ''' strings and lists get a UInt16 length prefix, and parameters encode themselves back into
    ''' this writer.
    ''' </summary>
    Public Class BinaryWriter
        ''' <summary>
        ''' Always wraps the MemoryStream created in New, and GetData's cast depends on that.
        ''' </summary>
        Protected bw As System.IO.BinaryWriter

        Public Sub New()
            bw = New System.IO.BinaryWriter(New IO.MemoryStream)
        End Sub

        ''' <summary>
        ''' Setting Position lets a caller move back over bytes already written and overwrite them.
        ''' Later writes continue from the new spot.
        ''' </summary>
        Public Property Position() As Long
            Get
                Return bw.BaseStream.Position
            End Get
            Set(ByVal Value As Long)
                bw.BaseStream.Position = Value
            End Set
        End Property

        ''' <summary>
        ''' ToArray returns the stream's whole contents, whatever Position currently is.
        ''' </summary>
        Public Function GetData() As Byte()
            Return (CType(bw.BaseStream, IO.MemoryStream)).ToArray()
        End Function

        Public Sub Write(ByVal Value As SByte)
            bw.Write(Value)
        End Sub

        Public Sub Write(ByVal Value As Byte)
            bw.Write(Value)
        End Sub

        ''' <summary>
        ''' BitConverter gives host byte order, so reversing it yields big-endian on a little-endian
        ''' host: 0x1234 becomes 12 34. The other integer overloads do the same at their own widths.
        ''' </summary>
        Public Sub Write(ByVal Value As Int16)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        Public Sub Write(ByVal Value As UInt16)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        Public Sub Write(ByVal Value As Int32)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        Public Sub Write(ByVal Value As UInt32)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        Public Sub Write(ByVal Value As Int64)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        Public Sub Write(ByVal Value As UInt64)
            Dim b() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(b)
            bw.Write(b)
        End Sub

        ''' <summary>
        ''' Raw bytes with no count prefix. Nothing writes nothing at all.
        ''' </summary>
        Public Sub Write(ByVal ByteArray() As Byte)
            If ByteArray Is Nothing Then Exit Sub
            bw.Write(ByteArray)
        End Sub

        ''' <summary>
        ''' Arrays are written element by element with no count prefix, so the reader must already
        ''' know how many follow.
        ''' </summary>
        Public Sub Write(ByVal Int16Array() As Int16)
            If Int16Array Is Nothing Then Exit Sub
            For Each n As Int16 In Int16Array
                Write(n)
            Next
        End Sub

        Public Sub Write(ByVal UInt16Array() As UInt16)
            If UInt16Array Is Nothing Then Exit Sub
            For Each n As UInt16 In UInt16Array
                Write(n)
            Next
        End Sub

        Public Sub Write(ByVal Int32Array() As Int32)
            If Int32Array Is Nothing Then Exit Sub
            For Each n As Int32 In Int32Array
                Write(n)
            Next
        End Sub

        Public Sub Write(ByVal UInt32Array() As UInt32)
            If UInt32Array Is Nothing Then Exit Sub
            For Each n As UInt32 In UInt32Array
                Write(n)
            Next
        End Sub

        Public Sub Write(ByVal Int64Array() As Int64)
            If Int64Array Is Nothing Then Exit Sub
            For Each n As Int64 In Int64Array
                Write(n)
            Next
        End Sub
        Public Sub Write(ByVal UInt64Array() As UInt64)
            If UInt64Array Is Nothing Then Exit Sub
            For Each n As UInt64 In UInt64Array
                Write(n)
            Next
        End Sub

        ''' <summary>
        ''' Unlike arrays, lists get a UInt16 element count first. Nothing is written as an empty
        ''' list, that is 00 00.
        ''' </summary>
        Public Sub Write(ByVal ListOfBytes As System.Collections.Generic.List(Of Byte))
            If ListOfBytes Is Nothing Then ListOfBytes = New List(Of Byte)
            Write(CType(ListOfBytes.Count, UInt16))
            Write(ListOfBytes.ToArray)
        End Sub

        Public Sub Write(ByVal ListOfUInt16s As System.Collections.Generic.List(Of UInt16))
            If ListOfUInt16s Is Nothing Then ListOfUInt16s = New List(Of UInt16)
            Write(CType(ListOfUInt16s.Count, UInt16))
            Write(ListOfUInt16s.ToArray)
        End Sub

        Public Sub Write(ByVal ListOfUInt32s As System.Collections.Generic.List(Of UInt32))
            If ListOfUInt32s Is Nothing Then ListOfUInt32s = New List(Of UInt32)
            Write(CType(ListOfUInt32s.Count, UInt16))
            Write(ListOfUInt32s.ToArray)
        End Sub

        Public Sub Write(ByVal ListOfUInt64s As System.Collections.Generic.List(Of UInt64))
            If ListOfUInt64s Is Nothing Then ListOfUInt64s = New List(Of UInt64)
            Write(CType(ListOfUInt64s.Count, UInt16))
            Write(ListOfUInt64s.ToArray)
        End Sub

        ''' <summary>
        ''' The prefix counts UTF-8 bytes, not characters, so "é" becomes 00 02 C3 A9. Nothing
        ''' writes 00 00.
        ''' </summary>
        Public Sub Write(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Value)
            Write(CType(Bytes.Length, UInt16))
            Write(Bytes)
        End Sub

        ''' <summary>
        ''' Writes the bit count first, then Data, whose length Set has already fixed at
        ''' (BitCount+7)\8 bytes. Nothing becomes an empty vector, written as 00 00.
        ''' </summary>
        Public Sub Write(ByVal bv As BitVector)
            If bv Is Nothing Then bv = New BitVector
            Write(bv.BitCount)
            Write(bv.Data)
        End Sub

        ''' <summary>
        ''' The parameter writes its own bytes at the current Position, so the order of calls
        ''' decides the order in the message.
        ''' </summary>
        Public Sub Write(ByVal Param As Parameter)
            If Param Is Nothing Then Exit Sub
            Param.EncodeInto(Me)
        End Sub

        ''' <summary>
        ''' Parameters are written back to back with no count, each by its own EncodeInto. A Nothing
        ''' list writes nothing.
        ''' </summary>
        Public Sub Write(Of T As Parameter)(ByVal ParamList As System.Collections.Generic.List(Of T))
            If ParamList Is Nothing Then Exit Sub
            For Each p As Parameter In ParamList
                p.EncodeInto(Me)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' The mirror of BinaryWriter: reads LLRP's big-endian fields, length-prefixed strings, bit
    ''' vectors and lists from a byte array.
    ''' </summary>
    Public Class BinaryReader
        ''' <summary>
        ''' The whole message. Reads never change it; only mPosition moves.
        ''' </summary>
        Protected mData() As Byte
        Protected mPosition As Long

        ''' <summary>
        ''' Nothing becomes an empty array, so every read throws EndOfStreamException.
        ''' </summary>
        Public Sub New(ByVal Data() As Byte)
            mData = If(Data, New Byte() {})
        End Sub

        ''' <summary>
        ''' Set without a bounds check; later reads check against BytesRemaining.
        ''' </summary>
        Public Property Position() As Long
            Get
                Return mPosition
            End Get
            Set(ByVal Value As Long)
                mPosition = Value
            End Set
        End Property

        Public ReadOnly Property BytesRemaining() As Long
            Get
                Return mData.Length - mPosition
            End Get
        End Property

        ''' <summary>
        ''' True both at the exact end and past it, for example after Position is set beyond the
        ''' data.
        ''' </summary>
        Public ReadOnly Property EndOfData() As Boolean
            Get
                Return BytesRemaining <= 0
            End Get
        End Property

        ''' <summary>
        ''' Reads and then steps back, so at end of data it throws without moving Position.
        ''' </summary>
        Public Function PeekByte() As Byte
            Dim Value As Byte = ReadByte()
            mPosition -= 1
            Return Value
        End Function

        Public Function PeekUInt16() As UInt16
            Dim Value As UInt16 = ReadUInt16()
            mPosition -= 2
            Return Value
        End Function

        Public Function ReadByte() As Byte
            ' Checks before advancing, so a failed read leaves Position unchanged.
            If BytesRemaining < 1 Then Throw New IO.EndOfStreamException()
            mPosition += 1
            Return mData(CInt(mPosition - 1))
        End Function

        Public Function ReadBytes(ByVal Count As Integer) As Byte()
            ' Negative counts and reads past the end throw before any copy, leaving Position where
            ' it was.
            If Count < 0 OrElse BytesRemaining < Count Then Throw New IO.EndOfStreamException()
            Dim Result(Count - 1) As Byte
            Array.Copy(mData, mPosition, Result, 0, Count)
            mPosition += Count
            Return Result
        End Function

        Public Function ReadByteArray(ByVal Count As UInt32) As Byte()
            Return ReadBytes(CInt(Count))
        End Function

        ''' <summary>Reads Count bytes as one big-endian number.</summary>
        Private Function ReadBigEndian(ByVal Count As Integer) As UInt64
            ' Each byte shifts the value so far up by 8 bits. Bytes 12 34 give 0x12, then 0x1234.
            Dim Value As UInt64 = 0
            For Each b As Byte In ReadBytes(Count)
                Value = (Value << 8) Or b
            Next
            Return Value
        End Function

        Public Function ReadUInt16() As UInt16
            Return CUShort(ReadBigEndian(2))
        End Function

        ''' <summary>
        ''' Reinterprets the 16 bits as signed, so FF FE reads as 0xFFFE and comes back as -2.
        ''' GetBytes and ToInt16 share host order, so the bits round-trip.
        ''' </summary>
        Public Function ReadInt16() As Int16
            Return BitConverter.ToInt16(BitConverter.GetBytes(ReadUInt16()), 0)
        End Function

        Public Function ReadUInt32() As UInt32
            Return CUInt(ReadBigEndian(4))
        End Function

        Public Function ReadUInt64() As UInt64
            Return ReadBigEndian(8)
        End Function

        ''' <summary>
        ''' The UInt16 prefix is a byte count, read before the UTF-8 bytes it covers, matching the
        ''' writer's string layout.
        ''' </summary>
        Public Function ReadString() As String
            Return System.Text.Encoding.UTF8.GetString(ReadBytes(ReadUInt16()))
        End Function

        ''' <summary>
        ''' The byte count comes from the bit count, so a prefix of 12 bits is followed by 2 bytes.
        ''' </summary>
        Public Function ReadBitVector() As BitVector
            Dim BitCount As UInt16 = ReadUInt16()
            Return New BitVector(BitCount, ReadBytes(BitVector.CalcByteCountFromBitCount(BitCount)))
        End Function

        Public Function ReadListOfByte() As List(Of Byte)
            Return New List(Of Byte)(ReadBytes(ReadUInt16()))
        End Function

        Public Function ReadListOfUInt16() As List(Of UInt16)
            Dim Result As New List(Of UInt16)
            ' The For bound is evaluated once, so the count prefix is read before any element. A
            ' count of 0 gives an empty list.
            For i As Integer = 1 To ReadUInt16()
                Result.Add(ReadUInt16())
            Next
            Return Result
        End Function

        Public Function ReadListOfUInt32() As List(Of UInt32)
            Dim Result As New List(Of UInt32)
            For i As Integer = 1 To ReadUInt16()
                Result.Add(ReadUInt32())
            Next
            Return Result
        End Function
    End Class
#End Region

    ''' <summary>
    ''' A bit string of a stated length stored in whole bytes. Set keeps Data exactly as long as the
    ''' bit count needs.
    ''' </summary>
    Public Class BitVector
        Protected mBitCount As UInt16
        Protected mData() As Byte

        Public Sub New()
            [Set](0US, New Byte() {})
        End Sub

        Public Sub New(ByVal BitCount As UInt16, ByVal Data() As Byte)
            [Set](BitCount, Data)
        End Sub

        Public ReadOnly Property BitCount() As UInt16
            Get
                Return mBitCount
            End Get
        End Property
        Public ReadOnly Property Data() As Byte()
            Get
                Return mData
            End Get
        End Property
        Public ReadOnly Property ByteCount() As UInt16
            Get
                Return CalcByteCountFromBitCount(mBitCount)
            End Get
        End Property

        Public Sub [Set](ByVal BitCount As UInt16, ByVal Data() As Byte)
            mBitCount = BitCount
            ' Trims or zero-pads Data to fit the bit count. With 10 bits, 5 bytes keep only the
            ' first 2, and 1 byte gets a zero byte appended. 0 bits gives an empty array.
            ReDim Preserve Data(CalcByteCountFromBitCount(mBitCount) - 1)
            mData = Data
        End Sub

        ''' <summary>
        ''' Rounds up to whole bytes, so 1 and 8 bits both need 1 byte and 9 bits need 2.
        ''' </summary>
        Public Shared Function CalcByteCountFromBitCount(ByVal BitCount As UInt16) As UInt16
            Return CType((BitCount + 7US) \ 8US, UInt16)
        End Function
    End Class
End Namespace
