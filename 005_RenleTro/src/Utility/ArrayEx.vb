Namespace Utility
Public Class ArrayEx
    Public Shared Function Equals(Of T As IComparable(Of T))(ByVal Data1 As T(), ByVal Data2 As T()) As Boolean
        Return Compare(Data1, Data2) = 0
    End Function

    'Returns a copy of the the original Array
    Public Shared Function Clone(Of T)(ByVal Array As T()) As T()
        If Array Is Nothing Then Return Nothing
        ' A zero-length input gives Output(-1), which is an empty array.
        Dim Output(Array.Length - 1) As T
        System.Array.Copy(Array, 0, Output, 0, Output.Length)
        Return Output
    End Function

    'Compare two arrays element by element. Return the first non zero element comparison value.
    'If both arrays have identical elements from (0) to (shortest arraylength - 1), the shortest array is considered smaller.
    'If all elements are equal and both arrays have the same length return zero.
    'Equivalent to Order by x asc, y asc, ... z asc in SQL parlance so... Assuming that arrays Array1 and Array2 represent a table row.
    'Select * From Table Where Array1 > Array2 will return rows such that Array1[0] > Array2[0] or Array1[0] = Array2[0] and Array1[1] > Array2[1], etc.
    Public Shared Function Compare(Of T As IComparable(Of T))(ByVal Data1 As T(), ByVal Data2 As T()) As Integer
        ' Same reference, including both Nothing, counts as equal. Otherwise a Nothing array sorts
        ' before any array, even an empty one.
        If (Data1 Is Data2) Then Return 0
        If (Data1 Is Nothing) Then Return -1
        If (Data2 Is Nothing) Then Return 1

        Dim i, c, m As Integer

        m = Math.Min(Data1.Length, Data2.Length)
        For i = 0 To m - 1
            c = Data1(i).CompareTo(Data2(i))
            If c <> 0 Then Return c
        Next
        ' All shared positions are equal, so the shorter array sorts first. For example {1, 2} is
        ' less than {1, 2, 0}.
        If (Data1.Length < Data2.Length) Then Return -1
        If (Data1.Length > Data2.Length) Then Return 1
        Return 0
    End Function

