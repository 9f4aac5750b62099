Imports System.Text.RegularExpressions
Imports RenleTro.Utility

Namespace TDS
Public Class EPCFieldInvalidException
    Inherits EPCException

    Protected mFieldName As String
    Protected mActualValue As Object
    ''' <summary>
    ''' Extra information for the Reason from a subclass. 
    ''' </summary>
    ''' <remarks>Null means let the subclass do its thing; empty string means omit a Reason clause.</remarks>
    Protected mReasonClause As String
    Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String)
        Me.New(EncodingScheme, FieldName, Nothing, Nothing)
    End Sub
    Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal ActualValue As Object)
        Me.New(EncodingScheme, FieldName, ActualValue, Nothing)
    End Sub
    Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal ActualValue As Object, ByVal ReasonClause As String)
        MyBase.New(EncodingScheme)
        Me.mFieldName = FieldName
        Me.mActualValue = ActualValue
        Me.mReasonClause = ReasonClause
    End Sub
    Public Overrides ReadOnly Property Message() As String
        Get
            Return (String.Format("{0}{1}", Me.Subject, Me.ReasonClause))
        End Get
    End Property

    Public ReadOnly Property FieldName() As String
        Get
            Return Me.mFieldName
        End Get
    End Property
    Public ReadOnly Property ActualValue() As Object
        Get
            Return Me.mActualValue
        End Get
    End Property

    ''' <summary>
    ''' Without an encoding scheme the text begins with a space, such as " field". A Byte() value is
    ''' printed as "X2" digits separated by ", 0x" after a leading "0x".
    ''' </summary>
    Protected Overridable ReadOnly Property Subject() As String
        Get
            Dim v As String = ""
            If (Not String.IsNullOrEmpty(Me.mEncodingScheme)) Then
                v = Me.mEncodingScheme
            End If
            If (Not String.IsNullOrEmpty(Me.mFieldName)) Then
                v = v + " " + Me.mFieldName
            Else
                v += " field"
            End If
            If (Me.mActualValue IsNot Nothing) Then
                Dim av As String
                If (TypeOf Me.mActualValue Is Byte()) Then
                    av = "0x" + ArrayEx.Format(Of Byte)("X2", DirectCast(Me.mActualValue, Byte()), ", 0x") + ""
                Else
                    av = Me.mActualValue.ToString()
                End If
                v += String.Format(" has invalid value {0}", av)
            End If
            Return v
        End Get
    End Property
    ''' <summary>
    ''' Nothing falls back to " is invalid", while an empty string is returned unchanged and so adds
    ''' no reason.
    ''' </summary>
    Protected Overridable ReadOnly Property ReasonClause() As String
        Get
            If (Me.mReasonClause IsNot Nothing) Then
                Return Me.mReasonClause
            End If
            Return " is invalid"
        End Get
    End Property
End Class
Public Class EPCFieldOutOfRangeException
    Inherits EPCFieldInvalidException

    Protected mMinValue As Object
    Protected mMaxValue As Object
    Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal ActualValue As System.Object, ByVal MinValue As System.Object, ByVal MaxValue As System.Object)
        ' The fixed reason is passed up so the base ReasonClause returns it and this override can
        ' extend it.
        MyBase.New(EncodingScheme, FieldName, ActualValue, " is out of range")

        Me.mMinValue = MinValue
        Me.mMaxValue = MaxValue
    End Sub
    Protected Overrides ReadOnly Property ReasonClause() As String
        Get
            Dim v As String = MyBase.ReasonClause
            ' The range is only added when both bounds are set; with one bound missing the text
            ' ends at " is out of range".
            If (Me.mMinValue IsNot Nothing) Then
                If (Me.mMaxValue IsNot Nothing) Then
                    v += String.Format(" (must be between {0} and {1})", Me.mMinValue, Me.mMaxValue)
                End If
            End If
            Return v
        End Get
    End Property
End Class

