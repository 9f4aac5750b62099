Namespace TDS
    ''' <summary>
    ''' The half of NonEPCTagSubFactory that each sub-factory (such as 002's AIM tag factories)
    ''' overrides: building its tag from the PC and EPC words, and from its tag encoding URI.
    ''' </summary>
    Partial Public MustInherit Class NonEPCTagSubFactory
        Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class
End Namespace
