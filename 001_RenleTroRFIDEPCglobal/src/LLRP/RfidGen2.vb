Imports RenleTro.RFID.EPCglobal.LLRP

Namespace LLRP
#Region "Binary Reader / Writer"
    Public Class BinaryWriter
        Protected bw As System.IO.BinaryWriter

        Public Sub New()
            bw = New System.IO.BinaryWriter(New IO.MemoryStream)
        End Sub

        Public Property Position() As Long
            Get
                Return bw.BaseStream.Position
            End Get
            Set(ByVal Value As Long)
                bw.BaseStream.Position = Value
            End Set
        End Property

        Public Function GetData() As Byte()
            Return (CType(bw.BaseStream, IO.MemoryStream)).ToArray()
        End Function

        Public Sub Write(ByVal Value As SByte)
            bw.Write(Value)
        End Sub

        Public Sub Write(ByVal Value As Byte)
            bw.Write(Value)
        End Sub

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

        Public Sub Write(ByVal ByteArray() As Byte)
            If ByteArray Is Nothing Then Exit Sub
            bw.Write(ByteArray)
        End Sub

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

        Public Sub Write(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            Write(CType(Value.Length, UInt16))
            Write(System.Text.Encoding.UTF8.GetBytes(Value))
        End Sub

        Public Sub Write(ByVal bv As BitVector)
            If bv Is Nothing Then bv = New BitVector
            Write(bv.BitCount)
            Write(bv.Data)
        End Sub

        Public Sub Write(ByVal Param As Parameter)
            If Param Is Nothing Then Exit Sub
            Param.EncodeInto(Me)
        End Sub

        Public Sub Write(Of T As Parameter)(ByVal ParamList As System.Collections.Generic.List(Of T))
            If ParamList Is Nothing Then Exit Sub
            For Each p As Parameter In ParamList
                p.EncodeInto(Me)
            Next
        End Sub

    End Class
#End Region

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
            ReDim Preserve Data(CalcByteCountFromBitCount(mBitCount) - 1)
            mData = Data
        End Sub

        Public Shared Function CalcByteCountFromBitCount(ByVal BitCount As UInt16) As UInt16
            Return CType((BitCount + 7US) \ 8US, UInt16)
        End Function
    End Class
End Namespace
