Namespace TDS
''' <summary>
''' Chooses the EPCTag or NonEPCTag factory by the PC toggle bit (clear means EPCglobal). The result
''' is the most specific encoding those factories produce.
''' </summary>
Public Class EPCEncodingFactory

    'For nearly all purposes, this only takes EPCTag values.  Both EPCTag and NonEPCTag, however, inherit from EPCEncoding, and that is what is returned here
    'Regardless, there is NO non-EPCTag factory.  This function EXPECTS an EPCTag to be contained within the EPCMemory instance passed to it.
    'Thus the input and output tag can either be a regular tag, or more likely, an EPCglobal Class 1 Generation 2 Tag
    Public Shared Function Create(ByVal EPCMem As EPCMemory) As EPCEncoding
        ' No bit count is passed, so it comes from the PC word count and always fills whole words.
        Return Create(EPCMem.ProtocolControl, EPCMem.GetEPCData)
    End Function


    'For nearly all purposes, this only takes EPCTag values.  Both EPCTag and NonEPCTag, however, inherit from EPCEncoding, and that is what is returned here
    'Regardless, there is NO non-EPCTag factory.  This function EXPECTS an EPCTag to be contained within the EPCEncoding instance passed to it.
    'Thus the input and output tag can either be a regular tag, or more properly, an EPCglobal Class 1 Generation 2 Tag
    Public Shared Function Create(ByVal EPCEnc As EPCEncoding) As EPCEncoding
        ' NumBits is passed through, so a bit count that does not fill whole words survives
        ' re-creation.
        If EPCEnc.IsEPCglobal Then
            Return EPCTagFactory.Create(EPCEnc.NumBits, EPCEnc.ProtocolControl, EPCEnc.GetEPCData)
        Else
            Return NonEPCTagFactory.Create(EPCEnc.NumBits, EPCEnc.ProtocolControl, EPCEnc.GetEPCData)
        End If
    End Function

    Public Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
            Return EPCTagFactory.Create(Gen2PC, EPCData)
        Else
            Return NonEPCTagFactory.Create(Gen2PC, EPCData)
        End If
    End Function

    Public Shared Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
            Return EPCTagFactory.Create(NumBits, Gen2PC, EPCData)
        Else
            Return NonEPCTagFactory.Create(NumBits, Gen2PC, EPCData)
        End If
    End Function

    'WARNING: Can throw an ArgumentException, only if the string is not parseable
    Public Shared Function Parse(ByVal Str As String) As EPCEncoding
        ' The first parser that succeeds wins, so a string valid in two formats is read as the
        ' earlier one. This order decides how such input is read.
        Dim retVal As EPCEncoding = Nothing
        If TryParseBinary(Str, retVal) Then Return retVal
        If TryParseHex(Str, retVal) Then Return retVal
        If TryParseRawUri(Str, retVal) Then Return retVal
        If TryParseTagUri(Str, retVal) Then Return retVal
        Throw New ArgumentException(String.Format("Unrecognized Tag format: ""{0}""", Str))
    End Function


    Public Shared Function TryParse(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
        Try
            Tag = EPCEncodingFactory.Parse(Str)
            ' Returns True only for a non-Nothing result; every exception becomes False.
            Return Tag Is Nothing = False
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function


    'WARNING: Can throw an ArgumentException - only if the string is not parseable
    Public Shared Function ParseBinary(ByVal Str As String) As EPCEncoding
        Dim retVal As EPCMemory = Nothing
        ' The string is read into a plain EPCMemory first, then upgraded through
        ' Create(EPCMemory).
        If EPCMemory.TryParseBinary(Str, retVal) Then Return Create(retVal)
        Throw New ArgumentException(String.Format("Unrecognized Binary Tag format:   {0}", Str))
    End Function

    'Tries to parse the string into an EPCMemory.  If succesful, it tries to create the greatest encapsulated EPCEncoding it can from the new EPCMemory instance
    Public Shared Function TryParseBinary(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
        Try
            Tag = EPCEncodingFactory.ParseBinary(Str)
            Return Tag Is Nothing = False
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    'WARNING: Can throw an ArgumentException - only if the string is not parseable
    Public Shared Function ParseHex(ByVal Str As String) As EPCEncoding
        Dim retVal As EPCMemory = Nothing
        If EPCMemory.TryParseHex(Str, retVal) Then Return Create(retVal)
        Throw New ArgumentException(String.Format("Unrecognized Hex Tag format:   {0}", Str))
    End Function

    'Tries to parse the string into an EPCMemory.  If succesful, it tries to create the greatest encapsulated EPCEncoding it can from the new EPCMemory instance
    Public Shared Function TryParseHex(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
        Try
            Tag = EPCEncodingFactory.ParseHex(Str)
            Return Tag Is Nothing = False
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Never throws. On failure TryParseHex sets the tag to Nothing, so that is what comes back.
    ''' </summary>
    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Dim retVal As EPCEncoding = Nothing
        Try
            Dim aTag As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseHex(TagHex, aTag)
            retVal = aTag
        Catch ex As Exception
            retVal = Nothing
        End Try
        Return retVal
    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        Try
            ' Data given as words goes back through hex parsing, so it gets the same dispatch as a
            ' hex string. Any failure returns Nothing.
            Dim hex As String = Gen2PC.ToString("X4") + Functions.DefaultEPCDataSeparator + Utility.ArrayEx.AsString(Of UInt16)(EPCData, "X4", "")

            Dim aTag As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseHex(hex, aTag)
            Return aTag
        Catch
            Return Nothing
        End Try
    End Function

    'WARNING: Can throw an ArgumentException - only if the string is not parseable
    Public Shared Function ParseRawUri(ByVal Uri As String) As EPCEncoding
        Dim retVal As EPCEncoding = Nothing
        ' The raw URI first becomes a base EPCEncoding, then is upgraded through
        ' Create(EPCEncoding), which keeps its bit count and AFI choice.
        If EPCEncoding.TryParseRawUri(Uri, retVal) Then Return Create(retVal)
        Throw New ArgumentException(String.Format("Unrecognized Raw Uri Tag format:  {0}", Uri))
    End Function


    Public Shared Function TryParseRawUri(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
        Try
            Tag = EPCEncodingFactory.ParseRawUri(Uri)
            Return Tag Is Nothing = False
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    'Can throw an ArgumentException if the URI is not recognized.
    Public Shared Function ParseTagUri(ByVal Uri As String) As EPCEncoding
        'This function only tryies to detect Tag URIs whether they are tag or non-tag URIs.
        Dim retVal As EPCTag = Nothing
        ' EPCglobal tag URIs are tried before non-EPC ones; the first match wins.
        If EPCTagFactory.TryParseUri(Uri, retVal) Then Return retVal
        Dim retVal2 As NonEPCTag = Nothing
        If NonEPCTagFactory.TryParseUri(Uri, retVal2) Then Return retVal2
        Throw New ArgumentException(String.Format("Unrecognized EPC Tag Uri form:   {0}", Uri))
    End Function

    Public Shared Function TryParseTagUri(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
        'This function only tryies to detect Tag URIs whether they are tag or non-tag URIs.
        Try
            Tag = EPCEncodingFactory.ParseTagUri(Uri)
            Return Tag Is Nothing = False
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Dim retVal As EPCEncoding = Nothing
        Try
            Dim aTag As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseRawUri(RawURI, aTag)
            retVal = aTag
        Catch ex As Exception
            retVal = Nothing
        End Try
        Return retVal
    End Function
End Class
End Namespace
