Imports System.IO
Imports GalaxyTRACKHost
Imports RenleTro.GalaxyTRACK.AIM

''' <summary>HostControl's jobs against the stand-in GalaxyTRACK host, started on free ports.</summary>
Public Class HostTests

    ''' <summary>A host stand-in on free ports with its own database file and log.</summary>
    Public Class TestHost
        Implements IDisposable
        ''' <summary>
        ''' Both ports come from the shared FreePort counter, so hosts in the same process never get
        ''' the same port.
        ''' </summary>
        Public ReadOnly HttpPort As Integer = GalaxyTRACKAIMTests.FreePort()
        Public ReadOnly SqlPort As Integer = GalaxyTRACKAIMTests.FreePort()
        ''' <summary>
        ''' A GUID-named file per instance keeps each host's database apart from every other.
        ''' </summary>
        Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Public ReadOnly Log As New StringWriter()
        Private mServer As HostServer

        ''' <summary>
        ''' Passing False delays the server. A test can then run HostControl while no host is
        ''' listening and call Start later.
        ''' </summary>
        Public Sub New(Optional ByVal Started As Boolean = True)
            If Started Then Start()
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                ' Points at the host's SQL port on loopback, with the catalog name and credentials
                ' given to the control.
                Return "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=AIM_GalaxyTRACK;User Id=appuser;Password=appuser"
            End Get
        End Property

        Public Sub Start()
            mServer = New HostServer(DbFile, HttpPort, SqlPort, Log)
        End Sub

        ''' <summary>Puts the program's settings file in place, pointed at this host's ports.</summary>
        Public Sub PlaceSettings()
            ' Rewrites two endpoints in the shipped settings text: HostPort 14221 becomes
            ' HttpPort, and the SQL port 1433 becomes SqlPort. Replace matches literally, so text
            ' spelled any other way is left as shipped.
            FormDriver.PlaceSettings(Function(Text) Text.Replace("<HostPort>14221<", "<HostPort>" & HttpPort & "<").Replace("127.0.0.1,1433;", "127.0.0.1," & SqlPort & ";"))
        End Sub

        Public Function LogText() As String
            ' Reads the log under a lock on the writer itself.
            SyncLock Log
                Return Log.ToString()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' mServer is only set by Start, so a host built with Started:=False and never started
            ' has nothing to dispose.
            If mServer IsNot Nothing Then mServer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Checks the condition before each 50 ms sleep and once more at the end, so a condition that
    ''' turns true right at the timeout still counts. The default wait is 20 seconds.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal TimeoutMs As Integer = 20000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        While Not Condition() AndAlso Watch.ElapsedMilliseconds < TimeoutMs
            Threading.Thread.Sleep(50)
        End While
        Return Condition()
    End Function

    Private Shared Function Observation(ByVal Tag As String) As TagObservation
        ' A read-untagged observation at station "2"; only the tag text differs between calls.
        Return New TagObservation(Date.Now, Tag, "2", 1, 1, TagObservation.ObservationType.ReadUntaggedDataTag)
    End Function

    <Fact>
    Public Sub LogOnStatusObservationAndLogOffReachTheHost()
        Using Host As New TestHost()
            Dim Control As New HostControl("127.0.0.1", Host.HttpPort)
            Dim Online As Boolean = False
            ' The handler keeps the latest status the control raises, and WaitFor polls it from
            ' the test thread.
            AddHandler Control.ConnectionStatusChanged, Sub(s, IsConnected) Online = IsConnected
            Control.Start()
            Assert.True(WaitFor(Function() Online))
            ' The station is enabled and running with its reader offline; the host log line
            ' checked below must show exactly these three values.
            Control.SetStationStatus(True, True, False)
            Assert.True(Control.LogTagObservation(Observation("4108.AAAA")))
            Assert.True(WaitFor(Function() Host.LogText().Contains("Tag=4108.AAAA")))
            Assert.True(WaitFor(Function() Host.LogText().Contains("IsEnabled=True IsRunning=True ReaderOnLine=False")))
            ' The uptime is sent as a duration with zero days, hours and minutes and with seconds
            ' to three decimals. That pattern holds while the control has run for under a minute.
            Assert.Matches("UpTime=P0DT0H0M\d+\.\d{3}S", Host.LogText())
            ' Shutdown must log the station off, so StationLogOn and StationLogOff both appear in
            ' the log after it.
            Assert.True(Control.ShutdownWithWait(10000))
            Assert.Contains("StationLogOn", Host.LogText())
            Assert.Contains("StationLogOff", Host.LogText())
        End Using
    End Sub

    <Fact>
    Public Sub ObservationsWaitInTheStoreWhileTheHostIsDownAndGoOutOldestFirst()
        ' The host is built but not started, so nothing listens on its port and every send fails.
        Using Host As New TestHost(Started:=False)
            Dim Control As New HostControl("127.0.0.1", Host.HttpPort)
            Dim Stored As Integer = -1, Sent As Integer = -1
            AddHandler Control.TagObservationStored, Sub(s, Count) Stored = Count
            AddHandler Control.TagObservationSent, Sub(s, Count) Sent = Count
            Control.Start()
            Control.LogTagObservation(Observation("4108.0001"))
            Control.LogTagObservation(Observation("4108.0002"))
            ' Both observations must have been stored locally while the host is down, not dropped.
            Assert.True(WaitFor(Function() Stored >= 2))
            ' Starting the host on the ports picked earlier lets the control's later attempts
            ' reach it.
            Host.Start()
            ' The wait ends when TagObservationSent reports a count of 0, allowing up to 30
            ' seconds.
            Assert.True(WaitFor(Function() Sent = 0, 30000))
            Dim Text As String = Host.LogText()
            ' Tag 0001 must be present and logged before 0002, so stored observations go out in
            ' the order they were taken.
            Assert.True(Text.IndexOf("Tag=4108.0001") < Text.IndexOf("Tag=4108.0002") AndAlso Text.IndexOf("Tag=4108.0001") >= 0)
            Control.ShutdownWithWait(10000)
        End Using
    End Sub

    <Fact>
    Public Sub HostTablesAreCopiedAndLookedUp()
        Using Host As New TestHost()
            ' Passing the connection string lets the control copy the host tables over SQL.
            Dim Control As New HostControl("127.0.0.1", Host.HttpPort, Host.ConnectionString)
            Control.Start()
            Dim Rec As PartDetailRecord = Nothing, FromHost As Boolean, Stamp As Date
            ' Polling until FromHost is True waits past any answer from a local copy until the
            ' lookup reports host data.
            Assert.True(WaitFor(Function() Control.GetPartDetailRecordByToPart("4711200", Rec, FromHost, Stamp) AndAlso FromHost))
            Assert.Equal("4711", Rec.FromPart)
            Assert.Equal(2, Rec.ProcessCode)
            ' Stamp must lie within five minutes of now, so the data is fresh.
            Assert.True(Math.Abs((Stamp - Date.Now).TotalMinutes) < 5)
            Dim Parts As List(Of PartDetailRecord) = Nothing
            Assert.True(Control.GetPartDetailRecordsByFromPart("4711", Parts, FromHost, Stamp))
            Assert.Equal(2, Parts.Count)
            Dim Colors As List(Of ColorsRecord) = Nothing
            Assert.True(Control.GetColorsFromMasterTable(Colors, FromHost, Stamp))
            Assert.Contains(Colors, Function(c) c.ColorDesc = "Flame Red")
            Dim Codes As List(Of ProcessCodesRecord) = Nothing
            Assert.True(Control.GetProcessCodesFromMasterTable(Codes, FromHost, Stamp))
            Assert.Equal(3, Codes.Count)
            ' A part number the host does not hold gives False.
            Assert.False(Control.GetPartDetailRecordByToPart("9999999", Rec, FromHost, Stamp))
            Control.ShutdownWithWait(10000)
        End Using
    End Sub
End Class
