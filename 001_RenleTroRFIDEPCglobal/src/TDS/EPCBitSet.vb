Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Text.RegularExpressions

Namespace TDS
''' <summary>An array of bits that can be resized, shifted, flipped, set,
''' reset and queried.</summary>
<CLSCompliant(False)>
Public Class EPCBitSet
  Implements IComparable
  Implements IComparable(Of EPCBitSet)
  Implements IEquatable(Of EPCBitSet)

#Region " Private Fields "

  ''' <summary>Size of the bit set.</summary>
  Protected mNumBits As Int32

  ''' <summary>Bits - always multiple of 16.</summary>
  Protected mBitData() As UInt16

  ''' <summary>The number of bits we need to shift right to align the MSB
  ''' of the first word properly.</summary>
  Protected mShiftBits As Int32

  ''' <summary>Mask to apply to the last word to zero out the padding bits.</summary>
  Protected mLastWordMask As UInt16

#End Region

#Region " Constructors "
  ''' <summary>Constructs a <see cref="EPCBitSet" /> of the specified length
  ''' in bits.</summary>
  ''' <param name="NumBits">Number of bits.</param>
  Public Sub New(ByVal NumBits As Int32)
    ' Initialize grows the empty array to enough zero words for NumBits.
    Initialize(NumBits, New UInt16() {})
  End Sub

  ''' <summary>Constructs a bit set with the specified bit array.</summary>
  ''' <param name="WordArray">Bit array.</param>
  Public Sub New(ByVal WordArray() As UInt16)
    ' A whole number of words leaves no padding, so mShiftBits is 0.
    Initialize(WordArray.Length * 16, RenleTro.Utility.ArrayEx.Clone(WordArray))
  End Sub

  ''' <summary>Constructs a bit set with the specified bit array.</summary>
  ''' <param name="NumBits">Number of bits in the set.  If this is less that
  ''' the actual number of bits in the array, the extra bits are discarded.
  ''' If this is more than the number of bits in <paramref name="WordArray" />,
  ''' pad bits of 0 are created to make up the difference.</param>
  ''' <param name="WordArray">Bit array.</param>
  Public Sub New(ByVal NumBits As Int32, ByVal WordArray() As UInt16)
    ' The array is cloned, so later changes to the caller's array do not affect this set.
    Initialize(NumBits, RenleTro.Utility.ArrayEx.Clone(WordArray))
  End Sub

  ''' <summary>Clone a <see cref="EPCBitSet" />.</summary>
  ''' <param name="WordBitSet"><see cref="EPCBitSet" /> to clone.</param>
  Public Sub New(ByVal WordBitSet As EPCBitSet)
    ' GetWords returns a copy, so the new set never shares storage with the source.
    Initialize(WordBitSet.Size, WordBitSet.GetWords)
  End Sub

  ''' <summary>Constructs a bit set with the specified bit array.</summary>
  ''' <param name="NumBits">Number of bits in the set.  If this is less that
  ''' the actual number of bits in the array, the extra bits are discarded.
  ''' If this is more than the number of bits in <paramref name="WordArray" />,
  ''' pad bits of 0 are created to make up the difference.</param>
  ''' <param name="WordArray">Bit array.</param>
  ''' <param name="CloneArray">If True, make a copy of <paramref name="WordArray" />.
  ''' Otherwise use the <paramref name="WordArray" /> as the bit array.</param>
  Public Sub New(ByVal NumBits As Int32, ByVal WordArray() As UInt16, ByVal CloneArray As Boolean)

    If CloneArray = True Then
      WordArray = RenleTro.Utility.ArrayEx.Clone(WordArray)
    End If

    ' Without cloning, the set shares the caller's array, and writes through either one show in
    ' both. If the array is too short for NumBits, Initialize replaces it with a longer copy and
    ' the sharing ends.
    Initialize(NumBits, WordArray)
  End Sub

#End Region

