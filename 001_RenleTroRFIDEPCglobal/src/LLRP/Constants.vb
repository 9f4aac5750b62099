Namespace LLRP
    ''' <summary>
    ''' Sizes, names and formats the LLRP parameters and messages use when they measure, encode and
    ''' describe themselves.
    ''' </summary>
    <HideModuleName()> _
    Public Module Constants
        ' Bytes per item of the list and array fields, and of a length prefix.
        Public Const CHAR_BIT_ONE_BYTE As Integer = 1
        Public Const CHAR_BIT_TWO_BYTES As Integer = 2
        Public Const CHAR_BIT_FOUR_BYTES As Integer = 4
        Public Const PREFIX_LENGTH_BYTES As Integer = 2

        Public Const SizeOf_Byte As UInt16 = 1
        Public Const SizeOf_UInt16 As UInt16 = 2
        Public Const SizeOf_UInt32 As UInt16 = 4
        Public Const SizeOf_UInt64 As UInt16 = 8

        ' The XML description's words and formats.
        Public Const _YES As String = "Yes"
        Public Const _NO As String = "No"
        Public Const _BitCount As String = "BitCount"
        Public Const _HEX As String = "X2"
        Public Const DEFAULT_DELIMITER As String = " "
        Public Const _Max As String = "Max"
        Public Const EMTYSTR As String = ""

        Public Trace_Enabled As Boolean = False
    End Module
End Namespace
