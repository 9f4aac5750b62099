' Drives an LLRP reader through a Protocol object connected by TCP, by serial port or by a
' supplied ByteStreamIO. Each typed command method builds a message and passes it to SendMessage.
' SendMessage stamps the next rolling message ID, transmits the message with TxCommand, then
' blocks on mRxQueue until OnMsgReceived queues a reply with the same ID or a wait times out. Most
' wrappers then reduce the reply's LLRPStatus to True or False. Notifications skip the queue:
' ProcessNtf raises report and keepalive events, acknowledges keepalives, and takes connection
' status from reader event notifications. That status is written to mConnectionStatus and
' signalled through mSocketConnectHold, which is what the wait-to-connect methods block on.
Imports RenleTro.Communications
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports System.IO.Ports
Imports System.Net

Namespace LLRP
Public Class LLRPComm

#Region " Constants "

    ''' <summary>
    ''' Used by the Connect and ConnectAndWait overloads that take only an address; 5084 is the TCP
    ''' port registered for LLRP.
    ''' </summary>
    Public Const DefaultPort As Integer = 5084

    ''' <summary>
    ''' Milliseconds for each single dequeue in InternalSendMessage. Because the wait restarts after
    ''' every dropped frame with a foreign ID, one command can block longer than this in total.
    ''' </summary>
    Public Const CommandResponseTimeout As Integer = 4000

#End Region ' Constants.

#Region " Events "

    ''' <summary>
    ''' Raised with True only when a ConnectionAttemptEvent reports Success. It is raised with False
    ''' for any other attempt status, for a ConnectionCloseEvent and from Disconnect.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' These three events are raised from ProcessNtf on the call that delivered the notification.
    ''' Anything a handler throws is swallowed there.
    ''' </summary>
    Public Event OnRoAccessReportReceived As OnRoAccessReportReceivedDelegate
    Public Event OnReaderEventNotification As OnReaderEventNotificationDelegate
    Public Event OnKeepAlive As OnKeepAliveDelegate

#End Region ' Events.

#Region " Private Data Memebers "

    ''' <summary>
    ''' The constructor replaces this initial instance and attaches OnMsgReceived to the
    ''' replacement, so only the replacement ever feeds this class.
    ''' </summary>
    Protected mRdr As New Protocol
    ''' <summary>
    ''' Starts at, and is reset to, a failure value. Only a ConnectionAttemptEvent can move it to
    ''' Success, so a wait that sees no event keeps reading failure.
    ''' </summary>
    Protected mConnectionStatus As ConnectionAttemptStatusType = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists

    ''' <summary>
    ''' Written only by the IPAddress setter. The connect methods take their address as an argument
    ''' and do not read this field.
    ''' </summary>
    Private _ipAddress As String
    ''' <summary>
    ''' How long, in milliseconds, the wait-to-connect paths block for a ConnectionAttemptEvent.
    ''' </summary>
    Private Const DefaultConnectionTimeoutMS As Integer = 3000
    ''' <summary>
    ''' Holds reply frames from OnMsgReceived until InternalSendMessage or RxResponse dequeues them;
    ''' it is built with capacity argument 5.
    ''' </summary>
    Private mRxQueue As New BlockingQueue(Of Message)(5)

    ''' <summary>
    ''' A ManualResetEvent stays signalled until Reset. The waits therefore reset it after they are
    ''' released, and an event that arrives while nobody waits leaves it set, so the next wait
    ''' returns at once.
    ''' </summary>
    Private mSocketConnectHold As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Cycles from Protocol.MsgIdMin up to Protocol.MsgIdMax and back; see GetNextMsgId.
    ''' </summary>
    Private mNextMsgID As UInteger
    ''' <summary>
    ''' Only AddROSpec updates this. After any other command it still holds the last AddROSpec
    ''' outcome.
    ''' </summary>
    Private mLastLLRPStatus As LLRPStatus
    Private mErrMsg As ERROR_MESSAGE

#End Region ' Private Data Memebers.