#Region " Public Properties "
  ''' <summary>Returns the specified word from the bit set.</summary>
  ''' <param name="Index">Index of word to be returned.</param>
  ''' <value>None.</value>
  ''' <returns>Word.</returns>
  Default Public ReadOnly Property Word(ByVal Index As Int32) As UInt16
    Get
      ' Index 0 holds the most significant bits, and the padding is in the low bits of the last
      ' word.
      Return mBitData(Index)
    End Get

  End Property

  ''' <summary>Returns number of bits in the set.</summary>
  ''' <value>None.</value>
  ''' <returns>Number of bits.</returns>
  Public ReadOnly Property Size As Int32
    Get
      Return mNumBits
    End Get

  End Property

  ''' <summary>Returns number of 16-bit words in the set.</summary>
  ''' <value>None.</value>
  ''' <returns>Number of words.</returns>
  Public ReadOnly Property NumWords As Int32
    Get
      Return mBitData.Length
    End Get

  End Property

  ''' <summary>Returns <b>True</b> if any bit is set.</summary>
  ''' <value>None.</value>
  ''' <returns>True if any bit is set.</returns>
  Public ReadOnly Property Any As Boolean
    Get
      ' Padding bits are included in this test, so it relies on them being zero.
      For lcl_iter As Int32 = mBitData.Length - 1 To 0 Step -1
        If mBitData(lcl_iter) <> 0 Then
          Return True
        End If

      Next

      Return False
    End Get

  End Property

  ''' <summary>Returns <b>True</b> if no bit is set.</summary>
  ''' <value>None.</value>
  ''' <returns>True if no bit is set.</returns>
  Public ReadOnly Property None As Boolean
    Get
      Return Not Any
    End Get

  End Property

  ''' <summary>Returns total number of bits set.</summary>
  ''' <value>None.</value>
  ''' <returns>Number of bits set.</returns>
  Public ReadOnly Property Count As Int32
    Get
      Dim lcl_NumBitsSet As Int32 = 0

      For lcl_iter As Int32 = mBitData.Length - 2 To 0 Step -1
        lcl_NumBitsSet += NumberOfBits(mBitData(lcl_iter))

      Next

      lcl_NumBitsSet += NumberOfBits(CType(mBitData(mBitData.Length - 1) And mLastWordMask, UInt16))

      Return lcl_NumBitsSet
    End Get

  End Property

#End Region

#Region " Public Methods "

  ''' <summary>Change the size of the bit set.  If the new size is less than
  ''' the current size, then the extra bits are removed.  If the new size is
  ''' more than the current size, then extra pad bits of 0 are added.</summary>
  ''' <param name="NumBits">New size in bits.</param>
  Public Sub Resize(ByVal NumBits As Int32)
    mNumBits = NumBits

    Dim lcl_NewLength As Int32 = (NumBits + 15) \ 16
    ' ReDim Preserve keeps the words from index 0, the most significant end, so words are added or
    ' dropped at the low-order end.
    ReDim Preserve mBitData(lcl_NewLength - 1)
    ' This follows the same padding rule as Initialize; 20 bits give 2 words and 12 padding bits.
    mShiftBits = mBitData.Length * 16 - mNumBits

    If mShiftBits = 0 Then
      mLastWordMask = CType(&HFFFF, UInt16)
    Else
      mLastWordMask = Not ((1US << (mShiftBits And 15)) - 1US)
      ' Bits of a shrunk set that now lie in the padding are cleared.
      mBitData(mBitData.Length - 1) = CType(mBitData(mBitData.Length - 1) And mLastWordMask, UInt16)
    End If

  End Sub

  ''' <summary>Right shift.</summary>
  ''' <param name="Value">Bit Set to be shifted.</param>
  ''' <param name="Amount">Number of bits to shift.</param>
  ''' <returns>Shifted <see cref="EPCBitSet" />.</returns>
  Public Shared Operator >>(ByVal Value As EPCBitSet, ByVal Amount As Int32) As EPCBitSet

    ' The shift works on a copy, so the operand keeps its bits.
    Dim lcl_Value As New EPCBitSet(Value)
    lcl_Value.RightShift(Amount)
    Return lcl_Value

  End Operator

  ''' <summary>Left shift.</summary>
  ''' <param name="Value">Bit Set to be shifted.</param>
  ''' <param name="Amount">Number of bits to shift.</param>
  ''' <returns>Shifted <see cref="EPCBitSet" />.</returns>
  Public Shared Operator <<(ByVal Value As EPCBitSet, ByVal Amount As Int32) As EPCBitSet

    Dim lcl_Value As New EPCBitSet(Value)
    lcl_Value.LeftShift(Amount)
    Return lcl_Value

  End Operator
  ''' <summary>Perform left shift on the bit set.</summary>
  ''' <param name="ShiftBits">Number of bits to shift.</param>
  Public Sub LeftShift(ByVal ShiftBits As Int32)

    If ShiftBits > 0 Then
      Dim lcl_ShiftWords As Int32 = ShiftBits \ 16
      Dim lcl_Iter As Int32
      Dim lcl_iter_inner As Int32

      If lcl_ShiftWords > 0 Then
        ' Moving whole words toward index 0 raises their significance by 16 bits each, and the
        ' vacated words at the end are zeroed below. Bits moved past index 0 are lost, and the
        ' size stays the same.
        For lcl_Iter = 0 To mBitData.Length - 1 - lcl_ShiftWords
          mBitData(lcl_Iter) = mBitData(lcl_Iter + lcl_ShiftWords)

        Next

        For lcl_iter_inner = Math.Max(mBitData.Length - 1 - lcl_ShiftWords + 1, 0) To mBitData.Length - 1
          mBitData(lcl_iter_inner) = 0

        Next

      End If

      ShiftBits = ShiftBits Mod 16

      If ShiftBits > 0 Then
        ' Words are processed from index 0 upward so that each word reads the next word while it
        ' is still unshifted. Reversing the order would pull in bits that were already shifted.
        For lcl_iter_inner = 0 To mBitData.Length - 1
          mBitData(lcl_iter_inner) = CType(mBitData(lcl_iter_inner) << (ShiftBits And 15), UInt16)

          If lcl_iter_inner < mBitData.Length - 1 Then
            ' VB evaluates the subtraction before And, so this is (16 - ShiftBits) And 15. For
            ' ShiftBits 1 to 15 it brings the top ShiftBits bits of the next word into the low end
            ' of this one.
            mBitData(lcl_iter_inner) = CType(mBitData(lcl_iter_inner) Or (mBitData(lcl_iter_inner + 1) >> (16 - ShiftBits And 15)), UInt16)
          End If

        Next

      End If

    ElseIf ShiftBits < 0 Then

      RightShift(0 - ShiftBits)

    End If

  End Sub
  ''' <summary>Perform right shift on the bit set.</summary>
  ''' <param name="ShiftBits">Number of bits to shift.</param>
  Public Sub RightShift(ByVal ShiftBits As Int32)

    If ShiftBits > 0 Then
      Dim lcl_ShiftWords As Int32 = ShiftBits \ 16
      Dim lcl_iter As Int32
      Dim lcl_iter_inner As Int32

      If lcl_ShiftWords > 0 Then

        ' Copying runs downward from the end so that no source word is overwritten before it is
        ' read. The first lcl_ShiftWords words are then zeroed, and bits moved past the last word
        ' are lost.
        For lcl_iter_inner = mBitData.Length - 1 To lcl_ShiftWords Step -1
          mBitData(lcl_iter_inner) = mBitData(lcl_iter_inner - lcl_ShiftWords)

        Next

        For lcl_iter = Math.Min(lcl_ShiftWords, mBitData.Length) - 1 To 0 Step -1
          mBitData(lcl_iter) = 0

        Next

      End If

      ShiftBits = ShiftBits Mod 16

      If ShiftBits > 0 Then
        ' Words are processed from the last index down so that each word reads the previous word
        ' while it is still unshifted. Ascending order would carry bits that were already shifted.
        For lcl_iter_inner = mBitData.Length - 1 To 0 Step -1
          mBitData(lcl_iter_inner) = CType(mBitData(lcl_iter_inner) >> (ShiftBits And 15), UInt16)

          If lcl_iter_inner > 0 Then
            ' The subtraction binds before And, so this moves the low ShiftBits bits of the
            ' previous, more significant word into the top of this word.
            mBitData(lcl_iter_inner) = CType(mBitData(lcl_iter_inner) Or (mBitData(lcl_iter_inner - 1) << (16 - ShiftBits And 15)), UInt16)
          End If

        Next

      End If

      ' Bits moved into the padding at the low end of the last word are cleared.
      If mShiftBits > 0 Then mBitData(mBitData.Length - 1) = CType(mBitData(mBitData.Length - 1) And mLastWordMask, UInt16)

    ElseIf ShiftBits < 0 Then

      LeftShift(0 - ShiftBits)

    End If

  End Sub

  ''' <summary>Flip -- toggle the state of every bit in the set.</summary>
  Public Sub Flip()

    For lcl_iter As Int32 = mBitData.Length - 1 To 0 Step -1
      mBitData(lcl_iter) = CType(mBitData(lcl_iter) Xor &HFFFF, UInt16)

    Next

    mBitData(mBitData.Length - 1) = CType(mBitData(mBitData.Length - 1) And mLastWordMask, UInt16)
  End Sub

  ''' <summary>Flip -- toggle the state of the specified bit in the set.</summary>
  ''' <param name="BitNum">bit to be flipped, where bit 0 is the right-most bit.</param>
  Public Sub Flip(ByVal BitNum As Int32)

    If BitNum >= mNumBits Then
      Throw New IndexOutOfRangeException
    End If

    ' Word 0 holds the most significant bits, and the padding sits in the low bits of the last
    ' word, so bit numbers count from the right of the real bits. With 20 bits, mShiftBits is 12:
    ' bit 0 maps to bit 12 of word 1, bit 4 to bit 0 of word 0, and bit 19 to bit 15 of word 0.
    Dim lcl_WordNum As Int32 = (mNumBits - 1 - BitNum) \ 16
    Dim lcl_ShiftBits As Int32 = (BitNum + mShiftBits) Mod 16
    Dim lcl_BitMask As UInt16 = CType(1 << lcl_ShiftBits, UInt16)

    mBitData(lcl_WordNum) = CType(mBitData(lcl_WordNum) Xor lcl_BitMask, UInt16)

  End Sub

  ''' <summary>Reset all bits in the bit set to <b>False</b>.</summary>
  Public Sub Reset()

    For lcl_iter As Int32 = mBitData.Length - 1 To 0 Step -1
      mBitData(lcl_iter) = 0

    Next

  End Sub

  ''' <summary>Reset the specified bit in the bit set to <b>False</b>.</summary>
  ''' <param name="BitNum">Bit to be reset.</param>
  Public Sub Reset(ByVal BitNum As Int32)

    If BitNum >= mNumBits Then
      Throw New IndexOutOfRangeException
    End If

    Dim lcl_WordNum As Int32 = (mNumBits - 1 - BitNum) \ 16
    Dim lcl_ShiftBits As Int32 = (BitNum + mShiftBits) Mod 16
    Dim lcl_BitMask As UInt16 = CType(1 << lcl_ShiftBits, UInt16)

    mBitData(lcl_WordNum) = mBitData(lcl_WordNum) And CType(Not lcl_BitMask, UInt16)

  End Sub

  ''' <summary>Reset all bits in the bit set to <b>True</b>.</summary>
  Public Sub [Set]()

    For lcl_iter As Int32 = mBitData.Length - 1 To 0 Step -1
      mBitData(lcl_iter) = CType(&HFFFF, UInt16)

    Next

    mBitData(mBitData.Length - 1) = mLastWordMask
  End Sub

  ''' <summary>Set the specified bit in the bit set to <b>True</b>.</summary>
  ''' <param name="BitNum">Bit number to be set.</param>
  Public Sub [Set](ByVal BitNum As Int32)

    If BitNum >= mNumBits Then
      Throw New IndexOutOfRangeException
    End If

    Dim lcl_WordNum As Int32 = (mNumBits - 1 - BitNum) \ 16
    Dim lcl_ShiftBits As Int32 = (BitNum + mShiftBits) Mod 16
    Dim lcl_BitMask As UInt16 = CType(1 << lcl_ShiftBits, UInt16)

    mBitData(lcl_WordNum) = mBitData(lcl_WordNum) Or lcl_BitMask

  End Sub

  Public Sub SetState(ByVal BitNum As Int32, ByVal State As Boolean)
    If State Then
      Me.Set(BitNum)

    Else
      Me.Reset(BitNum)

    End If

  End Sub

  ''' <summary>Checks whether the given bit is set.</summary>
  ''' <param name="BitNum">Bit number to be checked.</param>
  ''' <returns><b>True</b> if the given bit is set, <b>False</b> if it is not.</returns>
  Public Function Test(ByVal BitNum As Int32) As Boolean

    If BitNum >= mNumBits Then
      Throw New IndexOutOfRangeException
    End If

    Dim lcl_WordNum As Int32 = (mNumBits - 1 - BitNum) \ 16
    Dim lcl_ShiftBits As Int32 = (BitNum + mShiftBits) Mod 16
    Dim lcl_BitMask As UInt16 = CType(1 << lcl_ShiftBits, UInt16)

    Return ((mBitData(lcl_WordNum) And lcl_BitMask) = 0) = False

  End Function

#Region " Bit Field Access "
  '''<summary>Gets the bits between the indexed bits LastBit and FirstBit.</summary>
  ''' <param name="LastBit">Bit number that represents the start of the next
  ''' field.</param>
  ''' <param name="FirstBit">Bit number that represents the end of the next
  ''' field.</param>
  ''' <returns>Next bit sequence as a UInt64.</returns>
  ''' <remarks>The method returns the bits as <code>
  '''   LastBit                 LastBit-1            ... FirstBit
  ''' MSB(Return value)  MSB(Return value)-1 ... LSB(Return value)
  ''' </code></remarks>
  Public Function GetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32) As UInt64
    Dim lcl_Value As UInt64 = CType(0, UInt64)

    ' Bits are read from LastBit downward, each one shifted in at the low end, so LastBit ends up
    ' most significant. Only the last 64 bits read are kept, and if LastBit is below FirstBit the
    ' result is 0.
    For lcl_iter As Int32 = LastBit To FirstBit Step -1
      lcl_Value = lcl_Value << 1

      If Me.Test(lcl_iter) Then
        lcl_Value = lcl_Value Or 1UL

      End If

    Next

    Return lcl_Value

  End Function

  '''<summary>Gets the bits between the inclusive range of bits from LastBit to
  ''' FirstBit.</summary>
  '''<param name="LastBit">Bit number that represents the end of the field.</param>
  '''<param name="FirstBit">Bit number that represents the start of the field.</param>
  '''<param name="BitsPerByte">Specifies the maximum number of bits that may be
  ''' retrieved in a byte.</param>
  '''<returns>Next bit sequence as a byte array</returns>
  '''<remarks>Each byte holds BitsPerByte bits, starting at LastBit, with the
  ''' rightmost bit as the least significant bit of the byte.  The array length
  ''' is (LastBit-FirstBit+1) \ BitsPerByte; remaining low bits are not
  ''' returned.</remarks>
  Public Function GetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitsPerByte As Int32) As Byte()
    Dim lcl_TotalBits As Int32 = LastBit - FirstBit + 1
    ' The byte count rounds down. Bits 23 to 0 with BitsPerByte 6 give 4 bytes, while bits 19 to 0
    ' with BitsPerByte 8 give 2 bytes covering bits 19 to 4.
    Dim lcl_BytesToGet As Int32 = lcl_TotalBits \ BitsPerByte
    Dim lcl_Buffer As Byte() = New Byte(lcl_BytesToGet - 1) {}

    For lcl_iter As Int32 = 0 To lcl_BytesToGet - 1
      Dim lcl_LastBit As Int32 = LastBit - lcl_iter * BitsPerByte
      Dim lcl_FirstBit As Int32 = lcl_LastBit - BitsPerByte + 1
      ' CType to Byte needs each group's value to fit in 8 bits, so BitsPerByte should be 8 or
      ' less.
      lcl_Buffer(lcl_iter) = CType(Me.GetBits(lcl_LastBit, lcl_FirstBit), Byte)

    Next

    Return lcl_Buffer
  End Function

  '''<summary>Assigns the bits between the indexed bits LastBit and FirstBit to
  ''' BitData.</summary>
  '''<param name="LastBit">Bit number that represents the start of the next
  ''' field.</param>
  '''<param name="FirstBit">Bit number that represents the end of the next
  ''' field.</param>
  '''<param name="BitData">The value to assign.</param>
  '''<remarks>The least significant bit of BitData is assigned to FirstBit,
  ''' the next bit to FirstBit+1, and so forth up to LastBit.</remarks>
  Public Sub SetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitData As UInt64)
    ' Bits are written from FirstBit upward, starting with the least significant bit of BitData.
    ' Bits of BitData above the field width are ignored, and if LastBit is below FirstBit nothing
    ' is written.
    For lcl_iter As Int32 = FirstBit To LastBit

      With Me
        ' SetState checks the range of each bit separately, so an out-of-range LastBit throws
        ' after the lower bits have already been written.
        .SetState(lcl_iter, Convert.ToBoolean(BitData Mod 2UL))
      End With

      BitData = BitData >> 1

    Next

  End Sub

  '''<summary>Assigns the bits between the indexed bits LastBit and FirstBit to
  ''' BitData.</summary>
  '''<param name="LastBit">Bit number that represents the start of the next
  ''' field.</param>
  '''<param name="FirstBit">Bit number that represents the end of the next
  ''' field.</param>
  '''<param name="BitData">The value to assign.</param>
  '''<remarks>The least significant bit of BitData is assigned to FirstBit,
  ''' the next bit to FirstBit+1, and so forth up to LastBit.</remarks>
  Public Sub SetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitData As Byte)
    ' A Byte supplies at most 8 bits, so field positions above those are cleared.
    Me.SetBits(LastBit, FirstBit, CType(BitData, UInt64))

  End Sub

  '''<summary>Assigns the bits between LastBit and FirstBit to BitData.</summary>
  '''<param name="LastBit">Bit number that represents the start of the next
  ''' field.</param>
  '''<param name="FirstBit">Bit number that represents the end of the next
  ''' field.</param>
  '''<param name="BitData">The value to assign.</param>
  '''<remarks>The least significant bit of BitData is assigned to FirstBit,
  ''' the next bit to FirstBit+1, and so forth up to LastBit.</remarks>
  Public Sub SetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitData As Int32)
    ' A negative BitData is out of range for UInt64, so this overload expects values of 0 or more.
    Me.SetBits(LastBit, FirstBit, CType(BitData, UInt64))

  End Sub

  '''<summary>Assigns the bits between LastBit and FirstBit to BitData.</summary>
  '''<param name="LastBit">Bit number that represents the start of the next
  ''' field.</param>
  '''<param name="FirstBit">Bit number that represents the end of the next
  ''' field.</param>
  '''<param name="BitData">The value to assign.</param>
  '''<remarks>The least significant bit of BitData is assigned to FirstBit,
  ''' the next bit to FirstBit+1, and so forth up to LastBit.</remarks>
  Public Sub SetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitData As UInt32)
    Me.SetBits(LastBit, FirstBit, CType(BitData, UInt64))

  End Sub

  '''<summary>Assigns the bits between LastBit and FirstBit from a byte
  ''' array.</summary>
  '''<param name="LastBit">Bit number that represents the end of the field.</param>
  '''<param name="FirstBit">Bit number that represents the start of the field.</param>
  '''<param name="BitsPerByte">Specifies the maximum number of bits that may be
  ''' retrieved in a byte.</param>
  '''<param name="ByteArray">Source for bit values.</param>
  '''<remarks>Each byte supplies BitsPerByte bits, starting at LastBit.  The
  ''' array is resized to (LastBit-FirstBit+1) \ BitsPerByte bytes; remaining
  ''' low bits are reset to False.</remarks>
  Public Sub SetBits(ByVal LastBit As Int32, ByVal FirstBit As Int32, ByVal BitsPerByte As Int32, ByVal ByteArray As Byte())
    Dim lcl_TotalBits As Int32 = LastBit - FirstBit + 1
    ' ByteArray is passed ByVal, so ReDim Preserve replaces only the local reference and leaves
    ' the caller's array as it was. Extra bytes are ignored, and missing bytes read as 0, which
    ' clears their bits.
    ReDim Preserve ByteArray(lcl_TotalBits \ BitsPerByte - 1)
    Dim lcl_RemainingBits As Int32

    For lcl_iter As Int32 = 0 To ByteArray.Length - 1
      Dim lcl_LastBit As Int32 = LastBit - lcl_iter * BitsPerByte
      Dim lcl_FirstBit As Int32 = lcl_LastBit - BitsPerByte + 1
      Me.SetBits(lcl_LastBit, lcl_FirstBit, ByteArray(lcl_iter))

    Next

    'lcl_RemainingBits is never less than 0, because the byte count is
    'rounded down
    lcl_RemainingBits = lcl_TotalBits - ByteArray.Length * BitsPerByte

    If lcl_RemainingBits > 0 Then
      ' The literal 0 is an Int32, so this call uses the Int32 overload and clears the remaining
      ' low bits. With LastBit 19, FirstBit 0 and BitsPerByte 8, two bytes fill bits 19 to 12 and
      ' 11 to 4, and bits 3 to 0 are cleared here.
      Me.SetBits(FirstBit + lcl_RemainingBits - 1, FirstBit, 0)

    End If

  End Sub
