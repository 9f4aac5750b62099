Option Explicit On 
Option Strict On

Imports System.Xml
Imports RenleTro.Utility

Namespace LLRP

    ''' <summary>
    ''' This module contains frequently needed miscellaneous functions/constants.
    ''' </summary>
    ''' <remarks></remarks>
    <HideModuleName()> _
    Public Module Misc

        Public Const UTCTimestampStringFormat As String = "yyyy-MM-ddTHH:mm:ss.fffZ"
        ''' <summary>Constant used for unbounded numbers of protocol message elements.</summary>
        Public Const UNBOUNDED As Integer = Int32.MaxValue

        ''' <summary>Converts microseconds, such as those from a wire packet, to a DateTime (timestamp) object.</summary>
        ''' <param name="Microseconds">The number of microseconds to interpret as relative to the bitstream epoch.</param>
        ''' <returns>The DateTime for the corresponding input microseconds.</returns>
        ''' <remarks></remarks>
        Function MicrosecondsToTimestamp(ByVal Microseconds As UInt64) As DateTime
            'Timestamps to/from wire (microseconds) are offsets to this datestamp.
            Dim EPCUTCTimestampEpoch As DateTime = New Date(2005, 1, 1, 0, 0, 0, System.DateTimeKind.Utc)

            Dim ms As Double = CType(Microseconds / 1000, Double) 'convert from long int to double milliseconds
            Return EPCUTCTimestampEpoch.AddMilliseconds(ms)

        End Function

        ''' <summary>Converts a DateTimeStamp to a UTC string in ISO 8601 format.</summary>
        Function TimestampToString(ByVal UTCTimestamp As DateTime) As String

            Return UTCTimestamp.ToString(Misc.UTCTimestampStringFormat)

        End Function

