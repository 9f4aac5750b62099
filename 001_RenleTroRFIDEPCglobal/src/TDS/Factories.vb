Namespace TDS
    ''' <summary>
    ''' Static factory for the creation of valid <see><cref>NonEPCTag</cref></see> objects
    ''' </summary>
    ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/*'/>
    Public Class NonEPCTagFactory
        ' Singleton object, shouldn't ever create an instance of this class
        Protected Shared mNonEPCTagFactories As New List(Of NonEPCTagSubFactory)

        ''' <summary>
        ''' Register additional Sub Factories
        ''' </summary>
        ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/function[@name="Register"]/*'/>
        Public Shared Overloads Sub Register(ByVal Factory As NonEPCTagSubFactory)
            ' Duplicates are ignored using the list's equality test. Factories are consulted in
            ' registration order, and the first that succeeds wins.
            If Not mNonEPCTagFactories.Contains(Factory) Then mNonEPCTagFactories.Add(Factory)
        End Sub

        ''' <summary>
        ''' Removes the specified non tag EPC factory from the list of non-tag EPC factories
        ''' </summary>
        ''' <param name="Factory">The <see><cref>NonEPCTagSubFactory</cref></see> to remove</param>
        ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/function[@name="UnregisterNonEPCTagFactory"]/*'/>
        Public Shared Sub UnregisterNonEPCTagFactory(ByVal Factory As NonEPCTagSubFactory)
            ' An unregistered factory is simply not found and no error is raised.
            Dim Result As Boolean = mNonEPCTagFactories.Remove(Factory)
        End Sub

        ''' <summary>
        ''' Create a valid <see><cref>NonEPCTag</cref></see> object from the given data
        ''' </summary>
        ''' <param name="Gen2PC">Gen2 Protocol Control Value</param>
        ''' <param name="EPCData">Array of uint16s representing the EPC</param>
        ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/function[@name="Create"][1]/*'/>
        Public Overloads Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            'We shouldn't be creating an EPC which has more bits than the length specified in its PC
            Return Create(-1, Gen2PC, EPCData)
        End Function

        ''' <summary>
        ''' Create a valid <see><cref>NonEPCTag</cref></see> object from the given data
        ''' </summary>
        ''' <param name="NumBits">Length, in bits, of the EPC.  Use 0 for auto detection or -1 (Nothing) to use PC value</param>
        ''' <param name="Gen2PC">Gen2 Protocol Control Value</param>
        ''' <param name="EPCData">Array of uint16s representing the EPC</param>
        ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/function[@name="Create"][2]/*'/>
        Public Overloads Shared Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            'We shouldn't be creating an EPC which has more bits than the length specified in its PC
            If (NumBits < 0) Then
                ' The length comes from the PC word count. For PC &H3440 that is 6 words, or 96
                ' bits.
                NumBits = Functions.GetNumWordsFromPC(Gen2PC) * 16
            End If
            ' The NSI bit is checked after any NumBits derivation and before any factory runs. A
            ' PC without it always throws, even if a factory could handle the data.
            If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Throw New System.ArgumentException(My.Resources.Exception_InvalidNonEPCTagNSI)
            ' The sub-factory sets Tag to Nothing on failure, so a failed attempt never leaks a
            ' partly built tag into the next loop pass.
            Dim Tag As NonEPCTag = Nothing
            For Each Factory As NonEPCTagSubFactory In mNonEPCTagFactories
                If Factory.TryCreate(NumBits, Gen2PC, EPCData, Tag) Then _
                    Return Tag
            Next
            ' The fallback when no registered factory accepts the data. Create therefore never
            ' returns Nothing on this path.
            Return New NonEPCTag(NumBits, Gen2PC, EPCData)
        End Function

        ''' <summary>
        ''' Attempts to create and parse a Non EPC Tag
        ''' </summary>
        ''' <param name="Uri">The Non EPC Tag Encoding URI</param>
        ''' <param name="Tag">A new <see><cref>NonEPCTag</cref></see> object</param>
        ''' <returns>True if successful.  False if not.</returns>
        ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagFactory"]/function[@name="TryParseUri"]/*'/>
        Public Shared Function TryParseUri(ByVal Uri As String, ByRef Tag As NonEPCTag) As Boolean
            ' Tried in registration order. With no factories registered this returns False and
            ' leaves Tag as the caller passed it in.
            For Each Factory As NonEPCTagSubFactory In mNonEPCTagFactories
                If Factory.TryParseTagEncodingUri(Uri, Tag) Then Return True
            Next
            Return False
        End Function

    End Class

    ''' <include file='docs.xml' path='doc/classes/class[@name="TDS.NonEPCTagSubFactory"]/*'/>
    Partial Public MustInherit Class NonEPCTagSubFactory
        ''' <summary>
        ''' Any exception from Create becomes False with Tag set to Nothing. A Nothing result also
        ''' counts as failure, so True always comes with a tag.
        ''' </summary>
        Public Shadows Function TryCreate(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As NonEPCTag) As Boolean
            Try
                Tag = Create(Gen2PC, EPCData)
                Return (Tag Is Nothing) = False
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This has the same contract as the overload without NumBits, and is the form
        ''' NonEPCTagFactory.Create calls.
        ''' </summary>
        Public Shadows Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As NonEPCTag) As Boolean
            Try
                Tag = Create(NumBits, Gen2PC, EPCData)
                Return (Tag Is Nothing) = False
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A parse exception becomes False with Tag set to Nothing, which lets
        ''' NonEPCTagFactory.TryParseUri move on to the next factory.
        ''' </summary>
        Public Function TryParseTagEncodingUri(ByVal Uri As String, ByRef Tag As NonEPCTag) As Boolean
            Try
                Tag = ParseTagEncodingUri(Uri)
                Return (Tag Is Nothing) = False
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Every concrete sub-factory must supply both checks.
        ''' </summary>
        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
    End Class
End Namespace
