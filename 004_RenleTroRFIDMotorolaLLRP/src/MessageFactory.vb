Imports RenleTro.RFID.EPCglobal.LLRP

Public NotInheritable Class MessageFactory
    ''' <summary>
    ''' Call this before parsing so the LLRP factory can hand custom messages to ParseCustomMessage.
    ''' </summary>
    Public Shared Sub Register()
        RenleTro.RFID.EPCglobal.LLRP. _
            MessageFactory. _
            RegisterCustomMessages(AddressOf ParseCustomMessage)
    End Sub

    ''' <summary>
    ''' Parse native Motorola Custom Messages.
    ''' </summary>
    ''' <param name="br">The binary reader to parse the message data from.</param>
    ''' <returns>The parsed Message.</returns>
    ''' <exception cref="System.Exception">If the data cannot be parsed 
    ''' because problems with binary reader.</exception>
    Public Shared Function ParseCustomMessage(ByVal br As BinaryReader) As EPCglobal.LLRP.CUSTOM_MESSAGE

        Dim VendorId As UInt32 = &HA1
        ' No Case handles 12, so a subtype left at this value returns Nothing.
        Dim SubType As Byte = 12


        'Check the next bytes to check the vendor ID and Message subtype.
        EPCglobal.LLRP.CUSTOM_MESSAGE.PeekCustomMessageInfo(br, VendorId, SubType)

        'If it doesn't match that for this vendor, return nothing
        If VendorId <> &HA1 Then
            ' Nothing means the message belongs to another vendor.
            Return Nothing
        End If


        'Find the appropriate subtype and parse the message
        Select Case SubType
            ' Each number must match that class's _MessageSubtype and the same Case in
            ' LookupCustomTypeName.
            Case 2
                Return New MOTO_GET_TAG_EVENT_REPORT(br)
            Case 3
                Return New MOTO_PURGE_TAGS(br)
            Case 4
                Return New MOTO_PURGE_TAGS_RESPONSE(br)
            Case 5
                Return New MOTO_TAG_EVENT_NOTIFY(br)
            Case 6
                Return New MOTO_UPDATE_RADIO_FIRMWARE(br)
            Case 7
                Return New MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE(br)
            Case 8
                Return New MOTO_UPDATE_RADIO_CONFIG(br)
            Case 9
                Return New MOTO_UPDATE_RADIO_CONFIG_RESPONSE(br)
            Case 10
                Return New MOTO_GET_RADIO_UPDATE_STATUS(br)
            Case 11
                Return New MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE(br)
            ' Unknown subtypes are not parsed here; the caller receives Nothing.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Subtypes outside 2 to 11 return Nothing.
    ''' </summary>
    Public Shared Function LookupCustomTypeName(ByVal MessageSubtype As UInt32) As String
        Select Case MessageSubtype
            Case 2
                Return "MOTO_GET_TAG_EVENT_REPORT"
            Case 3
                Return "MOTO_PURGE_TAGS"
            Case 4
                Return "MOTO_PURGE_TAGS_RESPONSE"
            Case 5
                Return "MOTO_TAG_EVENT_NOTIFY"
            Case 6
                Return "MOTO_UPDATE_RADIO_FIRMWARE"
            Case 7
                Return "MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE"
            Case 8
                Return "MOTO_UPDATE_RADIO_CONFIG"
            Case 9
                Return "MOTO_UPDATE_RADIO_CONFIG_RESPONSE"
            Case 10
                Return "MOTO_GET_RADIO_UPDATE_STATUS"
            Case 11
                Return "MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE"
            Case Else
                Return Nothing
        End Select
    End Function

End Class
