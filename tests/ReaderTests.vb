Imports System.IO
Imports AimMobleApp
Imports LLRPReader
Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>LLRPControl's jobs against the reader stand-in on 5084, the port it connects to.</summary>
Public Class ReaderTests
    Public Const AIM128Line As String = "4108.000000000000068DD8B100022C0F4011 E280110020000A0B0C0D0001"
    Public Const AIM96Line As String = "3108.0000000016BC00022C0F4012 E280110020000A0B0C0D0002"
    Public Const SGTINLine As String = "3000.3074257BF7194E4000001A85 E280110020000A0B0C0D0003"

    ''' <summary>
    ''' The AIM factories are registered once for the class, so reads of the AIM lines can come back
    ''' as AIM128 and AIM96 objects, as the tests assert.
    ''' </summary>
    Shared Sub New()
        AIM96Factory.Register()
        AIM128Factory.Register()
    End Sub

    ''' <summary>A TAGFILE holding the given lines, and the reader stand-in serving it.</summary>
    Public Class TestReader
        Implements IDisposable
        Public ReadOnly TagFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".tags")
        Private ReadOnly mServer As ReaderServer

        Public Sub New(ByVal ParamArray Lines As String())
            File.WriteAllLines(TagFile, Lines)
            ' The port is fixed at the one LLRPControl connects to. Tests with two readers
            ' therefore close one Using block, disposing its server, before building the next.
            mServer = New ReaderServer(TagFile, 5084)
        End Sub

        Public Function Lines() As String()
            Return File.ReadAllLines(TagFile)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mServer.Dispose()
        End Sub
    End Class

    ''' <summary>LLRPControl as the program creates it, started and initialised.</summary>
    Private Class Control
        Implements IDisposable
        Public ReadOnly Reader As New LLRPControl("127.0.0.1")
        Public ReadOnly Connected As New Threading.ManualResetEvent(False)
        Public ReadOnly Idle As New Threading.ManualResetEvent(False)
        Public ReadOnly Reads As New Concurrent.BlockingCollection(Of List(Of LLRPControl.TagActivity))
        Public ReadOnly Writes As New Concurrent.BlockingCollection(Of Tuple(Of Boolean, EPCEncoding, String))

        Public Sub New()
            Reader.SetAntennaConfiguration(1, 18, 0)
            ' Handlers are attached before Start so no event raised while connecting is missed.
            ' The ManualResetEvents stay set, so the waits below pass even if the event fired
            ' before the wait began.
            AddHandler Reader.ConnectionStatusChanged, Sub(IsConnected) If IsConnected Then Connected.Set()
            AddHandler Reader.StatusChange, Sub(s, State) If State = LLRPControl.CtrlState.Idle Then Idle.Set()
            ' Reader events arrive on other threads. The blocking collections hand their tag
            ' batches and write results over to the test thread, which takes them with a timeout.
            AddHandler Reader.RFIDTagsRead, Sub(s, Tags) Reads.Add(Tags)
            AddHandler Reader.WriteDataResponse, Sub(s, Ok, Data, Msg) Writes.Add(Tuple.Create(Ok, Data, Msg))
            Reader.Start()
            Assert.True(Connected.WaitOne(15000), "connected")
            Assert.True(Idle.WaitOne(5000), "idle")
        End Sub

        Public Function NextRead() As List(Of LLRPControl.TagActivity)
            Dim Tags As List(Of LLRPControl.TagActivity) = Nothing
            ' This fails the test instead of hanging when no batch of tags arrives within ten
            ' seconds.
            Assert.True(Reads.TryTake(Tags, 10000), "tags read")
            Return Tags
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.ShutdownWithWait(5000)
        End Sub
    End Class

    <Fact>
    Public Sub ConnectsInitialisesAndReadsContinuouslyWithTIDs()
        Using Field As New TestReader(AIM128Line, AIM96Line, SGTINLine), Ctl As New Control()
            Assert.True(Ctl.Reader.IsConnected)
            Assert.Equal(1, Ctl.Reader.NumAntennas)
            Ctl.Reader.StartReadTag(0)
            ' Two passes show the read keeps running after the first batch. Each batch holds all
            ' three tags in the order of the file's lines.
            For Pass As Integer = 1 To 2
                Dim Tags As List(Of LLRPControl.TagActivity) = Ctl.NextRead()
                Assert.Equal(3, Tags.Count)
                Assert.IsType(Of AIM128)(Tags(0).EPCTag)
                Assert.Equal("4711", DirectCast(Tags(0).EPCTag, AIM128).PartNumber)
                Assert.IsType(Of AIM96)(Tags(1).EPCTag)
                Assert.IsType(Of SGTIN96)(Tags(2).EPCTag)
                ' Spaces and hyphens are stripped from both sides, so only the TID digits are
                ' compared, whatever separators SerializedTIDString uses.
                Assert.Equal("E28011002000 0A0B0C0D0003".Replace(" ", ""), Tags(2).SerializedTIDString.Replace(" ", "").Replace("-", ""))
            Next
            Assert.True(Ctl.Reader.StopReadTagWithWait(5000))
            ' This drains batches still queued when the stop completed, then requires 1.5 seconds
            ' of silence to show that reading has really stopped.
            While Ctl.Reads.TryTake(Nothing, 1000)
            End While
            Assert.False(Ctl.Reads.TryTake(Nothing, 1500))

            Ctl.Reader.ReadTag(300)
            ' ReadTag yields one batch holding all three tags and then nothing more, unlike the
            ' continuous read above.
            Assert.Equal(3, Ctl.NextRead().Count)
            Assert.False(Ctl.Reads.TryTake(Nothing, 1500))
        End Using
    End Sub

    <Fact>
    Public Sub WritesTheTagInTheFieldAndRefusesTwo()
        Using Field As New TestReader(AIM96Line), Ctl As New Control()
            Dim NewTag As New AIM128(AIM128.FilterValues.SingleItem, 1, 0, "5820100", 1, 2, New Date(2024, 3, 1), 18)
            ' With a single tag in the field the write succeeds. The file's last line then starts
            ' with the new tag's full hex form, which is the token before the TID.
            Ctl.Reader.StartWriteTag(1, 1000, NewTag)
            Dim Result As Tuple(Of Boolean, EPCEncoding, String) = Nothing
            Assert.True(Ctl.Writes.TryTake(Result, 15000))
            Assert.True(Result.Item1, Result.Item3)
            Assert.Equal(NewTag.GetHexStringFull(), Field.Lines().Last().Split(" "c)(0))
            Assert.False(Ctl.Writes.TryTake(Result, 2000), "one response a write")
        End Using
        ' With two tags in the field the write is refused with a message, and the file's first
        ' line keeps its original EPC.
        Using Field As New TestReader(AIM96Line, SGTINLine), Ctl As New Control()
            Ctl.Reader.StartWriteTag(1, 1000, New AIM128(AIM128.FilterValues.SingleItem, 1, 0, "5820100", 1, 2, New Date(2024, 3, 1), 18))
            Dim Result As Tuple(Of Boolean, EPCEncoding, String) = Nothing
            Assert.True(Ctl.Writes.TryTake(Result, 15000))
            Assert.False(Result.Item1)
            Assert.Equal("More Than 1 Tag in the Field", Result.Item3)
            Assert.Equal(AIM96Line, Field.Lines()(0))
        End Using
    End Sub
End Class
