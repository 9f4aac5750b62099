Imports System.Text.RegularExpressions

Namespace TDS
    ''' <summary>
    ''' Represents the contents of the EPC tag memory bank.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class SGLN96
        Inherits EPCTag

        Public Sub New( _
                ByVal FilterValue As Byte, _
                ByVal PartitionValue As Byte, _
                ByVal CompanyPrefix As ULong, _
                ByVal LocationReference As ULong)
            MyBase.New(EPCMemory.SGLN96Header, EPCMemory.SGLN96Length)
            Me.FilterValue = FilterValue
            ' The partition must be set before CompanyPrefix and LocationReference. Changing it
            ' zeroes both fields, and their bit widths and maximums are derived from it.
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            ' The extension sits at a fixed position that does not depend on the partition, so it
            ' is set independently.
            ExtensionComponent = 0
        End Sub

        Public Sub New( _
                ByVal FilterValue As Byte, _
                ByVal PartitionValue As Byte, _
                ByVal CompanyPrefix As ULong, _
                ByVal LocationReference As ULong, _
                ByVal ExtensionComponent As ULong)
            MyBase.New(EPCMemory.SGLN96Header, EPCMemory.SGLN96Length)
            ' Same order as the other constructor: partition first, because changing it zeroes the
            ' company prefix and location reference.
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.LocationReference = LocationReference
            Me.ExtensionComponent = ExtensionComponent
        End Sub

        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
            ' Wraps words already read from a tag. No field setter runs here; each property reads
            ' its value from these words when asked.
            MyBase.InitEPCTag(EPCMemory.SGLN96Header, Gen2PC, EPCData, EPCMemory.SGLN96Length)
        End Sub

        Public Property FilterValue As Byte
            Get
                Return CByte(GetEPCField(EPCMemory.FilterMemName, EPCMemory.FilterStart, EPCMemory.FilterLength, _
                                         0, EPCMemory.FilterMaxValue))
            End Get
            Set(ByVal value As Byte)
                SetEPCField(EPCMemory.FilterMemName, EPCMemory.FilterStart, EPCMemory.FilterLength, _
                            0, EPCMemory.FilterMaxValue, value)
            End Set
        End Property

        Public Property PartitionValue As Byte
            Get
                Return CByte(GetEPCField(EPCMemory.SGLN96PartitionMemName, EPCMemory.PartitionStart, EPCMemory.SGLN96PartitionLength, _
                                         EPCMemory.SGLN96MinPartitionValue, EPCMemory.SGLN96MaxPartitionValue))
            End Get
            Protected Set(ByVal value As Byte)
                ' Setting the same partition again is a no-op, so the stored company prefix and
                ' location reference survive.
                If value <> PartitionValue Then
                    'reset the fields whose values would be changed by the
                    'partition value
                    Me.CompanyPrefix = 0
                    ' Both fields are cleared while the old partition still defines their bit
                    ' positions, so no stale bits carry over into the new layout. Only after that
                    ' is the partition written.
                    Me.LocationReference = 0
                    SetEPCField(EPCMemory.SGLN96PartitionMemName, EPCMemory.PartitionStart, EPCMemory.SGLN96PartitionLength, _
                                EPCMemory.SGLN96MinPartitionValue, EPCMemory.SGLN96MaxPartitionValue, value)
                End If
            End Set
        End Property

        Public Property CompanyPrefix As ULong
            Get
                ' The company prefix's bound is offset by CompanyPrefixNumBits, so its width
                ' follows the current partition.
                Return GetEPCField(EPCMemory.CompanyPrefixMemName, EPCMemory.SGLN96CompanyPrefixStart, _
                                   EPCMemory.SGLN96CompanyPrefixEnd - CompanyPrefixNumBits, 0, MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCMemory.CompanyPrefixMemName, EPCMemory.SGLN96CompanyPrefixStart, _
                            EPCMemory.SGLN96CompanyPrefixEnd - CompanyPrefixNumBits, 0, MaxCompanyPrefix, value)
            End Set
        End Property

        Public Property LocationReference As ULong
            Get
                ' This start is offset by the same CompanyPrefixNumBits as the company prefix
                ' bound, so the split between the two fields moves with the partition.
                Return GetEPCField(EPCMemory.SGLN96LocationRefMemName, EPCMemory.SGLN96LocationRefStart - CompanyPrefixNumBits, _
                                   EPCMemory.SGLN96LocationRefEnd, 0, MaxLocationReference)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCMemory.SGLN96LocationRefMemName, EPCMemory.SGLN96LocationRefStart - CompanyPrefixNumBits, _
                            EPCMemory.SGLN96LocationRefEnd, 0, MaxLocationReference, value)
            End Set
        End Property

        Public Property ExtensionComponent As ULong
            Get
                ' Unlike the two fields above, the extension's position and maximum are constants,
                ' so a partition change does not touch it.
                Return GetEPCField(EPCMemory.SGLN96ExtensionMemName, EPCMemory.SGLN96ExtensionStart, EPCMemory.SGLN96ExtensionLength, _
                                   0, EPCMemory.SGLN96MaxExtensionComponent)
            End Get
            Set(ByVal value As ULong)
                SetEPCField(EPCMemory.SGLN96ExtensionMemName, EPCMemory.SGLN96ExtensionStart, EPCMemory.SGLN96ExtensionLength, _
                            0, EPCMemory.SGLN96MaxExtensionComponent, value)
            End Set
        End Property

        Public ReadOnly Property MaxCompanyPrefix As ULong
            Get
                ' Derived from the partition on every read. For example, partition 0 means 12
                ' digits, giving 999999999999, and partition 6 means 6 digits, giving 999999.
                Return GetMaxCompanyPrefix(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property CompanyPrefixNumBits As Integer
            Get
                Return GetCompanyPrefixNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property CompanyPrefixLength As Integer
            Get
                Return GetCompanyPrefixLength(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property MaxLocationReference As ULong
            Get
                Return GetMaxLocationReference(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property LocationReferenceNumBits As Integer
            Get
                Return GetLocationReferenceNumBits(PartitionValue)
            End Get
        End Property

        Public ReadOnly Property LocationReferenceLength As Integer
            Get
                Return GetLocationReferenceLength(PartitionValue)
            End Get
        End Property

#Region " Misc Properties and Methods "

        Public Overrides Function GetEncodingString() As String
            ' Filter value first, then the GS1 identity, separated by a period.
            Return FilterValue.ToString() & "." & GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String
            ' The company prefix is zero-padded to its partition's digit count. ParseEPCTagUri
            ' derives the partition from that digit count, so the padding is needed for the string
            ' to parse back to the same partition.
            Dim s As String, numlocrefdigits As Integer
            'build the GS1 Identity URI
            numlocrefdigits = EPCMemory.SGLN96UsableDigits - CompanyPrefixLength
            'company prefix component - right justify to maximum company prefix length
            s = CompanyPrefix.ToString("D" & CompanyPrefixLength.ToString()) & "."
            'location reference component
            If numlocrefdigits > 0 Then
                'right justify to maximum location reference length # of digits
                s &= LocationReference.ToString("D" & numlocrefdigits.ToString())
            End If
            'extension component
            s &= "." & ExtensionComponent.ToString()
            ' For example, partition 5 and prefix 12345 give "0012345." followed by the padded
            ' location reference, if any digits remain for it, then "." and the unpadded
            ' extension.
            Return s
        End Function

        ''' <summary>
        ''' Compares the current instance with another <see cref="SGLN96">object</see>
        ''' and indicates whether the value of the current instance is less than, equal to,
        ''' or greater than the supplied object.
        ''' </summary>
        ''' <param name="other">An <see cref="SGLN96">object</see> to compare to this
        ''' <see cref="SGLN96">instance</see>.</param>
        ''' <returns>< 0 - This <see cref="SGLN96">instance</see> precedes the <paramref name="other"></paramref> in the sort order. 
        ''' <br/>0 - This <see cref="SGLN96">instance</see> is in the same position as the <paramref name="other"></paramref>.
        ''' <br/>> 0 - This <see cref="SGLN96">instance</see> follows the <paramref name="other"></paramref> in the sort order.</returns>
        Public Overloads Function CompareTo(ByVal other As SGLN96) As Integer
            Return Compare(Me, other)
        End Function

        ''' <summary>
        ''' Compares the current instance with another <see cref="Object">object</see>
        ''' and indicates whether the value of the current instance is less than, equal to,
        ''' or greater than the supplied object.
        ''' </summary>
        ''' <param name="obj">An <see cref="Object">object</see> to compare to this
        ''' <see cref="SGLN96">instance</see>.</param>
        ''' <returns>< 0 - This <see cref="SGLN96">instance</see> precedes the <paramref name="obj"></paramref> in the sort order. 
        ''' <br/>0 - This <see cref="SGLN96">instance</see> is in the same position as the <paramref name="obj"></paramref>.
        ''' <br/>> 0 - This <see cref="SGLN96">instance</see> follows the <paramref name="obj"></paramref> in the sort order.</returns>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' An obj that is not an EPCEncoding is passed on as Nothing.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' <summary>
        ''' Compares the current instance with another <see cref="SGLN96">object</see>
        ''' to determine whether they are equal.
        ''' </summary>
        ''' <param name="other">An <see cref="SGLN96">object</see> to compare to this
        ''' <see cref="SGLN96">instance</see>.</param>
        ''' <returns>True if this <see cref="SGLN96">instance</see> is equal to the <paramref name="other"></paramref>.</returns>
        Public Overloads Function Equals(ByVal other As SGLN96) As Boolean
            ' Equality is defined by the sort order, so it matches CompareTo returning 0.
            Return Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' Compares two encoded items to determine whether they are <see cref="SGLN96">SGLN</see>
        ''' equal.
        ''' </summary>
        ''' <param name="v1">The <see cref="SGLN96">SGLN</see> to compare to <paramref name="v2"></paramref>.</param>
        ''' <param name="v2">The <see cref="SGLN96">SGLN</see> to compare to <paramref name="v1"></paramref>.</param>
        ''' <returns>< 0 - <paramref name="v1"></paramref> precedes <paramref name="v2"></paramref> in the sort order. 
        ''' <br/>0 - <paramref name="v1"></paramref> is in the same position as <paramref name="v2"></paramref>.
        ''' <br/>> 0 - <paramref name="v1"></paramref> follows <paramref name="v2"></paramref> in the sort order.</returns>
        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#End Region

#Region " Methods "

        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            Dim m As Match, s() As String, parts() As String, FilterValue As Byte, _
                PartitionValue As Byte, _
                CompanyPrefix As ULong, LocationReference As ULong, ExtensionComponent As ULong
            'if an EPC tag URI
            m = Regex.Match(Uri, EPCMemory.SGLN96UriRegEx)
            ' The Uri is split only after it matches the SGLN-96 pattern. The CByte and CULng
            ' conversions below can still throw if a numeric part does not fit its type.
            If m.Success Then
                'then parse out the parts
                s = Uri.Split(":"c)
                'get all period delimitted parameters
                parts = (s(EPCMemory.EPCTagUriGS1IdIdx)).Split("."c)
                'determine the filter value
                FilterValue = CByte(parts(EPCMemory.EPCTagUriFilterParamIdx))
                'determine the partition value
                PartitionValue = LookupPartitionValue(parts(EPCMemory.EPCTagUriCompanyPrefixParamIdx).Length)
                'determine company prefix
                CompanyPrefix = CULng(parts(EPCMemory.EPCTagUriCompanyPrefixParamIdx))
                'determine the location reference
                If parts(EPCMemory.EPCTagUriLocationRefParamIdx) = "" Then
                    'if blank then assume zero
                    LocationReference = 0
                Else
                    ' The blank case above corresponds to GetGS1IdString omitting the location
                    ' reference when the company prefix uses all usable digits.
                    LocationReference = CULng(parts(EPCMemory.EPCTagUriLocationRefParamIdx))
                End If
                'determine the extension component
                ExtensionComponent = CULng(parts(EPCMemory.EPCTagUriSerialNumParamIdx))
                ' The constructor stores the partition before the prefix and location reference,
                ' so those values are range-checked against the partition derived from the
                ' prefix's digit count.
                Return New SGLN96(FilterValue, PartitionValue, CompanyPrefix, LocationReference, ExtensionComponent)
            End If
            ' Reached only when the Uri does not match the SGLN-96 pattern.
            Throw New EPCUriInvalidException(EPCMemory.SGLN96Uri, Uri)
        End Function

        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' Math.Pow returns a Double, but powers of ten up to 10^12 are exact, so the result is
            ' exact. For example, 7 digits gives 10^7 - 1 = 9999999.
            Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            ' The range check comes before the table lookup, so a bad partition raises
            ' EPCFieldOutOfRangeException instead of an IndexOutOfRangeException.
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            ' The range check comes before the lookup, as in GetCompanyPrefixNumBits.
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
            Return CULng(Math.Pow(10, GetLocationReferenceLength(PartitionValue))) - 1UL
        End Function

        Public Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' The location reference gets whatever bits the company prefix leaves, so the two
            ' widths always add up to SGLN96UsableBits.
            Return EPCMemory.SGLN96UsableBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            ' Likewise in digits: the company prefix length and the location reference length
            ' always add up to SGLN96UsableDigits.
            Return EPCMemory.SGLN96UsableDigits - CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EPCMemory.SGLN96EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return EPCMemory.SGLN96UriEPCTagType
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return EPCMemory.SGLN96UriPureIdType
            End Get
        End Property

#Region " Methods "

        ''' <summary>
        ''' Determines the partition value given the company prefix length.
        ''' </summary>
        ''' <param name="CompanyPrefixLength">The company prefix length.</param>
        ''' <returns>The partition value.</returns>
        ''' <remarks>The partition value indicates the length of the company prefix and the company
        ''' location reference.  There are a series of overlapping fields within an SGLN tag. A partition
        ''' field allows for length indication and therefore separation of the Fields.  Partitioning thus
        ''' allows level of control.</remarks>
        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' The length is the digit count of the prefix text in the URI, so leading zeros count
            ' toward it. A length above SGLN96MaxCompanyPrefixLength makes CByte throw an
            ' OverflowException. No range check is done here.
            Return CByte(EPCMemory.SGLN96MaxCompanyPrefixLength - CompanyPrefixLength)
        End Function

        ''' <summary>
        ''' Verifies the partition value is within range.
        ''' </summary>
        ''' <param name="PartitionValue">The partition value to verify.</param>
        ''' <remarks>If the partition value is out of range, an <see cref="EPCFieldOutOfRangeException" />
        ''' will be thrown.</remarks>
        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If PartitionValue < EPCMemory.SGLN96MinPartitionValue Or EPCMemory.SGLN96MaxPartitionValue < PartitionValue Then
                Throw New EPCFieldOutOfRangeException( _
                    EPCMemory.SGLN96Uri, EPCMemory.SGLN96PartitionMemName, PartitionValue, _
                    CByte(EPCMemory.SGLN96MinPartitionValue), CByte(EPCMemory.SGLN96MaxPartitionValue))
            End If
        End Sub

#End Region

#Region " Shared Members "

        ''' <summary>
        ''' Holds a mapping of the Partition Value to the Company Prefix component 
        ''' number of bits.
        ''' </summary>
        Public Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = New Integer() _
            {40, 37, 34, 30, 27, 24, 20}

        ''' <summary>
        ''' Holds a mapping of the Partition Value to the Company Prefix component
        ''' number of decimal digits.
        ''' </summary>
        Public Shared ReadOnly CompanyPrefixLengthTable() As Integer = New Integer() _
            {12, 11, 10, 9, 8, 7, 6}

#End Region

    End Class

End Namespace