#Region " Properties and Constructors "

    ''' <summary>
    ''' Hooks OnMsgReceived before anything can be sent, so no reply or notification from the new
    ''' Protocol is missed, and starts the ID counter at its minimum.
    ''' </summary>
    Public Sub New()
        mRdr = New Protocol
        AddHandler mRdr.OnMsgReceived, AddressOf OnMsgReceived
        mNextMsgID = Protocol.MsgIdMin
        mSocketConnectHold = New System.Threading.ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' The setter ignores input silently while a link is up, and when IPAddress.Parse rejects the
    ''' text (Nothing or malformed input). In those cases the previous value stays.
    ''' </summary>
    Public Property IPAddress As String
        Get
            Return _ipAddress
        End Get
        Set(value As String)
            If Me.IsConnected Then
                Exit Property
            End If
            Try
                ' The parsed address is discarded; the parse only validates. The original string
                ' is what gets stored.
                Dim ip As System.Net.IPAddress = System.Net.IPAddress.Parse(value)
            Catch ex As Exception
                Exit Property
            End Try ' Try/Catch to check that our IP address is valid.
            _ipAddress = value
        End Set
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reads False when mRdr is Nothing instead of throwing.
            Return If(mRdr Is Nothing, False, mRdr.IsConnected)
        End Get
    End Property

    Public ReadOnly Property LastLLRPStatus As LLRPStatus
        Get
            Return mLastLLRPStatus
        End Get
    End Property

#End Region ' Properties and Constructors.

#Region " Connect "

    ''' <summary>
    ''' The three plain Connect paths return without reporting failure. A caller learns the result
    ''' only from IsConnected or from the ConnectionStatusChanged event.
    ''' </summary>
    Public Sub Connect(ByteStreamObject As ByteStreamIO)
        '-- We only support connecting by connecting the IO object.
        mRdr.Connect(ByteStreamObject)
        '-- We do not support connection status, since the binary type provides this, or 
        '   the stream serializer.
        If mRdr.IsConnected Then
            ' Blocks the caller 200 ms, but only when Protocol reports the link up. A failed open
            ' returns at once.
            System.Threading.Thread.Sleep(200)
        End If
    End Sub

    ''' <summary>
    ''' The serial line is fixed at 8 data bits, no parity and one stop bit; only the port name and
    ''' the baud rate vary.
    ''' </summary>
    Public Sub ConnectSerial(PortName As String, BaudRate As Integer)
        mRdr.ConnectSerial(PortName, BaudRate, Parity.None, 8, StopBits.One)
        If mRdr.IsConnected Then
            System.Threading.Thread.Sleep(200)
        End If
    End Sub

    Public Sub Connect(IPAddress As String)
        Connect(IPAddress, DefaultPort)
    End Sub

    Public Sub Connect(IPAddress As String, Port As Integer)
        mRdr.ConnectEthernet(IPAddress, Port)
        If mRdr.IsConnected Then
            System.Threading.Thread.Sleep(200)
        End If
    End Sub

    ''' <summary>
    ''' Unlike ConnectAndWait, a wait that times out does not fail. The result stays True, and only
    ''' a ConnectionAttemptEvent that does arrive can turn it False. Exceptions are logged and give
    ''' False.
    ''' </summary>
    Public Function ConnectSerialAndWait(PortName As String, BaudRate As Integer) As Boolean
        Try
            ' Reset before connecting, so that a Success left over from an earlier session cannot
            ' be read back as this attempt's result.
            mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
            '-- Serial connection is a point to point. So connect, then wait for all messages to be flushed.
            ConnectSerial(PortName, BaudRate)
            Dim bSerialConnectionSuccess As Boolean = True
            If mSocketConnectHold.WaitOne(DefaultConnectionTimeoutMS, False) Then
                '-- This value will get set anytime we have called connect. 
                '   OnProcessMsgs will use it to indicate to ProcessNtf() that it has received a ConnectionAttemptStatus Ntf.
                '   At that point, ProcessNtf evaluates the Status Field to either complete the connection process or 
                '   report the specified failure code.
                mSocketConnectHold.Reset()
                ' ProcessReaderEventNtf stores the status before it sets the event, so the value
                ' read here belongs to the event that released the wait.
                bSerialConnectionSuccess = (Me.mConnectionStatus = ConnectionAttemptStatusType.Success)
            End If
            Return bSerialConnectionSuccess
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.ERR, "Connection attempt failed. {0}", ex)
            Return False
        End Try
    End Function

    Public Function ConnectAndWait(IPAddress As String) As Boolean
        Return ConnectAndWait(IPAddress, DefaultPort)
    End Function

    ''' <summary>
    ''' Returns True only when a ConnectionAttemptEvent with status Success arrives within 3000 ms.
    ''' A timeout, a failure status or an exception gives False.
    ''' </summary>
    Public Function ConnectAndWait(IPAddress As String, Port As Integer) As Boolean
        Try
            mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
            Connect(IPAddress, Port)
            '-- With ethernet and TCP, we should connect assume we are connected.
            If WaitForSocketConnectionStatus(mConnectionStatus) Then
                ' The status comes from the shared field that ProcessReaderEventNtf wrote, not
                ' from the ByRef argument.
                Return mConnectionStatus = ConnectionAttemptStatusType.Success
            End If
            Return False
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.ERR, "Connection attempt failed. {0}", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CloseConnection can block up to CommandResponseTimeout while it waits for the reader's reply
    ''' before the local link is dropped. Errors on either step are ignored, and listeners are told
    ''' False once Disconnect has run without throwing.
    ''' </summary>
    Public Sub Disconnect()
        Try
            Try
                CloseConnection() 'Request the reader close the socket
            Catch ex As Exception

            End Try

            'Disconnect from reader - via protocol obj
            mRdr.Disconnect()
            RaiseEvent ConnectionStatusChanged(Me, False)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only reports whether the hold event was signalled within 3000 ms, and re-arms it for the
    ''' next wait. The caller reads the outcome from mConnectionStatus.
    ''' </summary>
    Public Function WaitForSocketConnectionStatus(ByRef Status As ConnectionAttemptStatusType) As Boolean
        '-- Initially develop this so we get a good connect, before starting to 
        '   interact with message processing so we do not have to consider the 
        '   asynchonous nature of message processing. We'll cross that bridge when 
        '   we get there.
        If mSocketConnectHold.WaitOne(DefaultConnectionTimeoutMS, False) Then
            mSocketConnectHold.Reset()
            Return True
        End If
        Return False
    End Function

