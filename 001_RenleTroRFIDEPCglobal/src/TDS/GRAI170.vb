Imports System.Text.RegularExpressions

Namespace TDS
    ''' <summary>
    ''' Provides support for encoding and decoding "GS1 Global Returnable Asset Identifier" (GRAI-170) as specified by "EPC&#174; Tag Data Standards version 1.5".
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class GRAI170
        Inherits EPCTag

        ' Encoding
        Const TagNumBits As Integer = 170
        ''' <summary>
        ''' Passed to the base both when building a new tag and when decoding one from Gen2 data.
        ''' </summary>
        Const TagHeader As Byte = &H37

        ' Partition
        Const PartitionValueNumBits As Integer = 3
        ''' <summary>
        ''' Must equal the last index of both partition tables.
        ''' </summary>
        Const MaxPartitionValue As Integer = 6

        ''' <summary>
        ''' Both tables are indexed by partition value 0 to MaxPartitionValue, and entry i of each
        ''' describes the same partition. Prefix bits plus asset type bits always total
        ''' CompanyPrefixAndAssetTypeNumBits. For example, partition 5 gives 24 prefix bits and 44 -
        ''' 24 = 20 asset type bits.
        ''' </summary>
        Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = New Integer() {40, 37, 34, 30, 27, 24, 20}
        ''' <summary>
        ''' Digits pair with CompanyPrefixAndAssetTypeLength the same way: partition 0 gives a
        ''' 12-digit prefix and no asset type digits, and partition 6 gives 6 and 6.
        ''' </summary>
        Shared ReadOnly CompanyPrefixLengthTable() As Integer = New Integer() {12, 11, 10, 9, 8, 7, 6}

        ' Combined Company Prefix and Asset Type lengths
        Const CompanyPrefixAndAssetTypeNumBits As Integer = 44
        ''' <summary>
        ''' Prefix digits plus asset type digits always come to this total.
        ''' </summary>
        Const CompanyPrefixAndAssetTypeLength As Integer = 12


        ''' <summary>
        ''' Creates a new EPCTag of type GRAI170.
        ''' </summary>
        ''' <param name="CompanyPrefix">Uniquely identifies the organization.</param>
        ''' <param name="AssetType">Uniquely identifies the type of asset</param>
        Public Sub New(ByVal FilterValue As Byte, _
                       ByVal PartitionValue As Byte, _
                       ByVal CompanyPrefix As UInt64, _
                       ByVal AssetType As UInt64, _
                       ByVal SerialNumber As String)
            ' Initialize the EPC base
            MyBase.New(TagNumBits, TagHeader)

            Me.FilterValue = FilterValue
            ' Partition must be set before company prefix and asset type. It fixes their bit
            ' widths and maxima, and changing it zeroes both fields, so setting them first would
            ' lose them.
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.AssetType = AssetType
            Me.SerialNumber = SerialNumber

        End Sub

        ''' <summary>
        ''' This constructor is the preferred method of CustomCommands for creating a new 
        ''' EPCTag object of Me.Type.
        ''' </summary>
        ''' <param name="Gen2PC">The PC returned by the Gen2 Inventory command.</param>
        ''' <param name="EPCData">The decoded EPC memory bank. Typically this is the words returned by the Gen2 Inventory command.</param>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, _
                                 ByVal EPCData() As UInt16)
            ' Unlike the public constructor, no field setters run here, so field values are taken
            ' from EPCData as given.
            MyBase.InitEPCTag(TagNumBits, Gen2PC, EPCData, TagHeader)
        End Sub

