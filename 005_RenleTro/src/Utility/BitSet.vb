' Stores a fixed number of bits packed into a byte array, where bit n lives in byte n \ 8 under
' mask 1 << (n Mod 8), so byte 0 holds the lowest bits. The constructors fill that array from a
' bit count, another set, raw bytes or a hex string. Single-bit methods index into it directly,
' and SetBits/GetBits move whole fields of bits in and out of integers. The shift operators copy
' the set before shifting, while the shift methods change it in place. The string and byte outputs
' list the highest byte first.
Namespace Utility
Public Class BitSet
    Implements ICloneable, IComparable, IEquatable(Of BitSet)

    ''' <summary>
    ''' Logical bit count reported by Size; it can be smaller than mBits.Length * 8 when the last
    ''' byte is only partly used.
    ''' </summary>
    Dim mNumBits As Integer
    Dim mBits() As Byte
    Public Sub New(ByVal NumBits As Integer)
        mNumBits = NumBits
        ' Rounds up to whole bytes, e.g. 12 bits need (12 + 7) \ 8 = 2 bytes.
        Dim NumBytes As Integer = (NumBits + 7) \ 8
        ReDim mBits(NumBytes - 1)
        Call Reset()
    End Sub

    Public Sub New(ByVal BitSet As BitSet)
        mNumBits = BitSet.Size
        ReDim mBits(0 To BitSet.mBits.Length() - 1)
        Array.Copy(BitSet.mBits, mBits, BitSet.mBits.Length)
    End Sub

    Public Sub New(ByVal ByteArray() As Byte)
        ' Every byte counts as 8 bits, so Size is always a multiple of 8 here.
        mNumBits = CInt(ByteArray.Length()) * 8
        ReDim mBits(0 To ByteArray.Length() - 1)
        Array.Copy(ByteArray, mBits, ByteArray.Length)
    End Sub

    Public Sub New(ByVal HexString As String)
        ' Size is taken from the unpadded length, so "1A3" gives 12 bits even though it fills 2
        ' bytes.
        mNumBits = HexString.Length() * 4
        ' An odd length gets a leading zero, so every byte parses from exactly two digits.
        If (HexString.Length Mod 2) = 1 Then HexString = "0" & HexString
        mBits = New Byte((HexString.Length \ 2) - 1) {}
        For i As Integer = 0 To (HexString.Length \ 2) - 1
            Try
                mBits(i) = Byte.Parse(HexString.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
            Catch
                ' Any parse failure, such as a non-hex character, is reported as
                ' ArithmeticException.
                Throw New ArithmeticException("Invalid Hex String")
            End Try
        Next
        ' Digit pairs are parsed from the left, so reversing puts the last pair in byte 0; "01A3"
        ' becomes {&HA3, &H01}.
        Array.Reverse(mBits)
    End Sub

    Public ReadOnly Property Any() As Boolean
        Get
            For Each Iterator As Byte In mBits
                If Iterator <> 0 Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property None() As Boolean
        Get
            For Each Iterator As Byte In mBits
                If Iterator <> 0 Then Return False
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Dim BitTotal As Integer = 0
            For i As Integer = 0 To mBits.Length() - 1
                For first As Integer = 0 To 7
                    Dim bitMask As Byte = CByte(1 << (first And 7))
                    If (mBits(i) And bitMask) <> 0 Then
                        BitTotal += 1
                    End If
                Next
            Next
            Return BitTotal
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return mNumBits
        End Get
    End Property

    ''' <summary>
    ''' ReDim Preserve keeps the low bytes and adds zero bytes or drops high bytes; bits inside a
    ''' kept last byte are left as they are.
    ''' </summary>
    Public Sub Resize(ByVal NumBits As Integer)
        mNumBits = NumBits
        Dim NumBytes As Integer = (NumBits + 7) \ 8
        ReDim Preserve mBits(NumBytes - 1)
    End Sub

    Public Shared Operator >>(ByVal Value As BitSet, ByVal Amount As Integer) As BitSet
        ' Shifts a copy, so the operand is left unchanged.
        Dim rval As New BitSet(Value)
        rval.RightShift(Amount)
        Return rval
    End Operator

    Public Shared Operator <<(ByVal Value As BitSet, ByVal Amount As Integer) As BitSet
        Dim rval As New BitSet(Value)
        rval.LeftShift(Amount)
        Return rval
    End Operator

    Public Sub LeftShift(ByVal ShiftBits As Integer)
        If ShiftBits > 0 Then
            ' Whole-byte part of the shift; the remaining 0-7 bits are handled after it.
            Dim cShifts As Integer = (ShiftBits \ 8)

            If cShifts > 0 Then
                ' Runs from the top down so each source byte is read before it is overwritten.
                For i As Integer = mBits.Length() - 1 To cShifts Step -1
                    mBits(i) = mBits(i - cShifts)
                Next

                ' Math.Min keeps the zero-fill inside the array when the shift is longer than the
                ' set.
                For i As Integer = Math.Min(cShifts, mBits.Length()) - 1 To 0 Step -1
                    mBits(i) = 0
                Next
            End If

            ShiftBits = ShiftBits Mod 8

            If ShiftBits > 0 Then
                For i As Integer = mBits.Length() - 1 To 0 Step -1
                    ' Byte shifts drop the bits pushed out the top; those bits are carried into
                    ' the next byte up by the next line.
                    mBits(i) <<= (ShiftBits And 7)

                    If i > 0 Then
                        ' And binds looser than minus, so this is (8 - ShiftBits) And 7. Byte i-1
                        ' is not shifted yet because the loop runs downward; with a shift of 3,
                        ' byte 0 = &HE0 gives byte 1 its low bits &H07.
                        mBits(i) = CByte(mBits(i) Or (mBits(i - 1) >> (8 - ShiftBits And 7)))
                    End If
                Next
            End If
        ElseIf ShiftBits < 0 Then
            ' A negative amount shifts the other way, and zero changes nothing.
            RightShift((0 - ShiftBits))
        End If
    End Sub

    Public Sub RightShift(ByVal ShiftBits As Integer)
        If ShiftBits > 0 Then

            Dim cShifts As Integer = (ShiftBits \ 8)
            If cShifts > 0 Then
                ' Runs upward so each source byte at i + cShifts is read before it is overwritten;
                ' the top cShifts bytes are then zeroed.
                For i As Integer = 0 To mBits.Length() - 1 - cShifts
                    mBits(i) = mBits(i + cShifts)
                Next

                For i As Integer = Math.Max(mBits.Length() - cShifts, 0) To mBits.Length() - 1
                    mBits(i) = 0
                Next
            End If

            ShiftBits = ShiftBits Mod 8

            If ShiftBits > 0 Then
                For i As Integer = 0 To mBits.Length() - 1
                    mBits(i) >>= (ShiftBits And 7)

                    If i < mBits.Length() - 1 Then
                        ' Byte i+1 is still unshifted because the loop runs upward, so its low
                        ' bits become the top bits of byte i.
                        mBits(i) = CByte(mBits(i) Or (mBits(i + 1) << (8 - ShiftBits And 7)))
                    End If
                Next
            End If
        ElseIf ShiftBits < 0 Then
            Call LeftShift(0 - ShiftBits)
        End If
    End Sub

    Public Sub Flip()
        For i As Integer = 0 To mBits.Length() - 1
            mBits(i) = CByte(mBits(i) Xor &HFF)
        Next

        ' Keeps only the used bits of the last byte, e.g. 12 bits gives 12 Mod 8 = 4 and mask
        ' &H0F; a multiple of 8 gives 0, which becomes &HFF.
        Dim Mask As Byte = CByte(((1 << (mNumBits Mod 8)) - 1) And &HFF)
        If Mask = 0 Then
            Mask = &HFF
        End If

        mBits(mBits.Length() - 1) = CByte(mBits(mBits.Length() - 1) And Mask)
    End Sub

    Public Sub Flip(ByVal BitNum As Integer)

        ' An index at or past Size throws IndexOutOfRangeException; the same check guards Reset,
        ' Set, SetState and Test.
        If BitNum >= mNumBits Then Throw New IndexOutOfRangeException()
        Dim byteNum As Integer = BitNum \ 8
        Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And &H7))

        mBits(byteNum) = CByte(mBits(byteNum) Xor BitMask)
    End Sub

    Public Sub Reset()
        For i As Integer = 0 To mBits.Length() - 1
            mBits(i) = &H0
        Next
    End Sub

    Public Sub Reset(ByVal BitNum As Integer)
        If BitNum >= mNumBits Then Throw New IndexOutOfRangeException()
        Dim byteNum As Integer = BitNum \ 8
        Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And &H7))

        mBits(byteNum) = CByte(mBits(byteNum) And (Not BitMask))
    End Sub

    Public Sub [Set]()
        For i As Integer = 0 To mBits.Length() - 1
            mBits(i) = &HFF
        Next

        Dim Mask As Byte = CByte(((1 << (mNumBits Mod 8)) - 1) And &HFF)
        If Mask = 0 Then
            Mask = &HFF
        End If

        ' The last byte is overwritten with the mask, so the unused bits above Size stay clear.
        mBits(mBits.Length() - 1) = Mask
    End Sub

    Public Sub [Set](ByVal BitNum As Integer)
        If BitNum >= mNumBits Then Throw New IndexOutOfRangeException()
        Dim byteNum As Integer = BitNum \ 8
        Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And &H7))
        mBits(byteNum) = CByte(mBits(byteNum) Or BitMask)
    End Sub

    Public Sub SetState(ByVal BitNum As Integer, ByVal State As Integer)
        If BitNum >= mNumBits Then Throw New IndexOutOfRangeException()
        Dim byteNum As Integer = BitNum \ 8
        Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And &H7))
        Dim b As Byte = mBits(byteNum)

        ' Clears the bit first and then sets it for any nonzero State, so the result is the same
        ' whatever the bit held before.
        b = CByte(b And Not BitMask)
        If (State <> 0) Then b = CByte(b Or BitMask)
        mBits(byteNum) = b
    End Sub

    Public Function Test(ByVal BitNum As Integer) As Integer
        If BitNum >= mNumBits Then Throw New IndexOutOfRangeException()

        Dim byteNum As Integer = BitNum \ 8
        Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And &H7))

        If (mBits(byteNum) And BitMask) <> 0 Then
            Return 1
        End If
        Return 0
    End Function

    Public Sub SetBits(ByVal Data As ULong, ByVal LastBit As Integer, ByVal FirstBit As Integer)
        ' Writes Data's lowest bit to FirstBit and continues upward to LastBit; e.g. Data = 5 with
        ' FirstBit 4 and LastBit 6 sets bits 4 and 6 and clears bit 5. Bits of Data beyond the
        ' range are ignored.
        For i As Integer = FirstBit To LastBit Step 1
            Call SetState(i, CInt(Data Mod 2))
            Data >>= 1
        Next
    End Sub

    Public Sub SetBits(ByVal Data As Byte, ByVal LastBit As Integer, ByVal FirstBit As Integer)
        Call SetBits(CULng(Data), LastBit, FirstBit)
    End Sub

    Public Sub SetBits(ByVal Data As Integer, ByVal LastBit As Integer, ByVal FirstBit As Integer)
        Call SetBits(CULng(Data), LastBit, FirstBit)
    End Sub

    Public Sub SetBits(ByVal Data As UInteger, ByVal LastBit As Integer, ByVal FirstBit As Integer)
        Call SetBits(CULng(Data), LastBit, FirstBit)
    End Sub

    ''' <summary>
    ''' Inverse of SetBits: reads from LastBit down to FirstBit, shifting left each time, so LastBit
    ''' ends up as the highest bit of the result; ranges wider than 64 bits lose their top bits.
    ''' </summary>
    Public Function GetBits(ByVal LastBit As Integer, ByVal FirstBit As Integer) As ULong
        Dim Results As ULong = 0
        Dim BitIndex As Integer
        For BitIndex = LastBit To FirstBit Step -1
            Results <<= 1
            If Test(BitIndex) <> 0 Then Results = Results Or 1UL
        Next
        Return Results
    End Function

    Public Function GetBytes() As Byte()
        ' Returns a copy with byte 0 holding the lowest bits, so changing the result does not
        ' affect the set.
        Dim bTotal As Byte() = New Byte(0 To mBits.Length() - 1) {}
        Array.Copy(mBits, bTotal, mBits.Length())
        Return bTotal
    End Function

    Public Function GetBinString() As String
        Dim val As String = ""
        ' Highest byte first, and highest bit first within each byte, so the string reads like a
        ' binary number; it always has mBits.Length * 8 digits, including unused bits.
        For i As Integer = mBits.Length - 1 To 0 Step -1
            For first As Integer = 7 To 0 Step -1
                Dim bitMask As Byte = CByte(1 << (first Mod 8))
                If (mBits(i) And bitMask) <> 0 Then
                    val &= "1"
                Else : val &= "0"
                End If
            Next
        Next
        Return val
    End Function

    Public Function GetHexString() As String
        Dim val As String = ""
        ' Same order as GetBinString; a hex string of even length passed back to the hex
        ' constructor gives the same bytes.
        For i As Integer = mBits.Length - 1 To 0 Step -1
            val &= mBits(i).ToString("X2")
        Next
        Return val
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return New BitSet(Me)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Any argument that is not a BitSet, including Nothing, sorts as smaller than this set.
        Dim bS As BitSet = TryCast(obj, BitSet)
        If bS Is Nothing Then
            Return -1
        Else
            Dim [cByte] As Integer = Math.Min(mBits.Length, bS.mBits.Length)
            ' Comparison starts at byte 0, the lowest bits, so this is not numeric order: {&H01,
            ' &H00} ranks above {&H00, &H01}.
            For i As Integer = 0 To [cByte] - 1
                If CUInt(mBits(i)) < CUInt(bS.mBits(i)) Then
                    Return -1
                ElseIf CUInt(mBits(i)) > CUInt(bS.mBits(i)) Then
                    Return 1
                End If
            Next

            ' When the shared bytes match, the set with fewer bytes ranks lower.
            If mBits.Length < bS.mBits.Length Then
                Return -1
            ElseIf mBits.Length > bS.mBits.Length Then
                Return 1
            End If

            Return 0
        End If
    End Function

    Public Overloads Function Equals(ByVal other As BitSet) As Boolean Implements IEquatable(Of BitSet).Equals
        ' Equality means the same bytes and the same byte length; Size itself is not compared, so
        ' a 12-bit and a 16-bit set with equal bytes are equal.
        Return CompareTo(other) = 0
    End Function
End Class
End Namespace
