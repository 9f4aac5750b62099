Imports RenleTro.RFID.EPCglobal.LLRP

Namespace LLRP
    ''' <summary>
    ''' This class is responsible for examining an LLRP message and creating an object that represents that
    ''' message.  All LLRP messages begin with the first two octets containing the message type.
    ''' Custom messages are handed to a registered parser, if there is one.
    ''' </summary>
    Public NotInheritable Class MessageFactory
        ''' <summary>
        ''' This is a pointer to the custom message parsing function
        ''' </summary>
        ''' <param name="br">A BinaryReader that contains the data for a custom message.</param>
        Public Delegate Function ParseCustomMessageDelegate(ByVal br As BinaryReader) As CUSTOM_MESSAGE
        ''' <summary>
        ''' One parser serves every caller in the process. Nothing means custom messages always fall
        ''' back to UNKNOWN_CUSTOM_MESSAGE.
        ''' </summary>
        Private Shared gm_custom_msg_parse As ParseCustomMessageDelegate = Nothing

        ''' <summary>
        ''' Create and initialize a Message object from the contents of a byte array.
        ''' </summary>
        ''' <param name="Data">A byte array containing the data for a Message.</param>
        ''' <returns>A Message object having been "filled in" from Data</returns>
        Public Shared Function Parse(ByVal Data As Byte()) As Message
            ' Parsing starts at the first byte of Data, which must begin with the message type.
            Return Parse(New BinaryReader(Data))
        End Function

        ''' <summary>
        ''' Create and initialize a Message object from the current contents of a BinaryReader.
        ''' </summary>
        ''' <param name="br">A BinaryReader containing the data for a Message.</param>
        ''' <returns>A Message object having been "filled in" from the BinaryReader.</returns>
        Public Shared Function Parse(ByVal br As BinaryReader) As Message
            ' The returned object is the concrete message class chosen by type. An unknown type
            ' throws instead of returning Nothing.
            Dim m As Message = ParseMessage(br)
            Return m
        End Function

        ''' <summary>
        ''' This replaces any parser registered before, so the last call wins. Passing Nothing turns
        ''' custom parsing off again.
        ''' </summary>
        Public Shared Sub RegisterCustomMessages(ByVal ParseCustomMessage As ParseCustomMessageDelegate)
            gm_custom_msg_parse = ParseCustomMessage
        End Sub

        ''' <summary>
        ''' Lookup the Type name for a given message type.
        ''' </summary>
        ''' <param name="Type">The numeric type of a message.</param>
        ''' <returns>The named type of a message or <code>Nothing</code> if not found.</returns>
        Public Shared Function LookupTypeName(ByVal Type As Byte) As String
            ' Widening to UInt16 reuses the one table below. Through this overload only types 0 to
            ' 255 can be looked up.
            Return LookupTypeName(CType(Type, UInt16))
        End Function

        ''' <summary>
        ''' Lookup the Type name for a given message type.
        ''' </summary>
        ''' <param name="Type">The numeric type of a message.</param>
        ''' <returns>The named type of a message or <code>Nothing</code> if not found.</returns>
        Public Shared Function LookupTypeName(ByVal Type As UInt16) As String
            ' There is no case for Message.CUSTOM_MESSAGE, so this returns Nothing for it even
            ' though ParseMessage accepts that type.
            Select Case Type
                Case LLRP.MessageType.GET_SUPPORTED_VERSION
                    Return NameOf(GET_SUPPORTED_VERSION)
                Case LLRP.MessageType.GET_SUPPORTED_VERSION_RESPONSE
                    Return NameOf(GET_SUPPORTED_VERSION_RESPONSE)
                Case LLRP.MessageType.GET_READER_CAPABILITIES
                    ' NameOf yields the class name as a literal, so renaming a message class
                    ' changes the string returned here.
                    Return NameOf(GET_READER_CAPABILITIES)
                Case LLRP.MessageType.GET_READER_CAPABILITIES_RESPONSE
                    Return NameOf(GET_READER_CAPABILITIES_RESPONSE)
                Case LLRP.MessageType.ADD_ROSPEC
                    Return NameOf(ADD_ROSPEC)
                Case LLRP.MessageType.ADD_ROSPEC_RESPONSE
                    Return NameOf(ADD_ROSPEC_RESPONSE)
                Case LLRP.MessageType.DELETE_ROSPEC
                    Return NameOf(DELETE_ROSPEC)
                Case LLRP.MessageType.DELETE_ROSPEC_RESPONSE
                    Return NameOf(DELETE_ROSPEC_RESPONSE)
                Case LLRP.MessageType.START_ROSPEC
                    Return NameOf(START_ROSPEC)
                Case LLRP.MessageType.START_ROSPEC_RESPONSE
                    Return NameOf(START_ROSPEC_RESPONSE)
                Case LLRP.MessageType.STOP_ROSPEC
                    Return NameOf(STOP_ROSPEC)
                Case LLRP.MessageType.STOP_ROSPEC_RESPONSE
                    Return NameOf(STOP_ROSPEC_RESPONSE)
                Case LLRP.MessageType.ENABLE_ROSPEC
                    Return NameOf(ENABLE_ROSPEC)
                Case LLRP.MessageType.ENABLE_ROSPEC_RESPONSE
                    Return NameOf(ENABLE_ROSPEC_RESPONSE)
                Case LLRP.MessageType.DISABLE_ROSPEC
                    Return NameOf(DISABLE_ROSPEC)
                Case LLRP.MessageType.DISABLE_ROSPEC_RESPONSE
                    Return NameOf(DISABLE_ROSPEC_RESPONSE)
                Case LLRP.MessageType.GET_ROSPECS
                    Return NameOf(GET_ROSPECS)
                Case LLRP.MessageType.GET_ROSPECS_RESPONSE
                    Return NameOf(GET_ROSPECS_RESPONSE)
                Case LLRP.MessageType.ADD_ACCESSSPEC
                    Return NameOf(ADD_ACCESSSPEC)
                Case LLRP.MessageType.ADD_ACCESSSPEC_RESPONSE
                    Return NameOf(ADD_ACCESSSPEC_RESPONSE)
                Case LLRP.MessageType.DELETE_ACCESSSPEC
                    Return NameOf(DELETE_ACCESSSPEC)
                Case LLRP.MessageType.DELETE_ACCESSSPEC_RESPONSE
                    Return NameOf(DELETE_ACCESSSPEC_RESPONSE)
                Case LLRP.MessageType.ENABLE_ACCESSSPEC
                    Return NameOf(ENABLE_ACCESSSPEC)
                Case LLRP.MessageType.ENABLE_ACCESSSPEC_RESPONSE
                    Return NameOf(ENABLE_ACCESSSPEC_RESPONSE)
                Case LLRP.MessageType.DISABLE_ACCESSSPEC
                    Return NameOf(DISABLE_ACCESSSPEC)
                Case LLRP.MessageType.DISABLE_ACCESSSPEC_RESPONSE
                    Return NameOf(DISABLE_ACCESSSPEC_RESPONSE)
                Case LLRP.MessageType.GET_ACCESSSPECS
                    Return NameOf(GET_ACCESSSPECS)
                Case LLRP.MessageType.GET_ACCESSSPECS_RESPONSE
                    Return NameOf(GET_ACCESSSPECS_RESPONSE)
                Case LLRP.MessageType.CLIENT_REQUEST_OP
                    Return NameOf(CLIENT_REQUEST_OP)
                Case LLRP.MessageType.CLIENT_REQUEST_OP_RESPONSE
                    Return NameOf(CLIENT_REQUEST_OP_RESPONSE)
                Case LLRP.MessageType.GET_READER_CONFIG
                    Return NameOf(GET_READER_CONFIG)
                Case LLRP.MessageType.GET_READER_CONFIG_RESPONSE
                    Return NameOf(GET_READER_CONFIG_RESPONSE)
                Case LLRP.MessageType.SET_READER_CONFIG
                    Return NameOf(SET_READER_CONFIG)
                Case LLRP.MessageType.SET_READER_CONFIG_RESPONSE
                    Return NameOf(SET_READER_CONFIG_RESPONSE)
                Case LLRP.MessageType.CLOSE_CONNECTION
                    Return NameOf(CLOSE_CONNECTION)
                Case LLRP.MessageType.CLOSE_CONNECTION_RESPONSE
                    Return NameOf(CLOSE_CONNECTION_RESPONSE)
                Case LLRP.MessageType.GET_REPORT
                    Return NameOf(GET_REPORT)
                Case LLRP.MessageType.RO_ACCESS_REPORT
                    Return NameOf(RO_ACCESS_REPORT)
                Case LLRP.MessageType.READER_EVENT_NOTIFICATION
                    Return NameOf(READER_EVENT_NOTIFICATION)
                Case LLRP.MessageType.KEEPALIVE
                    Return NameOf(KEEPALIVE)
                Case LLRP.MessageType.KEEPALIVE_ACK
                    Return NameOf(KEEPALIVE_ACK)
                Case LLRP.MessageType.ENABLE_EVENTS_AND_REPORTS
                    Return NameOf(ENABLE_EVENTS_AND_REPORTS)
                Case LLRP.MessageType.ERROR_MESSAGE
                    Return NameOf(ERROR_MESSAGE)
                ' Callers must handle Nothing; unlike ParseMessage, an unknown type does not throw
                ' here.
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Create and initialize a Message object from the current contents of a BinaryReader.
        ''' </summary>
        ''' <param name="br">A BinaryReader containing the data for a Message.</param>
        ''' <returns>A Message object having been "filled in" from the BinaryReader.</returns>
        Private Shared Function ParseMessage(ByVal br As BinaryReader) As Message
            ' Peek at the message type
            Dim MessageType As UInt16
            ' MessageType is read without moving br, so each constructor below sees the whole
            ' message from its first byte.
            MessageType = Message.PeekMessageType(br)

            ' The peeked message type will not advance the position of the 
            ' binary reader.  Therefore, when the real parameter classes are 
            ' created, the first two bytes are harmlessly re-read.
            Select Case MessageType
                ' Each case must hand br to the class matching its constant. A constructor reading
                ' the wrong layout would misread the rest of the stream.
                Case LLRP.MessageType.GET_SUPPORTED_VERSION
                    Return New GET_SUPPORTED_VERSION(br)
                Case LLRP.MessageType.GET_SUPPORTED_VERSION_RESPONSE
                    Return New GET_SUPPORTED_VERSION_RESPONSE(br)
                Case LLRP.MessageType.GET_READER_CAPABILITIES
                    Return New GET_READER_CAPABILITIES(br)
                Case LLRP.MessageType.GET_READER_CAPABILITIES_RESPONSE
                    Return New GET_READER_CAPABILITIES_RESPONSE(br)
                Case LLRP.MessageType.ADD_ROSPEC
                    Return New ADD_ROSPEC(br)
                Case LLRP.MessageType.ADD_ROSPEC_RESPONSE
                    Return New ADD_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.DELETE_ROSPEC
                    Return New DELETE_ROSPEC(br)
                Case LLRP.MessageType.DELETE_ROSPEC_RESPONSE
                    Return New DELETE_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.START_ROSPEC
                    Return New START_ROSPEC(br)
                Case LLRP.MessageType.START_ROSPEC_RESPONSE
                    Return New START_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.STOP_ROSPEC
                    Return New STOP_ROSPEC(br)
                Case LLRP.MessageType.STOP_ROSPEC_RESPONSE
                    Return New STOP_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.ENABLE_ROSPEC
                    Return New ENABLE_ROSPEC(br)
                Case LLRP.MessageType.ENABLE_ROSPEC_RESPONSE
                    Return New ENABLE_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.DISABLE_ROSPEC
                    Return New DISABLE_ROSPEC(br)
                Case LLRP.MessageType.DISABLE_ROSPEC_RESPONSE
                    Return New DISABLE_ROSPEC_RESPONSE(br)
                Case LLRP.MessageType.GET_ROSPECS
                    Return New GET_ROSPECS(br)
                Case LLRP.MessageType.GET_ROSPECS_RESPONSE
                    Return New GET_ROSPECS_RESPONSE(br)
                Case LLRP.MessageType.ADD_ACCESSSPEC
                    Return New ADD_ACCESSSPEC(br)
                Case LLRP.MessageType.ADD_ACCESSSPEC_RESPONSE
                    Return New ADD_ACCESSSPEC_RESPONSE(br)
                Case LLRP.MessageType.DELETE_ACCESSSPEC
                    Return New DELETE_ACCESSSPEC(br)
                Case LLRP.MessageType.DELETE_ACCESSSPEC_RESPONSE
                    Return New DELETE_ACCESSSPEC_RESPONSE(br)
                Case LLRP.MessageType.ENABLE_ACCESSSPEC
                    Return New ENABLE_ACCESSSPEC(br)
                Case LLRP.MessageType.ENABLE_ACCESSSPEC_RESPONSE
                    Return New ENABLE_ACCESSSPEC_RESPONSE(br)
                Case LLRP.MessageType.DISABLE_ACCESSSPEC
                    Return New DISABLE_ACCESSSPEC(br)
                Case LLRP.MessageType.DISABLE_ACCESSSPEC_RESPONSE
                    Return New DISABLE_ACCESSSPEC_RESPONSE(br)
                Case LLRP.MessageType.GET_ACCESSSPECS
                    Return New GET_ACCESSSPECS(br)
                Case LLRP.MessageType.GET_ACCESSSPECS_RESPONSE
                    Return New GET_ACCESSSPECS_RESPONSE(br)
                Case LLRP.MessageType.CLIENT_REQUEST_OP
                    Return New CLIENT_REQUEST_OP(br)
                Case LLRP.MessageType.CLIENT_REQUEST_OP_RESPONSE
                    Return New CLIENT_REQUEST_OP_RESPONSE(br)
                Case LLRP.MessageType.GET_READER_CONFIG
                    Return New GET_READER_CONFIG(br)
                Case LLRP.MessageType.GET_READER_CONFIG_RESPONSE
                    Return New GET_READER_CONFIG_RESPONSE(br)
                Case LLRP.MessageType.SET_READER_CONFIG
                    Return New SET_READER_CONFIG(br)
                Case LLRP.MessageType.SET_READER_CONFIG_RESPONSE
                    Return New SET_READER_CONFIG_RESPONSE(br)
                Case LLRP.MessageType.CLOSE_CONNECTION
                    Return New CLOSE_CONNECTION(br)
                Case LLRP.MessageType.CLOSE_CONNECTION_RESPONSE
                    Return New CLOSE_CONNECTION_RESPONSE(br)
                Case LLRP.MessageType.GET_REPORT
                    Return New GET_REPORT(br)
                Case LLRP.MessageType.RO_ACCESS_REPORT
                    Return New RO_ACCESS_REPORT(br)
                Case LLRP.MessageType.READER_EVENT_NOTIFICATION
                    Return New READER_EVENT_NOTIFICATION(br)
                Case LLRP.MessageType.KEEPALIVE
                    Return New KEEPALIVE(br)
                Case LLRP.MessageType.KEEPALIVE_ACK
                    Return New KEEPALIVE_ACK(br)
                Case LLRP.MessageType.ENABLE_EVENTS_AND_REPORTS
                    Return New ENABLE_EVENTS_AND_REPORTS(br)
                Case LLRP.MessageType.CUSTOM_MESSAGE
                    ' Custom messages never reach the unknown-type exception. They yield either
                    ' the registered parser's result or an UNKNOWN_CUSTOM_MESSAGE.
                    Return ParseCustomMessage(br)
                Case LLRP.MessageType.ERROR_MESSAGE
                    Return New ERROR_MESSAGE(br)
                Case Else
                    ' The numeric type is put into the localized text, so the error shows which
                    ' value was not recognized.
                    Dim s As String = String.Format(L.A_message_of_unknown_type_0_was_received, MessageType)
                    ' Only a peek has happened at this point, so br is still at the start of the
                    ' rejected message when this exception leaves.
                    Throw New Exception(s)
            End Select
        End Function

        ''' <summary>
        ''' Parse a custom message
        ''' </summary>
        ''' <param name="br">A BinaryReader containing the data for a Message.</param>
        Private Shared Function ParseCustomMessage(ByVal br As BinaryReader) As CUSTOM_MESSAGE
            ' Starting from Nothing lets one test below cover both "no parser registered" and
            ' "parser declined".
            Dim m As CUSTOM_MESSAGE = Nothing
            If gm_custom_msg_parse IsNot Nothing Then
                ' Any exception from the registered parser passes straight to the caller of Parse;
                ' it is not caught here.
                m = gm_custom_msg_parse(br)
            End If

            ' A parser that returns Nothing should leave br where it found it.
            ' UNKNOWN_CUSTOM_MESSAGE reads from wherever br now stands.
            If m Is Nothing Then
                m = New UNKNOWN_CUSTOM_MESSAGE(br)
            End If
            ' The result is never Nothing: either the registered parser's message or the fallback
            ' object.
            Return m
        End Function
    End Class
End Namespace