#Region " Reverse "
    'Reverses array values and copies the result to DstArray. Values not explicitly copied retain their value in DstArray.
    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
        ' DstArray must hold at least SrcArray.Length items. Slots past that keep their values,
        ' because only the first SrcArray.Length slots are reversed.
        System.Array.Copy(SrcArray, DstArray, SrcArray.Length)
        System.Array.Reverse(DstArray, 0, SrcArray.Length)
    End Sub
    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T(), ByVal Length As Integer)
        System.Array.Copy(SrcArray, DstArray, Length)
        System.Array.Reverse(DstArray, 0, Length)
    End Sub

    'Reverses array values and copies the result to DstArray starting at DstIndex. Reversed values overwrite values already present.
    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByVal SrcIndex As Integer, ByRef DstArray As T(), ByVal DstIndex As Integer, ByVal Length As Integer)
        ' The copy comes first and the reverse runs on the destination range only, so SrcArray is
        ' never reordered. For example, {1, 2, 3} with DstIndex 2 fills DstArray(2..4) with {3, 2,
        ' 1}.
        System.Array.Copy(SrcArray, SrcIndex, DstArray, DstIndex, Length)
        System.Array.Reverse(DstArray, DstIndex, Length)
    End Sub

    'Returns a subset of an array.
    Public Shared Function GetSubset(Of T)(ByVal Array As T(), ByVal Index As Integer, ByVal Length As Integer) As T()
        If Array Is Nothing Then Return Nothing
        ' Index + Length must lie within Array or Array.Copy throws. A Length of 0 returns an
        ' empty array.
        Dim Output(Length - 1) As T
        System.Array.Copy(Array, Index, Output, 0, Length)
        Return Output
    End Function
    'Returns an array in reverse order.
    Public Shared Function GetInReverse(Of T)(ByVal Array As T()) As T()
        If Array Is Nothing Then Return Nothing
        Return GetInReverse(Array, 0, Array.Length)
    End Function
    'Returns an array in reverse order.
    Public Shared Function GetInReverse(Of T)(ByVal Array As T(), ByVal Length As Integer) As T()
        If Array Is Nothing Then Return Nothing
        Return GetInReverse(Array, 0, Length)
    End Function
    'Returns a subset in reverse order.
    Public Shared Function GetInReverse(Of T)(ByVal Array As T(), ByVal Index As Integer, ByVal Length As Integer) As T()
        If Array Is Nothing Then Return Nothing
        Dim Output(Length - 1) As T
        CopyAndReverse(Of T)(Array, Index, Output, 0, Length)
        Return Output
    End Function

    'Copies SrcArray to DstArray in reverse order starting at DstIndex. Reversed values overwrite values already present.
    Public Shared Sub PutInReverse(Of T)(ByVal SrcArray As T(), ByVal DstArray As T(), ByVal DstIndex As Integer)
        CopyAndReverse(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
    End Sub
#End Region

#Region " Concat "
    'Concatenates SrcArray to the end of DstArray. If DstArray is nothing it creates an array of the same type as scrarray and dims it
    'dimensioned sufficiently to hold the concatenated arrays values.
    Public Shared Sub Append(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
        ' A Nothing or empty source leaves DstArray untouched, so a Nothing DstArray stays
        ' Nothing. AppendAndReverse differs: there an empty source still turns a Nothing DstArray
        ' into an empty array.
        If SrcArray IsNot Nothing AndAlso SrcArray.Length <> 0 Then
            If DstArray Is Nothing Then DstArray = New T() {}
            ' The old length is captured before ReDim changes it. For example, with 3 existing and
            ' 2 new items the array grows to 5 and copying starts at index 3.
            Dim DstLength As Integer = DstArray.Length
            ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
            System.Array.Copy(SrcArray, 0, DstArray, DstLength, SrcArray.Length)
        End If
    End Sub

    'Concatenates SrcArray to the end of DstArray in reverse order. If DstArray is nothing it creates an array of the same type as scrarray and dims it
    'dimensioned sufficiently to hold the concatenated arrays values.
    Public Shared Sub AppendAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
        If SrcArray Is Nothing Then Exit Sub
        If DstArray Is Nothing Then DstArray = New T() {}
        Dim DstLength As Integer = DstArray.Length
        ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
        CopyAndReverse(SrcArray, 0, DstArray, DstLength, SrcArray.Length)
    End Sub

    'Concatenates two arrays by value.
    Public Shared Function Concat(Of T)(ByVal Value1 As T, ByVal Data2 As T()) As T()
        Dim Data1 As T() = New T() {}
        ' For a value type T this test is always true. For a reference type, a Nothing Value1 adds
        ' no element, so Concat(Nothing, {a}) gives {a}.
        If Value1 IsNot Nothing Then
            Data1 = New T() {Value1}
        End If
        ' When Data2 is Nothing, the result is always a one-element array holding Value1, even if
        ' Value1 is Nothing.
        If Data2 Is Nothing Then Return New T() {Value1}
        Return CombineArrays(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    'Concatenates two arrays by value.
    Public Shared Function Concat(Of T)(ByVal Data1 As T(), ByVal Value2 As T) As T()
        If Data1 Is Nothing Then Data1 = New T() {}
        Dim Data2 As T() = New T() {}
        If Value2 IsNot Nothing Then
            Data2 = New T() {Value2}
        End If
        Return CombineArrays(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    'Concatenates two arrays by value.
    Public Shared Function Concat(Of T)(ByVal Data1 As T(), ByVal Data2 As T()) As T()
        If Data1 Is Nothing Then Data1 = New T() {}
        If Data2 Is Nothing Then Data2 = New T() {}
        Return CombineArrays(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    'Concatenates three arrays in order by value.
    Public Shared Function Concat(Of T)(ByVal Data1 As T(), ByVal Data2 As T(), ByVal Data3 As T()) As T()
        Return Concat(Concat(Data1, Data2), Data3)
    End Function

    'Concatenates two arrays by value.
    Public Shared Function Concat(Of T)(ByVal Data1 As T(), ByVal Data1Count As Integer, ByVal Data2 As T(), ByVal Data2Count As Integer) As T()
        If Data1 Is Nothing Then Data1 = New T() {}
        If Data2 Is Nothing Then Data2 = New T() {}
        ' Only the upper bound is checked here. The copy reads items 0 to Count - 1 of each array.
        If Data1Count > Data1.Length Then Throw New ArgumentOutOfRangeException("Data1Count", "Data1Count is greater than the length of Data1.")
        If Data2Count > Data2.Length Then Throw New ArgumentOutOfRangeException("Data2Count", "Data2Count is greater than the length of Data2.")
        Return CombineArrays(Data1, Data1Count, Data2, Data2Count)
    End Function

    'USE CONCAT... THE CLEARER METHOD
    'Obsolete Concatenates two arrays by value. 
    <Obsolete("The Join method is deprecated, use Concat instead.")> _
    Public Shared Function Join(Of T)(ByVal Data1 As T(), ByVal Data2 As T()) As T()
        Return Concat(Data1, Data2)
    End Function

    'USE CONCAT... THE CLEARER METHOD
    'Obsolete Concatenates two arrays by value.   
    <Obsolete("The Join method is deprecated, use Concat instead.")> _
        Public Shared Function Join(Of T)(ByVal Data1 As T(), ByVal Data1Count As Integer, ByVal Data2 As T(), ByVal Data2Count As Integer) As T()
        Return Concat(Data1, Data1Count, Data2, Data2Count)
    End Function

    'Concatenates two arrays by value.
    Private Shared Function CombineArrays(Of T)(ByVal DataA As T(), ByVal DataACount As Integer, ByVal DataB As T(), ByVal DataBCount As Integer) As T()
        ' Two zero counts give New T(-1), which is an empty result.
        Dim temp As T() = New T(DataACount + DataBCount - 1) {}
        Array.Copy(DataA, 0, temp, 0, DataACount)
        Array.Copy(DataB, 0, temp, DataACount, DataBCount)
        Return temp
    End Function
#End Region

    'Convert a given array T, to a string. Optionally: define way how every value should be converted (by a CompositeFormat),
    'define a format for every value of type T (by a Format) or define a Separator to separate every element from each other.
    Public Shared Function Format(Of T)( _
                        ByVal CompositeFormat As String, _
                        ByVal Data As T(), _
                        Optional ByVal Separator As String = ", " _
                    ) As String
        If ((Data Is Nothing) OrElse (Data.Length = 0)) Then Return ""
        If (Separator Is Nothing) Then Separator = ""
        Dim Output As String = ""
        For i = 0 To Data.Length - 1
            ' CompositeFormat receives each element as {0}. For example, "[{0}]" on {1, 2} gives
            ' "[1], [2]".
            Output &= (String.Format(CompositeFormat, Data(i))) & Separator
        Next
        ' Every element adds a trailing separator, and only the last one is trimmed. With an empty
        ' separator there is nothing to trim.
        If (Separator.Length > 0) Then
            Output = Output.Substring(0, Output.Length - Separator.Length)
        End If
        Return Output
    End Function

    'Convert a given array T, to a string. Optionally: define a format for every value of type T (by a Format) or define a
    'Separator to separate every element from each other.
    Public Shared Function AsString(Of T As IFormattable)( _
                            ByVal Data As T(), _
                            Optional ByVal Format As String = Nothing, _
                            Optional ByVal Separator As String = ", " _
                        ) As String
        If ((Data Is Nothing) OrElse (Data.Length = 0)) Then Return ""
        If (Separator Is Nothing) Then Separator = ""
        Dim Output As String = ""
        For i = 0 To Data.Length - 1
            ' A Nothing provider makes IFormattable use the current culture. A Nothing format
            ' gives the type's default form.
            Output &= Data(i).ToString(Format, Nothing) & Separator
        Next
        If (Separator.Length > 0) Then
            Output = Output.Substring(0, Output.Length - Separator.Length)
        End If
        Return Output
    End Function

    'Convert a given array T, to a string. Every element is separated from each other by a comma.
    Public Shared Function AsVBHexArrayString(Of T As IFormattable)( _
                            ByVal Data As T() _
                        ) As String
        If ((Data Is Nothing) OrElse (Data.Length = 0)) Then Return ""
        Dim Format As String = "X2"
        Dim Separator As String = ", "
        Dim Output As String = "{"
        For i = 0 To Data.Length - 1
            ' "X2" pads to at least two hex digits, and wider values print more. The format only
            ' works for integral element types. For example, {10, 255} gives "{ &H0A,  &HFF }",
            ' with two spaces after each comma.
            Output &= " &H" & Data(i).ToString(Format, Nothing) & Separator
        Next
        If (Separator.Length > 0) Then
            Output = Output.Substring(0, Output.Length - Separator.Length)
        End If
        Return Output & " }"
    End Function
End Class
End Namespace