#End Region

  ''' <summary>Get a copy of the bit words.</summary>
  ''' <returns>The bit words.</returns>
  Public Function GetWords() As UInt16()
    Return RenleTro.Utility.ArrayEx.Clone(mBitData)
  End Function

  ''' <summary>Convert the bit set to an ASCII binary representation, with the
  ''' most significant on the left.</summary>
  ''' <returns>Binary ASCII string.</returns>
  Public Function GetBinString() As String
    Dim lcl_BitString As String = ""

    For lcl_iter1 As Int32 = 0 To mBitData.Length - 1
      For lcl_iter2 As Int32 = 15 To 0 Step -1
        Dim lcl_BitMask As UInt16 = CType(1 << (lcl_iter2 And 15), UInt16)

        If (mBitData(lcl_iter1) And lcl_BitMask) <> 0 Then
          lcl_BitString &= "1"
        Else
          lcl_BitString &= "0"

        End If

      Next
    Next

    ' The padding bits are the last mShiftBits characters, so they are dropped here; 20 bits give
    ' 32 characters cut to 20.
    lcl_BitString = lcl_BitString.Substring(0, lcl_BitString.Length - mShiftBits)

    Return lcl_BitString
  End Function

  ''' <summary>Convert the bit set to a hexadecimal string.</summary>
  ''' <returns>Hexadecimal ASCII string.</returns>
  Public Function GetHexString() As String
    Dim lcl_HexString As String = ""

    For lcl_iter As Int32 = 0 To mBitData.Length - 1
      lcl_HexString &= mBitData(lcl_iter).ToString("X4")

    Next

    ' Only whole padding digits are dropped. With 20 bits there are 12 padding bits, so 8 digits
    ' become 5. With 18 bits there are 14 padding bits, which also drop only 3 digits, so the last
    ' digit still holds 2 padding bits.
    lcl_HexString = lcl_HexString.Substring(0, lcl_HexString.Length - mShiftBits \ 4)

    Return lcl_HexString
  End Function

#End Region

#Region " Public Shared Method "

  ''' <summary>Create a <see cref="EPCBitSet" /> from an ASCII binary number
  ''' with the most significant bit on the left.  The number can be prefixed
  ''' with "0b".</summary>
  ''' <param name="BinaryString">Binary string.</param>
  ''' <returns>New <see cref="EPCBitSet" />.</returns>
  ''' <remarks>The last bit of <paramref name="BinaryString" /> becomes the
  ''' least significant bit of the set, and so forth.</remarks>
  Public Shared Function ParseBinary(ByVal BinaryString As String) As EPCBitSet

    ' An optional 0b or 0B prefix, then at least one binary digit; any other text throws.
    If Regex.IsMatch(BinaryString, "^(0[Bb])?[01]+$") = False Then
      Throw New ArgumentException("Invalid binary string: " & BinaryString)
    End If
    BinaryString = Regex.Replace(BinaryString, "^0[Bb]", "")

    Dim lcl_NumBits As Int32 = BinaryString.Length
    Dim lcl_NumWords As Int32 = (lcl_NumBits + 15) \ 16
    ' Padding on the right puts zeros in the low end of the last word, which is where the
    ' constructor places the padding bits.
    BinaryString = BinaryString.PadRight(lcl_NumWords * 16, "0"c)
    Dim lcl_BitData(lcl_NumWords - 1) As UInt16

    For lcl_iter As Int32 = 0 To lcl_NumWords - 1
      lcl_BitData(lcl_iter) = Convert.ToUInt16(BinaryString.Substring(lcl_iter * 16, 16), 2)

    Next

    Return New EPCBitSet(lcl_NumBits, lcl_BitData)
  End Function

  ''' <summary>Create a <see cref="EPCBitSet" /> from an ASCII hexadecimal number
  ''' with the most significant bit on the left.  The number can be prefixed
  ''' with "0x".</summary>
  ''' <param name="HexString">Hexadecimal string.</param>
  ''' <returns>New <see cref="EPCBitSet" />.</returns>
  ''' <remarks>The least significant bit of the last character of 
  ''' <paramref name="HexString" /> becomes the least significant bit of the set,
  ''' and so forth.</remarks>
  Public Shared Function ParseHex(ByVal HexString As String) As EPCBitSet

    ' An optional 0x or 0X prefix, then at least one hexadecimal digit; any other text throws.
    If Regex.IsMatch(HexString, "^(0[Xx])?[0-9A-Fa-f]+$") = False Then
      Throw New ArgumentException("Invalid hexadecimal string: " & HexString)
    End If
    HexString = Regex.Replace(HexString, "^0[Xx]", "")

    Dim lcl_NumBits As Int32 = HexString.Length * 4
    Dim lcl_NumWords As Int32 = (lcl_NumBits + 15) \ 16
    HexString = HexString.PadRight(lcl_NumWords * 4, "0"c)
    Dim lcl_BitData(lcl_NumWords - 1) As UInt16

    For lcl_iter As Int32 = 0 To lcl_NumWords - 1
      lcl_BitData(lcl_iter) = Convert.ToUInt16(HexString.Substring(lcl_iter * 4, 4), 16)

    Next

    Return New EPCBitSet(lcl_NumBits, lcl_BitData)
  End Function