#End Region ' Connect.

#Region " Config "

    ''' <summary>
    ''' Uses the non-generic SendMessage, so any reply with the matching ID, an ERROR_MESSAGE
    ''' included, counts as True.
    ''' </summary>
    Public Function CloseConnection() As Boolean
        Return SendMessage(New CLOSE_CONNECTION(1), Nothing)
    End Function

    ''' <summary>
    ''' Both outputs are zeroed first and stay zero on failure. A success reply copies the reader's
    ''' values. An ERROR_MESSAGE carrying M_UnsupportedVersion is also treated as success and yields
    ''' 1 for both outputs.
    ''' </summary>
    Public Function GetSupportedVersion(<Runtime.InteropServices.Out()> ByRef CurrentVersion As UInt16, <Runtime.InteropServices.Out()> ByRef SupportedVersion As UInt16) As Boolean
        CurrentVersion = 0
        SupportedVersion = 0
        Dim Cmd As New GET_SUPPORTED_VERSION(1)
        Dim Rsp As GET_SUPPORTED_VERSION_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of GET_SUPPORTED_VERSION_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            If Rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                CurrentVersion = Rsp.CurrentVersion
                SupportedVersion = Rsp.SupportedVersion
                bResult = True
            End If
        Else
            If ErrRsp IsNot Nothing Then
                If ErrRsp.LLRPStatus.StatusCode = StatusCode.M_UnsupportedVersion Then
                    '-- If we get an error, it's because we're sending an unsupported version.
                    '   Then the current and supported versions are what we're sending.
                    CurrentVersion = 1
                    SupportedVersion = CurrentVersion
                    bResult = True
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' On success the reply's SubParameters are copied into a new list. On a timeout, an error or a
    ''' non-success status the output is Nothing and the result is False.
    ''' </summary>
    Public Function GetReaderCapabilities(RequestedData As GetReaderCapabilitiesRequestedData, ByRef Capabilities As List(Of Parameter)) As Boolean
        Dim Cmd As New GET_READER_CAPABILITIES(1, RequestedData)
        Dim Rsp As GET_READER_CAPABILITIES_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Capabilities = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of GET_READER_CAPABILITIES_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            If Rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                Capabilities = New List(Of Parameter)(Rsp.SubParameters)
                bResult = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' AntennaId, GPIPortNum and GPOPortNum default to 0 and are passed into the command unchanged.
    ''' </summary>
    Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Config As List(Of Parameter), Optional AntennaId As UInt16 = 0, Optional GPIPortNum As UInt16 = 0, Optional GPOPortNum As UInt16 = 0) As Boolean
        Dim Cmd As New GET_READER_CONFIG(1, AntennaId, RequestedData, GPIPortNum, GPOPortNum)
        Dim Rsp As GET_READER_CONFIG_RESPONSE = Nothing
        Dim ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False
        Config = Nothing

        If SendMessage(Of GET_READER_CONFIG_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            If Rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                Config = New List(Of Parameter)(Rsp.SubParameters)
                bResult = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Does not wait for a reply, so True means only that TxCommand accepted the frame. Any reports
    ''' that follow reach callers through the notification path, not through a return value.
    ''' </summary>
    Public Function GetReport() As Boolean
        Dim Cmd As New GET_REPORT(1)
        Dim bResult As Boolean = False
        Return SendMessageNoReply(Cmd)
    End Function

    ''' <summary>
    ''' Sends SET_READER_CONFIG with True and no subparameters. The result is True only for a
    ''' matching response whose status is M_Success.
    ''' </summary>
    Public Function ResetToFactoryDefaults() As Boolean
        Dim Cmd As New SET_READER_CONFIG(1, True)
        Dim Rsp As SET_READER_CONFIG_RESPONSE = Nothing
        Dim ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of SET_READER_CONFIG_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Delete, Enable, Disable, Start and Stop for ROSpecs and AccessSpecs share one pattern: True
    ''' only for a response of the expected type with M_Success. An ERROR_MESSAGE or a timeout gives
    ''' False and keeps no details.
    ''' </summary>
    Public Function DeleteROSpec(ROSpecId As UInt32) As Boolean
        Dim Cmd As New DELETE_ROSPEC(1, ROSpecId)
        Dim Rsp As DELETE_ROSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of DELETE_ROSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function DeleteAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim Cmd As New DELETE_ACCESSSPEC(1, AccessSpecId)
        Dim Rsp As DELETE_ACCESSSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of DELETE_ACCESSSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Wraps the single parameter in a one-item list for the list overload.
    ''' </summary>
    Public Function SetReaderConfig(ResetToFactoryDefault As Boolean, ConfigParam As Parameter) As Boolean
        Return SetReaderConfig(ResetToFactoryDefault, New List(Of Parameter)({ConfigParam}))
    End Function

    Public Function SetReaderConfig(ResetToFactoryDefault As Boolean, Config As List(Of Parameter)) As Boolean
        Dim Cmd As New SET_READER_CONFIG(1, ResetToFactoryDefault)
        Dim Rsp As SET_READER_CONFIG_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        ' List.AddRange throws ArgumentNullException when Config is Nothing. Nothing here catches
        ' it, so the exception reaches the caller before anything is sent.
        Cmd.SubParameters.AddRange(Config)
        Dim bResult As Boolean = False

        If SendMessage(Of SET_READER_CONFIG_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Goes straight to the transmit path, so no message ID is stamped, no counter value is used
    ''' and no reply is awaited.
    ''' </summary>
    Public Function EnableEventsAndReports() As Boolean
        Return SendMessageNoProcessingNoReply(New ENABLE_EVENTS_AND_REPORTS(1))
    End Function

#End Region ' Config.

#Region " ROSpec Commands. "

    ''' <summary>
    ''' Unlike the other wrappers, this one keeps the reader's status in mLastLLRPStatus whether it
    ''' comes from a response or from an ERROR_MESSAGE. On a timeout the previous status stays.
    ''' </summary>
    Public Function AddROSpec(ByVal ROSpec As ROSpec) As Boolean
        Dim ADD_ROSPEC_CMD As New ADD_ROSPEC(1, ROSpec)
        Dim ADD_ROSPEC_RSP As ADD_ROSPEC_RESPONSE = Nothing, ADD_ROSPEC_ERR As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of ADD_ROSPEC_RESPONSE)(ADD_ROSPEC_CMD, ADD_ROSPEC_RSP, ADD_ROSPEC_ERR) Then
            mLastLLRPStatus = ADD_ROSPEC_RSP.LLRPStatus
            bResult = ADD_ROSPEC_RSP.LLRPStatus.StatusCode = StatusCode.M_Success
        Else
            If ADD_ROSPEC_ERR IsNot Nothing Then
                mErrMsg = ADD_ROSPEC_ERR
                mLastLLRPStatus = mErrMsg.LLRPStatus
            End If
        End If

        Return bResult
    End Function

    Public Function EnableROSpec(ROSpecId As UInt32) As Boolean
        Dim Cmd As New ENABLE_ROSPEC(1, ROSpecId)
        Dim Rsp As ENABLE_ROSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of ENABLE_ROSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function DisableROSpec(ROSpecId As UInt32) As Boolean
        Dim Cmd As New DISABLE_ROSPEC(1, ROSpecId)
        Dim Rsp As DISABLE_ROSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of DISABLE_ROSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function StartROSpec(ROSpecId As UInt32) As Boolean
        Dim Cmd As New START_ROSPEC(1, ROSpecId)
        Dim Rsp As START_ROSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of START_ROSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function StopROSpec(ROSpecId As UInt32) As Boolean
        Dim Cmd As New STOP_ROSPEC(1, ROSpecId)
        Dim Rsp As STOP_ROSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of STOP_ROSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function AddAccessSpec(AccessSpec As AccessSpec) As Boolean
        Dim Cmd As New ADD_ACCESSSPEC(1, AccessSpec)
        Dim Rsp As ADD_ACCESSSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of ADD_ACCESSSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function EnableAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim Cmd As New ENABLE_ACCESSSPEC(1, AccessSpecId)
        Dim Rsp As ENABLE_ACCESSSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of ENABLE_ACCESSSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

    Public Function DisableAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim Cmd As New DISABLE_ACCESSSPEC(1, AccessSpecId)
        Dim Rsp As DISABLE_ACCESSSPEC_RESPONSE = Nothing, ErrRsp As ERROR_MESSAGE = Nothing
        Dim bResult As Boolean = False

        If SendMessage(Of DISABLE_ACCESSSPEC_RESPONSE)(Cmd, Rsp, ErrRsp) Then
            bResult = Rsp.LLRPStatus.StatusCode = StatusCode.M_Success
        End If
        Return bResult
    End Function

#End Region ' ROSpec Commands.

#Region " Reports/Notifications "

    '-- This serves as a report to requests, and as a notification for 
    '   asynchonous messages.
    '-- For responses, it's an event with sender being the message and 
    '   status enum the status. So, a combination of a report and a message.
    Public Function SendMessage(Of T As Message)(Cmd As Message, ByRef Rsp As T, Optional ByRef ErrRsp As ERROR_MESSAGE = Nothing) As Boolean
        ' Returns False in three cases: when no matching frame arrives, when the reader answers
        ' with an ERROR_MESSAGE (ErrRsp is then set), and when the frame is not of type T (TryCast
        ' then leaves Rsp Nothing).
        Rsp = Nothing : ErrRsp = Nothing
        Dim RspFrame As Message = Nothing
        If SendMessage(Cmd, RspFrame) Then
            If RspFrame.Type = MessageType.ERROR_MESSAGE Then
                ErrRsp = TryCast(RspFrame, ERROR_MESSAGE)
                Return False
            Else
                Rsp = TryCast(RspFrame, T)
                Return Rsp IsNot Nothing
            End If
        End If
        Return False
    End Function

    Public Function SendMessage(Cmd As Message, ByRef Rsp As Message) As Boolean
        ' Whatever MessageID the command's constructor set is overwritten here, and
        ' InternalSendMessage matches the reply against this stamped value.
        Cmd.MessageID = GetNextMsgId()
        Rsp = Nothing
        Return InternalSendMessage(Cmd, Rsp)
    End Function

    Public Function SendMessageNoReply(Cmd As Message) As Boolean
        Cmd.MessageID = GetNextMsgId()
        Return SendMessageNoProcessingNoReply(Cmd)
    End Function

    ''' <summary>
    ''' Returns the current value and advances the counter afterwards. At MsgIdMax it returns
    ''' MsgIdMax and the next call returns MsgIdMin.
    ''' </summary>
    Private Function GetNextMsgId() As UInteger
        Dim NextId As UInteger = mNextMsgID
        If mNextMsgID < Protocol.MsgIdMax Then
            mNextMsgID += 1
        Else
            mNextMsgID = Protocol.MsgIdMin
        End If
        Return NextId
    End Function

    ''' <summary>
    ''' Returns True only when a frame with the command's ID is dequeued. A failed transmit, a
    ''' timeout or an exception leaves RspFrame Nothing and returns False.
    ''' </summary>
    Private Function InternalSendMessage(CmdFrame As Message, ByRef RspFrame As Message) As Boolean

        Dim bIsRdrCommPortOpen As Boolean = IsConnected
        Dim bResult As Boolean = False
        RspFrame = Nothing
        Try
            If SendMessageNoProcessingNoReply(CmdFrame) Then
                ' Each wait for a frame lasts up to CommandResponseTimeout, which is 4000 ms.
                ' The response must carry the ID that SendMessage stamped on the command. A
                ' dequeued frame with any other ID, a late response to a command that gave up, is
                ' dropped and the wait goes on.
                Do
                    RxRsp(RspFrame, CommandResponseTimeout)
                Loop While RspFrame IsNot Nothing AndAlso RspFrame.MessageID <> CmdFrame.MessageID
                If RspFrame IsNot Nothing Then
                    Return True
                End If
            Else
                'Command send failed because no connection with reader
                AppLogger.LogMsg(Logger.LogLevel.ERR, "Transcation failed. CmdId = {0}", CmdFrame.MessageID)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.ERR, "Transaction exception: {0}", ex)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Any exception from TxCommand is swallowed and reported only as False, the same as a refused
    ''' send.
    ''' </summary>
    Private Function SendMessageNoProcessingNoReply(CmdFrame As Message) As Boolean
        'Send a command to the reader - via the protocol obj
        Dim bResult As Boolean = False
        Try
            If mRdr.TxCommand(CmdFrame) Then
                'Command sent successfully
                Return True
            Else
                'Command send failed - possibly connection
            End If
        Catch ex As Exception

        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Collapses a timeout into a logged warning and Nothing, and an exception into a logged error,
    ''' so callers see only the Boolean and the ByRef frame.
    ''' </summary>
    Protected Function RxRsp(ByRef Rsp As Message, Optional Timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
        Dim bResult As Boolean = False
        Rsp = Nothing
        Try
            Rsp = RxResponse(Timeout)
            bResult = (Rsp IsNot Nothing)
            If Rsp Is Nothing Then
                AppLogger.LogMsg(Logger.LogLevel.WARN, "Waiting for command response timed out.")
            End If
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.ERR, "Exception {0}", ex.Message)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Public and reading the same queue as InternalSendMessage. A caller using it while a command
    ''' waits can take that command's reply, which then times out.
    ''' </summary>
    Public Function RxResponse(Optional Timeout As Integer = System.Threading.Timeout.Infinite) As Message
        Dim Msg As Message = Nothing
        ' With the default Timeout.Infinite this blocks until some reply is queued.
        If mRxQueue.TryDequeue(Msg, Timeout) Then
            Return Msg
        End If
        Return Nothing
    End Function

    Private Sub OnMsgReceived(msg As Message)
        ' Responses are queued for the thread waiting in InternalSendMessage, and notifications
        ' are handled right away on the receiving call. A response that arrives after its sender
        ' gave up stays queued until the next command's wait drops it.
        If Not msg.IsNotification Then
            mRxQueue.Enqueue(msg)
        Else
            ProcessNtf(msg)
        End If
    End Sub

    ''' <summary>
    ''' The whole dispatch runs in one Try with an empty Catch, so an exception, including one from
    ''' a subscriber, ends the handling of this notification silently.
    ''' </summary>
    Protected Sub ProcessNtf(NtfFrame As Message)
        Try
            Select Case NtfFrame.Type
                Case MessageType.RO_ACCESS_REPORT
                    RaiseEvent OnRoAccessReportReceived(Me, CType(NtfFrame, RO_ACCESS_REPORT))
                Case MessageType.READER_EVENT_NOTIFICATION
                    ' Subscribers run first. If one throws, ProcessReaderEventNtf is skipped, and
                    ' connection status and the hold event are not updated for this notification.
                    RaiseEvent OnReaderEventNotification(Me, (CType(NtfFrame, READER_EVENT_NOTIFICATION).ReaderEventNotificationData))
                    ProcessReaderEventNtf(CType(NtfFrame, READER_EVENT_NOTIFICATION))

                ' A throwing OnKeepAlive handler likewise skips the acknowledgement that follows.
                Case MessageType.KEEPALIVE
                    RaiseEvent OnKeepAlive(Me)
                    ' The ack carries the KEEPALIVE's ID and is sent without waiting for a
                    ' response, so it never reads from mRxQueue.
                    SendMessageNoProcessingNoReply(New KEEPALIVE_ACK(NtfFrame.MessageID))
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessReaderEventNtf(ReaderEventNtfFrame As READER_EVENT_NOTIFICATION)
        ' Every subparameter is examined in order, so when one notification carries several
        ' ConnectionAttemptEvents, the last one decides mConnectionStatus.
        For Each Param As Parameter In ReaderEventNtfFrame.ReaderEventNotificationData.SubParameters
            Select Case Param.Type
                Case ParameterType.ConnectionAttemptEvent
                    ' Stored before the hold event is set, so a thread released from WaitOne reads
                    ' this status and not the previous one.
                    mConnectionStatus = DirectCast(Param, ConnectionAttemptEvent).Status
                    '-- If we're waiting for a command, it will clear it. Otherwise, we'll miss
                    '   ConnectionAttemptEvent notifications.
                    mSocketConnectHold.Set()
                    ' True only for Success; every other attempt status reports False.
                    RaiseEvent ConnectionStatusChanged(Me, mConnectionStatus = ConnectionAttemptStatusType.Success)

                ' This path does not set the hold event, so a connect wait already in progress
                ' keeps waiting until its 3000 ms timeout.
                Case ParameterType.ConnectionCloseEvent
                    '-- Socket closed.
                    mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
                    RaiseEvent ConnectionStatusChanged(Me, False)

                ' These event types change no state here. Subscribers have already received the
                ' full notification data through OnReaderEventNotification.
                Case ParameterType.AntennaEvent

                Case ParameterType.ReaderExceptionEvent

                Case ParameterType.ROSpecEvent

                Case ParameterType.ReportBufferLevelWarningEvent

                Case ParameterType.ReportBufferOverflowErrorEvent

            End Select
        Next
    End Sub

#End Region ' Reports/Notifications.

#Region " Delegates "
    ''' <summary>
    ''' The IsConnected argument follows the rules of the ConnectionStatusChanged event: True only
    ''' for a successful connection attempt.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(sender As LLRPComm, _
                                                        IsConnected As Boolean)
    Public Delegate Sub OnKeepAliveDelegate(sender As LLRPComm)
    Public Delegate Sub OnReaderEventNotificationDelegate(sender As LLRPComm, _
                                                          ReaderEventNtfData As ReaderEventNotificationData)
    Public Delegate Sub OnRoAccessReportReceivedDelegate(sender As LLRPComm, _
                                                         ROAccessReport As RO_ACCESS_REPORT)
#End Region ' Delegates.

End Class
End Namespace
