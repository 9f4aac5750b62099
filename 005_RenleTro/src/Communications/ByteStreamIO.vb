' Abstract base for a byte-stream transport. Subclasses supply Connect, Disconnect, IsConnected
' and the byte-level Send, and call OnDataRx and OnConnectionStatusChanged to raise events.
' OnDataRx raises DataRx, then, if LineDelimiter is set, splits the data into lines and raises
' LineRx once for each complete line. Incomplete text is carried across calls in PartialLine.
Imports RenleTro.Logger

Namespace Communications
Public MustInherit Class ByteStreamIO
    Implements IDisposable

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal Sender As ByteStreamIO, ByVal IsConnected As Boolean)
    Public Delegate Sub DataRxDelegate(ByVal Sender As ByteStreamIO, ByVal Data As Byte(), ByVal Count As Integer)
    Public Delegate Sub LineRxDelegate(ByVal Sender As ByteStreamIO, ByVal Line As String)

    Public Sub New()
    End Sub

    'Connection
    Public MustOverride Function Connect() As Boolean
    Public MustOverride Sub Disconnect()
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    'Data Tx/Rx
    Public MustOverride Function Send(ByVal Buffer As Byte(), ByVal Size As Integer) As Boolean
    Public Event DataRx As DataRxDelegate
    Public Event LineRx As LineRxDelegate

    Public MustOverride ReadOnly Property IsConnected As Boolean

    ''' <summary>
    ''' Nothing turns line splitting off, so only DataRx is raised.
    ''' </summary>
    Protected mLineDelimiter As String = Nothing

    Public Property LineDelimiter As String
        Get
            Return mLineDelimiter
        End Get
        Set(value As String)
            mLineDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' The text is encoded as UTF-8, so the size sent is the byte count, which can exceed the
    ''' character count.
    ''' </summary>
    Public Overridable Function Send(ByVal Text As String) As Boolean
        Dim Buf As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
        Return Send(Buf, Buf.Length)
    End Function

    Public Overridable Function Send(ByVal Buffer As Byte()) As Boolean
        Return Send(Buffer, Buffer.Length)
    End Function

    Protected Overridable Sub OnConnectionStatusChanged(ByVal IsConnected As Boolean)
        RaiseEvent ConnectionStatusChanged(Me, IsConnected)
    End Sub

    Protected Overridable Sub OnDataRx(ByVal Data As Byte(), ByVal Count As Integer)
        RaiseEvent DataRx(Me, Data, Count)
        ' Splitting runs after the DataRx subscribers have returned, on the same buffer.
        If (mLineDelimiter IsNot Nothing) Then LineRxHandler(Data, Count, mLineDelimiter)
    End Sub

    Protected Overridable Sub OnLineRx(ByVal Line As String)
        RaiseEvent LineRx(Me, Line)
    End Sub

    ''' <summary>
    ''' Holds the text after the last delimiter and is put in front of the next buffer.
    ''' </summary>
    Protected PartialLine As String = ""

    Private Sub LineRxHandler(ByVal Buffer As Byte(), ByVal Count As Integer, ByVal Delimiter As String)

        Try
            ' Received bytes are decoded as ASCII. For example, with PartialLine "AB" and buffer
            ' "C|D", Lines is "ABC|D".
            Dim Lines As String = PartialLine + System.Text.Encoding.ASCII.GetString(Buffer, 0, Count)
            If (Lines Is Nothing) Then Exit Sub
            If (Lines.Length <= 0) Then Exit Sub

            Dim Parts As String() = Misc.StringSplit(Lines, Delimiter)
            If (Parts.Length <= 0) Then Exit Sub
            ' A single part means no delimiter was found, so the whole text waits and grows until
            ' one arrives.
            If (Parts.Length = 1) Then
                'No complete lines, queue remaining and exit
                PartialLine = Parts(0)
                Exit Sub
            End If

            ' The last part is kept as the new partial line and the array is trimmed to complete
            ' lines only.
            PartialLine = Parts(Parts.Length - 1)
            ReDim Preserve Parts(Parts.Length - 2)

            ' A failing subscriber must not stop the remaining lines from being raised. Its
            ' failure is logged, not passed on: the receive loops that call this stop receiving
            ' when an exception reaches them.
            For Each Part As String In Parts
                Try
                    OnLineRx(Part)
                Catch PartEx As Exception
                    AppLogger.LogMsg(LogLevel.DebugMsg, "Error receiving line: {0}", PartEx.Message)
                End Try
            Next

        Catch ex As Exception

        End Try

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The base holds nothing to release. Subclasses override this.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