#Region " Public Properties "


        ''' <summary>
        ''' This property indicates the filter field of the GRAI-170 tag
        ''' </summary>
        Public Overloads Property FilterValue() As Byte
            Get
                Return GetEPCField(_FIELD_FILTERVALUE, _
                                   _FilterValueStartBit, _
                                   _FilterValueNumBits, _
                                   _MinFilterValue, _
                                   _MaxFilterValue)
            End Get
            Set(ByVal value As Byte)
                SetEPCField(_FIELD_FILTERVALUE, _
                            _FilterValueStartBit, _
                            _FilterValueNumBits, _
                            _MinFilterValue, _
                            _MaxFilterValue, _
                            value)
            End Set
        End Property

        ''' <summary>
        ''' This property indicates the partition field of the GRAI-170 tag
        ''' </summary>
        Public Overloads Property PartitionValue() As Byte
            Get
                Return GetEPCField(EPCTag._FIELD_PARTITIONVALUE, _
                                   EPCTag._DefaultPartitionValueStartBit, _
                                   PartitionValueNumBits, _
                                   0, _
                                   MaxPartitionValue)

            End Get
            Protected Set(ByVal value As Byte)
                If value <> Me.PartitionValue Then
                    ' Prefix and asset type are cleared while the old partition still sets their
                    ' widths. Together they always fill the same 44 bits, so this wipes the whole
                    ' span before the boundary between them moves. Setting the same partition
                    ' again does nothing and keeps both values.
                    Me.CompanyPrefix = 0
                    Me.AssetType = 0
                    SetEPCField(EPCTag._FIELD_PARTITIONVALUE, _
                                EPCTag._DefaultPartitionValueStartBit, _
                                PartitionValueNumBits, _
                                0, _
                                MaxPartitionValue, value)
                End If
            End Set
        End Property


        ''' <summary>
        ''' This property indicates the company prefix field of the GRAI-170 tag
        ''' </summary>
        Public Overloads Property CompanyPrefix() As UInt64
            Get
                Return MyBase.GetEPCField(EPCTag._FIELD_COMPANYPREFIX, _
                                          EPCTag._DefaultCompanyPrefixStartBit, _
                                          EPCTag._DefaultCompanyPrefixStartBit - CompanyPrefixNumBits, _
                                          0, _
                                          MaxCompanyPrefix)
            End Get
            Set(ByVal value As UInt64)
                Me.SetEPCField(EPCTag._FIELD_COMPANYPREFIX, _
                               EPCTag._DefaultCompanyPrefixStartBit, _
                               EPCTag._DefaultCompanyPrefixStartBit - CompanyPrefixNumBits, _
                               0, _
                               MaxCompanyPrefix, value)
            End Set
        End Property


        ''' <summary>
        ''' This property indicates the asset type field of the GRAI-170 tag
        ''' </summary>
        Public Property AssetType() As UInt64
            Get
                ' Asset type occupies the bits between the end of the company prefix and the
                ' serial number start, so its width shifts with the partition.
                Return MyBase.GetEPCField(EPCTag._FIELD_GS1_9_KEYCODE, _
                                          EPCTag._DefaultCompanyPrefixStartBit - CompanyPrefixNumBits, _
                                          EPCMemory._DefaultSerialNumberStartBit, _
                                          0, _
                                          MaxAssetType)
            End Get
            Set(ByVal value As UInt64)
                Me.SetEPCField(EPCTag._FIELD_GS1_9_KEYCODE, EPCTag._DefaultCompanyPrefixStartBit - CompanyPrefixNumBits, EPCMemory._DefaultSerialNumberStartBit, 0, MaxAssetType, value)
            End Set
        End Property

        ''' <summary>
        ''' This property indicates the serial number field of the GRAI-170 tag - as character string. 
        ''' </summary>
        Public Overloads Property SerialNumber() As String
            Get
                Return MyBase.GetEPCField(EPCMemory._FIELD_SERIAL_NUMBER, _
                                          EPCMemory._DefaultSerialNumberStartBit, _
                                          _SerialNumberMaxLengthBits, _
                                          _SerialNumberMaxLength, _
                                          New EPCEncoding.MultiCharacterDecoderDelegate(AddressOf DecodeSerialNumber))
            End Get
            Set(ByVal value As String)
                Me.SetEPCField(EPCMemory._FIELD_SERIAL_NUMBER, _
                               EPCMemory._DefaultSerialNumberStartBit, _
                               _SerialNumberMaxLengthBits, _
                               _SerialNumberMaxLength, _
                               New EPCEncoding.MultiCharacterEncoderDelegate(AddressOf EncodeSerialNumber), _
                               value)
            End Set
        End Property

        ''' <summary>
        ''' Maximum value of the company prefix for the current partition value. 
        ''' </summary>
        Public ReadOnly Property MaxCompanyPrefix() As UInt64
            Get
                Return GetMaxCompanyPrefix(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Number of bits of the company prefix for the current partition value
        ''' </summary>
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GetCompanyPrefixNumBits(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Number of decimal digits of the company prefix for the current partition value
        ''' </summary>
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GetCompanyPrefixLength(PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Maximum value of the asset type for the current partition value
        ''' </summary>
        Public ReadOnly Property MaxAssetType() As UInt64
            Get
                Return GetMaxAssetType(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Number of bits of the asset type field of the GRAI-170 tag
        ''' </summary>
        Public ReadOnly Property AssetTypeNumBits() As Integer
            Get
                Return GetAssetTypeNumBits(Me.PartitionValue)
            End Get
        End Property
        ''' <summary>
        ''' Number of decimal digits of the asset type field of the GRAI-170 tag
        ''' </summary>
        Public ReadOnly Property AssetTypeLength() As Integer
            Get
                Return GetAssetTypeLength(Me.PartitionValue)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Returns the information of the current Epctag object in string format
        ''' </summary>
        ''' <returns>A string that represents the EPC as a tag at level of converted format</returns>
        Public Overrides Function GetEncodingString() As String
            Return FilterValue.ToString + _EpcStringSeparator + GetGS1IdString()
        End Function

        Public Overrides Function GetGS1IdString() As String
            Dim addEnd, prefixLength As Integer
            Dim returnstring As String
            prefixLength = Me.CompanyPrefixLength
            ' Example: partition 5 gives a 7-digit prefix and 12 - 7 = 5 asset type digits.
            addEnd = (CompanyPrefixAndAssetTypeLength - Me.CompanyPrefixLength) ' Digit length of the asset type

            ' The D format pads with leading zeros to the partition's digit count, so
            ' ParseEPCTagUri derives the same partition from this string.
            returnstring = Me.CompanyPrefix.ToString("D" + prefixLength.ToString) + _EpcStringSeparator

            ' Under partition 0 the asset type has no digits, so its segment stays empty between
            ' the two separators.
            If addEnd > 0 Then
                returnstring = returnstring + Me.AssetType.ToString("D" + addEnd.ToString)
            End If
            returnstring = returnstring + _EpcStringSeparator + Me.SerialNumber
            Return returnstring
        End Function

#Region " IComparable "

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' Objects that are not an EPCEncoding are passed on as Nothing, and EPCMemory.Compare
            ' decides how they order.
            Return Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As GRAI170) As Integer
            Return Compare(Me, other)
        End Function

#End Region

#Region " IEquatable "

        Public Overloads Function Equals(ByVal other As GRAI170) As Boolean
            ' Equality is defined as Compare returning 0, so it always agrees with CompareTo.
            Return Compare(Me, other) = 0
        End Function

#End Region

#Region " Public Shared Methods "

        Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

        Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
            If Regex.Match(Uri, _templateUri).Success Then
                ' Element 4 holds the dot-separated fields after the fourth colon: filter, company
                ' prefix, asset type and serial, in that order.
                Dim _tempArray() As String = Uri.Split(":")
                Dim _tmp As String = (_tempArray(4))
                Dim _tmp2() As String = _tmp.Split(".")
                Dim CompanyPrefixPartitionValue As Byte
                Dim prefixValue As UInt64
                Dim assetTypeValue As UInt64
                Dim PeValue As Byte
                ' The first segment is the filter value and is passed as the constructor's
                ' FilterValue.
                CompanyPrefixPartitionValue = _tmp2(0)
                ' The partition is not in the URI. It is derived from the number of prefix digits
                ' written, so leading zeros count: "0614141" (7 digits) gives partition 5, while
                ' "614141" gives partition 6.
                PeValue = LookupPartitionValue(_tmp2(1).Length)
                prefixValue = _tmp2(1)
                ' An empty asset type segment is read as 0, the only value partition 0 allows,
                ' since its asset type has no digits.
                If Not _tmp2(2) = "" Then
                    assetTypeValue = _tmp2(2)
                Else
                    assetTypeValue = 0
                End If
                Dim serialValue As String = _tmp2(3)
                Return New GRAI170(CompanyPrefixPartitionValue, PeValue, prefixValue, assetTypeValue, serialValue)
            Else
                Throw New EPCUriInvalidException("GRAI-170", Uri)
            End If
        End Function

        ''' <summary>
        ''' Returns the maximum numeric value that may be encoded in the Company Prefix field.
        ''' </summary>
        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As UInt64
            ' 10 to the digit count, minus 1: partition 0 gives 999999999999. These powers of ten
            ' are exact in Double before the conversion.
            Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), UInt64) - 1
        End Function

        ''' <summary>
        ''' Return number of bits in company prefix segment as a function of partition
        ''' </summary>
        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Return number of decimal digits in company prefix segment as a function of partition
        ''' </summary>
        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Returns the maximum numeric value that may be encoded in the Asset Type field.
        ''' </summary>
        Public Shared Function GetMaxAssetType(ByVal PartitionValue As Integer) As UInt64
            ' Partition 0 gives 10^0 - 1 = 0, so its asset type can only be 0.
            Return CType(10 ^ GetAssetTypeLength(PartitionValue), UInt64) - 1
        End Function

        ''' <summary>
        ''' Return number of bits in asset type segment as a function of partition
        ''' </summary>
        Public Shared Function GetAssetTypeNumBits(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixAndAssetTypeNumBits - CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Return number of decimal digits in asset type segment as a function of partition
        ''' </summary>
        ''' <param name="PartitionValue">Partition Value</param>
        ''' <returns>Asset Type Length according to partition value</returns>
        Public Shared Function GetAssetTypeLength(ByVal PartitionValue As Integer) As Integer
            VerifyPartitionValueIsInRange(PartitionValue)
            Return CompanyPrefixAndAssetTypeLength - CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Returns True if the indicated format is valid.
        ''' </summary>
        Public Overloads Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
            ' Both length bounds are inclusive.
            Return IsValidGS1Alphanum(SerialNumber) AndAlso _
                        Not (SerialNumber.Length < _SerialNumberMinLength Or _
                        SerialNumber.Length > _SerialNumberMaxLength)

        End Function


        Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()
            ' Surrounding whitespace is dropped before validation and encoding. Passing Nothing
            ' fails here.
            SerialNumber = SerialNumber.Trim()
            If Not IsValidSerialNumber(SerialNumber) Then
                Throw New EPCFieldInvalidException("GRAI-170", _
                                                   EPCMemory._FIELD_SERIAL_NUMBER, _
                                                   SerialNumber)
            End If
            Dim encodedSerial() As Byte = EncodeGS1Alphanum(SerialNumber)
            ' Resized to the fixed serial field width; any bytes added are zero.
            ReDim Preserve encodedSerial(_SerialNumberMaxLengthBytes - 1)
            Return encodedSerial
        End Function

        Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
            Dim sn As String
            Try
                sn = DecodeGS1Alphanum(EncodedSerialNumber)
            Catch ex As Exception
                ' Any failure inside the decoder is reported as an invalid encoded serial,
                ' carrying the raw bytes.
                Throw New EPCFieldInvalidException("GRAI-170", EPCMemory._FIELD_ENCODED_SERIAL_NUMBER, EncodedSerialNumber)
            End Try
            ' A string that decodes but breaks the length or character rules is still rejected, so
            ' a decoded serial always passes the same check the setter applies.
            If Not GRAI170.IsValidSerialNumber(sn) Then
                Throw New EPCFieldInvalidException("GRAI-170", EPCMemory._FIELD_SERIAL_NUMBER, sn)
            End If
            Return sn
        End Function

#End Region

#Region " Protected Overridable Properties "

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return "GRAI-170"
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return "grai-170"
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return "grai"
            End Get
        End Property

#End Region

#Region " Protected Shared Methods "

        ''' <summary>
        ''' Calculates the value to place in the Partition field based on requested Company Prefix field size.
        ''' </summary>
        Protected Overloads Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte

            ' Inverse of CompanyPrefixLengthTable: 12 minus the digit count, so 12 digits give 0
            ' and 6 digits give 6. No range check is done here.
            Return CType(CompanyPrefixAndAssetTypeLength - CompanyPrefixLength, Byte)
        End Function

        Protected Overloads Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            If PartitionValue < 0 Or MaxPartitionValue < PartitionValue Then
                Throw New EPCFieldOutOfRangeException("GRAI-170", _
                                                      EPCTag._FIELD_PARTITIONVALUE, _
                                                      PartitionValue, _
                                                      CByte(0), _
                                                      CByte(MaxPartitionValue))
            End If
        End Sub


#End Region

    End Class
End Namespace
