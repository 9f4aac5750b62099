' Two byte-stream transports, one over a serial port and one over a TCP socket, both built on
' ByteStreamIO and reporting connection changes and incoming bytes through its
' OnConnectionStatusChanged and OnDataRx members. Each class keeps its settings in fields filled
' by the constructors, the properties or the parameterized Connect overloads. Those overloads
' store their values and then call the parameterless Connect, which validates the settings, opens
' the channel, starts receiving and raises the connected status. Incoming data arrives on event or
' callback threads: the serial port's DataReceived event runs Receive, and the socket's
' asynchronous receive chain runs BeginReceiveCallback, which re-arms itself after each read.
' Disconnect raises the disconnected status before closing the channel, and Dispose releases the
' port or socket after the base class has disposed.
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.Logger

Namespace Communications

    ''' <summary>
    ''' Manage the physical connection for RS232 (serial)
    ''' </summary>
    Public Class SerialConnection
        Inherits ByteStreamIO

        ' Constants
        '-----------------------------------------------------------------------------------------------------------------------------------
        Private Const SERIAL_OPEN_SLEEPTIME = 1000
        ''' <summary>
        ''' Milliseconds a serial Write may block before it throws a timeout, which Send turns into
        ''' a False result.
        ''' </summary>
        Private Const SERIAL_WRITE_TIMEOUT = 1500

        ' Class Data
        '-----------------------------------------------------------------------------------------------------------------------------------
        Private miReceiveBytesThreshold As Integer = 1 ' Read data now
        ''' <summary>
        ''' Stays Nothing until Connect runs, and each Connect call builds a new instance from the
        ''' stored settings.
        ''' </summary>
        Private moSerialPort As SerialPort
        Private mstrComPort As String = Nothing
        ''' <summary>
        ''' Zero marks the baud rate as unset, and Connect throws if it is still zero.
        ''' </summary>
        Private miBaudRate As Integer = 0
        Private miDataBits As Integer = 0
        Private moParity As System.IO.Ports.Parity
        Private moStopBits As System.IO.Ports.StopBits
        Private moHandshake As System.IO.Ports.Handshake

        Public Sub New()
            'Nothing to see here...
        End Sub

        Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As Ports.StopBits)
            ' Uses no handshaking when the caller gives none.
            Me.New(ComPort, BaudRate, Parity, DataBits, StopBits, Ports.Handshake.None)
        End Sub

        ''' <summary>
        ''' Only stores the settings; no port is opened until Connect is called.
        ''' </summary>
        Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As Ports.StopBits, ByVal HandShaking As Ports.Handshake)
            Me.mstrComPort = ComPort
            Me.miBaudRate = BaudRate
            Me.moParity = Parity
            Me.miDataBits = DataBits
            Me.moStopBits = StopBits
            Me.moHandshake = HandShaking
        End Sub

        ''' <summary>
        ''' Size of the buffer for receiving data
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property ReceiveBytesThreshold() As Integer
            Get
                Return miReceiveBytesThreshold
            End Get
            Set(ByVal value As Integer)
                ' Copied to the port's ReceivedBytesThreshold only inside Connect, so a change
                ' takes effect only at the next Connect.
                miReceiveBytesThreshold = value
            End Set
        End Property

        Public Property ComPort() As String
            Get
                Return mstrComPort
            End Get
            Set(ByVal value As String)
                mstrComPort = value
            End Set
        End Property

        Public Property BaudRate() As Integer
            Get
                Return miBaudRate
            End Get
            Set(ByVal value As Integer)
                miBaudRate = value
            End Set
        End Property

        Public Property DataBits() As Integer
            Get
                Return miDataBits
            End Get
            Set(ByVal value As Integer)
                miDataBits = value
            End Set
        End Property

        Public Property Parity() As System.IO.Ports.Parity
            Get
                Return moParity
            End Get
            Set(ByVal value As System.IO.Ports.Parity)
                moParity = value
            End Set
        End Property

        Public Property StopBits() As System.IO.Ports.StopBits
            Get
                Return moStopBits
            End Get
            Set(ByVal value As System.IO.Ports.StopBits)
                moStopBits = value
            End Set
        End Property

        Public Property HandShaking() As System.IO.Ports.Handshake
            Get
                Return moHandshake
            End Get
            Set(ByVal value As System.IO.Ports.Handshake)
                moHandshake = value
            End Set
        End Property

        Public Overrides ReadOnly Property IsConnected() As Boolean
            Get
                ' Reports not connected before the first Connect, when no port exists yet.
                If moSerialPort Is Nothing Then
                    Return False
                Else
                    Return moSerialPort.IsOpen
                End If
            End Get
        End Property


        Public Overrides Function Connect() As Boolean
            ' Missing settings throw, while failures during opening return False instead, so
            ' callers must handle both outcomes.
            If (String.IsNullOrEmpty(mstrComPort)) Then
                Throw New System.InvalidOperationException("ComPort not defined.")
            ElseIf miBaudRate = 0 Then
                Throw New System.InvalidOperationException("Baud Rate not defined.")
            Else
                Try

                    moSerialPort = New SerialPort(mstrComPort, miBaudRate, moParity, miDataBits, moStopBits)
                    moSerialPort.Handshake = moHandshake
                    ' Reuses SERIAL_OPEN_SLEEPTIME as the read timeout in milliseconds.
                    moSerialPort.ReadTimeout = SERIAL_OPEN_SLEEPTIME
                    moSerialPort.WriteTimeout = SERIAL_WRITE_TIMEOUT
                    moSerialPort.ReceivedBytesThreshold = miReceiveBytesThreshold
                    ' The port is opened before Receive is attached as the DataReceived handler.
                    moSerialPort.Open()
                    AddHandler moSerialPort.DataReceived, AddressOf Receive

                    ' Listeners hear about the connection only after Open has succeeded.
                    MyBase.OnConnectionStatusChanged(True)
                    Return True
                Catch ex As Exception
                    ' Any exception from building or opening the port, such as a port already in
                    ' use, is logged and reported as False.
                    AppLogger.LogMsg(LogLevel.ErrMsg, "Error opening serial port: {0}", ex.Message)
                    Return False
                End Try
            End If
        End Function

        Public Overloads Function Connect(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As System.IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As System.IO.Ports.StopBits) As Boolean
            Return Connect(ComPort, BaudRate, Parity, DataBits, StopBits, Ports.Handshake.None)
        End Function

        Public Overloads Function Connect(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As System.IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As System.IO.Ports.StopBits, ByVal HandShaking As System.IO.Ports.Handshake) As Boolean
            ' The values persist in the fields, so a later parameterless Connect reuses them.
            mstrComPort = ComPort
            miBaudRate = BaudRate
            moParity = Parity
            miDataBits = DataBits
            moStopBits = StopBits
            moHandshake = HandShaking

            Return Connect()
        End Function

        Public Overrides Sub Disconnect()
            Try
                ' The disconnected status is raised before Close. If Connect was never called,
                ' Close throws on Nothing and the error is only logged at debug level.
                MyBase.OnConnectionStatusChanged(False)
                moSerialPort.Close()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error disconnecting serial connection: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the given byte array to the output queue,
        '''     but does not break the string into many parts.
        ''' </summary>
        ''' <param name="Buffer">The data to send</param>
        '''  <param name="Size">The number of bytes to send</param>
        ''' <remarks></remarks>
        ''' 
        Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
            Try
                ' Both pending output and unread input are discarded before every write. Bytes
                ' received but not yet handled by Receive are therefore dropped, and only input
                ' arriving after this point reaches listeners.
                moSerialPort.DiscardOutBuffer()
                moSerialPort.DiscardInBuffer()
                ' Blocks for up to SERIAL_WRITE_TIMEOUT. A timeout or a closed port lands in the
                ' Catch below and returns False.
                moSerialPort.Write(Buffer, 0, Size)
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error sending data: {0}", ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs on the serial port's event thread, not the caller's, so OnDataRx listeners are
        ''' called from that thread.
        ''' </summary>
        Private Sub Receive(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
            Try
                ' Snapshot of the bytes waiting now. Bytes that arrive during the read raise
                ' another DataReceived event.
                Dim iReadLen As Integer = moSerialPort.BytesToRead
                If iReadLen > 0 Then
                    ' The only branch is Case Else, so every positive length is read the same way.
                    Select Case iReadLen
                        Case Else
                            ' Define a byte array to hold the amount of bytes matching the length of the incoming packet 
                            Dim abyData(iReadLen - 1) As Byte

                            ' Ask the SerialPort object to read bytes from the incoming byte array and store them in the bytes array, 
                            ' reading from position 0 to the length of the bytes received
                            moSerialPort.Read(abyData, 0, iReadLen)

                            ' Raise the event that a data packet has arrived
                            MyBase.OnDataRx(abyData, iReadLen)
                    End Select

                End If
            Catch ex As Exception
                ' Read errors are swallowed after logging, so no exception escapes to the serial
                ' port's event thread.
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error receiving data: {0}", ex.Message)
            End Try
        End Sub


        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The base class is disposed first, then the port is released if one was ever created.
            MyBase.Dispose(disposing)
            If disposing Then
                If Not (moSerialPort Is Nothing) Then moSerialPort.Dispose()
            End If

        End Sub

    End Class

    Public Class EthernetConnection
        Inherits ByteStreamIO

        ''' <summary>
        ''' Carries the receive buffer from one asynchronous receive to its callback.
        ''' </summary>
        Private NotInheritable Class ReceiveState
            ' Size of receive buffer.
            Public Const BufferSize As Integer = 8192

            ' Receive buffer.
            Public _buffer(BufferSize - 1) As Byte

            ' Client socket.
            Public _socket As Socket = Nothing
        End Class

        ''' <summary>
        ''' Timeout passed to Misc.SocketConnect for the connection attempt.
        ''' </summary>
        Private Const SocketConnect_Timeout As Integer = 1000

        ''' <summary>
        ''' Replaced by a new socket on every Connect call.
        ''' </summary>
        Private moSocket As Socket ' Our worker socket
        Private mstrIPAddress As String = Nothing
        Private miPort As Integer = 0

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal IPAddress As String, ByVal Port As Integer)
            MyBase.New()
            mstrIPAddress = IPAddress
            miPort = Port
        End Sub

        Public Overrides ReadOnly Property IsConnected() As Boolean
            Get
                If moSocket Is Nothing Then
                    Return False
                Else
                    ' Socket.Connected reflects the state as of the last socket operation, so a
                    ' silently dropped peer may still read as connected.
                    Return moSocket.Connected
                End If
            End Get
        End Property

        Public Property IPAddress() As String
            Get
                Return mstrIPAddress
            End Get
            Set(ByVal value As String)
                mstrIPAddress = value
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return miPort
            End Get
            Set(ByVal value As Integer)
                miPort = value
            End Set
        End Property

        Public ReadOnly Property RemoteEndPoint() As IPEndPoint
            Get
                If moSocket IsNot Nothing Then
                    ' Returns Nothing when the endpoint is not an IPEndPoint, as well as when no
                    ' socket exists.
                    Return TryCast(moSocket.RemoteEndPoint, IPEndPoint)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Overrides Function Connect() As Boolean
            If (String.IsNullOrEmpty(mstrIPAddress)) Then
                Throw New System.InvalidOperationException("IPAddress not defined.")
            ElseIf miPort = 0 Then
                Throw New System.InvalidOperationException("Port value not defined.")
            Else
                Try
                    ' IPv4 TCP socket, so mstrIPAddress is expected to be an IPv4 address or a
                    ' host that resolves to one.
                    moSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    If Misc.SocketConnect(moSocket, mstrIPAddress, miPort, SocketConnect_Timeout) Then
                        ' Create the state object.
                        Dim newState As New ReceiveState
                        ' The first receive is posted before the connected status is raised, so
                        ' OnDataRx may fire before listeners see the status change.
                        Dim asynchroResult As IAsyncResult = moSocket.BeginReceive(newState._buffer, 0, ReceiveState.BufferSize, 0, AddressOf BeginReceiveCallback, newState)

                        MyBase.OnConnectionStatusChanged(True)
                        Return True
                    Else
                        Return False
                    End If

                Catch ex As SocketException
                    ' Socket errors, such as a refused connection, return False without closing
                    ' the new socket.
                    AppLogger.LogMsg(LogLevel.ErrMsg, "Error connecting to device: {0}", ex.Message)
                    Return False
                Catch ex As Exception
                    ' Most likely the socket went completley disconnected..flush it
                    AppLogger.LogMsg(LogLevel.ErrMsg, "Error connecting to device: {0}", ex.Message)
                    ' Any other failure closes the socket so IsConnected reports False.
                    moSocket.Close()
                    Return False
                End Try

            End If

        End Function

        ''' <summary>
        ''' Stores the target in the fields so later parameterless Connect calls reuse it.
        ''' </summary>
        Public Overloads Function Connect(ByVal IPAddress As String, ByVal Port As Integer) As Boolean
            mstrIPAddress = IPAddress
            miPort = Port

            Return Connect()
        End Function

        Public Overrides Sub Disconnect()
            Try
                ' The status is raised first. If the socket was never created, Shutdown throws and
                ' the error is only logged at debug level.
                MyBase.OnConnectionStatusChanged(False)
                moSocket.Shutdown(SocketShutdown.Both)
                moSocket.Close()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error disconnecting from device: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the given byte array to the output queue,
        '''     but does not break the string into many parts.
        ''' </summary>
        ''' <param name="buffer">The data to send</param>
        ''' <param name="size">The number of bytes to send</param>
        ''' <remarks></remarks>
        ''' 
        Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
            Try
                Dim iRetVal As Integer = 0
                Dim bRetVal As Boolean = False
                ' Blocking send. The returned count is compared with Size: for example, with Size
                ' 10 and 7 bytes accepted, the result is False.
                iRetVal = moSocket.Send(Buffer, Size, SocketFlags.None)
                If iRetVal = Size Then
                    bRetVal = True
                Else
                    bRetVal = False
                End If

                Return bRetVal
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error sending data: {0}", ex.Message)
                Return False
            End Try
        End Function

        ' The callback used when a remote host sends us something
        ' Beginning reading musing our old friend Mr. Asynchroniseation
        Private Sub BeginReceiveCallback(ByVal ar As IAsyncResult)
            Try
                ' If the socket is no longer connected, no new receive is posted and the receive
                ' chain ends here.
                If moSocket.Connected Then
                    Dim so As ReceiveState = TryCast(ar.AsyncState, ReceiveState)

                    ' A read of zero bytes means the peer closed the connection. In that case no
                    ' data is raised, no further receive is posted and no status change is
                    ' signalled.
                    If (so IsNot Nothing) Then
                        ' Read data from the remote device
                        Dim bytesIn As Integer = moSocket.EndReceive(ar)

                        ' Data was read from the socket
                        If (bytesIn > 0) Then

                            ' The full 8192-byte buffer is passed along with the valid count. For
                            ' example, 120 bytes received means only indexes 0 to 119 hold data.
                            Me.OnDataRx(so._buffer, bytesIn)

                            ' Start a new asynchronous read into 'buffer'.  
                            so._buffer = New Byte(ReceiveState.BufferSize - 1) {}

                            ' A fresh buffer is allocated before the receive is re-armed, so an
                            ' array already handed to OnDataRx listeners is not overwritten by the
                            ' next read.
                            Dim asynchroResult As IAsyncResult = moSocket.BeginReceive(so._buffer, 0, ReceiveState.BufferSize, 0, AddressOf BeginReceiveCallback, so)

                        End If
                    End If
                End If
            Catch ex2 As Exception
                ' Exceptions, including EndReceive on a socket closed by Disconnect, end the
                ' receive chain after logging.
                AppLogger.LogMsg(LogLevel.DebugMsg, "Error receiving data: {0}", ex2.Message)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then
                If moSocket IsNot Nothing Then
                    ' Shutdown is attempted only while the socket reports connected, and Close
                    ' then always releases it.
                    If moSocket.Connected = True Then moSocket.Shutdown(SocketShutdown.Both)
                    moSocket.Close()
                End If

            End If

        End Sub

    End Class

End Namespace
