Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports RenleTro.Communications
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Windows.Forms

''' <summary>005_RenleTro: the base library's jobs, rules and error paths.</summary>
Public Class BaseLibraryTests

    ''' <summary>
    ''' Each message it is handed is kept as Level:text, formatted with String.Format, so tests can
    ''' count what passed this logger's level filter.
    ''' </summary>
    Private Class ListLogger
        Inherits Logger
        Public ReadOnly Lines As New List(Of String)
        Public Sub New(ByVal Level As LogLevel)
            MyBase.New(Level)
        End Sub
        Protected Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
            ' List(Of T) is not thread-safe, so adds are locked in case messages arrive from more
            ' than one thread.
            SyncLock Lines
                Lines.Add(Level.ToString() & ":" & String.Format(Fmt, Params))
            End SyncLock
            Return True
        End Function
    End Class

    ''' <summary>
    ''' AtInfo is added twice yet ends with two lines for three messages, not four, so AppLogger
    ''' keeps it once. ERR and non_critical_error pass an Info filter and CodeTrace does not, while
    ''' the Diagnostic logger takes all three. Both loggers are removed in Finally because AppLogger
    ''' is shared by the whole process.
    ''' </summary>
    <Fact>
    Public Sub AppLoggerFansOutAndEachLoggerFiltersByLevel()
        Dim AtInfo As New ListLogger(LogLevel.Info), AtTrace As New ListLogger(LogLevel.Diagnostic)
        AppLogger.Add(AtInfo)
        AppLogger.Add(AtTrace)
        AppLogger.Add(AtInfo)
        Try
            AppLogger.LogMsg(LogLevel.ERR, "e{0}", 1)
            AppLogger.LogMsg(LogLevel.non_critical_error, "w")
            AppLogger.LogMsg(LogLevel.CodeTrace, "t")
        Finally
            AppLogger.Remove(AtInfo)
            AppLogger.Remove(AtTrace)
        End Try
        Assert.Equal(2, AtInfo.Lines.Count)
        Assert.Equal(3, AtTrace.Lines.Count)
    End Sub

    ''' <summary>
    ''' The capacity is 2. With 1 and 2 queued, TryEnqueue fails at once, the timed TryEnqueue fails
    ''' after 50 ms and the timed Enqueue throws TimeoutException. Items leave in FIFO order; on an
    ''' empty queue the timed Dequeue throws while TryDequeue returns False.
    ''' </summary>
    <Fact>
    Public Sub BlockingQueueIsBoundedAndTimesOut()
        Dim Q As New BlockingQueue(Of Integer)(2)
        Q.Enqueue(1)
        Assert.True(Q.TryEnqueue(2))
        Assert.False(Q.TryEnqueue(3))
        Assert.False(Q.TryEnqueue(3, 50))
        Assert.Throws(Of TimeoutException)(Sub() Q.Enqueue(3, 50))
        Assert.Equal(1, Q.Dequeue())
        Assert.Equal(2, Q.Dequeue(100))
        Assert.Throws(Of TimeoutException)(Function() Q.Dequeue(50))
        Dim Item As Integer
        Assert.False(Q.TryDequeue(Item, 50))
        ' A waiting consumer is woken by a producer on another thread.
        Dim Producer As New System.Threading.Thread(Sub()
                                                        System.Threading.Thread.Sleep(100)
                                                        Q.Enqueue(7)
                                                    End Sub)
        Producer.Start()
        Assert.Equal(7, Q.Dequeue(5000))
    End Sub

    <Fact>
    Public Sub BitSetSetFlipAndCountKeepToTheSize()
        ' Set() fills exactly the declared size: 8 bits give FF, and 96 and 12 bits count 96 and
        ' 12, so a size that is not a whole number of bytes still counts just its own bits.
        Dim Eight As New BitSet(8)
        Eight.Set()
        Assert.Equal("FF", Eight.GetHexString())
        Dim Wide As New BitSet(96)
        Wide.Set()
        Assert.Equal(96, Wide.Count)
        Dim Twelve As New BitSet(12)
        Twelve.Set()
        Assert.Equal(12, Twelve.Count)
        Dim Sixteen As New BitSet(16)
        Sixteen.Flip()
        Assert.Equal("FFFF", Sixteen.GetHexString())
        Sixteen.Flip(0)
        Assert.Equal(0, Sixteen.Test(0))
        ' Bit 5 was 1 after Flip() and reads 0 afterward, so SetBits writes the bits of 5 (binary
        ' 101) over the range rather than OR-ing them in; bit 4 takes a 1.
        Sixteen.SetBits(5UL, 6, 4)
        Assert.Equal(1, Sixteen.Test(4))
        Assert.Equal(0, Sixteen.Test(5))
        ' For size 16 the valid indexes are 0 to 15.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() Sixteen.Set(16))
        ' A shift of 24, wider than the 16 bits, moves every bit out in either direction and
        ' leaves 0000.
        Sixteen.LeftShift(24)
        Assert.Equal("0000", Sixteen.GetHexString())
        Sixteen.Set()
        Sixteen.RightShift(24)
        Assert.Equal("0000", Sixteen.GetHexString())
    End Sub

    <Fact>
    Public Sub ByteReaderAndWriterKeepTheirByteOrder()
        ' The parameterless ByteWriter writes the least significant byte first, so &H1234 becomes
        ' 34 12 and &H1020304 becomes 04 03 02 01; ByteWriter(False) gives the reverse order.
        Dim Little As New ByteWriter()
        Little.Write(CUShort(&H1234))
        Little.Write(&H1020304UI)
        Assert.Equal(New Byte() {&H34, &H12, 4, 3, 2, 1}, Little.Data)
        Dim Big As New ByteWriter(False)
        Big.Write(CUShort(&H1234))
        Big.Write(&H1020304UI)
        Assert.Equal(New Byte() {&H12, &H34, 1, 2, 3, 4}, Big.Data)
        ' A reader built with False reads the big-endian bytes back, and after 2 + 4 bytes
        ' EndOfData is True.
        Dim Reader As New ByteReader(Big.Data, False)
        Assert.Equal(CUShort(&H1234), Reader.ReadUInt16())
        Assert.Equal(&H1020304UI, Reader.ReadUInt32())
        Assert.True(Reader.EndOfData)
        Dim LittleReader As New ByteReader(Little.Data)
        ' PeekUInt16 does not advance, so the array read that follows still starts at &H1234.
        Assert.Equal(CUShort(&H1234), LittleReader.PeekUInt16())
        Assert.Equal(CUShort(&H1234), LittleReader.ReadUInt16Array(1)(0))
    End Sub

    Public Class Sample
        Public Name As String
        Public Count As Integer
    End Class

    <Fact>
    Public Sub XmlHelperRoundTrips()
        ' The < in Name has to be escaped in the XML and restored on the way back, and the
        ' declaration names utf-8.
        Dim Xml As String = XmlSerialize(New Sample With {.Name = "a<b", .Count = 3})
        Assert.Contains("utf-8", Xml)
        Dim Back As Sample = XmlDeserialize(Of Sample)(Xml)
        Assert.Equal("a<b", Back.Name)
        Assert.Equal(3, Back.Count)
    End Sub

    <Fact>
    Public Sub FormValidatorRulesOnTextBoxes()
        Dim Validator As New FormValidator()
        Dim UInt As New TextBox(), Ip As New TextBox()
        Validator.AddUInteger(UInt, "0", 0UI, UInteger.MaxValue)
        Validator.AddIPAddress(Ip, "127.0.0.1")
        Dim Signed As New TextBox(), Unsigned As New TextBox()
        Validator.AddLong(Signed, -5L, -10L, 10L)
        Validator.AddULong(Unsigned, 0UL, 0UL, ULong.MaxValue)
        ' Signed has been given no text by the test and still checks as valid.
        Assert.True(Validator.IsControlValid(Signed))
        ' ULong.MaxValue itself is accepted.
        Unsigned.Text = "18446744073709551615"
        Assert.True(Validator.IsControlValid(Unsigned))
        ' The limits span all of UInteger, so parsing alone decides: 4294967295
        ' (UInteger.MaxValue) passes even with leading zeros, while one past it, 99999999999, a
        ' sign or a letter fails.
        Dim Cases As New Dictionary(Of String, Boolean) From {
            {"4294967295", True}, {"0004294967295", True}, {"4294967296", False}, {"99999999999", False}, {"-1", False}, {"12a", False}}
        For Each C In Cases
            UInt.Text = C.Key
            Assert.True(C.Value = Validator.IsControlValid(UInt), C.Key)
        Next
        ' Dotted IPv4 needs exactly four parts from 0 to 255 and allows leading zeros. IPv6 is
        ' accepted in full, compressed, loopback and IPv4-mapped forms, but not with non-hex
        ' digits.
        Dim IpCases As New Dictionary(Of String, Boolean) From {
            {"192.168.010.001", True}, {"1.2.3", False}, {"1.2.3.256", False}, {"fe80::0001", True},
            {"2001:db8:0:0:0:0:0:1", True}, {"::1", True}, {"::ffff:10.0.0.1", True}, {"1.2.3.4.5", False}, {"gg::1", False}}
        For Each C In IpCases
            Ip.Text = C.Key
            Assert.True(C.Value = Validator.IsControlValid(Ip), C.Key)
        Next
    End Sub

    <Fact>
    Public Sub EthernetConnectionSendsAndReceivesOnLoopback()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Lines As New BlockingQueue(Of String)(10)
        Dim Changes As New List(Of Boolean)
        Using Conn As New EthernetConnection("127.0.0.1", Port)
            Conn.LineDelimiter = vbLf
            ' With LineDelimiter set to vbLf, LineRx hands over each line without its delimiter,
            ' as pong shows; the BlockingQueue lets the test wait up to 5 s for it.
            AddHandler Conn.LineRx, Sub(Sender, Line) Lines.Enqueue(Line)
            AddHandler Conn.ConnectionStatusChanged, Sub(Sender, IsConnected) Changes.Add(IsConnected)
            Assert.True(Conn.Connect())
            Using Peer As TcpClient = Listener.AcceptTcpClient()
                Assert.True(Conn.Send("ping" & vbLf))
                Dim Buf(4) As Byte
                Dim Got As Integer = 0
                ' A TCP read may return fewer bytes than asked, so reading goes on until all 5
                ' bytes of ping plus LF are in.
                While Got < 5
                    Got += Peer.GetStream().Read(Buf, Got, 5 - Got)
                End While
                Assert.Equal("ping" & vbLf, System.Text.Encoding.UTF8.GetString(Buf))
                Peer.GetStream().Write(System.Text.Encoding.UTF8.GetBytes("pong" & vbLf), 0, 5)
                Assert.Equal("pong", Lines.Dequeue(5000))
            End Using
            Conn.Disconnect()
        End Using
        ' Connect and Disconnect each raise one status change, and the Dispose after Disconnect
        ' raises none.
        Assert.Equal({True, False}, Changes)
        Listener.Stop()
        ' Nothing listens on the port any more: the timed connect fails and closes the socket.
        Dim Sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Assert.False(SocketConnect(Sock, "127.0.0.1", Port, 500))
        ' StringSplit keeps the empty field between two commas, giving three parts.
        Assert.Equal(New String() {"a", "", "b"}, StringSplit("a,,b", ","))
    End Sub

    ''' <summary>
    ''' Adds nothing to SqlCeConnectionManager, so the test runs the base class's own members.
    ''' </summary>
    Private Class TestDatabase
        Inherits SqlCeConnectionManager
    End Class

    ''' <summary>
    ''' A new GUID-named file under the temp folder gives each call its own database.
    ''' </summary>
    Private Shared Function NewDatabasePath() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
    End Function

    <Fact>
    Public Sub SqlCeConnectionManagerRunsOnTheStandIn()
        Dim File As String = NewDatabasePath()
        Dim Db As New TestDatabase()
        Db.OpenDatabase("Data Source=" & File)
        Assert.True(Db.IsOpen)
        ' The result is -1 before any insert; after two inserts into the IDENTITY(1,1) column the
        ' last identity is 2.
        Assert.Equal(-1, Db.GetLastIdentity())
        Db.ExecuteNonQuery("CREATE TABLE Item (Id int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(20), Made datetime)")
        Db.ExecuteNonQuery("INSERT INTO Item (Name, Made) VALUES ('a', GETDATE())")
        ' With a prepared command, ExecuteNonQuery returns the rows affected, 1 here.
        Assert.Equal(1, Db.ExecuteNonQuery(Cmd_For(Db, "b"), "INSERT INTO Item (Name, Made) VALUES (@Name, GETDATE())"))
        Assert.Equal(2, Db.GetLastIdentity())
        Assert.Equal(2, Db.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
        Assert.Equal("b", Db.ExecuteSingleItemQuery("SELECT TOP 1 Name FROM Item ORDER BY Id DESC"))
        Dim Reader = Db.ExecuteQuery("SELECT Made FROM Item")
        Assert.True(Reader.Read())
        ' GETDATE() stored the insert time, so Made must lie within 5 minutes of now.
        Assert.True(Math.Abs((CDate(Reader(0)) - Date.Now).TotalMinutes) < 5)
        Reader.Close()
        ' An error is logged, not thrown.
        Assert.Equal(0, Db.ExecuteNonQuery("INSERT INTO Missing VALUES (1)"))

        ' Busy: another connection holds the write lock; the retry waits it out.
        Dim Holder As New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & File)
        ' Holder's open transaction keeps its inserted row locked until the thread commits it
        ' after 150 ms, and the manager's insert must wait that out and still return 1.
        Holder.Open()
        Dim Trans = Holder.BeginTransaction()
        Dim Lock = Holder.CreateCommand()
        Lock.Transaction = Trans
        Lock.CommandText = "INSERT INTO Item (Name) VALUES ('lock')"
        Lock.ExecuteNonQuery()
        Dim Release As New System.Threading.Thread(Sub()
                                                       System.Threading.Thread.Sleep(150)
                                                       Trans.Commit()
                                                   End Sub)
        Release.Start()
        Assert.Equal(1, Db.ExecuteNonQuery("INSERT INTO Item (Name) VALUES ('after')"))
        Release.Join()
        Holder.Close()
        ' Rows a, b, lock and after make four.
        Assert.Equal(4, Db.ExecuteCountQuery("SELECT COUNT(*) FROM Item"))
        Db.CloseDatabase()
        Assert.False(Db.IsOpen)
    End Sub

    ''' <summary>
    ''' Reads the manager's private mSqlConnection by reflection, so the parameterized insert runs
    ''' on the connection the manager itself holds.
    ''' </summary>
    Private Shared Function Cmd_For(ByVal Db As TestDatabase, ByVal Name As String) As System.Data.SqlServerCe.SqlCeCommand
        Dim Cmd As New System.Data.SqlServerCe.SqlCeCommand()
        Dim Field As Reflection.FieldInfo = GetType(SqlCeConnectionManager).GetField("mSqlConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Cmd.Connection = CType(Field.GetValue(Db), System.Data.SqlServerCe.SqlCeConnection)
        Cmd.Parameters.Add(SqlCeConnectionManager.AsSqlParameter("@Name", "b", 20, False))
        Return Cmd
    End Function

    <Fact>
    Public Sub CopyTableReplacesTheDestinationRows()
        Dim Source As New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & NewDatabasePath())
        Dim Destination As New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & NewDatabasePath())
        ' Both databases get an identical Part table.
        For Each Conn In {Source, Destination}
            Conn.Open()
            Dim Cmd = Conn.CreateCommand()
            Cmd.CommandText = "CREATE TABLE Part (Nbr nvarchar(20), Qty int, Made datetime)"
            Cmd.ExecuteNonQuery()
            Conn.Close()
        Next
        Source.Open()
        Dim Fill = Source.CreateCommand()
        ' The old date comes first, before any row has set the parameter's type.
        Fill.CommandText = "INSERT INTO Part VALUES ('B''2', NULL, '1900-01-01 00:00:00'); INSERT INTO Part VALUES ('A1', 2, '2020-01-02 03:04:05')"
        Fill.ExecuteNonQuery()
        ' CopyTable closes the source even though the test opened it. A second copy still leaves
        ' two rows, so the destination's rows are replaced rather than added to.
        Assert.True(CopyTable(Source, Destination, "Part"))
        Assert.Equal(ConnectionState.Closed, Source.State)
        Assert.True(CopyTable(Source, Destination, "Part"))
        Destination.Open()
        Dim Check = Destination.CreateCommand()
        Check.CommandText = "SELECT Nbr, Qty, Made FROM Part ORDER BY Nbr"
        Dim Rows = Check.ExecuteReader()
        ' Ordered by Nbr, A1 comes before B'2.
        Assert.True(Rows.Read())
        Assert.Equal("A1", Rows(0))
        Assert.Equal(2L, Convert.ToInt64(Rows(1)))
        Assert.True(Rows.Read())
        ' The doubled quote in the SQL literal is stored as one, and the NULL Qty is copied as
        ' NULL.
        Assert.Equal("B'2", Rows(0))
        Assert.True(Rows.IsDBNull(1))
        ' A date before 1901 is copied as NULL.
        Assert.True(Rows.IsDBNull(2))
        Assert.False(Rows.Read())
        Rows.Close()
        Destination.Close()
        ' A missing destination table fails and rolls back.
        Assert.False(CopyTable(Source, "SELECT * FROM Part", Destination, "Nowhere"))
    End Sub
End Class
