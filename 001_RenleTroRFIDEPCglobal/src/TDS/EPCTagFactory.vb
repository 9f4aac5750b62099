Imports System.Text.RegularExpressions

Namespace TDS
    ''' <summary>
    ''' Maps the header byte (the high byte of the first EPC word) or a tag URI scheme name to a
    ''' typed tag. The header values appear in Create, GetEncodingScheme and GetEncodingLength, and
    ''' the scheme names in ParseUri and GetEncodingSchemes. Adding or removing a scheme means
    ''' changing all five together.
    ''' </summary>
    Public Class EPCTagFactory

#Region "Create Methods"
        ''' <summary>
        ''' Generates a tag encoding based upon the supplied EPC data and length.
        ''' </summary>
        ''' <param name="Gen2PC">The Generation 2 Uncode/Protection protocol control bitset.</param>
        ''' <param name="EPCData">The EPC data defining the tag.</param>
        ''' <returns>A tag encoding.</returns>
        ''' <exception cref="System.ArgumentNullException">If the EPC data is null</exception>
        ''' <exception cref="System.ArgumentException">If the EPC data length is less than 1 word.</exception>
        ''' <exception cref="System.Text.RegularExpressions.RegexMatchTimeoutException">If a match operation runs longer than the matchTimeOutInterval value specified when the current application domain was created</exception>.
        ''' <exception cref="System.FormatException">If one matched sub-string cannot be converted by the NumberFormatInfo object of the current thread to its double-precision floating-point number equivalent.</exception>
        ''' <exception cref="System.OverflowException">If the string matched by the GroupCollection property represents a number less than double.MinValue or greater than double.MaxValue.
        ''' </exception>
        Public Shared Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCTag
            ' The bit length comes from the PC word. For example, 6 words times 16 gives 96. This
            ' overload therefore never supplies a length below one word unless the PC itself
            ' yields zero words.
            Return Create(NumBitsPerWord * Functions.GetNumWordsFromPC(Gen2PC), Gen2PC, EPCData)
        End Function

        ''' <summary>
        ''' Safely generates a tag encoding based upon the supplied EPC data and length.
        ''' </summary>
        ''' <param name="Gen2PC">The Generation 2 Uncode/Protection protocol control bitset.</param>
        ''' <param name="EPCData">The EPC data defining the tag.</param>
        ''' <returns>True if the construction was successful, False otherwise.</returns>
        Public Shared Function TryCreate(ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByRef Tag As EPCTag) As Boolean
            ' Create already turns scheme construction failures into InvalidEPCTag. False
            ' therefore comes only from errors outside that inner Try, such as an empty or null
            ' EPCData array or a failure while reading the PC.
            Try
                Tag = Create(Gen2PC, EPCData)
                Return Tag IsNot Nothing
            Catch e As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Generates a tag encoding based upon the supplied EPC data and length.
        ''' </summary>
        ''' <param name="NumBits">Length of the full tag; if less than Full TID + EPC length, will assume full TID + EPC length.  This is important for differentiating UndefinedEPC encodings from InvalidEPC encodings.</param>
        ''' <param name="Gen2PC">The Generation 2 Uncode/Protection protocol control bitset.</param>
        ''' <param name="EPCData">The EPC data defining the tag.</param>
        ''' <returns>A tag encoding.</returns>
        ''' <exception cref="System.ArgumentNullException">If the EPC data is null</exception>
        ''' <exception cref="System.ArgumentException">If the EPC data length is less than 1 word.</exception>
        ''' <exception cref="System.Text.RegularExpressions.RegexMatchTimeoutException">If a match operation runs longer than the matchTimeOutInterval value specified when the current application domain was created</exception>.
        ''' <exception cref="System.FormatException">If one matched sub-string cannot be converted by the NumberFormatInfo object of the current thread to its double-precision floating-point number equivalent.</exception>
        ''' <exception cref="System.OverflowException">If the string matched by the GroupCollection property represents a number less than double.MinValue or greater than double.MaxValue.
        ''' </exception>
        Public Shared Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCTag
            ' If we were given an invalid length, compute one
            If NumBits < NumBitsPerWord Then
                ' Any NumBits below one word, including 0 or a negative value, is treated as "not
                ' supplied" and replaced by the PC-derived length. A caller can pass 0 to get that
                ' behaviour.
                NumBits = Functions.GetNumWordsFromPC(Gen2PC) * NumBitsPerWord
            End If
            ' Screen out bad EPC Data
            If EPCData.Length < 1 Then
                ' This check must stay ahead of reading EPCData(0), which would otherwise fail
                ' with an index error.
                Throw New ArgumentException("Bad EPC Data Length!", "EPCData")
            End If
            ' Get the EPC header...
            Dim Header As Byte = CByte(EPCData(0) >> 8)
            ' Now parse the proper EPC type
            Try
                ' For example, a first word of &H3074 gives header &H30, which selects SGTIN96.
                Select Case Header
                    Case 0
                        ' The header does not fix the length of unprogrammed or undefined
                        ' encodings, so only these two cases, and InvalidEPCTag, keep NumBits.
                        Return New UnprogrammedEPCTag(NumBits, Gen2PC, EPCData)
                    Case &H2C
                        Return New GDTI96(Gen2PC, EPCData)
                    Case &H2D
                        Return New GSRN96(Gen2PC, EPCData)
                    Case &H2F
                        Return New DoD96(Gen2PC, EPCData)
                    Case &H30
                        Return New SGTIN96(Gen2PC, EPCData)
                    Case &H31
                        Return New SSCC96(Gen2PC, EPCData)
                    Case &H32
                        Return New SGLN96(Gen2PC, EPCData)
                    Case &H33
                        Return New GRAI96(Gen2PC, EPCData)
                    Case &H34
                        Return New GIAI96(Gen2PC, EPCData)
                    Case &H35
                        Return New GID96(Gen2PC, EPCData)
                    Case &H36
                        Return New SGTIN198(Gen2PC, EPCData)
                    Case &H37
                        Return New GRAI170(Gen2PC, EPCData)
                    Case &H38
                        Return New GIAI202(Gen2PC, EPCData)
                    Case &H39
                        Return New SGLN195(Gen2PC, EPCData)
                    Case &H3A
                        Return New GDTI113(Gen2PC, EPCData)
                    Case Else
                        ' Headers not listed here are kept as UndefinedEPCTag instead of being
                        ' rejected, so Create returns a tag for any non-empty array.
                        Return New UndefinedEPCTag(NumBits, Gen2PC, EPCData)
                End Select
            Catch e As Exception
                ' Any exception from a recognised scheme constructor becomes an InvalidEPCTag that
                ' carries the exception. Create does not throw for bad content under a known
                ' header.
                Return New InvalidEPCTag(NumBits, Gen2PC, EPCData, e)
            End Try
        End Function

        ''' <summary>
        ''' Safely generates a tag encoding based upon the supplied EPC data and length.
        ''' </summary>
        ''' <param name="NumBits">Length of the full tag; if less than Full TID + EPC length, will assume full TID + EPC length.  This is important for differentiating UndefinedEPC encodings from InvalidEPC encodings.</param>
        ''' <param name="Gen2PC">The Generation 2 Uncode/Protection protocol control bitset.</param>
        ''' <param name="EPCData">The EPC data defining the tag.</param>
        ''' <returns>True if the construction was successful, False otherwise.</returns>
        Public Shared Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByRef Tag As EPCTag) As Boolean
            Try
                Tag = Create(NumBits, Gen2PC, EPCData)
                Return Tag IsNot Nothing
            Catch e As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Generates a tag encoding based upon the supplied EPC URI.
        ''' </summary>
        ''' <param name="Uri">An EPC URI as defined in Appendix A of the EPC TDS Revision 1.5.</param>
        ''' <returns>A tag encoding.</returns>
        ''' <exception cref="System.ArgumentNullException">If uri is a null reference.</exception>
        ''' <exception cref="System.ArgumentException">If uri is not a valid EPC URI per the EPC Tag Data Standard.</exception>
        ''' <exception cref="System.Text.RegularExpressions.RegexMatchTimeoutException">If a match operation runs longer than the matchTimeOutInterval value specified when the current application domain was created</exception>.
        ''' <exception cref="System.FormatException">If one matched sub-string cannot be converted by the NumberFormatInfo object of the current thread to its double-precision floating-point number equivalent.</exception>
        ''' <exception cref="System.OverflowException">If the string matched by the GroupCollection property represents a number less than double.MinValue or greater than double.MaxValue.
        ''' </exception>
        Public Shared Function ParseUri(ByVal Uri As String) As EPCTag
            ' if the encoding scheme header is missing, add it
            If Regex.IsMatch(Uri, Patterns.PURENET_URI_LEAD_PATTERN) Then
                ' A URI matching the lead pattern gets the encoding scheme section prefixed, so
                ' both URI forms reach the same scheme check below. A null Uri throws
                ' ArgumentNullException from Regex.IsMatch.
                Uri = Patterns.ENCODING_SCHEME_SECTION & Uri
            End If

            If Regex.IsMatch(Uri, Patterns.ENCODING_SCHEME_SECTION_PATTERN) Then
                ' The fourth colon-separated field (urn:epc:tag:TYPE) is compared against each
                ' class's UriScheme. Reading element 3 relies on the section pattern having matched first.
                Dim Scheme As String = Uri.Split(":"c)(3)
                Select Case Scheme
                    Case GDTI96.UriScheme
                        Return GDTI96.ParseEPCTagUri(Uri)
                    Case GSRN96.UriScheme
                        Return GSRN96.ParseEPCTagUri(Uri)
                    Case DoD96.UriScheme
                        Return DoD96.ParseEPCTagUri(Uri)
                    Case SGTIN96.UriScheme
                        Return SGTIN96.ParseEPCTagUri(Uri)
                    Case SSCC96.UriScheme
                        Return SSCC96.ParseEPCTagUri(Uri)
                    Case SGLN96.UriScheme
                        Return SGLN96.ParseEPCTagUri(Uri)
                    Case GRAI96.UriScheme
                        Return GRAI96.ParseEPCTagUri(Uri)
                    Case GIAI96.UriScheme
                        Return GIAI96.ParseEPCTagUri(Uri)
                    Case GID96.UriScheme
                        Return GID96.ParseEPCTagUri(Uri)
                    Case SGTIN198.UriScheme
                        Return SGTIN198.ParseEPCTagUri(Uri)
                    Case GRAI170.UriScheme
                        Return GRAI170.ParseEPCTagUri(Uri)
                    Case GIAI202.UriScheme
                        Return GIAI202.ParseEPCTagUri(Uri)
                    Case SGLN195.UriScheme
                        Return SGLN195.ParseEPCTagUri(Uri)
                    Case GDTI113.UriScheme
                        Return GDTI113.ParseEPCTagUri(Uri)
                    Case Else
                        ' Unknown scheme names and malformed URIs raise separate ArgumentException
                        ' messages. Unlike Create, no Undefined or Invalid tag is returned here.
                        Throw New ArgumentException("Unsupported EPC Encoding Scheme Defined by URI!")
                End Select
            Else
                Throw New ArgumentException("Malformed EPC Tag URI!")
            End If
        End Function

        ''' <summary>
        ''' Safely generates a tag encoding based upon the supplied EPC URI.
        ''' </summary>
        ''' <param name="Uri">An EPC URI as defined in Appendix A of the EPC TDS Revision 1.5.</param>
        ''' <returns>True if the parse was successful, False otherwise.</returns>
        Public Shared Function TryParseUri(ByVal Uri As String, ByRef Tag As EPCTag) As Boolean
            ' This catches everything, including a null Uri and any exception from a scheme's
            ' ParseEPCTagUri.
            Try
                Tag = ParseUri(Uri)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function
