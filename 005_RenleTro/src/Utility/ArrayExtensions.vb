Imports System.Runtime.CompilerServices

Namespace Utility
    ''' <summary>ArrayEx's array helpers in the extension form some callers use.</summary>
    Public Module ArrayExtensions
        ''' <summary>
        ''' Forwards to ArrayEx.AsString unchanged, so output and edge cases follow ArrayEx. The
        ''' IFormattable constraint lets Format apply to each element.
        ''' </summary>
        <Extension()>
        Public Function AsString(Of T As IFormattable)(ByVal Data As T(), Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = "") As String
            Return ArrayEx.AsString(Data, Format, Separator)
        End Function

        ''' <summary>
        ''' Passes StartIndex and Count straight to ArrayEx.GetSubset, which decides what happens
        ''' out of range.
        ''' </summary>
        <Extension()>
        Public Function GetSubset(Of T)(ByVal Data As T(), ByVal StartIndex As Integer, ByVal Count As Integer) As T()
            Return ArrayEx.GetSubset(Data, StartIndex, Count)
        End Function
    End Module
End Namespace
