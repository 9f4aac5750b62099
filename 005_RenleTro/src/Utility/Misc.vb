' Converts raw values. ByteToSByte reads a byte as a signed two's-complement value, and the hex
' parsers turn a string of hex digit pairs into an array, reading from the left and padding an
' odd-length string with a leading zero.
Namespace Utility

<HideModuleName()>
Public Module Misc

    Public Function ByteToSByte(ByVal b As Byte) As SByte
        ' Values from 0x80 up wrap below zero, so 0xFF gives -256 + 255 = -1.
        If b < &H80 Then
            Return CSByte(b)
        Else
            Return CSByte(-&H100 + b)
        End If
    End Function

    Public Function HexStringToByteArray(ByVal HexString As String) As Byte()
        If HexString Is Nothing Then
            Return Nothing
        End If
        If HexString.Length = 0 Then
            Return New Byte() {}
        End If
        ' Rounds up to whole pairs, so "ABC" gives L = 2, is padded to "0ABC" and parses to {&H0A,
        ' &HBC}.
        Dim L As Integer = (HexString.Length + 1) \ 2
        HexString = HexString.PadLeft(L * 2, "0"c)
        Dim Array As Byte() = New Byte(L - 1) {}
        Try
            Dim I As Integer
            For I = 0 To Array.Length - 1
                Array(I) = Convert.ToByte(HexString.Substring(I * 2, 2), 16)
            Next
        Catch e As Exception
            Throw New ArgumentException("Invalid hex string.")
        End Try
        Return Array
    End Function

    Public Function HexStringToUInt16Array(ByVal HexString As String) As UInt16()
        If HexString Is Nothing Then
            Return Nothing
        End If
        If HexString.Length = 0 Then
            Return New UInt16() {}
        End If
        Dim L As Integer = (HexString.Length + 1) \ 2
        HexString = HexString.PadLeft(L * 2, "0"c)
        Dim Array As UInt16() = New UInt16(L - 1) {}
        Try
            Dim I As Integer
            For I = 0 To Array.Length - 1
                ' Each element still comes from just two hex digits, so every value lies between 0
                ' and 255.
                Array(I) = Convert.ToUInt16(HexString.Substring(I * 2, 2), 16)
            Next
        Catch e As Exception
            Throw New ArgumentException("Invalid hex string.")
        End Try
        Return Array
    End Function

End Module

End Namespace