#Region "  Bit Manipulation Routines  "


        ''' <summary>Tests to see if the specified bit is set in the given byte.</summary>
        ''' <param name="Data">The byte to be tested.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be tested; Valid range is [0,7].
        ''' If an invalid value is specified, the value will be rationalized with an AND with the largest bit in range.
        ''' </param>
        ''' <returns>True if the bit is set, False otherwise.</returns>
        ''' <remarks></remarks>
        Public Function TestBit(ByVal Data As Byte, ByVal BitNum As Integer) As Boolean
            Return ((Data And (1 << (BitNum And 7))) <> 0)
        End Function

        ''' <summary>Sets or clears the specified bit in the given byte.</summary>
        ''' <param name="Data">Reference to variable to be updated.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be updated. Valid range is &lt;0,7&gt;.
        ''' If an invalid value is specified, the value will be rationalized with an AND with the largest bit in range.
        ''' </param>
        ''' <param name="State">State = True to set the bit; State = False to clear the bit.</param>
        ''' <remarks></remarks>
        Public Sub SetBit(ByRef Data As Byte, ByVal BitNum As Integer, ByVal State As Boolean)
            If (State = True) Then
                Data = CType(Data Or CType((1 << (BitNum And 7)), Byte), Byte)
            Else
                Data = CType(Data And Not (CType(1 << (BitNum And 7), Byte)), Byte)
            End If
        End Sub

        ''' <summary>Tests to see if the specified bit is set in the given uShort.</summary>
        ''' <param name="Data">The uShort to be tested.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be tested; Valid range is &lt;0,15&gt;.
        ''' If an invalid value is specified, the value will be rationalized with an AND against the largest bit in range.
        ''' </param>
        ''' <returns>True if the bit is set, False otherwise.</returns>
        ''' <remarks></remarks>
        Public Function TestBit(ByVal Data As UInt16, ByVal BitNum As Integer) As Boolean
            Return ((Data And CType((1 << (BitNum And 15)), UInt16)) <> 0)
        End Function

        ''' <summary>Sets or clears the specified bit in the given byte.</summary>
        ''' <param name="Data">Reference to variable to be updated.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be updated. Valid range is &lt;0,15&gt;.
        ''' If an invalid value is specified, the value will be rationalized with an AND with the largest bit in range.
        ''' </param>
        ''' <param name="State">State = True to set the bit; State = False to clear the bit.</param>
        ''' <remarks></remarks>
        Public Sub SetBit(ByRef Data As UInt16, ByVal BitNum As Integer, ByVal State As Boolean)
            If (State = True) Then
                Data = CType(Data Or CType((1 << (BitNum And 15)), UInt16), UInt16)
            Else
                Data = CType(Data And (Not (CType(1 << (BitNum And 15), UInt16))), UInt16)
            End If
        End Sub

        ''' <summary>Tests to see if the specified bit is set in the given uInteger.</summary>
        ''' <param name="Data">The uInt32 to be tested.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be tested; Valid range is &lt;0,31&gt;.
        ''' If an invalid value is specified, the value will be rationalized with an AND with the largest bit in range.
        ''' </param>
        ''' <returns>True if the bit is set, False otherwise.</returns>
        ''' <remarks></remarks>
        Public Function TestBit(ByVal Data As UInt32, ByVal BitNum As Integer) As Boolean

            Return ((Data And (1UI << (BitNum And 31))) <> 0UI)
        End Function

        ''' <summary>Sets or clears the specified bit in the given uInteger.</summary>
        ''' <param name="Data">Reference to variable to be updated.</param>
        ''' <param name="BitNum">
        ''' The number of the bit to be updated. Valid range is &lt;0,31&gt;.
        ''' If an invalid value is specified, the value will be rationalized with an AND with the largest bit in range.</param>
        ''' <param name="State">State = True to set the bit; State = False to clear the bit.</param>
        ''' <remarks></remarks>
        Public Sub SetBit(ByRef Data As UInt32, ByVal BitNum As Integer, ByVal State As Boolean)
            If (State = True) Then
                Data = CType((Data Or (1UI << (BitNum And 31))), UInt32)
            Else
                Data = CType((Data And Not (1UI << (BitNum And 31))), UInt32)
            End If
        End Sub

#End Region

#Region "  SizeOf  "

        ''' <summary>Returns the size in bytes of this array of Bytes.</summary>
        ''' <remarks></remarks>
        Public Function SizeOf(ByVal Array() As Byte) As UInt16
            Return CType((Misc.GetCountOf(Array) * Constants.CHAR_BIT_ONE_BYTE), UInt16)
        End Function

        ''' <summary>Returns the size in bytes of this List(Of Byte).</summary>
        ''' <remarks>Includes the length prefix.</remarks>
        Public Function SizeOf(ByVal List As List(Of Byte)) As UInt16
            Return CType( _
                Constants.PREFIX_LENGTH_BYTES _
                + (Misc.GetCountOf(List) * Constants.CHAR_BIT_ONE_BYTE) _
                , UInt16)
        End Function

        ''' <summary>Returns the size in bytes of this List(Of UInt16).</summary>
        ''' <remarks>Includes the length prefix.</remarks>
        Public Function SizeOf(ByVal List As List(Of UInt16)) As UInt16
            Return CType( _
                Constants.PREFIX_LENGTH_BYTES _
                + (Misc.GetCountOf(List) * Constants.CHAR_BIT_TWO_BYTES) _
                , UInt16)
        End Function

        ''' <summary>Returns the size in bytes of this List(Of UInt32).</summary>
        ''' <remarks>Includes the length prefix.</remarks>
        Public Function SizeOf(ByVal List As List(Of UInt32)) As UInt16
            Return CType( _
                Constants.PREFIX_LENGTH_BYTES _
                + (Misc.GetCountOf(List) * Constants.CHAR_BIT_FOUR_BYTES) _
                , UInt16)
        End Function

        ''' <summary>Returns the size in bytes of this string.</summary>
        ''' <remarks>Includes the length prefix.</remarks>
        Public Function SizeOf(ByVal Str As String) As UInt16
            Dim t As UInt16 = CType(Constants.PREFIX_LENGTH_BYTES, UInt16) 'start the size counter with the required size of a Length word
            If (Not String.IsNullOrEmpty(Str)) Then t += CType(System.Text.Encoding.UTF8.GetByteCount(Str), UInt16)

            Return t
        End Function

        ''' <summary>Returns the size, in bytes, of the given BitVector.</summary>
        Public Function SizeOf(ByVal bv As BitVector) As UInt16
            Dim t As UInt16 = CType(Constants.PREFIX_LENGTH_BYTES, UInt16) 'start the size counter with the required size of a Length word
            If bv IsNot Nothing Then
                t += bv.ByteCount
            End If

            Return t
        End Function

        ''' <summary>Returns the size in bytes of this Parameter.</summary>
        ''' <remarks>Includes the length prefix (which is itself part of the Parameter object).</remarks>
        Public Function SizeOf(ByVal Param As Parameter) As UInt16

            If Param Is Nothing Then Return CType(0, UInt16)

            Return Param.Length
        End Function

        ''' <summary>Returns the total size in bytes of all the objects in this generic List(Of Parameter).</summary>
        ''' <remarks>Includes any internal length prefixes (which are themselves part of the Parameter object).</remarks>
        Public Function SizeOf(Of T As Parameter)(ByVal List As List(Of T)) As UInt16

            'If the list is Nothing, there are no parameters, 0 bytes.
            If List Is Nothing Then Return CType(0, UInt16)

            Dim total As UInt16 = CType(0, UInt16) 'the accumulated byte size counter

            For Each prm As Parameter In List
                total += CType(prm.Length, UInt16)  'just get the length of each item in the list
            Next

            Return total
        End Function