Public Class EPCUriInvalidException
    Inherits EPCException

    Protected mUri As String
    Public Sub New(ByVal EncodingScheme As String, ByVal Uri As String)
        MyBase.New(EncodingScheme)
        Me.mUri = Uri
    End Sub
    Public ReadOnly Property Uri() As String
        Get
            Return Me.mUri
        End Get
    End Property
    Public Overrides ReadOnly Property Message() As String
        Get
            Dim es As String
            ' Only Nothing drops the encoding scheme from the message; any other value is placed
            ' between "valid" and "URI".
            If (Me.mEncodingScheme IsNot Nothing) Then
                es = " " + Me.mEncodingScheme
            Else
                es = ""
            End If
            Return (String.Format("{0} is not a valid{1} URI", Me.Uri, es))
        End Get
    End Property
End Class

<Serializable()> _
<CLSCompliant(False)> _
<RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class EPCMemory
    Implements IComparable, IComparable(Of EPCMemory), IEquatable(Of EPCMemory)

    ''' <summary>
    ''' A word is 16 bits, so the 31-word limit gives MaxEPCDataBits = 496.
    ''' </summary>
    Public Const NumBitsPerWord As Integer = 16
    Public Const NumBitsInPCWLength As Integer = 5
    ''' <summary>
    ''' A length of 0 words is illegal, but we would not be able to have any valid memory
    ''' banks (not even the reserved memory bank) if the memory bank were required to have at
    ''' least one word of memory.
    ''' </summary>
    Public Const MinEPCDataNumWords As Integer = 0
    Public Const MaxEPCDataNumWords As Integer = 31
    Public Const MinEPCDataBits As Integer = MinEPCDataNumWords * NumBitsPerWord
    Public Const MaxEPCDataBits As Integer = MaxEPCDataNumWords * NumBitsPerWord
    ''' <summary>
    ''' 496 is MaxEPCDataBits (31 words × 16 bits); the hex patterns allow 124 digits because 496 /
    ''' 4 = 124, and the four digits before the dot are one 16-bit PC word.
    ''' </summary>
    Public Const BinRegexPattern As String = "^[01]{1,496}$"
    Public Const HexRegexPatternLong As String = "^[0-9A-Fa-f]{4}\.[0-9A-Fa-f]{1,124}$"
    Public Const HexRegexPatternShort As String = "^[0-9A-Fa-f]{1,124}$"
    Public Const DefaultPCHex As String = "3000"

    Protected mProtocolControl As UInt16
    Protected mEPCData As UInt16()


    Private Sub New(ByVal NumWords As Integer, ByVal UMIBit As Boolean, Optional ByVal AFI As Byte = 0, Optional ByVal EPCData As UInt16() = Nothing)

        ' The word count is checked before the PC is encoded, so only 0 to 31 reaches
        ' EncodeProtocolControl.
        If (NumWords < MinEPCDataNumWords Or MaxEPCDataNumWords < NumWords) Then
            Dim v As String
            v = String.Format("{0} must be in the range {2} to {3}; {1} is not in range", "NumWords", NumWords, MinEPCDataNumWords, MaxEPCDataNumWords)
            Throw New ArgumentOutOfRangeException("NumWords", v)
        End If

        Dim PC As UInt16
        PC = Functions.EncodeProtocolControl(NumWords, UMIBit, AFI)

        Me.InitEPCMemory(PC, EPCData)
    End Sub
    Public Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
        Me.InitEPCMemory(Gen2PC, EPCData)
    End Sub
    ''' <summary>
    ''' The other instance's PC and data go through the same validation as a new value; a Nothing
    ''' argument fails on the field access.
    ''' </summary>
    Public Sub New(ByVal EPCEncoding As EPCMemory)
        Me.InitEPCMemory(EPCEncoding.mProtocolControl, EPCEncoding.mEPCData)
    End Sub
    ''' <summary>
    ''' Creates a memory bank of zero words: a PC with length 0 and an empty data array, which
    ''' passes InitEPCMemory.
    ''' </summary>
    Protected Sub New()
        Me.InitEPCMemory(Functions.EncodeProtocolControl(0, False, CType(0, Byte)), New UInt16() {})
    End Sub
    Public ReadOnly Property ProtocolControl() As UInt16
        Get
            Return Me.mProtocolControl
        End Get
    End Property
    Public ReadOnly Property NumWords() As Integer
        Get
            Return Functions.GetNumWordsFromPC(Me.mProtocolControl)
        End Get
    End Property
    ''' <summary>
    ''' A zero value indicates the memory bank starts at word address zero;
    ''' a value of one indicates the memory bank has an extended bit string.
    ''' </summary>
    ''' <value>a boolean value</value>
    ''' <remarks>In ISO-15961, this is the UMI Bit.</remarks>
    Public ReadOnly Property UMIBit() As Boolean
        Get
            Return Functions.GetUMIBitFromPC(Me.mProtocolControl)
        End Get
    End Property
    Public ReadOnly Property XPCW1IndBit() As Boolean
        Get
            Return Functions.GetXPCW1IndBitFromPC(Me.mProtocolControl)
        End Get
    End Property

    ''' <summary>
    ''' A toggle indicating the general structure and semantics of the code memory layout.
    ''' See <seealso cref="IsEPCglobal">IsEPCglobal</seealso> and <seealso cref="IsISO15961">IsISO15961</seealso>.
    ''' </summary>
    ''' <value>Boolean value</value>
    ''' <remarks>In ISO-15961, this is the NSI Toggle Bit.</remarks>
    Public ReadOnly Property NSIToggleBit() As Boolean
        Get
            Return Functions.GetNSIToggleBitFromPC(Me.mProtocolControl)
        End Get
    End Property
    ''' <summary>
    ''' True if the memory contains an EPCglobal Tag Data Specification compliant EPC;
    ''' false if it contains an ISO-15961 compliant EPC.
    ''' </summary>
    Public ReadOnly Property IsEPCglobal() As Boolean
        Get
            Return (Me.NSIToggleBit = False)
        End Get
    End Property
    ''' <summary>
    ''' True if the memory contains an ISO-15961 compliant EPC; false if it contains an
    ''' EPCglobal Tag Data Specification compliant EPC. This property is equivalent to 
    ''' <seealso cref="NSIToggleBit">NSIToggleBit</seealso>.
    ''' </summary>
    Public ReadOnly Property IsISO15961() As Boolean
        Get
            Return Me.NSIToggleBit
        End Get
    End Property
    ''' <summary>
    ''' The Application Family Identifier. It may be present regardless of the value
    ''' of the UMI bit in the Protocol-Control element. For an EPCglobal compliant
    ''' EPC, zero is the only defined value.
    ''' </summary>
    Public ReadOnly Property AFI() As Byte
        Get
            Return Functions.GetAFIFromPC(Me.mProtocolControl)
        End Get
    End Property
    ''' <summary>
    ''' The EPC code. This value does not include the Protocol Control word.
    ''' </summary>
    Default Public ReadOnly Property EPCData(ByVal Index As Integer) As UInt16
        Get
            ' Index must be in 0 to NumWords - 1; any other value makes the array access throw.
            Return Me.mEPCData(Index)
        End Get
    End Property
    Public Function GetEPCDataAsBytes() As Byte()
        Dim w As New ByteWriter(False)
        w.Write(Me.GetEPCData())
        Return w.Data
    End Function
    Public Function GetEPCData() As UInt16()
        Return ArrayEx.Clone(Me.mEPCData)
    End Function
    ''' <summary>
    ''' Serializes the protocol-control element and the EPCData segment.
    ''' </summary>
    ''' <returns>the new Byte() instance of data</returns>
    Public Function GetFullDataAsBytes() As Byte()
        Dim w As New ByteWriter(False)
        w.Write(Me.mProtocolControl)
        w.Write(Me.mEPCData)
        Return w.Data
    End Function
    ''' <summary>
    ''' Returns the protocol-control element and the EPCData segment as a UInt16() array
    ''' with the protocol-control element at index zero.
    ''' </summary>
    ''' <returns>the new UInt16() array</returns>
    Public Function GetFullData() As UInt16()
        Dim v(0) As UInt16
        v(0) = Me.mProtocolControl
        Return ArrayEx.Concat(v, Me.mEPCData)
    End Function
    ''' <summary>Get the EPCData as a binary string.</summary>
    Public Overridable Function GetBinString() As String
        Dim ebs As EPCBitSet = New EPCBitSet(Me.mEPCData)
        Return ebs.GetBinString()
    End Function
    ''' <summary>Get the EPCData as a hexadecimal string.</summary>
    Public Overridable Function GetHexString() As String
        Dim ebs As EPCBitSet = New EPCBitSet(Me.mEPCData)
        Return ebs.GetHexString()
    End Function
    ''' <summary>Get the EPCMemory full content as a hexadecimal string.</summary>
    Public Overridable Function GetHexStringFull() As String
        ' The output has the PC, a dot, then the data, which is the form HexRegexPatternLong
        ' accepts.
        Return Me.ProtocolControl.ToString("X4") + "." + Me.GetHexString()
    End Function
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' TryCast turns an object of another type into Nothing, so it compares like a null and
        ' this returns 1.
        Return Compare(Me, TryCast(obj, EPCMemory))
    End Function
    Public Overloads Function CompareTo(ByVal other As EPCMemory) As Integer Implements IComparable(Of EPCMemory).CompareTo
        Return Compare(Me, other)
    End Function
    ''' <summary>
    ''' Equality follows Compare, so PC bits outside PCUMINSIToggleAFIMask do not affect it.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As EPCMemory) As Boolean Implements IEquatable(Of EPCMemory).Equals
        Return Compare(Me, other) = 0
    End Function
    ''' <summary>
    ''' Standard comparison function for EPCMemory comparing the <seealso cref="ProtocolControl">ProtocolControl</seealso>
    ''' without the length bits, then the
    ''' <seealso cref="EPCData">EPCData</seealso> values. A result of less than zero indicates the first
    ''' operand is less than the second; zero indicates the operands are the same; a result
    ''' more than zero indicates the first operand is more than the second.
    ''' </summary>
    Public Shared Overloads Function Compare(ByVal v1 As EPCMemory, ByVal v2 As EPCMemory) As Integer
        ' The reference test also covers both operands being Nothing (result 0); after it, Nothing
        ' sorts before every instance.
        If (v1 Is v2) Then
            Return 0
        End If
        If (v2 Is Nothing) Then
            Return 1
        End If
        If (v1 Is Nothing) Then
            Return -1
        End If
        Dim result As Integer
        ' The length bits are masked out because InitEPCMemory already requires the PC length to
        ' equal the data word count, so the data comparison below still tells different lengths
        ' apart.
        Dim pv1 As UInt16 = CUShort(v1.ProtocolControl And Functions.PCUMINSIToggleAFIMask)
        Dim pv2 As UInt16 = CUShort(v2.ProtocolControl And Functions.PCUMINSIToggleAFIMask)
        result = pv1.CompareTo(pv2)
        If (result <> 0) Then
            Return result
        End If
        Return ArrayEx.Compare(v1.mEPCData, v2.mEPCData)
    End Function
    Public Overrides Function ToString() As String
        Dim epcdata As String
        epcdata = ArrayEx.AsString(Of UInt16)(Me.mEPCData, "X4", " ")
        ' Sixteen words print as 16 × 4 digits plus 15 spaces = 79 characters; Substring(0, 64)
        ' keeps exactly the first 13 words (13 × 4 + 12 = 64).
        If (Me.mEPCData.Length > 16) Then
            epcdata = epcdata.Substring(0, 64) + " ..."
        End If
        Return String.Format("EPCMemory(0x{0:X4}, new UInt16[] {{ {1} }})", Me.mProtocolControl, epcdata)
    End Function
    Public Shared Function ParseBinary(ByVal Str As String) As EPCMemory
        If (Regex.IsMatch(Str, EPCMemory.BinRegexPattern)) Then
            Dim ebs As EPCBitSet
            ebs = EPCBitSet.ParseBinary(Str)
            Dim pc As UInt16
            ' Parsed text always gets a PC with the UMI bit clear and AFI zero, with its length
            ' taken from the parsed word count.
            pc = Functions.EncodeProtocolControl(ebs.NumWords, False, CType(0, Byte))
            Return New EPCMemory(pc, ebs.GetWords())
        Else
            Throw New System.ArgumentException("cannot parse string as an EPCMemory object encoded in binary")
        End If
    End Function
    ''' <summary>
    ''' Any exception, including the one Regex.IsMatch raises for a null string, is turned into
    ''' False with EPCMem set to Nothing.
    ''' </summary>
    Public Shared Function TryParseBinary(ByVal Str As String, ByRef EPCMem As EPCMemory) As Boolean
        Try
            EPCMem = ParseBinary(Str)
            Return True
        Catch
            EPCMem = Nothing
            Return False
        End Try
    End Function
    Public Shared Function ParseHex(ByVal HexString As String) As EPCMemory
        ' The short pattern has no dot, so it can never match the long form; a string with a dot
        ' falls through to the long pattern.
        If (Regex.IsMatch(HexString, EPCMemory.HexRegexPatternShort)) Then
            Dim ebs As EPCBitSet
            ebs = EPCBitSet.ParseHex(HexString)
            Dim pc As UInt16
            pc = Functions.EncodeProtocolControl(ebs.NumWords, False, CType(0, Byte))
            Dim data() As UInt16
            data = ebs.GetWords()
            Return New EPCMemory(pc, data)
        ElseIf (Regex.IsMatch(HexString, EPCMemory.HexRegexPatternLong)) Then
            Dim ebs As EPCBitSet
            Dim data() As UInt16
            Dim pc As UInt16
            ' The long pattern allows exactly one dot, so Split yields exactly two parts.
            Dim p() As String = HexString.Split("."c)
            ' Four hex digits reach at most FFFF, so this conversion cannot overflow a UInt16.
            pc = Convert.ToUInt16(p(0), 16)
            ebs = EPCBitSet.ParseHex(p(1))
            data = ebs.GetWords()
            Return New EPCMemory(pc, data)
        Else
            Throw New System.ArgumentException("cannot parse string as an EPCMemory object encoded in hexadecimal")
        End If
    End Function
    ''' <summary>
    ''' As in TryParseBinary, every failure is returned as False with EPCMem set to Nothing.
    ''' </summary>
    Public Shared Function TryParseHex(ByVal Str As String, ByRef EPCMem As EPCMemory) As Boolean
        Try
            EPCMem = ParseHex(Str)
            Return True
        Catch
            EPCMem = Nothing
            Return False
        End Try
    End Function
    Protected Sub InitEPCMemory(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())

        ' The PC length is checked against the data before the range check, so a mismatch raises
        ' ArgumentException and never reaches the out-of-range message; EPCData must not be
        ' Nothing here.
        If (Functions.GetNumWordsFromPC(Gen2PC) <> EPCData.Length) Then
            Throw New System.ArgumentException("Actual length of EPCData is not consistent with Gen2-PC length, mLength")
        End If

        If (EPCData.Length < MinEPCDataNumWords Or MaxEPCDataNumWords < EPCData.Length) Then
            Dim v As String
            v = String.Format("{0} must be in the range {2} to {3}; {1} is not in range", "NumWords", EPCData.Length, MinEPCDataNumWords, MaxEPCDataNumWords)
            Throw New ArgumentOutOfRangeException("NumWords", v)
        End If

        Me.mProtocolControl = Gen2PC
        Me.mEPCData = ArrayEx.Clone(EPCData)
    End Sub
End Class
End Namespace