#End Region

#Region " IComparable Interface "

  Public Function CompareTo(ByVal obj As Object) As Int32 Implements System.IComparable.CompareTo
    ' TryCast yields Nothing for any other type, so such an object compares as Nothing and this
    ' set ranks greater.
    Return Compare(Me, TryCast(obj, EPCBitSet))
  End Function

  Public Function CompareTo(ByVal other As EPCBitSet) As Int32 Implements IComparable(Of EPCBitSet).CompareTo
    Return Compare(Me, other)
  End Function

#End Region

#Region " IEquatable Interface "
  Public Overloads Function Equals(ByVal other As EPCBitSet) As Boolean Implements IEquatable(Of EPCBitSet).Equals
    Return Compare(Me, other) = 0
  End Function

  Public Overloads Shared Function Equals(ByVal v1 As EPCBitSet, ByVal v2 As EPCBitSet) As Boolean
    Return Compare(v1, v2) = 0
  End Function

#End Region

#Region " Public Shared Properties "

  ''' <summary>Returns 0 if Value1 and Value2 are equal, positive if Value1 is
  ''' greater than Value2, and negative if Value1 is less than Value2.  A longer
  ''' set is greater than a shorter one.</summary>
  ''' <param name="v1">First EPCBitSet to compare.</param>
  ''' <param name="v2">Second EPCBitSet to compare.</param>
  ''' <returns>1 if v1 is greater than v2, 0 if they are equal, or -1 if v1 is
  ''' less than v2.</returns>
  ''' <remarks>If both are nothing, they are equal.</remarks>
  Public Shared Function Compare(ByVal v1 As EPCBitSet, ByVal v2 As EPCBitSet) As Int32
    ' The same reference, including both being Nothing, counts as equal.
    If v1 Is v2 Then
      Return 0
    End If

    ' Nothing ranks below any set, and a longer set ranks above a shorter one whatever their bits
    ' are.
    If v2 Is Nothing Then
      Return 1
    End If

    If v1 Is Nothing Then
      Return -1
    End If

    If v1.mNumBits > v2.mNumBits Then
      Return 1
    End If

    If v1.mNumBits < v2.mNumBits Then
      Return -1
    End If

    For lcl_iter As Int32 = 0 To v1.mBitData.Length - 1
      If v1.mBitData(lcl_iter) > v2.mBitData(lcl_iter) Then
        Return 1
      End If

      If v1.mBitData(lcl_iter) < v2.mBitData(lcl_iter) Then
        Return -1
      End If
    Next

    Return 0
  End Function