#End Region


        ''' <summary>
        ''' Returns the list of currently supported EPC encoding schemes.
        ''' </summary>
        ''' <returns>An array of EPC scheme names.</returns>
        ''' <remarks>This method can be used with Long-Distance Encoding and Decoding.</remarks>
        Public Shared Function GetEncodingSchemes() As String()
            ' The upper bound of 14 gives exactly 15 entries. A new scheme needs a larger bound,
            ' or the added assignment fails with an index error. Undefined and invalid encodings
            ' are never listed, and UnprogrammedEPCTag is kept last.
            Dim Result(14) As String
            Result(0) = DoD96.Name
            Result(1) = GDTI96.Name
            Result(2) = GDTI113.Name
            Result(3) = GIAI96.Name
            Result(4) = GIAI202.Name
            Result(5) = GID96.Name
            Result(6) = GRAI96.Name
            Result(7) = GRAI170.Name
            Result(8) = GSRN96.Name
            Result(9) = SGLN96.Name
            Result(10) = SGLN195.Name
            Result(11) = SGTIN96.Name
            Result(12) = SGTIN198.Name
            Result(13) = SSCC96.Name
            Result(14) = UnprogrammedEPCTag.Name
            Return Result
        End Function

        ''' <summary>
        ''' Gets the name of the EPC encoding scheme associated with a particular
        ''' EPC encoding scheme header byte.
        ''' </summary>
        ''' <param name="Header">The EPC scheme header byte to query</param>
        ''' <returns>The name of the EPC scheme associated with the header byte, or 
        ''' "Undefined EPC Encoding Scheme" if the header has no defined name.</returns>
        Public Shared Function GetEncodingScheme(ByVal Header As Byte) As String
            ' This must list the same headers as Create so that a tag's reported name matches the
            ' type it was built as.
            Select Case Header
                Case 0
                    Return UnprogrammedEPCTag.Name
                Case &H2C
                    Return GDTI96.Name
                Case &H2D
                    Return GSRN96.Name
                Case &H2F
                    Return DoD96.Name
                Case &H30
                    Return SGTIN96.Name
                Case &H31
                    Return SSCC96.Name
                Case &H32
                    Return SGLN96.Name
                Case &H33
                    Return GRAI96.Name
                Case &H34
                    Return GIAI96.Name
                Case &H35
                    Return GID96.Name
                Case &H36
                    Return SGTIN198.Name
                Case &H37
                    Return GRAI170.Name
                Case &H38
                    Return GIAI202.Name
                Case &H39
                    Return SGLN195.Name
                Case &H3A
                    Return GDTI113.Name
                Case Else
                    Return "Undefined EPC Encoding Scheme"
            End Select
        End Function

        ''' <summary>
        ''' Gets the encoding length of a particular EPC encoding scheme header byte.
        ''' </summary>
        ''' <param name="Header">The EPC scheme header byte to query</param>
        ''' <returns>The number of bits used to encode an EPC of that encoding scheme.</returns>
        Public Shared Function GetEncodingLength(ByVal Header As Byte) As Integer
            ' Unknown headers return 0, and IsDefinedHeaderByte relies on that value to reject
            ' them.
            Select Case Header
                Case 0
                    Return UnprogrammedEPCTag.EncodingLength
                Case &H2C
                    Return GDTI96.EncodingLength
                Case &H2D
                    Return GSRN96.EncodingLength
                Case &H2F
                    Return DoD96.EncodingLength
                Case &H30
                    Return SGTIN96.EncodingLength
                Case &H31
                    Return SSCC96.EncodingLength
                Case &H32
                    Return SGLN96.EncodingLength
                Case &H33
                    Return GRAI96.EncodingLength
                Case &H34
                    Return GIAI96.EncodingLength
                Case &H35
                    Return GID96.EncodingLength
                Case &H36
                    Return SGTIN198.EncodingLength
                Case &H37
                    Return GRAI170.EncodingLength
                Case &H38
                    Return GIAI202.EncodingLength
                Case &H39
                    Return SGLN195.EncodingLength
                Case &H3A
                    Return GDTI113.EncodingLength
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Returns True if the supplied encoding scheme header byte is defined by
        ''' EPC TDS, False otherwise.
        ''' </summary>
        ''' <param name="Header">An EPC Encoding Scheme Header Byte.</param>
        ''' <returns>True if defined, False otherwise.</returns>
        Public Shared Function IsDefinedHeaderByte(ByVal Header As Byte) As Boolean
            ' Header 0 is accepted explicitly, whatever its encoding length. Any other header
            ' counts as defined only when its length is at least 96. For example, &H3B returns 0
            ' from GetEncodingLength and is therefore reported as undefined.
            If Header = 0 OrElse GetEncodingLength(Header) >= 96 Then
                Return True
            Else
                Return False
            End If
        End Function

    End Class
End Namespace
