Imports System
Imports System.Net
Imports System.Net.Sockets


Namespace Communications
  Public Module Misc

    ''' <summary>Connects a socket with a timeout.</summary>
    ''' <param name="NewSocket">The socket that will be connected.</param>
    ''' <param name="RemoteEP">The end point to which the socket will be connected.</param>
    ''' <param name="Timeout_ms">The connection timeout, in milliseconds.</param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>NewSocket is closed if any error occurs during the connection attempt.</remarks>
    Public Function SocketConnect(ByRef NewSocket As Socket, _
                         ByVal RemoteEP As EndPoint, _
                         Optional ByVal Timeout_ms As Integer = 1000 _
                         ) As Boolean
      Dim Result As Boolean = False

      Dim AsyncConnect As IAsyncResult = NewSocket.BeginConnect(RemoteEP, Nothing, Nothing)
      If (AsyncConnect IsNot Nothing) Then
        ' This waits at most Timeout_ms, 1000 by default, before giving up and closing the socket.
        Dim ConnectSuccess As Boolean = AsyncConnect.AsyncWaitHandle.WaitOne(Timeout_ms, False)
        ' WaitOne returning True only means the attempt finished. Connected tells success apart
        ' from a refused or failed attempt, and EndConnect is called only on success.
        If (ConnectSuccess And NewSocket.Connected) Then
          NewSocket.EndConnect(AsyncConnect)
          Result = True
        Else
          NewSocket.Close()
        End If
      Else
        NewSocket.Close()
      End If

      Return Result
    End Function


    ''' <summary>Connects a socket with a timeout.</summary>
    ''' <param name="NewSocket">The socket that will be connected.</param>
    ''' <param name="Address">The IP address to which the socket will be connected.</param>
    ''' <param name="Port">The port on which the socket will be connected.</param>
    ''' <param name="Timeout_ms">The connection timeout, in milliseconds.</param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>NewSocket is closed if any error occurs during the connection attempt.</remarks>
    Public Function SocketConnect(ByRef NewSocket As Socket, _
                         ByVal Address As IPAddress, _
                         ByVal Port As Integer, _
                         Optional ByVal Timeout_ms As Integer = 1000 _
                         ) As Boolean

      Return SocketConnect(NewSocket, New IPEndPoint(Address, Port), Timeout_ms)

    End Function


    ''' <summary>Connects a socket with a timeout.</summary>
    ''' <param name="NewSocket">The socket that will be connected.</param>
    ''' <param name="Host">The name or IP address of the remote host to which the socket will be connected.</param>
    ''' <param name="Port">The port on which the socket will be connected.</param>
    ''' <param name="Timeout_ms">The connection timeout, in milliseconds.</param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>NewSocket is closed if any error occurs during the connection attempt.</remarks>
    Public Function SocketConnect(ByRef NewSocket As Socket, _
                         ByVal Host As String, _
                         ByVal Port As Integer, _
                         Optional Timeout_ms As Integer = 1000 _
                         ) As Boolean

      'Check to see if we have a valid IP
      Dim tryIP As IPAddress = Nothing
      Try
        ' Parse throws on anything that isn't an address literal. Swallowing that lets host names
        ' fall through to the DNS lookup.
        tryIP = IPAddress.Parse(Host)
      Catch ex As Exception
      End Try

      If tryIP Is Nothing Then
        'No valid IP; assume Host is a name
        Dim EntryList As IPAddress() = Nothing
        Try
          EntryList = Dns.GetHostEntry(Host).AddressList
        Catch ex As Exception
        End Try
        ' Only the first resolved address is tried. A failed lookup leaves tryIP as Nothing,
        ' so False is returned.
        If (EntryList IsNot Nothing) AndAlso (EntryList.Length > 0) Then
          tryIP = EntryList(0)
        End If
      End If

      If tryIP Is Nothing Then
        ' On this path NewSocket is closed.
        NewSocket.Close()
        Return False
      Else
        'Connect to the IP address with the given port
        Return SocketConnect(NewSocket, tryIP, Port, Timeout_ms)
      End If

    End Function


    ''' <summary>Configures the Tcp Keep-Alive parameters.</summary>
    ''' <param name="Sock">The Tcp socket.</param>
    ''' <param name="Timeout_ms">Milliseconds of idle time before the sending the first Keep-Alive packet. 
    '''                          Set to 0 to disable Keep-Alive.</param>
    ''' <param name="Interval_ms">Milliseconds between successive keep-alive packets.</param>
    ''' <remarks>
    '''   Keep-Alive defaults in OS:
    '''     Win2k/XP/2003 = 2hrs / 45sec
    '''</remarks>
    Public Sub SetKeepAlive(ByVal Sock As Socket, ByVal Timeout_ms As UInteger, ByVal Interval_ms As UInteger)
      Dim OptionCode As Integer = -1744830460

      'Prepare the option data
      Dim OptionInValue(0 To (3 * 4) - 1) As Byte
      Dim Kalive As UInteger

      ' Keep-alive is turned off only when both values are zero. A zero timeout with a nonzero
      ' interval still writes 1.
      If (Timeout_ms = 0) And (Interval_ms = 0) Then
        Kalive = 0
      Else
        Kalive = 1
      End If

      ' The buffer holds three 4-byte values in machine byte order: on/off flag, idle time,
      ' interval. For example, 5000/1000 gives bytes 0-3 = 1, 4-7 = 5000, 8-11 = 1000.
      Array.Copy(BitConverter.GetBytes(Kalive), 0, OptionInValue, 0, 4)
      Array.Copy(BitConverter.GetBytes(Timeout_ms), 0, OptionInValue, 4, 4)
      Array.Copy(BitConverter.GetBytes(Interval_ms), 0, OptionInValue, 8, 4)

      'Prepare the option results
      Dim OptionOutValue(0 To 3) As Byte

      'Set the option
      Sock.IOControl(OptionCode, OptionInValue, OptionOutValue)

    End Sub

    ''' <summary>
    ''' Splits on the whole separator string and keeps empty pieces. For example, "a,,b" on ","
    ''' gives {"a","","b"} and "a," gives {"a",""}. A null or empty input returns Nothing, not an
    ''' empty array.
    ''' </summary>
    Public Function StringSplit(ByVal thisString As String, _
                                ByVal separator As String) As String()
      'Return Nothing if the given string is nothing or empty
      If (String.IsNullOrEmpty(thisString)) Then Return Nothing

      'Return an array containing thisString if the separator is empty
      If (String.IsNullOrEmpty(separator)) Then
        Dim ResultOnly(0 To 0) As String
        ResultOnly(0) = thisString
        Return ResultOnly
      End If

      Dim Result As New List(Of String)
      Dim StartPtr As Integer
      Dim LastPtr As Integer
      Dim SeparatorPtr As Integer

      StartPtr = 0
      SeparatorPtr = thisString.IndexOf(separator, StartPtr)

      While SeparatorPtr <> -1
        LastPtr = SeparatorPtr - StartPtr
        Result.Add(thisString.Substring(StartPtr, LastPtr))
        ' Skipping the full separator means overlapping matches are not split twice. For example,
        ' "aaa" on "aa" gives {"","a"}.
        StartPtr = SeparatorPtr + separator.Length
        SeparatorPtr = thisString.IndexOf(separator, StartPtr)
      End While

      LastPtr = thisString.Length - StartPtr

      Result.Add(thisString.Substring(StartPtr, LastPtr))

      Dim ResultArray(0 To Result.Count - 1) As String

      For i As Integer = 0 To Result.Count - 1
        ResultArray(i) = Result(i).ToString
      Next
      Return ResultArray

    End Function


  End Module

  Public Class PortSorter
    Implements IComparer

    ''' <summary>
    ''' This matches only upper-case COM1 to COM999 with nothing before or after the name.
    ''' </summary>
    Private Const portPatternChk As String = "\ACOM[0-9]{1,3}\Z"

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

      'Convert both values to strings
      Dim stringX As String = CType(x, String)
      Dim stringY As String = CType(y, String)

      'Make sure that both string match the pattern for a standard port name.
      '  If not, treat them as equal.
      If (Not Text.RegularExpressions.Regex.IsMatch(stringX, portPatternChk)) Then Return 0
      If (Not Text.RegularExpressions.Regex.IsMatch(stringY, portPatternChk)) Then Return 0

      'Port numbers follow the COM prefix
      Dim pNumX As Integer = CType(stringX.Substring(3), Integer)
      Dim pNumY As Integer = CType(stringY.Substring(3), Integer)

      'Compare the port numbers
      Return pNumX.CompareTo(pNumY)
    End Function

  End Class

End Namespace