#Region "  GetCountOf  "

        ''' <summary>
        ''' Returns the number of elements in the given Array, or 0 if the given object is Nothing.
        ''' </summary>
        ''' <remarks>
        ''' Because a message parameter can be an array of bytes or bits, the "Count" is really the same as the Length of the Array object.
        ''' </remarks>
        Public Function GetCountOf(ByVal Array As System.Array) As UInt16
            If Array Is Nothing Then Return CType(0, UInt16)
            Return CType(Array.Length, UInt16)
        End Function

        ''' <summary>Returns the number of elements in the given List, or 0 if the given list is Nothing.</summary>
        ''' <remarks>This version supports any of the generic Lists()</remarks>
        Public Function GetCountOf(ByVal List As System.Collections.IList) As UInt16
            If List Is Nothing Then Return CType(0, UInt16)
            Return CType(List.Count, UInt16)
        End Function

#End Region


#End Region 'SizeOf

#Region "  WriteFieldTo  "

        ''' <summary>Writes a formatted output for a Parameter(Of T) field, adding outer tags.</summary>
        ''' <param name="xw">The XmlWriter.</param>
        ''' <param name="FieldName">The Tag name to write out.</param>
        ''' <param name="Param">The Parameter object to write out.</param>
        Public Sub WriteFieldTo(Of T As Parameter)(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Param As T)

            If (Param Is Nothing) Then Return
            Param.WriteTo(xw)            ' add formatted fields within
        End Sub

        ''' <summary>Writes a formatted output for a list of Parameter(Of T) fields one time for each List item.</summary>
        ''' <param name="xw">The XmlWriter.</param>
        ''' <param name="FieldName">The Tag name to write out.</param>
        ''' <param name="ParamList">The List(Of parameter) field to write out.</param>
        Public Sub WriteFieldTo(Of T As Parameter)(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal ParamList As List(Of T))
            If (ParamList Is Nothing) Then Return
            'Next, for each item in the ENTIRE list, write a stand-alone (full) start/end/value tag set to the writer
            For Each item As T In ParamList
                item.WriteTo(xw)
            Next
        End Sub

        ''' <summary>Writes a formatted output for a String field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As String)
            Dim v As String = If(Value Is Nothing, "", Value)
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a Boolean field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As Boolean)
            Dim v As String = If(Value, _YES, _NO)
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a Enumeration field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As System.Enum)
            Dim v As String = If(Value Is Nothing, "", Value.ToString)
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a DateTime field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Timestamp As DateTime)
            xw.WriteElementString(FieldName, TimestampToString(Timestamp))
        End Sub

        ''' <summary>Writes a formatted output for a BitVector field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal bv As BitVector)
            If bv Is Nothing Then bv = New BitVector

            xw.WriteStartElement(FieldName)
            xw.WriteAttributeString(_BitCount, bv.BitCount.ToString)
            xw.WriteValue(ArrayEx.AsString(Of Byte)(bv.Data, _HEX, DEFAULT_DELIMITER))
            xw.WriteEndElement()
        End Sub

        ''' <summary>Writes a formatted output for a Byte Array field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As Byte)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of Byte)(Value, _HEX, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a UInt16 Array field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt16)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt16)(Value, _HEX, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a UInt32 Array field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt32)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt32)(Value, _HEX, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a UInt64 Array field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt64)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt64)(Value, _HEX, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a List(Of Byte) field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of Byte), Optional ByVal Format As String = Nothing)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of Byte)(Value.ToArray(), Format, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a List(Of UInt16) field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt16), Optional ByVal Format As String = Nothing)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt16)(Value.ToArray(), Format, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a List(Of UInt32) field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt32), Optional ByVal Format As String = Nothing)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt32)(Value.ToArray(), Format, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a List(Of UInt64) field.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt64), Optional ByVal Format As String = Nothing)
            Dim v As String = If(Value Is Nothing, "", ArrayEx.AsString(Of UInt64)(Value.ToArray(), Format, DEFAULT_DELIMITER))
            xw.WriteElementString(FieldName, v)
        End Sub

        ''' <summary>Writes a formatted output for a generic object field as per the object's ToString() function.</summary>
        Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Obj As Object)
            Dim v As String = If(Obj Is Nothing, "", Obj.ToString()).ToString()
            xw.WriteElementString(FieldName, v)
        End Sub