#End Region

#Region " Private Methods "
  Protected Sub Initialize(ByVal NumBits As Int32, ByVal WordArray() As UInt16)
    ' This is a word count rounded up: 20 bits need 2 words, 16 bits need 1, and 0 bits need none.
    Dim lcl_NumArrayBits As Int32 = (NumBits + 15) \ 16

    If WordArray.Length < lcl_NumArrayBits Then
      ' ReDim Preserve creates a new array, so a grown WordArray no longer refers to the array
      ' that was passed in. An array longer than needed is kept as it is.
      ReDim Preserve WordArray(lcl_NumArrayBits - 1)
    End If

    mNumBits = NumBits
    mBitData = WordArray
    ' These are the padding bits at the low end of the last word; 20 bits in 2 words leave 12.
    mShiftBits = (mBitData.Length * 16) - mNumBits

    If mShiftBits = 0 Then
      mLastWordMask = CType(&HFFFF, UInt16)
    Else
      ' The mask keeps only the real bits of the last word; with 12 padding bits it is &HF000.
      mLastWordMask = Not ((1US << (mShiftBits And 15)) - 1US)
    End If

  End Sub

  Private Shared Function NumberOfBits(ByVal Value As UInt16) As Int32
    Dim lcl_numBits As Int32 = 0

    For lcl_iter As Int32 = 0 To 15
      Dim lcl_BitMask As UInt16 = CType(1 << (lcl_iter And 15), UInt16)

      If (Value And lcl_BitMask) <> 0 Then
        lcl_numBits = lcl_numBits + 1
      End If

    Next

    Return lcl_numBits
  End Function

#End Region

End Class
End Namespace
