' Connects to a reader over a byte stream, either Ethernet or serial, sends encoded messages and
' turns received bytes back into messages. Each received chunk is joined to bytes left from
' earlier chunks and parsed one message at a time, and each message is raised through
' OnMsgReceived. An incomplete tail is kept for the next chunk. Connect must run before TxCommand,
' and the connect helpers call Disconnect first.
Imports System
Imports System.IO.Ports
Imports RenleTro.Communications
Imports RenleTro.Utility
Imports RenleTro.Logger

Namespace LLRP
Public Class Protocol
	''' <summary>The range LLRPComm's message IDs run through before wrapping.</summary>
	Public Const MsgIdMin As UInt32 = 1UI
	Public Const MsgIdMax As UInt32 = UInt32.MaxValue
	Public Delegate Sub OnMsgReceivedDelegate(ByVal RxFrame As Message)

	Public Event OnMsgReceived As OnMsgReceivedDelegate


	Private mConnector As ByteStreamIO
	''' <summary>
	''' Holds received bytes that do not yet form a whole message. It starts empty so the first
	''' concatenation works.
	''' </summary>
	Private mUnparsed() As Byte = New Byte(-1) {}

	Public ReadOnly Property IsConnected() As Boolean
		Get
			If (mConnector Is Nothing) Then
				Return False
			Else
				Return mConnector.IsConnected
			End If

		End Get
	End Property

	Public Sub Connect(ByVal Connector As ByteStreamIO)
		' Drops bytes left over from an earlier link so they cannot corrupt parsing of the new
		' stream.
		mUnparsed = New Byte(-1) {}
		mConnector = Connector
		AddHandler mConnector.DataRx, AddressOf OnDataRx
		If Not Connector.IsConnected Then
			Connector.Connect()
		End If

	End Sub

	Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = 5048)
		Disconnect()
		Dim e As New EthernetConnection(IPAddress, Port)
		Connect(e)
	End Sub

	Public Sub ConnectSerial(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 57600, _
							 Optional ByVal Parity As Parity = Parity.None, Optional ByVal DataBits As Integer = 8, _
							 Optional ByVal StopBits As StopBits = StopBits.One)
		Disconnect()

		Dim s As New SerialConnection(ComPort, BaudRate, Parity, DataBits, StopBits)
		Connect(s)
	End Sub

	Public Sub Disconnect()
		If Not mConnector Is Nothing Then
			RemoveHandler mConnector.DataRx, AddressOf OnDataRx
			If mConnector.IsConnected Then
				mConnector.Disconnect()
			End If
		End If
	End Sub

	''' <summary>Send a message to the connected reader.</summary>
	Public Function TxCommand(ByVal Frame As Message) As Boolean

		Try
			LogDebug("Tx ", Frame)
			Dim TxBuf() As Byte = Frame.Encode
			Return mConnector.Send(TxBuf, TxBuf.Length)
		Catch ex As Exception
			' Any failure, including a call made before Connect while mConnector is Nothing, is
			' reported as False instead of being thrown.
			Return False
		End Try

	End Function

	Private Sub OnDataRx(ByVal conn As ByteStreamIO, ByVal Data() As Byte, ByVal DataLen As Integer)
		Try
			Dim br As New BinaryReader(ArrayEx.Concat(mUnparsed, mUnparsed.Length, Data, DataLen))
			Dim DataPos As Long = 0
			Do While Not br.EndOfData
				DataPos = br.Position

				Dim Frame As Message = Nothing
				Try
					Frame = MessageFactory.Parse(br)
				Catch ex As Exception
					' A failed parse is treated as a partial message, and rewinding keeps its
					' bytes unread so they are saved for the next chunk.
					br.Position = DataPos
				End Try
				If Frame Is Nothing Then Exit Do

				LogDebug("Rx ", Frame)

				RaiseEvent OnMsgReceived(Frame)
			Loop

			mUnparsed = br.ReadByteArray(CUInt(br.BytesRemaining))

		Catch ex As Exception
			' If reading itself fails, the old leftover and this whole chunk are kept so no bytes
			' are lost.
			mUnparsed = ArrayEx.Concat(mUnparsed, mUnparsed.Length, Data, DataLen)
			AppLogger.LogMsg(LogLevel.Warning, "FrameParseFailed", ex)
		End Try

	End Sub

	Private Shared Sub LogDebug(ByVal Text As String, ByVal Frame As Message)
	End Sub
End Class
End Namespace