#End Region '  WriteFieldTo  

#Region " LLRP util "

        ''' <summary>
        ''' Add a contiguous series of parameters of a given type to this list.
        ''' </summary>
        ''' <param name="SrcList">The complete list to add items from.</param>
        ''' <param name="StartIndex">The starting position of the first item in SrcList to consider adding.</param>
        ''' <param name="Min">The minimum number of parameters to add to this list or throw if fewer are available.</param>
        ''' <param name="Max">The maximum number of parameters to add to this list or throw if more are available.</param>
        ''' <remarks>Throws if Max is less than Min.</remarks>
        Public Function AddParameters(Of T As Parameter)(ByVal SrcList As List(Of Parameter), ByVal StartIndex As Integer, ByVal Min As Integer, ByVal Max As Integer) As List(Of T)
            Dim DstList As New List(Of T)
            If Max < Min Then Throw New ArgumentOutOfRangeException(_Max, e4.MaxLessThanMin)

            Dim i As Integer = StartIndex
            While (i < SrcList.Count)
                'Ensure the current Parameter is of the required type
                Dim prm As T = TryCast(SrcList(i), T)
                If prm Is Nothing Then Exit While '...if not, exit this loop, because we've exhausted these contiguous parameters
                DstList.Add(prm) 'ok, add it to the local subList
                If DstList.Count >= Max Then Exit While 'if a "max" limit is specified, break when it is reached

                'Look ahead for the next item in the source list
                i += 1
            End While

            'At this point, we've exited the while due an unexpected parameter type, a "max" break, or the LAST item was reached ...

            If (DstList.Count < Min) Then
                'If the list doesn't have the minimum number of contiguous parameters, throw a system exception.

                'This condition is the result of a programming error OR a spec change that I haven't caught up with.
                Dim msg As String = String.Format(e4.ExpectedAtLeastOneOf, GetType(T).ToString)
                Throw New Exception(msg)
            End If

            If (DstList.Count > Max) Then
                'Special case: If we've filled the list but there are still items in the SrcList, check for a possible overflow.
                'This is an optional condition; it is here to assist with possible parameter definition changes.
                If (i < SrcList.Count) Then
                    Dim prm As T = TryCast(SrcList(i), T)
                    If Not (prm Is Nothing) Then
                        'If the "Max" condition is not met when AddParameters() returns, then there's apt to be parameter 
                        'specification changes that haven't been incorporated.
                        Dim msg As String = String.Format(e4.NoMoreThanOneOf, GetType(T).ToString)
                        Throw New Exception(msg)
                    End If
                End If
            End If

            Return DstList
        End Function

        ''' <summary>
        ''' A common function to add a whatever parameters (in order) to the end of this list.
        ''' </summary>
        ''' <param name="SrcList">The complete list to add items from.</param>
        ''' <param name="StartIndex">The starting position of the first item in SrcList to consider adding.</param>
        ''' <param name="Min">The minimum number of parameters to add to this list or throw if fewer are available.</param>
        ''' <param name="Max">The maximum number of parameters to add to this list or throw if more are available.</param>
        ''' <param name="Types">A collection of types.</param>
        ''' <remarks>Throws if Max is less than Min.</remarks>
        Friend Function AddParameters( _
            ByVal SrcList As List(Of Parameter), _
            ByVal StartIndex As Integer, _
            ByVal Min As Integer, ByVal Max As Integer, _
            ByVal ParamArray Types() As Type _
            ) As List(Of Parameter)

            Dim DstList As New List(Of Parameter)
            If Max < Min Then Throw New ArgumentOutOfRangeException(_Max, e4.MaxLessThanMin)

            Dim i As Integer = StartIndex
            While (i < SrcList.Count)
                'Ensure the current Parameter is of the required type (in "Types")
                Dim prm As Parameter = Nothing
                For Each t As Type In Types
                    If t.IsInstanceOfType(SrcList(i)) Then
                        prm = SrcList(i)
                        Exit For
                    End If
                Next
                If prm Is Nothing Then Exit While '...if not, exit this loop, because we've exhausted these contiguous parameters
                DstList.Add(prm) 'OK, there's a Parameter in the Types list, so add it to the subset list.
                'If a "max" limit is specified, break when it is reached.
                If DstList.Count >= Max Then Exit While
                'At this point, the current parameter is valid, but the max hasn't been reached, so look ahead for the next item in the source list.
                i += 1
            End While

            'At this point, we've exited the while due to an unexpected parameter type, a "max" break, or the last item being reached in the SrcList.

            If (DstList.Count < Min) Then
                'If the list doesn't have the minimum number of contiguous parameters, throw a system exception.

                'This condition is the result of a programming error OR a spec change that I haven't caught up with.
                Dim msg As String = String.Format(e4.ExpectedAtLeastOneOf)
                Throw New Exception(msg)
            End If

            If (DstList.Count > Max) Then
                'Special case: If we've filled the list but there are still items in the SrcList, check for a possible overflow.
                'This is an optional condition; it is here to assist with possible parameter definition changes.
                If (i < SrcList.Count) Then
                    Dim prm As Parameter = Nothing
                    For Each t As Type In Types
                        If t.IsInstanceOfType(SrcList(i)) Then
                            prm = SrcList(i)
                            Exit For '... the current parameter is still in the SrcList
                        End If
                    Next
                    If Not (prm Is Nothing) Then
                        'If the "Max" condition is not met when AddParameters() returns, then there's apt to be parameter 
                        'specification changes that haven't been incorporated.
                        Dim msg As String = String.Format(e4.NoMoreThanOneOf)
                        Throw New Exception(msg)
                    End If
                End If
            End If

            Return DstList
        End Function

#End Region ' LLRP util

    End Module


End Namespace 'RenleTro.RFID.EPCglobal.LLRP
