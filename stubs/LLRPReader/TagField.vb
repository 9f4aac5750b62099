' Part of the LLRP reader stand-in (Reader.vb): the tags in its field.
Imports System.IO

''' <summary>
''' The tags in the reader's field: the lines of TAGFILE, each "PC.EPC TID" in hex (the PC word, a dot,
''' the EPC words, a space, the TID words). Lines starting with # are kept as they are. Writes and
''' kills change the file.
''' </summary>
Public Class TagField
    Public Class Tag
        Public PC As UShort
        Public EPC As UShort()
        Public TID As UShort()
        ''' <summary>Kill and access passwords; a tag starts with zeros.</summary>
        Public Reserved As UShort() = New UShort(3) {}

        ''' <summary>The EPC bank as words: CRC, PC, then the EPC.</summary>
        Public Function EpcBank() As UShort()
            Return New UShort() {0US, PC}.Concat(EPC).ToArray()
        End Function

        Public Function Line() As String
            Return PC.ToString("X4") & "." & Hex(EPC) & " " & Hex(TID)
        End Function
    End Class

    Private ReadOnly mPath As String
    Private ReadOnly mLock As New Object()

    Public Sub New(ByVal Path As String)
        mPath = Path
    End Sub

    Private Shared Function Hex(ByVal Words As UShort()) As String
        Return String.Concat(Words.Select(Function(W) W.ToString("X4")))
    End Function

    Private Shared Function Words(ByVal Hex As String) As UShort()
        Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(I) Convert.ToUInt16(Hex.Substring(I * 4, 4), 16)).ToArray()
    End Function

    ''' <summary>Runs Work on the tags in the field now, and writes the file back when it says so.</summary>
    Public Sub Update(ByVal Work As Func(Of List(Of Tag), Boolean))
        SyncLock mLock
            Dim Comments As New List(Of String)
            Dim Tags As New List(Of Tag)
            For Each Text As String In File.ReadAllLines(mPath)
                Dim Fields As String() = Text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If Fields.Length < 2 OrElse Text.TrimStart().StartsWith("#") Then
                    Comments.Add(Text)
                    Continue For
                End If
                Dim PcEpc As String() = Fields(0).Split("."c)
                Tags.Add(New Tag() With {.PC = Convert.ToUInt16(PcEpc(0), 16), .EPC = Words(PcEpc(1)), .TID = Words(Fields(1))})
            Next
            If Work(Tags) Then File.WriteAllLines(mPath, Comments.Concat(Tags.Select(Function(T) T.Line())).ToArray())
        End SyncLock
    End Sub
End Class
